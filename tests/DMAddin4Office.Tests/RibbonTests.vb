Imports System.Xml
Imports Xunit

''' <summary>The Office add-in's custom processor puts its group into the DMS tab of the host's ribbon.</summary>
Public Class RibbonTests

    ''' <summary>
    ''' Builds a ribbon whose DMS tab holds one group, passes it through the Word connector's
    ''' GetCustomRibbonUI for a Word document, and parses the returned XML. The ns argument selects
    ''' the ribbon schema namespace.
    ''' </summary>
    Private Shared Function Merge(ByVal ns As String) As XmlDocument
        Dim inXml As String = "<customUI xmlns=""" & ns & """ xmlns:pw=""PWOfficeAddIn.Office15Connector""><ribbon><tabs>" &
            "<tab idQ=""pw:ProjectWiseTab"" label=""DMS""><group id=""groupDms"" label=""DMS""/></tab></tabs></ribbon></customUI>"
        Dim result As New XmlDocument()
        result.LoadXml(New DMAddin4Office.WordConnect().GetCustomRibbonUI("Microsoft.Word.Document", inXml))
        Return result
    End Function

    <Fact>
    Public Sub TheDependencyGroupJoinsTheDmsTabOfEitherRibbonSchema()
        ' The check runs once per schema namespace, the 2009 one and the 2006 one.
        For Each ns As String In {"http://schemas.microsoft.com/office/2009/07/customui", "http://schemas.microsoft.com/office/2006/01/customui"}
            Dim merged As XmlDocument = Merge(ns)
            Dim names As New XmlNamespaceManager(merged.NameTable)
            names.AddNamespace("w", ns)
            Dim tab As XmlNode = merged.SelectSingleNode("w:customUI/w:ribbon/w:tabs/w:tab[@idQ='pw:ProjectWiseTab']", names)
            ' The two children are the original groupDms and the group the connector adds.
            Assert.Equal(2, tab.ChildNodes.Count)
            ' The added group is matched by its literal idQ value and must carry a Commit button
            ' and a block-type drop-down.
            Dim commit As XmlNode = tab.SelectSingleNode("w:group[@idQ='pw:ObbeRixGrp']/w:button[@id='ObbeRix_commit']", names)
            Assert.Equal("Commit", commit.Attributes("label").Value)
            Assert.NotNull(tab.SelectSingleNode("w:group/w:dropDown[@id='ObbeRix_block_type']", names))
        Next
    End Sub
End Class
