' Excel connector. It tracks the workbook in the active window and binds it to the shared
' KNAddinDocument through the Excel linker. Each newly bound, editable workbook is scanned once
' for invalid legacy objects. Reads of a workbook's Path and FullName, and the whole binding step,
' run with the thread culture set to en-US and restored afterwards. OnDocumentBeforeClose drops
' the closing workbook from the validated list, so a later reopen scans it again.
Imports Microsoft.Office.Interop.Excel
Imports System.Threading
Imports System.Globalization

Public Class ExcelConnect
    Inherits ConnectBase
#Region "Class Members"
    Public WithEvents hostApplication As Microsoft.Office.Interop.Excel.Application = Nothing
    Public m_currentDoc As Microsoft.Office.Interop.Excel.Workbook = Nothing
#End Region

#Region "Helper methods to avoid locale issues"
    ''' <summary>
    ''' Returns the workbook's folder, or an empty string when the read throws; the Return inside
    ''' Catch still runs Finally, so the add-in's culture is restored in every case.
    ''' </summary>
    Private Function WorkbookPath(ByVal doc As Microsoft.Office.Interop.Excel.Workbook) As String
        Dim path As String = ""
        Dim addinThreadCi As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

        Try
            Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
            path = doc.Path
        Catch ex As Exception
            'This function could throw if the doc has not been saved yet
            Return path
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = addinThreadCi
        End Try

        Return path
    End Function

    Private Function WorkbookFullName(ByVal doc As Microsoft.Office.Interop.Excel.Workbook) As String
        Dim fullName As String = ""
        Dim addinThreadCi As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

        Try
            Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
            fullName = doc.FullName
        Catch ex As Exception
            'This function could throw if the doc has not been saved yet
            Return fullName
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = addinThreadCi
        End Try

        Return fullName
    End Function
#End Region

#Region "Event handlers"
    ''' <summary>
    ''' Ignored while a commit runs; otherwise it caches the activated workbook and its full name,
    ''' refreshes the ribbon, and shows any error in a message box.
    ''' </summary>
    Private Sub hostApplication_WindowActivate(ByVal Doc As Microsoft.Office.Interop.Excel.Workbook, ByVal Wn As Microsoft.Office.Interop.Excel.Window) Handles hostApplication.WindowActivate
        Try
            If m_InProgress Then Exit Sub
            m_currentDoc = Doc
            If Not (Doc Is Nothing) Then
                m_currentFullPath = WorkbookFullName(Doc)
            Else
                m_currentFullPath = ""
            End If

            DocumentButtonsSetting()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' If SetupAddinDocENU throws, Catch swallows the error and the function ends without a Return,
    ''' so it yields the Boolean default False; Finally restores the culture in every case.
    ''' </summary>
    Protected Overloads Overrides Function SetupAddinDoc() As Boolean
        Dim addinThreadCi As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

        Try
            Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
            Return SetupAddinDocENU()
        Catch ex As Exception
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = addinThreadCi
        End Try
    End Function

    Private Function SetupAddinDocENU() As Boolean
        ' The function name holds the return value, so each Exit Function returns whatever was
        ' last assigned; with no active workbook that is the False from ExistActiveDocument.
        SetupAddinDocENU = ExistActiveDocument()
        If m_currentDoc Is Nothing Then Exit Function

        Dim docPath As String = WorkbookFullName(m_currentDoc).ToLower()
        If m_AddInDoc Is Nothing Then
            m_AddInDoc = New KNAddinShared.KNAddinDocument
            If Not m_AddInDoc.InitializeUser() Then
                m_AddInDoc = Nothing
                Return False
            End If
            m_AddInDoc.SetApplicationLinker("ExcelLinker")
        End If

        ' Or evaluates both sides: the workbook is rebound when it differs from the one the shared
        ' document holds or has not been validated yet. A hidden or read-only workbook is never
        ' added to the list, so it is rebound on every call.
        If Not docPath = m_AddInDoc.FullPath.ToLower() Or Not m_validatedDocuments.Contains(docPath) Then
            SetupAddinDocENU = m_AddInDoc.SetActiveDocument(WorkbookPath(m_currentDoc), m_currentDoc.Name)
            If Not SetupAddinDocENU Then
                Exit Function
            End If

            InitKNSystem()

            ' The scan runs only when the application is visible, the workbook is editable and
            ' CurrentKNDocumentID is set.
            If hostApplication.Visible And Not m_currentDoc.ReadOnly() And Not m_AddInDoc.CurrentKNDocumentID Is Nothing Then
                'Detect invalid legacy objects inserted into the document
                If Not m_validatedDocuments.Contains(docPath) Then
                    Dim invalidObjsCount As Integer = m_AddInDoc.SearchInvalidLegacyObjs()
                    ' The Contains check guards this Add, which throws for a key that is already
                    ' present; the entry is recorded before the removal dialog runs.
                    m_validatedDocuments.Add(docPath, invalidObjsCount)
                    If 0 < invalidObjsCount Then
                        FrmRemovingBrokenLinks.DoRemoveLinks(m_AddInDoc, m_resMgr)
                    End If
                End If
            End If
        Else
            ' The same workbook is already validated, so success only means the shared document
            ' still has a CurrentKNDocumentID.
            SetupAddinDocENU = Not m_AddInDoc.CurrentKNDocumentID Is Nothing
        End If
    End Function

    ''' <summary>
    ''' Also stores ActiveWorkbook in m_currentDoc even when it is Nothing, which lets
    ''' SetupAddinDocENU stop early.
    ''' </summary>
    Protected Overrides Function ExistActiveDocument() As Boolean
        m_currentDoc = hostApplication.ActiveWorkbook
        Return hostApplication.Workbooks.Count > 0 And Not (hostApplication.ActiveWorkbook Is Nothing)
    End Function

#Region "Custom Ribbon event handlers"
    Public Overrides Sub Initialize(ByVal officeApplication As Object, ByVal parentEventsProc As Object)
        Me.hostApplication = DirectCast(officeApplication, Microsoft.Office.Interop.Excel.Application)
        Me.m_parent = DirectCast(parentEventsProc, PWOfficeAddInImpl.EventsProcessor)

    End Sub
#End Region

    ''' <summary>
    ''' Errors, such as a failed path read, are swallowed so closing goes ahead; cancelDefault is
    ''' left unchanged.
    ''' </summary>
    Public Sub OnDocumentBeforeClose(ByVal doc As Microsoft.Office.Interop.Excel.Workbook, ByRef cancelDefault As Boolean)
        Try
            Dim docPath As String = WorkbookFullName(doc).ToLower()
            m_validatedDocuments.Remove(docPath)
        Catch ex As Exception
        End Try
    End Sub
End Class
