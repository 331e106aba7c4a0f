Imports System.Collections.Generic
Imports System.IO
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports DranoTo
Imports Xunit

Public Class FirstCommitNamesTests

    ' Each enum that gained members since the first commit, with the first commit's members and values
    Private Shared ReadOnly FirstCommit As New Dictionary(Of Type, String) From {
        {GetType(KNDesignMap.LocalStatus), "LocallyModified=0 Committed=1"},
        {GetType(KNLink.GROUP_LINK_DIRECTION), "SameDirection=1 ReverseDirection=2 BiDirection=3"},
        {GetType(KNDesignMapNodeGroup.GroupStyle), "HideNodes=1 Reconstruct=2"}
    }

    <Fact>
    Public Sub EveryFirstCommitValueKeepsItsNameThroughToStringJsonAndXml()
        ' Each dictionary value is a space-separated list of Name=Value pairs, checked against the
        ' enum type in the key.
        For Each e In FirstCommit
            For Each member As String In e.Value.Split(" "c)
                Dim name As String = member.Split("="c)(0)
                ' Enum.ToObject builds the member from its number. For example, 2 on
                ' GROUP_LINK_DIRECTION must print as ReverseDirection.
                Dim value As Object = [Enum].ToObject(e.Key, Long.Parse(member.Split("="c)(1)))
                Assert.Equal(name, value.ToString())
                ' StringEnumConverter writes the member name as a JSON string, so the expected
                ' text is the name in double quotes.
                Assert.Equal("""" & name & """", JsonConvert.SerializeObject(value, New StringEnumConverter()))
                Dim xml As New StringWriter()
                Call New XmlSerializer(e.Key).Serialize(xml, value)
                ' XmlSerializer writes the enum as element text, so the name must appear between >
                ' and <.
                Assert.Contains(">" & name & "<", xml.ToString())
            Next
        Next
    End Sub
End Class
