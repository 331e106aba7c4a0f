Imports DranoTo
Imports Xunit

Public Class KNPropertiesTests

    <Fact>
    Public Sub ANameThatStartsAnotherNameIsAPropertyOfItsOwn()
        Dim props As New KNProperties()
        props.SetProperty("Color", "red")
        ' A prefix of a stored name must not match it: Col reads empty until it is set, and
        ' setting it leaves Color alone.
        Assert.Equal("", props.GetProperty("Col"))
        props.SetProperty("Col", "3")
        Assert.Equal("red", props.GetProperty("Color"))
        Assert.Equal("3", props.GetProperty("Col"))
    End Sub

End Class
