' Word connector that follows the same flow as the Excel one. WindowActivate caches the active
' document. SetupAddinDoc binds that document to the shared KNAddinDocument through the Word
' linker and scans each newly bound, editable document once for invalid legacy objects.
' OnDocumentBeforeClose forgets a closing document so a reopen scans it again. Path and name are
' read under the thread's current culture, with no switch.
Imports Microsoft.Office.Interop.Word

Public Class WordConnect
    Inherits ConnectBase
#Region "Class Members"
    Public WithEvents hostApplication As Microsoft.Office.Interop.Word.Application = Nothing
    Public m_currentDoc As Microsoft.Office.Interop.Word.Document = Nothing
#End Region

#Region "Event handlers"
    ''' <summary>
    ''' Ignored while a commit runs; otherwise it caches the document and a path built from Path and
    ''' Name, then refreshes the ribbon.
    ''' </summary>
    Private Sub hostApplication_WindowActivate(ByVal Doc As Microsoft.Office.Interop.Word.Document, ByVal Wn As Microsoft.Office.Interop.Word.Window) Handles hostApplication.WindowActivate
        Try
            If m_InProgress Then Exit Sub
            m_currentDoc = Doc
            If Not (Doc Is Nothing) Then
                m_currentFullPath = Doc.Path & "\" & Doc.Name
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
    ''' The return value lives in the function name, so Exit Function returns the last value
    ''' assigned: the False from ExistActiveDocument when no document is open, or the
    ''' SetActiveDocument result.
    ''' </summary>
    Protected Overloads Overrides Function SetupAddinDoc() As Boolean
        SetupAddinDoc = ExistActiveDocument()
        If m_currentDoc Is Nothing Then Exit Function

        Dim docPath As String = m_currentDoc.FullName.ToLower()
        If m_AddInDoc Is Nothing Then
            m_AddInDoc = New KNAddinShared.KNAddinDocument
            If Not m_AddInDoc.InitializeUser() Then
                m_AddInDoc = Nothing
                Return False
            End If
            m_AddInDoc.SetApplicationLinker("WordLinker")
        End If

        ' Rebinds when the document differs from the shared one or has not been validated; a
        ' document that is never added, such as a read-only one, is rebound on every call.
        If Not docPath = m_AddInDoc.FullPath.ToLower() Or Not m_validatedDocuments.Contains(docPath) Then
            SetupAddinDoc = m_AddInDoc.SetActiveDocument(m_currentDoc.Path, m_currentDoc.Name)
            If Not SetupAddinDoc Then
                Exit Function
            End If

            InitKNSystem()

            If hostApplication.Visible And Not m_currentDoc.ReadOnly() And Not m_AddInDoc.CurrentKNDocumentID Is Nothing Then
                'Detect invalid legacy objects inserted into the document
                If Not m_validatedDocuments.Contains(docPath) Then
                    Dim invalidObjsCount As Integer = m_AddInDoc.SearchInvalidLegacyObjs()
                    ' Recorded before the removal dialog runs, so each document is scanned once
                    ' per open whatever the dialog does.
                    m_validatedDocuments.Add(docPath, invalidObjsCount)
                    If 0 < invalidObjsCount Then
                        FrmRemovingBrokenLinks.DoRemoveLinks(m_AddInDoc, m_resMgr)
                    End If
                End If
            End If
        Else
            SetupAddinDoc = Not m_AddInDoc.CurrentKNDocumentID Is Nothing
        End If
    End Function

    Protected Overrides Function ExistActiveDocument() As Boolean
        ' Checks the count first so ActiveDocument is read only when a document is open; clearing
        ' m_currentDoc makes SetupAddinDoc exit early.
        If hostApplication.Documents.Count = 0 Then
            m_currentDoc = Nothing
            Return False
        End If
        m_currentDoc = hostApplication.ActiveDocument
        Return hostApplication.Documents.Count > 0 And Not (hostApplication.ActiveDocument Is Nothing)
    End Function

#Region "Custom Ribbon event handlers"

    Public Overrides Sub Initialize(ByVal officeApplication As Object, ByVal parentEventsProc As Object)
        Me.hostApplication = DirectCast(officeApplication, Microsoft.Office.Interop.Word.Application)
        Me.m_parent = DirectCast(parentEventsProc, PWOfficeAddInImpl.EventsProcessor)

    End Sub


#End Region

    ''' <summary>
    ''' Removing a path that was never validated has no effect, and any error is swallowed so
    ''' closing goes ahead.
    ''' </summary>
    Public Sub OnDocumentBeforeClose(ByVal doc As Microsoft.Office.Interop.Word.Document, ByRef cancelDefault As Boolean)
        Try
            Dim docPath As String = doc.FullName.ToLower()
            m_validatedDocuments.Remove(docPath)
        Catch ex As Exception
        End Try
    End Sub
End Class
