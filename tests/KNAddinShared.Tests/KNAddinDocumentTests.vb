Imports System.IO
Imports Xunit

''' <summary>
''' The add-ins' document facade signing in through the DMS repository and binding the open document, over the
''' folder-tree data source of the native DMS client stand-in (LD_LIBRARY_PATH=build/native, MONO_IOMAP=all).
''' </summary>
Public Class KNAddinDocumentTests
    Implements IDisposable

    ''' <summary>
    ''' A temporary root, made unique by a GUID, holds the data source and the work folder; xUnit
    ''' builds a new instance for each test, so each test gets its own tree.
    ''' </summary>
    Private ReadOnly m_root As String = Path.Combine(Path.GetTempPath(), "knaddin-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Runs before each test: puts the application linker in the install's Linkers folder, builds
    ''' project Plant with pump.docx under the root, and points the DMS variables there as user
    ''' anna.
    ''' </summary>
    Public Sub New()
        ' The DM client connects only where an application linker is installed beside DranoTo.
        Dim installDir As String = DranoTo.KNSystem.GetEvsatorPath()
        Directory.CreateDirectory(Path.Combine(installDir, "Linkers"))
        File.Copy(Path.Combine(installDir, "ApplicationLinker.dll"), Path.Combine(installDir, "Linkers", "ApplicationLinker.dll"), True)
        Directory.CreateDirectory(Path.Combine(m_root, "ds", "Plant"))
        ' The project file holds the ID and name as key=value lines; the tests find the project by
        ' ID 1.
        File.WriteAllText(Path.Combine(m_root, "ds", "Plant", ".project"), "id=1" & vbLf & "name=Plant" & vbLf)
        File.WriteAllText(Path.Combine(m_root, "ds", "Plant", "pump.docx"), "rev A")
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
    Public Sub TheSignedInUserOpensTheDocumentCheckedOutToHim()
        Dim repository As New PWUtil.PWRepository(New DranoTo.KNSystem())
        Dim doc As DranoTo.KNDocument = repository.FindProjectDocumentByName(repository.GetProjectByID("1"), "pump.docx")
        ' CheckOut returns 0 on success; the add-in document is then bound to the checked-out
        ' copy's local path.
        Assert.Equal(0, repository.CheckOut(doc))
        Dim local As String = repository.GetDocumentLocalPath(doc)

        Dim addinDoc As New KNAddinShared.KNAddinDocument()
        Assert.True(addinDoc.InitializeUser())
        ' Binding by folder and file name must find the document ID that the repository checked
        ' out, with anna as both user and editor.
        Assert.True(addinDoc.SetActiveDocument(Path.GetDirectoryName(local), Path.GetFileName(local)))
        Assert.Equal(doc.ID, addinDoc.CurrentKNDocumentID)
        Assert.Equal("anna", addinDoc.CurrentUser)
        Assert.Equal("anna", addinDoc.Editor)
        Assert.True(addinDoc.HasCheckedOut)
    End Sub

    <Fact>
    Public Sub ADocumentIsAddedToTheProjectTheUserChooses()
        File.WriteAllText(Path.Combine(m_root, "notes.docx"), "draft")
        ' The project choice is answered with ID 1, so the new file lands in Plant's folder;
        ' Finally clears the variable even when an assert fails.
        Environment.SetEnvironmentVariable("DMS_SELECT_PROJECT", "1")
        Try
            Dim addinDoc As New KNAddinShared.KNAddinDocument()
            Assert.True(addinDoc.AddDocument(m_root, "notes.docx"))
            Assert.NotNull(addinDoc.CurrentKNDocumentID)
            Assert.True(File.Exists(Path.Combine(m_root, "ds", "Plant", "notes.docx")))
        Finally
            Environment.SetEnvironmentVariable("DMS_SELECT_PROJECT", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub WithoutADataSourceNoUserSignsIn()
        ' A data source folder that does not exist makes sign-in fail and leaves CurrentUser as an
        ' empty string.
        Environment.SetEnvironmentVariable("DMS_DATASOURCE", Path.Combine(m_root, "missing"))
        Dim addinDoc As New KNAddinShared.KNAddinDocument()
        Assert.False(addinDoc.InitializeUser())
        Assert.Equal("", addinDoc.CurrentUser)
    End Sub
End Class
