Imports DranoTo
Imports Xunit

' A condition read into its sections, as the property page shows and stores them back.
Partial Public Class KNConditionTests

    ''' <summary>
    ''' Reads the flat array in triples of ID, name and value. If the length is not a multiple of
    ''' three, the last partial triple indexes past the end and throws.
    ''' </summary>
    Friend Shared Function ParamList(ByVal ParamArray idNameValue() As String) As KNParameters
        Dim list As New KNParameters()
        For i As Integer = 0 To idNameValue.Length - 1 Step 3
            Dim p As New KNParameter()
            p.ID = idNameValue(i)
            p.Name = idNameValue(i + 1)
            p.Value = idNameValue(i + 2)
            list.Add(p)
        Next
        Return list
    End Function

    <Fact>
    Public Sub SectionsJoinedByAConnectorAreSplitAndStoredBack()
        Dim text As String = "($1 = ""motor"") Or ($2 > 5)"
        ' The two sections are joined by Or, and the connector is stored on the second section.
        Dim cond As New KNCondition(text, ParamList("1", "Kind", "motor", "2", "Power", "7"))
        Dim sections As KNConditionSections = cond.ConditionSections
        Assert.Equal(2, sections.Count)
        Assert.Equal("Or", sections(1).MajorOperator)
        ' Writing the sections back must rebuild the original text character for character.
        cond.ConditionSections = sections
        Assert.Equal(text, cond.Condition)
    End Sub

    <Fact>
    Public Sub AParameterIDThatStartsAnotherIsNotMixedUpWithIt()
        ' $1 is a prefix of $12, so a plain text replace of $1 would break $12. The display must
        ' read Width < Height.
        Dim text As String = "($1 < $12)"
        Dim cond As New KNCondition(text, ParamList("1", "Width", "5", "12", "Height", "8"))
        Assert.Equal("(Width < Height)", cond.DisplayString)
        Dim sections As KNConditionSections = cond.ConditionSections
        ' The operand shows the parameter name with its current value: Height(= 8 ).
        Assert.Equal("Height(= 8 )", sections(0).Operand2)
        cond.ConditionSections = sections
        Assert.Equal(text, cond.Condition)
    End Sub

    <Fact>
    Public Sub AParameterThatRefersToALaterOneTakesItsValue()
        ' Width's value KN_PARA_ID:2 points at parameter 2, whose value 8 makes 8 > 5 true.
        Dim cond As New KNCondition("$1 > 5", ParamList("1", "Width", "KN_PARA_ID:2", "2", "Height", "8"))
        Assert.True(cond.IsSatisfied())
    End Sub

End Class
