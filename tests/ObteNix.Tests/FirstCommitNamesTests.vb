Imports System.Collections.Generic
Imports System.IO
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports ObteNix
Imports Xunit

''' <summary>
''' Guards against renaming: each enum value listed as it stood at the first commit must keep the
''' same name through ToString, JSON and XML.
''' </summary>
Public Class FirstCommitNamesTests

    ' Each enum that gained members since the first commit, with the first commit's members and values
    Private Shared ReadOnly FirstCommit As New Dictionary(Of Type, String) From {
        {GetType(EnumMenu), "ShowProperty=10001 impactAnalysis=10100 highlightCriticalPath=10101 highlightWhoIAffect=10102 highlightWhoAffectsMe=10103 showCriticalPath=10104 showWhoIAffect=10105 showWhoAffectsMe=10106 refresh=10107 whereUsed=10108 Customized=10109 HideBlocks=10110 changeStatus=10200 changeNodeType=10300 setRoot=10002 openOwner=10003 openSource=10004 addNodeLink=10005 importParameter=10006 transferOwnerShip=10007 CreateDesignMap=10008 openAssociatedDesignMap=10009 importParameterFromText=10010 AddToContainer=10011 Sync=10012 SetAsGroupRoot=10013 EditTag=10014 DeleteTag=10015 ReplaceTag=10016 switchLinkDirection=11001 changeLinkType=11100 changeLinkShape=11102 changeLinkAttributes=11103 DecomposeToComponent=11201 AssignToComponent=11202 AssignToGroup=11203 NewGroup=11204 AssociateWithComponent=11212 AssociatedDesignMap=11213 expand=12001 release=12002 collapse=12003 group=12004 ungroup=12005 releaseCP=12006 GroupMyComponent=12007 collapseAll=12008 ExpandAll=12009 addNodeLinkToComponent=13001 addNodeToComponent=13002 SplitNode=13003 DuplicateToComponent=13004 startTestMode=14001 acceptTestResult=14002 RejectTestResult=14003 statistics=14004 delete=17001 createCP=17002 copy=17003 cut=17004 paste=17005 pasteReference=17006 linkSelectedBlock=17007 addnode=17008 deleteFromComponent=17009 returnToDesignView=17101 showSelectionInSerachResults=17102 showSelectionInNewWindow=17103 seperater=18000"},
        {GetType(EnumSelectMode), "None=0 SelectNormal=1 SelectZoomIn=2 SelectZoomOut=3 SelectZoomWindow=4"},
        {GetType(EnumGraphMode), "DesignMode=0 NavigateMode=1 TestMode=2 ImpactAnalysisMode=3 WaitForApplicationLinkerMode=4 WaitForSetStatus=5 ReadOnlyMode=6 ViewOnlyMode=7 OutlineMode=8"},
        {GetType(KNGNode.EnumDisPlayStatus), "Normal=0 ExpandedGroup=1 CollapsedGroup=2 InsideExpandedGroup=3 InsideCollapseGroup=4 InUngroupedGroup=5 UngroupedGroup=6"}
    }

    ''' <summary>
    ''' The loop stops at the first mismatch, so a run reports only the first renamed value.
    ''' </summary>
    <Fact>
    Public Sub EveryFirstCommitValueKeepsItsNameThroughToStringJsonAndXml()
        ' Each entry pairs an enum type with its space-separated name=value members.
        For Each e In FirstCommit
            For Each member As String In e.Value.Split(" "c)
                Dim name As String = member.Split("="c)(0)
                ' Parsing as Long and converting with Enum.ToObject works for any underlying type;
                ' for example, ShowProperty=10001 gives the EnumMenu value 10001.
                Dim value As Object = [Enum].ToObject(e.Key, Long.Parse(member.Split("="c)(1)))
                ' ToString gives a member's name, so a renamed member, or another name added on
                ' the same value, can make the printed name differ.
                Assert.Equal(name, value.ToString())
                ' StringEnumConverter writes the name as a JSON string, hence the quotes around
                ' it.
                Assert.Equal("""" & name & """", JsonConvert.SerializeObject(value, New StringEnumConverter()))
                Dim xml As New StringWriter()
                ' XmlSerializer writes the enum as the text of its root element, so the name
                ' appears between > and <.
                Call New XmlSerializer(e.Key).Serialize(xml, value)
                Assert.Contains(">" & name & "<", xml.ToString())
            Next
        Next
    End Sub
End Class
