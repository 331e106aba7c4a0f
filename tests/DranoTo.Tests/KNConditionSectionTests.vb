Imports DranoTo
Imports Xunit

Public Class KNConditionSectionTests

    <Fact>
    Public Sub ASectionIsEvaluatedAgainAfterItsOperandChanges()
        Dim section As New KNConditionSection()
        section.Parameters = KNConditionTests.ParamList("1", "Width", "5")
        section.Operand1 = "$1"
        section.MinorOperator = ">"
        section.Operand2 = "3"
        ' With Width 5, 5 > 3 holds. After Operand2 becomes 10, 5 > 10 fails, so no result may be
        ' kept from the first evaluation.
        Assert.True(section.IsSatisfied())
        section.Operand2 = "10"
        Assert.False(section.IsSatisfied())
    End Sub

End Class
