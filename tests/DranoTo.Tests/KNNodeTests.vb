Imports DranoTo
Imports Xunit

Public Class KNNodeTests

    ''' <summary>
    ''' Builds a parameter from an ID, name and value; the condition below refers to a parameter as
    ''' $ followed by its ID.
    ''' </summary>
    Private Shared Function Parameter(ByVal id As String, ByVal name As String, ByVal value As String) As KNParameter
        Dim para As New KNParameter()
        para.ID = id
        para.Name = name
        para.Value = value
        Return para
    End Function

    <Fact>
    Public Sub ReplacingAParameterRepointsTheWholeCondition()
        Dim node As New KNNode()
        node.Parameters.Add(Parameter("1", "Width", "5"))
        node.Condition = "$1 > 3 And 10 > $1"

        ' Both occurrences of $1 must become $2, not only the first.
        node.ReplaceParameter("1", Parameter("2", "Length", "8"))

        Assert.Equal("$2 > 3 And 10 > $2", node.Condition)
    End Sub

End Class
