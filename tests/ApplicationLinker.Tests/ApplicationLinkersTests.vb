Imports System.IO
Imports DranoTo
Imports Xunit

''' <summary>
''' DranoTo loads the linkers of the registered linker types from the installation's Linkers folder.
''' Needs the native DMS client stand-in (LD_LIBRARY_PATH=build/native) and MONO_IOMAP=all.
''' </summary>
Public Class ApplicationLinkersTests
    Implements IDisposable

    ''' <summary>
    ''' Temporary data-source folder, unique to each test instance through a GUID, so Dispose
    ''' deletes exactly the folder the constructor made.
    ''' </summary>
    Private ReadOnly m_dataSource As String

    ''' <summary>
    ''' xUnit builds a new instance for each fact, so this setup runs before every test: the linker
    ''' DLL is copied into the Linkers folder under the installation path, overwriting any earlier
    ''' copy, and DMS_DATASOURCE is pointed at a fresh empty folder.
    ''' </summary>
    Public Sub New()
        Dim installDir As String = KNSystem.GetEvsatorPath()
        Directory.CreateDirectory(Path.Combine(installDir, "Linkers"))
        File.Copy(Path.Combine(installDir, "ApplicationLinker.dll"), Path.Combine(installDir, "Linkers", "ApplicationLinker.dll"), True)
        m_dataSource = Path.Combine(Path.GetTempPath(), "linker-ds-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(m_dataSource)
        Environment.SetEnvironmentVariable("DMS_DATASOURCE", m_dataSource)
    End Sub

    ''' <summary>
    ''' The variable is cleared before the folder is deleted recursively, so a later test cannot
    ''' pick up a removed data source.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("DMS_DATASOURCE", Nothing)
        Directory.Delete(m_dataSource, True)
    End Sub

    <Fact>
    Public Sub RegisteredLinkerTypeLoadsItsLinker()
        Dim sys As New KNSystem()
        sys.InitializeClient()
        Dim type As New KNLegacyObjectType()
        type.Name = "GeneralFileLinker"
        type.ClassName = KNLegacyObjectType.CLASS_GENERAL_FILE_LINKER
        type.Type = "Linker"
        ' The type must be registered first, because the lookup below resolves the linker from it.
        Assert.NotNull(sys.GetClient().AddLegacyObjectType(type))

        Dim linkers As New ApplicationLinkers()
        ' The linker is resolved in two steps: linker name to legacy type, then legacy type to
        ' linker instance.
        Dim linker As DranoTo.ApplicationLinker = linkers.GetApplicationLinker(linkers.GetLegacyTypeForLinker("GeneralFileLinker"))
        Assert.Equal("ApplicationLinker.GeneralFileLinker", linker.GetType().FullName)
        Assert.Equal("GeneralFileLinker", linker.GetLinkerName())
        Assert.Equal(KNLegacyObjectType.CLASS_GENERAL_FILE_LINKER, linker.GetLegacyObjectType().ClassName)
    End Sub

End Class
