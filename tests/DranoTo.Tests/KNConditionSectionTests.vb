Imports DranoTo
Imports Xunit

Public Class KNConditionSectionTests

    <Fact>
    Public Sub ASectionIsEvaluatedAgainAfterItsOperandChanges()
        Dim list As New KNParameters()
        Dim p As New KNParameter()
        p.ID = "1"
        p.Name = "Width"
        p.Value = "5"
        list.Add(p)

        Dim section As New KNConditionSection()
        section.Parameters = list
        section.Operand1 = "$1"
        section.MinorOperator = ">"
        section.Operand2 = "3"
        Assert.True(section.IsSatisfied())
        section.Operand2 = "10"
        Assert.False(section.IsSatisfied())
    End Sub

End Class
