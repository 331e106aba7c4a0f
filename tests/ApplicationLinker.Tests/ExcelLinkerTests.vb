Imports System.IO
Imports DranoTo
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Excel's linker on a workbook of the DMS, open in the Excel stand-in. Needs the native DMS client stand-in
''' (LD_LIBRARY_PATH=build/native) and MONO_IOMAP=all.
''' </summary>
Public Class ExcelLinkerTests
    Implements IDisposable

    ''' <summary>
    ''' One root per test instance holds both the data source (ds) and the working folder (work), so
    ''' a single recursive delete in Dispose removes both.
    ''' </summary>
    Private ReadOnly m_root As String = Path.Combine(Path.GetTempPath(), "excel-linker-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim project As String = Path.Combine(m_root, "ds", "Plant")
        Directory.CreateDirectory(Path.Combine(project, ".docs"))
        ' The test finds the project by ID "1", so this id must match the GetProjectByID call.
        File.WriteAllText(Path.Combine(project, ".project"), "id=1" & vbLf)
        ' a block of two rows, the linked parameter of its first row, and the user's own name over the whole table
        File.WriteAllText(Path.Combine(project, "Costs.xlsx"), "Item" & vbTab & "Flow" & vbTab & "Unit" & vbLf &
                          "P-101" & vbTab & "50" & vbTab & "m3/h" & vbLf & "P-102" & vbTab & "35" & vbTab & "m3/h" & vbLf &
                          "Total" & vbTab & "85" & vbTab & "m3/h" & vbLf & "[names]" & vbLf &
                          "MKT_0" & vbTab & "A2:C3" & vbTab & "Block" & vbLf &
                          "MKT_P_101_2_1" & vbTab & "A2:C2" & vbTab & "In" & vbLf &
                          "Flows" & vbTab & "A1:C4" & vbTab & vbLf)
        File.WriteAllText(Path.Combine(project, ".docs", "Costs.xlsx.props"), "id=9" & vbLf & "state=in" & vbLf)
        ' The variables are set after the files exist, so they are in place before the test
        ' creates the system and the repository.
        Environment.SetEnvironmentVariable("DMS_DATASOURCE", Path.Combine(m_root, "ds"))
        Environment.SetEnvironmentVariable("DMS_WORKDIR", Path.Combine(m_root, "work"))
        Environment.SetEnvironmentVariable("DMS_USER", "anna")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("DMS_DATASOURCE", Nothing)
        Environment.SetEnvironmentVariable("DMS_WORKDIR", Nothing)
        Environment.SetEnvironmentVariable("DMS_USER", Nothing)
        Directory.Delete(m_root, True)
    End Sub

    <Fact>
    Public Sub BreakingABlockDeletesTheNamesInsideItAndKeepsTheOthers()
        Dim sys As New KNSystem()
        Dim repository As New PWUtil.PWRepository(sys)
        sys.Repository = repository
        Dim doc As KNDocument = repository.FindProjectDocumentByName(repository.GetProjectByID("1"), "Costs.xlsx")
        ' CheckOut must return 0 before the workbook is opened from its local path.
        Assert.Equal(0, repository.CheckOut(doc))

        Dim excel As New Microsoft.Office.Interop.Excel.ApplicationClass With {.Visible = True}
        Try
            excel.Workbooks.Open(doc.GetLocalPath())
            Dim block As New KNLegacyObject With {.Document = doc, .Reference = "MKT_0", .IsTestMode = True}
            ' Breaking block MKT_0 (A2:C3) must delete every name whose range lies inside it:
            ' MKT_0 itself and MKT_P_101_2_1 (A2:C2). Flows covers A1:C4, which reaches beyond the
            ' block, so it must survive.
            Assert.True(New ApplicationLinker.ExcelLinker().BreakLink(block))

            Dim names As New List(Of String)
            ' The names are read back from the workbook as Excel now holds them, after the break.
            For Each name As Microsoft.Office.Interop.Excel.Name In excel.ActiveWorkbook.Names
                names.Add(name.Name)
            Next
            ' The list must be exactly one entry long, so a name left behind or one deleted too
            ' many both fail here.
            Assert.Equal({"Flows"}, names)
        Finally
            ' Excel is quit in Finally so a failed assertion does not leave the Excel process
            ' running.
            excel.Quit()
        End Try
    End Sub
End Class
