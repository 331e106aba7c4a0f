Imports System.IO
Imports DranoTo
Imports Xunit

''' <summary>
''' A custom filter saved to the installation's Filters folder and read back. Needs MONO_IOMAP=all
''' for the filter's backslash paths.
''' </summary>
Public Class KNCustomziedFilterTests

    <Fact>
    Public Sub AFilterWithoutLinkOrNodeTypesIsReadBack()
        ' The saved file is expected at the Filters folder joined with the filter name, so the
        ' folder is created first.
        Dim folder As String = Path.Combine(KNSystem.GetEvsatorPath(), "Filters")
        Directory.CreateDirectory(folder)
        Dim filter As New KNCustomziedFilter()
        ' A GUID in the name keeps this file from clashing with any filter already in the folder.
        filter.Name = "Critical-" & Guid.NewGuid().ToString("N")
        filter.SetDirection(1)
        Dim section As New KNConditionSection()
        section.MinorOperator = ">"
        section.Operand1 = "Width"
        section.Operand2 = "3"
        ' Only a block search section is set. Link and node types stay unset, and loading must
        ' return them as empty collections.
        filter.BlockSearchSettings.Add(section)
        Dim file As String = Path.Combine(folder, filter.Name)
        Try
            Assert.True(filter.Save())

            Dim loaded As KNCustomziedFilter = KNCustomziedFilter.Load(file)
            Assert.NotNull(loaded)
            Assert.Equal(filter.Name, loaded.Name)
            ' The direction set through SetDirection(1) must come back as 1.
            Assert.Equal(1, loaded.Direction)
            Assert.Empty(loaded.LinkTypes)
            Assert.Empty(loaded.NodeTypes)
            Dim loadedSection As KNConditionSection = DirectCast(Assert.Single(loaded.BlockSearchSettings), KNConditionSection)
            Assert.Equal("Width", loadedSection.Operand1)
            Assert.Equal("3", loadedSection.Operand2)
        Finally
            ' The file is deleted in Finally, even when an assertion fails. The Filters folder
            ' itself stays.
            System.IO.File.Delete(file)
        End Try
    End Sub

End Class
