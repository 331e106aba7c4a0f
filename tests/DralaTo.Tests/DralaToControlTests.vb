Imports System.Windows.Forms
Imports DralaTo
Imports Xunit

Public Class DralaToControlTests

    ''' <summary>
    ''' Looks up a child control by its Name. When no child has that name the result is Nothing, and
    ''' reading its Text then throws.
    ''' </summary>
    Private Shared Function Box(ByVal control As DralaToControl, ByVal name As String) As RichTextBox
        Return CType(control.Controls(name), RichTextBox)
    End Function

    <Fact>
    Public Sub TextDiffShowsBothVersions()
        Using control As New DralaToControl()
            control.FileTypeSelect = DralaToControl.fileType.Text
            control.FromText = "the cat sat on the mat"
            control.ToText = "the dog sat on the mat"
            ' The two texts differ in one word only, cat replaced by dog.
            control.Diff()
            Dim fromText As String = Box(control, "FromTextBox").Text
            Dim toText As String = Box(control, "ToTextBox").Text
            ' From keeps the deleted word (struck) and shows the inserted one beside it.
            Assert.Contains("cat", fromText)
            Assert.Contains("dog", fromText)
            Assert.Contains("dog", toText)
            ' The deleted word must not appear in the To box.
            Assert.DoesNotContain("cat", toText)
        End Using
    End Sub

End Class
