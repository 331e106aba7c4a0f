' Links selected passages of Word documents to KNLegacyObject records by marking each passage with
' a bookmark named from the object's reference and a comment that holds the reference in square
' brackets. GetSelectedObject creates a link. GetCurrentDocument and GetVisibleApp find a visible
' Word instance and check its selection, the selection's RTF and text are captured through the
' clipboard into a RichTextBox, and CreateLegacyObject numbers the object with GetRef and adds the
' bookmark and comment. BreakLink, CloseObject and IsDocumentOpen reach a document through
' FindOpenDocument, which binds to the file with GetObject and closes copies held by hidden Word
' instances. The captured text sits in the fields m_rtf, m_displayText, m_shortText and
' m_parameters, which SyncTextRange and SyncTableRange later write back into a Word range.
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Win32
Imports DranoTo
Imports System.Threading
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Partial Public Class WordLinker
    Inherits CoreApplicationLinkerBase

    ''' <summary>
    ''' Gives GetVisibleApp a bind context, from which it reads the running object table when the
    ''' Word instance returned by GetObject is hidden. A return code of zero means success, but
    ''' callers only test whether ppbc came back as Nothing.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("ole32.dll")> _
        Shared Function CreateBindCtx(ByVal reserved As Integer, ByRef ppbc As System.Runtime.InteropServices.ComTypes.IBindCtx) As Integer
    End Function

    ' IID of IDispatch.
    Private IID_IDispach As System.Guid = New System.Guid("00020400-0000-0000-C000-000000000046")


    ''' <summary>
    ''' Fully opaque (alpha 255), with red at 192 and green and blue at 255.
    ''' </summary>
    Public Overrides Function GetBackgroundColor() As System.Drawing.Color
        Return System.Drawing.Color.FromArgb(255, 192, 255, 255)
    End Function

    Public Overrides Function GetClassName() As String
        Return "ApplicationLinker.WordLinker"
    End Function

    Public Overrides Function GetLinkerName() As String
        Return "WordLinker"
    End Function

    Public Overrides ReadOnly Property CanExtractContent() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Opens the related document if necessary, through OpenRelatedDocument.
    ''' </summary>
    Public Overrides Function BreakLink(ByVal in_object As DranoTo.KNLegacyObject) As Boolean
        Return Me.BreakLinkImpl(in_object, False)
    End Function

    ''' <summary>
    ''' Uses only a copy of the document that is already open and visible, through
    ''' FindOpenRelatedDocument.
    ''' </summary>
    Public Overrides Function BreakLinkForOpenDocument(ByVal in_object As DranoTo.KNLegacyObject) As Boolean
        Return Me.BreakLinkImpl(in_object, True)
    End Function

    ' Breaks the link of the object in its document: the bookmark of its reference and the
    ' comment that marks it are removed, and the document is saved. With in_forOpenOnly only a
    ' document already open is used. False when the document cannot be had or is read-only.
    Private Function BreakLinkImpl(ByVal in_object As DranoTo.KNLegacyObject, ByVal in_forOpenOnly As Boolean) As Boolean
        Dim doc As Microsoft.Office.Interop.Word.Document
        Dim newOpen As Boolean
        Dim newDoc As Boolean

        If in_forOpenOnly Then
            doc = FindOpenRelatedDocument(in_object)
        Else
            ' newOpen and newDoc are filled in by OpenRelatedDocument, but this method does not
            ' read them.
            doc = OpenRelatedDocument(in_object, newOpen, newDoc)
        End If
        If doc Is Nothing Then Return False
        If doc.ReadOnly Then Return False

        ' GetBookmark gives the same name that CreateLegacyObject used when it added the bookmark,
        ' so the link made there is found here.
        Dim bookmarkName As String = GetBookmark(in_object.Reference)
        If doc.Bookmarks.Exists(bookmarkName) Then
            Dim bm As Microsoft.Office.Interop.Word.Bookmark = doc.Bookmarks.Item(bookmarkName)
            ' The bracketed reference is the exact comment text that CreateLegacyObject wrote
            ' through AddComment. RemoveComments matches on it, together with the product author
            ' name.
            RemoveComments(bm.Range, "[" & in_object.Reference & "]")
            bm.Delete()
        End If
        ' The document is saved and True returned even when no bookmark of that name exists, so a
        ' link that is already gone still counts as broken.
        doc.Save()
        Return True
    End Function

    ' True when the selection overlaps the bookmark of one of the document's linked objects; the
    ' nodes linked to those objects are put in out_affectedNodes.
    Private Function AlreadyInEvsaTor(ByVal wordApp As Microsoft.Office.Interop.Word.Application, ByVal out_affectedNodes As ArrayList, ByVal legacyObjects() As KNLegacyObject) As Boolean
        ' out_affectedNodes is passed ByVal. The Clear on an existing list is what the caller
        ' sees, and a fresh list made here stays local.
        If out_affectedNodes Is Nothing Then
            out_affectedNodes = New ArrayList
        Else
            out_affectedNodes.Clear()
        End If
        If legacyObjects Is Nothing Then Return False

        Dim doc As Microsoft.Office.Interop.Word.Document = wordApp.ActiveDocument
        Dim selRange As Microsoft.Office.Interop.Word.Range = wordApp.ActiveWindow.Selection.Range
        For Each legacyObject As KNLegacyObject In legacyObjects
            Dim bookmarkName As String = GetBookmark(legacyObject.Reference)
            If Not doc.Bookmarks.Exists(bookmarkName) Then Continue For
            Dim bmRange As Microsoft.Office.Interop.Word.Range = doc.Bookmarks.Item(bookmarkName).Range
            ' This is a strict overlap test with exclusive ends. A selection from 10 to 20 and a
            ' bookmark from 20 to 30 do not overlap, because 20 < 20 is false. A selection from 10
            ' to 21 does overlap.
            If selRange.Start < bmRange.End AndAlso bmRange.Start < selRange.End Then
                For Each node As Object In legacyObject.GetLinkedNodes
                    ' Contains stops a node from being added twice when it is linked to more than
                    ' one overlapping object.
                    If Not out_affectedNodes.Contains(node) Then out_affectedNodes.Add(node)
                Next
            End If
        Next
        Return out_affectedNodes.Count > 0
    End Function

    ' Remove comments in the nominated range which have a 
    ' specific bookmark text.
    Private Sub RemoveComments(ByVal in_range As [Microsoft].Office.Interop.Word.Range, ByVal in_bookmartTxt As String)
        ' The scan covers every comment in the document, not only those inside in_range. Only
        ' comments whose author is the product title and whose text contains the marker are
        ' collected.
        Dim comments2Delete As New ArrayList

        For commentIndex As Integer = 1 To in_range.Document.Comments.Count
            If in_range.Document.Comments.Item(commentIndex).Author = KNSystem.ProductLongTitle Then
                If in_range.Document.Comments.Item(commentIndex).Range.Text.Contains(in_bookmartTxt) Then
                    comments2Delete.Add(in_range.Document.Comments.Item(commentIndex))
                End If
            End If
        Next

        ' Deleting happens in a second pass so that the 1-based Comments index used above does not
        ' shift while it is being walked.
        For Each deleteComment As [Microsoft].Office.Interop.Word.Comment In comments2Delete
            deleteComment.Delete()
        Next
    End Sub

    ' Attempt to add a comment to any table in the range.
    Private Sub AddComment(ByVal in_range As [Microsoft].Office.Interop.Word.Range, ByVal in_bookmartTxt As String)
        Dim newComment As [Microsoft].Office.Interop.Word.Comment
        Dim start As Integer
        Dim finish As Integer
        Dim thisRow As [Microsoft].Office.Interop.Word.Row
        Dim thisCell As [Microsoft].Office.Interop.Word.Cell
        Dim thisComment As [Microsoft].Office.Interop.Word.Comment
        Dim newRange As [Microsoft].Office.Interop.Word.Range

        ' If not a table.
        Dim rowCount As Integer = 0
        Try
            ' Rows throws when the range is not inside a table. The Catch turns that into zero
            ' rows, which selects the plain-text branch below.
            rowCount = in_range.Rows.Count
        Catch ex As Exception
            rowCount = 0
        End Try

        If 0 = rowCount Then
            ' The author and initials are set to the product titles so that RemoveComments can
            ' later tell these comments apart from the user's own.
            newComment = in_range.Comments.Add(Range:=in_range, Text:=in_bookmartTxt)
            newComment.Author = KNSystem.ProductLongTitle
            newComment.Initial = KNSystem.ProductShortTitle
            newComment.ShowTip = True
            Exit Sub
        End If

        ' Is Table cell.
        Try
            ' A table range gets one comment per row, covering the cells of that row that fall
            ' inside in_range, rather than one comment across the table.
            For Each thisRow In in_range.Rows
                start = -1
                finish = -1

                For Each thisCell In thisRow.Cells
                    If thisCell.Range.InRange(in_range) Then
                        ' Tracks the smallest cell start and the largest cell end in the row. For
                        ' example, cells at 100 to 110 and 110 to 125 that are both in range give
                        ' a comment range of 100 to 125. A value of -1 means that no cell has been
                        ' seen yet.
                        If -1 = start Or start > thisCell.Range.Start Then
                            start = thisCell.Range.Start
                        End If

                        If -1 = finish Or finish < thisCell.Range.End Then
                            finish = thisCell.Range.End
                        End If
                    End If
                Next

                ' A row with no cell inside in_range keeps -1 and gets no comment.
                If -1 < start And -1 < finish Then
                    newRange = in_range.Application.ActiveDocument.Range(Start:=start, End:=finish)
                    thisComment = in_range.Comments.Add(Range:=newRange, Text:=in_bookmartTxt)
                    thisComment.Author = KNSystem.ProductLongTitle
                    thisComment.Initial = KNSystem.ProductShortTitle
                    thisComment.ShowTip = True
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ' Remove comments which relate to the given document.
    Private Sub UpdateComment(ByVal in_range As [Microsoft].Office.Interop.Word.Range, ByVal in_bookmartTxt As String)
        ' Old comments carrying the same marker are removed first, so that updating does not leave
        ' duplicates beside the new comment.
        RemoveComments(in_range, in_bookmartTxt)
        AddComment(in_range, in_bookmartTxt)
    End Sub

    Private Function OpenRelatedDocument(ByVal in_object As KNLegacyObject, ByRef out_newOpen As Boolean, ByRef out_newDoc As Boolean) As Microsoft.Office.Interop.Word.Document
        Dim doc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim docPath As String
        Dim newDoc As Microsoft.Office.Interop.Word.Document

        ' The path is upper-cased before GetObject. FindOpenDocument does the same, and
        ' CloseDocument compares upper-cased names.
        docPath = in_object.Document.GetLocalPath.ToUpper
        out_newOpen = False

        ' Is it already open?
        On Error Resume Next
        newDoc = CType(GetObject(docPath), Microsoft.Office.Interop.Word.Document)
        If Not newDoc Is Nothing Then
            ' A document whose Word application is visible is taken to be open for the user and is
            ' returned as is. A copy in a hidden instance is closed without saving and opened
            ' again below.
            If newDoc.Application.Visible Then
                out_newDoc = False
                Return newDoc
            Else
                newDoc.Close(False)
            End If
            newDoc = Nothing
        End If

        out_newDoc = False

        If newDoc Is Nothing Then
            ' out_newDoc is True only on this path, where the document came from OpenDocumentPW.
            ' The result may still be Nothing if that open failed or timed out.
            newDoc = OpenDocumentPW(in_object.Document, in_object.IsReadOnlyMode)
            out_newDoc = True
        End If

        doc = newDoc
        Return doc
    End Function

    Private Function FindOpenRelatedDocument(ByVal in_object As KNLegacyObject, Optional ByVal ignoreHiddenApp As Boolean = False) As Microsoft.Office.Interop.Word.Document
        ' ignoreHiddenApp is not passed on, so FindOpenDocument runs with its default of True and
        ' closes hidden copies.
        Return Me.FindOpenDocument(in_object.Document)
    End Function

    ' Specific task to open the related document.
    Private Function FindOpenDocument(ByVal in_object As KNDocument, Optional ByVal ignoreHiddenApp As Boolean = True) As Microsoft.Office.Interop.Word.Document
        If in_object Is Nothing Then Return Nothing

        Try
            Dim doc As Microsoft.Office.Interop.Word.Document
            Dim in_docPath As String
            ' GetObject with a file path binds to that file's document object. Any failure there
            ' is caught below and reported as Nothing.
            in_docPath = in_object.GetLocalPath.ToUpper


            doc = CType(GetObject(in_docPath), Microsoft.Office.Interop.Word.Document)
            If Not doc Is Nothing Then
                ' A document held only by an invisible Word instance is closed without saving. The
                ' instance is quit if it then holds no documents, and the document counts as not
                ' open. With ignoreHiddenApp False, the hidden instance is made visible instead.
                If Not doc.Application.Visible And ignoreHiddenApp Then
                    Dim hiddenApp As Microsoft.Office.Interop.Word._Application = doc.Application
                    doc.Close(False)
                    If hiddenApp.Documents.Count = 0 Then hiddenApp.Quit()
                    Return Nothing
                Else
                    doc.Application.Visible = True
                    Return doc
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        Return Nothing
    End Function

    Private Function OpenDocumentPW(ByVal in_document As KNDocument, ByVal in_readOnly As Boolean) As Microsoft.Office.Interop.Word.Document
        Dim newDoc As Microsoft.Office.Interop.Word.Document

        Dim kSystem As New KNSystem
        ' The repository performs the open. This method only waits for the document to appear in
        ' Word.
        If Not kSystem.Repository.OpenObject(in_document, in_readOnly) Then
            Return Nothing
        End If


        ' Check if document is now open. unless cancelled or timeout.
        Dim timeOverAt As System.DateTime = System.DateTime.Now.AddSeconds(120)
        newDoc = Nothing

        Do Until Not newDoc Is Nothing
            If System.DateTime.Now > timeOverAt Then Return Nothing
            Try
                newDoc = Me.FindOpenDocument(in_document)
            Catch ex As Exception

            End Try

            Thread.Sleep(1000)
            ' DoEvents keeps the calling form responsive while the loop sleeps on the UI thread.
            System.Windows.Forms.Application.DoEvents()
        Loop

        Return newDoc
    End Function

    Public Overrides Sub CloseDocument()
        ' With Resume Next, a missing Word instance or a failing Close ends the method silently.
        On Error Resume Next

        Dim word As Object
        Dim document As Object

        'Retrieve the document object of the active editting document
        word = GetObject(, "Word.Application")

        If Not word Is Nothing Then
            For Each document In word.Documents
                ' Comparison is case-insensitive on the full path. The first match is closed with
                ' its changes saved.
                If document.FullName.ToUpper = Me.m_document.GetLocalPath.ToUpper Then
                    document.Close(True)
                    Exit For
                End If
            Next
        End If
    End Sub

    Public Overrides Sub SetActiveDocument()
        ' m_document is cleared first, so every early exit or swallowed exception leaves no active
        ' document.
        Me.m_document = Nothing

        Try
            Dim doc As Microsoft.Office.Interop.Word.Document
            doc = Me.GetCurrentDocument
            If doc Is Nothing Then Exit Sub

            ' Are we ok?
            If ((System.IO.File.GetAttributes(doc.FullName) And System.IO.FileAttributes.ReadOnly) <> 0 Or doc.ReadOnly) Then
                MsgBox(Me.GetLocalizedString("ReadOnlyFile"), MsgBoxStyle.OkOnly, KNSystem.ProductLongTitle)
                Exit Sub
            End If

            Me.SetDocument(doc.Path, doc.Name)

        Catch ex As Exception

        End Try
    End Sub

    ' Returns a string from the RTF text which can be
    ' used to form the short text.
    '
    Public Function StripControlChars(ByVal source As String, ByVal in_kntag As String, Optional ByVal KeepCRLF As Boolean = True) As String
        Dim itemp As String

        ' Removes the tag first, then optionally replaces line breaks.
        itemp = Me.StripKNControlChars(source, in_kntag)

        If KeepCRLF = False Then
            ' CR and LF are each replaced by a null character rather than removed, so "A" CR LF
            ' "B" becomes "A", two nulls, "B". A paragraph text of just a CR becomes a single
            ' null, which ReplaceInRange treats as a request to insert before.
            itemp = itemp.Replace(vbCr, vbNullChar)
            itemp = itemp.Replace(vbLf, vbNullChar)
        End If

        Return (itemp)
    End Function
    Public Function StripKNControlChars(ByVal source As String, ByVal in_kntag As String) As String
        Dim iPos As Integer
        Dim itemp As String

        itemp = source

        ' Tag is at front of text on flat RTF output.
        '
        iPos = InStr(UCase(source), UCase(in_kntag))
        If iPos = 1 Then
            itemp = Right(source, Len(source) - Len(in_kntag))
        End If


        Return (itemp)
    End Function

    ' Extract data from the current session.
    ' and create a new LegacyObject.
    Public Overrides Function GetSelectedObject(ByVal in_parseText As Boolean, ByVal out_affectedNodes As System.Collections.ArrayList) As KNLegacyObject
        Dim newObj As KNLegacyObject = Nothing

        ' Resume Next makes any failing step below be skipped rather than abort the method, so
        ' later steps may run with partly captured state.
        On Error Resume Next

        Dim thisDoc As Microsoft.Office.Interop.Word.Document
        Dim kSystem As New KNSystem
        Dim workObj As KNLegacyObject
        Dim projects As KNProjects

        workObj = Nothing

        thisDoc = Me.GetCurrentDocument
        If thisDoc Is Nothing Then Return newObj

        If (System.IO.File.GetAttributes(thisDoc.FullName) And System.IO.FileAttributes.ReadOnly) <> 0 Or thisDoc.ReadOnly Then
            MsgBox(Me.GetLocalizedString("ReadOnlyFile"), MsgBoxStyle.OkOnly, KNSystem.ProductLongTitle)
            Return newObj
        End If


        ' Align serialization with the way RichTextBoxes serialize rich text.
        thisDoc.Application.ActiveWindow.Selection.Range.Copy()
        Dim temp As New System.Windows.Forms.RichTextBox
        temp.Paste(System.Windows.Forms.DataFormats.GetFormat(System.Windows.Forms.DataFormats.Rtf))
        ' Word's list numbers may not come through the paste as shown in the document, so the
        ' RichTextBox lines are corrected from the Word paragraphs before the RTF is stored.
        Me.SyncNumberingLabel(temp, thisDoc.Application.ActiveWindow.Selection.Range)
        Me.m_rtf = temp.Rtf
        Me.m_displayText = temp.Text
        Me.m_shortText = ""

        projects = kSystem.GetProjects()

        ' The document is saved before SetDocument so that the file on disk matches what is about
        ' to be linked.
        thisDoc.Save()
        Me.SetDocument(thisDoc.Path, thisDoc.Name)


        ' Is the document checked out?
        Dim editor As String
        If Me.m_document Is Nothing = False Then
            editor = Me.m_document.Editor

            ' The document is checked out when no one holds it. If another user holds it, a
            ' message names that user and Nothing is returned.
            If editor <> kSystem.GetCurrentUser.Name Then
                If editor = "" Then
                    Me.m_document.CheckOut()
                Else
                    MsgBox(String.Format(GetLocalizedString("DocumentCheckedOut"), editor), MsgBoxStyle.OKOnly, KNSystem.ProductLongTitle)
                    Exit Function
                End If
            End If

            Dim legacyObjects() As KNLegacyObject

            ' Make sure we are linking documents correctly.
            If UCase(thisDoc.FullName) <> UCase(Me.m_document.GetLocalPath) Then
                ' A document opened from another location is saved to the repository's local path,
                ' so that the bookmark is created in the file the repository tracks.
                thisDoc.SaveAs(Me.m_document.GetLocalPath)
            End If

            ' This is the document that will own the link to the
            ' object - so, given its in the right place, check to see
            ' if the object is already in EvsaTor first.

            If UCase(thisDoc.FullName) = UCase(Me.m_document.GetLocalPath) Then
                legacyObjects = Me.m_document.GetLegacyObjects
                ' If the selection overlaps an existing link, the linked nodes go to
                ' out_affectedNodes and no new object is made.
                If AlreadyInEvsaTor(thisDoc.Application, out_affectedNodes, legacyObjects) = False Then
                    workObj = Me.CreateLegacyObject(thisDoc.Application, legacyObjects, in_parseText)
                End If
            End If

        End If

        thisDoc = Nothing

        If Not workObj Is Nothing Then
            ' The short text becomes the new reference. It stays empty when nothing was created.
            Me.m_shortText = workObj.Reference
        End If

        Return workObj
    End Function

    ' Different, probably more friendly in terms of data loss,
    ' but otherwise irrelevant attempt to get the currently active 
    ' document.
    '
    Private Function GetVisibleApp() As Microsoft.Office.Interop.Word.Application
        Dim doc As Microsoft.Office.Interop.Word.Application = Nothing
        Try
            Dim mainApp As Microsoft.Office.Interop.Word.Application
            ' This binds to a running Word instance. If none runs, GetObject throws and the Catch
            ' returns Nothing.
            mainApp = CType(GetObject(, "Word.Application"), Microsoft.Office.Interop.Word.Application)

            If mainApp Is Nothing Then
                Return Nothing

            ElseIf mainApp.Visible = True Then
                ' A hidden instance falls through to the running object table search, because the
                ' visible one the user works in may be a different process.
                Return mainApp

            Else
                ' Trawl the ROT for running instances.
                Dim bindCtx As System.Runtime.InteropServices.ComTypes.IBindCtx = Nothing
                Me.CreateBindCtx(0, bindCtx)
                If bindCtx Is Nothing Then Return Nothing

                Dim runningObjects As System.Runtime.InteropServices.ComTypes.IRunningObjectTable = Nothing
                bindCtx.GetRunningObjectTable(runningObjects)
                If runningObjects Is Nothing Then Return Nothing

                Dim runningObjectEnumer As System.Runtime.InteropServices.ComTypes.IEnumMoniker = Nothing
                runningObjects.EnumRunning(runningObjectEnumer)
                If runningObjectEnumer Is Nothing Then Return Nothing

                Do
                    Dim celtfetched As Integer = 1
                    Dim monikers(0) As System.Runtime.InteropServices.ComTypes.IMoniker
                    Dim pceltFetched As IntPtr = Nothing
                    Dim hResult As Integer = 0

                    ' One moniker is fetched per call. Any nonzero result, including the end of
                    ' the table, stops the search.
                    hResult = runningObjectEnumer.Next(celtfetched, monikers, pceltFetched)
                    If 0 <> hResult Then
                        Exit Do
                    End If

                    Dim obj As Object = Nothing
                    Try
                        ' Entries that cannot be bound, or that bind to Nothing, are skipped. Only
                        ' Word documents whose application is visible are accepted, and the first
                        ' one found supplies the instance.
                        monikers(0).BindToObject(bindCtx, Nothing, IID_IDispach, obj)
                    Catch ex As Exception
                        Continue Do
                    End Try

                    If obj Is Nothing Then
                        Continue Do
                    End If

                    If TypeOf obj Is Microsoft.Office.Interop.Word.Document Then
                        Dim visibleDocument As Microsoft.Office.Interop.Word.Document = CType(obj, Microsoft.Office.Interop.Word.Document)
                        If visibleDocument.Application.Visible = True Then
                            Return visibleDocument.Application
                        End If
                    End If
                Loop


            End If


        Catch ex As Exception
            Return Nothing
        End Try

        Return Nothing
    End Function

    Private Function GetCurrentDocument() As Microsoft.Office.Interop.Word.Document
        Dim newDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim Wrd As Microsoft.Office.Interop.Word.Application = Nothing

        ' With Resume Next, a failing Word call leaves the variables as they were and execution
        ' goes on to the next check.
        On Error Resume Next
        ' Get the current active document.
        ' We use GetVisibleApp to get a reasonable attempt at getting
        ' the app in 'focus'.
        Wrd = GetVisibleApp()

        If Wrd Is Nothing OrElse Wrd.ActiveDocument Is Nothing Then
            MsgBox(GetLocalizedString("ApplicationMissing"), MsgBoxStyle.OKOnly, KNSystem.ProductLongTitle)
            Return Nothing
        End If


        ' Create a reference to the active document
        newDoc = Wrd.ActiveDocument

        ' A document with no path has never been saved. Save asks Word to save it, and if the path
        ' is still empty afterwards the user is told to save first.
        If newDoc.Path = "" Then
            newDoc.Save()
            If newDoc.Path = "" Then
                newDoc = Nothing
                ' Word is made visible so that the user can see the document that still needs
                ' saving.
                Wrd.Visible = True
                MsgBox(GetLocalizedString("SaveDocumentFirst"), MsgBoxStyle.OkOnly, KNSystem.ProductLongTitle)
                Return Nothing
            End If
        End If


        ' Do we have a sensible selection?
        If Len(newDoc.ActiveWindow.Selection.Text) <= 1 Or _
                (newDoc.ActiveWindow.Selection.Type <> Microsoft.Office.Interop.Word.WdSelectionType.wdSelectionNormal And newDoc.ActiveWindow.Selection.Type <> Microsoft.Office.Interop.Word.WdSelectionType.wdSelectionRow And newDoc.ActiveWindow.Selection.Type <> Microsoft.Office.Interop.Word.WdSelectionType.wdSelectionColumn) Then
            MsgBox(GetLocalizedString("NothingSelected"), MsgBoxStyle.OKOnly, KNSystem.ProductLongTitle)
            newDoc = Nothing
            Return Nothing
        End If

        Return newDoc
    End Function

    ' Trim CR/LF chars from the selected text.
    Private Function NormalizeSelection(ByVal in_wordDoc As Microsoft.Office.Interop.Word.Document) As String
        Dim selectedText As String

        ' The Word selection itself is shrunk by one character for each trailing CR or LF, and the
        ' local copy is trimmed in step. For example, CR "abc" CR moves the end back once and the
        ' start forward once, returning "abc".
        selectedText = in_wordDoc.Application.ActiveWindow.Selection.Text

        ' From the end of the string
        While (Microsoft.VisualBasic.Right(selectedText, 1) = vbCr Or Microsoft.VisualBasic.Right(selectedText, 1) = vbLf) And Len(selectedText) > 0
            in_wordDoc.Application.ActiveWindow.Selection.MoveEnd(Microsoft.Office.Interop.Word.WdUnits.wdCharacter, -1)
            If Len(selectedText) > 1 Then
                selectedText = Microsoft.VisualBasic.Left(selectedText, Len(selectedText) - 1)
            Else
                selectedText = ""
            End If
        End While

        ' From the start of the string.
        selectedText = in_wordDoc.Application.ActiveWindow.Selection.Text
        While (Microsoft.VisualBasic.Left(selectedText, 1) = vbCr Or Microsoft.VisualBasic.Left(selectedText, 1) = vbLf) And Len(selectedText) > 0
            in_wordDoc.Application.ActiveWindow.Selection.MoveStart(Microsoft.Office.Interop.Word.WdUnits.wdCharacter, 1)
            If Len(selectedText) > 1 Then
                selectedText = Microsoft.VisualBasic.Right(selectedText, Len(selectedText) - 1)
            Else
                selectedText = ""
            End If
        End While

        Return selectedText
    End Function

    ' Returns to display name of a bookmark;
    ' Replaces . with _.
    Private Function GetBookmark(ByVal in_ref As String) As String
        ' The reference is turned into a bookmark name by replacing dots, hyphens and spaces with
        ' underscores. For example, "REQ-1.2 a" becomes "REQ_1_2_a". Different references can
        ' therefore map to the same bookmark name.
        in_ref = Replace(in_ref, ".", "_")
        in_ref = Replace(in_ref, "-", "_")
        in_ref = Replace(in_ref, " ", "_")
        Return in_ref
    End Function

    ' Removes tab chars and replaces CR/LF chars with spaces.
    '
    Public Function RemoveCRLFTABChars(ByVal source As String) As String
        Dim workString As String
        Dim formattedString As String = ""
        Dim charList() As Char
        Dim inChar As Char
        Dim length As Integer
        Dim index As Integer

        On Error Resume Next
        workString = source
        ' length is the full source length, so index tells when the last character has been
        ' reached.
        length = source.Length
        index = 0
        charList = workString.ToCharArray()
        For Each inChar In charList
            index = index + 1

            If inChar = vbTab Then
                ' do nothing
            ElseIf inChar = vbCr Or inChar = vbLf Then
                ' Only add a space for CRLF if we are not at the end
                If index < length Then
                    formattedString = formattedString & " "     ' Add a space as well 
                End If

            Else
                formattedString = formattedString & inChar
            End If
        Next

        formattedString = formattedString.Trim()
        RemoveCRLFTABChars = formattedString
    End Function
    Private Function CreateLegacyObject(ByVal wordApp As [Microsoft].Office.Interop.Word.Application, ByVal legacyObjects() As KNLegacyObject, ByVal in_parseText As Boolean) As KNLegacyObject
        Dim foundBm As Microsoft.Office.Interop.Word.Bookmark

        Dim workObj As KNLegacyObject
        Dim kSystem As New KNSystem
        Dim appLinkers As ApplicationLinkers
        Dim legacyObjectType As KNLegacyObjectType

        appLinkers = kSystem.GetApplicationLinkers
        ' The object type is looked up by the linker name "WordLinker", the same value
        ' GetLinkerName returns.
        legacyObjectType = appLinkers.GetLegacyTypeForLinker("WordLinker")

        ' Create new requirement
        Dim newObj As KNLegacyObject = New KNLegacyObject
        newObj.Document = Me.m_document
        newObj.LegacyObjectType = legacyObjectType
        ' GetRef picks a reference whose bookmark name is not yet used in the active document.
        newObj.Reference = GetRef(legacyObjects, wordApp.ActiveDocument)

        ' Set the return value - which is the new object we are creating.
        Me.m_shortText = newObj.Reference

        ' Update parameters to that of the most recently selected dialogue.
        Try
            ' Create a new bookmark with the same text.
            foundBm = wordApp.ActiveDocument.Bookmarks.Add(GetBookmark(newObj.Reference), Range:=wordApp.ActiveWindow.Selection.Range)
            AddComment(foundBm.Range, "[" & newObj.Reference & "]")
            ' The document is saved straight away, so that the bookmark and comment are on disk
            ' before the object is returned.
            wordApp.ActiveDocument.Save()
            workObj = newObj

            If in_parseText Then
                ' Add the parameters in there.
                Dim knDlg As New KNDialogue
                Dim resultParams As KNParameters
                ' The parameter dialogue is shown only when in_parseText is set. If the user's
                ' confirmed parameters come back as Nothing, the current ones are kept.
                resultParams = knDlg.ConfirmParameters(m_parameters, "", m_displayText)
                If Not resultParams Is Nothing Then
                    Me.m_parameters = resultParams
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, KNSystem.ProductLongTitle)
            ' If a failure happens after the bookmark was added but before workObj was set, the
            ' comment and bookmark are removed, so that the document holds no link without an
            ' object.
            If workObj Is Nothing AndAlso Not foundBm Is Nothing Then
                RemoveComments(foundBm.Range, "[" & newObj.Reference & "]")
                foundBm.Delete()
            End If
        End Try

        Return workObj
    End Function

    ' Retrieves a Ref. From an Array of Legacy Objects
    Private Function GetRef(ByVal legacyObjects() As KNLegacyObject, ByVal in_doc As Microsoft.Office.Interop.Word.Document) As String
        Dim iLoop As Integer
        Dim iNum As Integer

        Dim reqNamer As New RequirementNaming
        reqNamer.Scheme = Me.m_document.NamingScheme

        iNum = 0
        Dim iTemp As Integer

        Try
            ' Finds the highest number among the existing references using the document's naming
            ' scheme. If legacyObjects is Nothing, LBound throws, the Catch leaves iNum at 0, and
            ' numbering starts from there.
            For iLoop = LBound(legacyObjects) To UBound(legacyObjects)
                iTemp = reqNamer.GetNumber(legacyObjects(iLoop).Reference)
                If iTemp > iNum Then iNum = iTemp
            Next
        Catch ex As Exception

        End Try

        ' Make sure ref is not in use
        Dim proposedRef As String = reqNamer.GetNextNumber(iNum)
        ' Steps the number past any reference whose bookmark already exists. For example, existing
        ' numbers 3, 7 and 5 give GetNextNumber(7), and if that bookmark is taken then
        ' GetNextNumber(8), and so on.
        While Me.BookMarkInUse(GetBookmark(proposedRef), in_doc)
            iNum = iNum + 1
            proposedRef = reqNamer.GetNextNumber(iNum)
        End While

        Return proposedRef
    End Function


    ' Determine if a bookmark exists
    Private Function BookMarkInUse(ByVal in_bookMarkName As String, ByVal in_doc As Microsoft.Office.Interop.Word.Document) As Boolean
        Return in_doc.Bookmarks.Exists(in_bookMarkName)
    End Function

    ' Returns with a plain text from the given range.
    ' Also serializes the RTF - on m_rtf.
    Private Function GetRangeText(ByVal in_range As Microsoft.Office.Interop.Word.Range, ByVal in_object As KNLegacyObject) As String
        Dim textStr As String
        Dim rtfTemp As New System.Windows.Forms.RichTextBox
        ' Selecting and copying the range changes both the user's selection and the clipboard, the
        ' same way GetSelectedObject captures text.
        in_range.Select()
        in_range.Copy()
        rtfTemp.Paste(System.Windows.Forms.DataFormats.GetFormat(System.Windows.Forms.DataFormats.Rtf))
        SyncNumberingLabel(rtfTemp, in_range)

        m_rtf = rtfTemp.Rtf
        textStr = rtfTemp.Text
        ' The bracketed reference that AddComment placed in the comment is removed from both the
        ' text and the RTF.
        textStr = textStr.Replace("[" & in_object.Reference & "]", "")
        m_rtf = m_rtf.Replace("[" & in_object.Reference & "]", "")

        Return textStr
    End Function


    ' Can a table be partially selected?
    ' This may cause issues when trying to drop it on the Tree
    ' since the user will not be able to tell what they have searched
    ' for. May be better to assume a full table selection.
    Private Sub SyncTableRange(ByVal in_range As Microsoft.Office.Interop.Word.Range)
        Dim rtfBox As RichTextBox

        rtfBox = New RichTextBox
        ' The stored RTF is loaded, and the range's content is replaced with it through the
        ' clipboard: the range is cut, all of the RichTextBox content is copied, and the copy is
        ' pasted into the range.
        rtfBox.Rtf = Me.m_rtf

        in_range.Select()

        in_range.Cut()
        rtfBox.SelectAll()
        rtfBox.Copy()

        in_range.Paste()
    End Sub


    ' Align the list numbering labels in the RTF text with
    ' the list strings of the Word paragraphs.
    Private Sub SyncNumberingLabel(ByVal in_rtf As System.Windows.Forms.RichTextBox, ByVal in_range As Microsoft.Office.Interop.Word.Range)
        Dim paraIndex As Integer
        Dim lines() As String
        Dim wordPara As Microsoft.Office.Interop.Word.Paragraph
        Dim changed As Boolean = False
        ' Word paragraphs and RichTextBox lines are walked in step by index, on the basis that
        ' each paragraph of the range became one line of the pasted text.
        Dim paras As Microsoft.Office.Interop.Word.Paragraphs = in_range.Paragraphs

        If paras Is Nothing Then Exit Sub

        paraIndex = 0
        wordPara = paras.First

        Dim listLevel As Integer
        If Not (wordPara.Range.ListFormat Is Nothing) Then
            listLevel = wordPara.Range.ListFormat.ListLevelNumber
        Else
            listLevel = 0
        End If

        ' Lines returns an array that is edited in place below. It is assigned back only if a
        ' label changed, because assigning Lines replaces the box's text.
        lines = in_rtf.Lines

        Do While (paraIndex <= paras.Count - 1) And Not (wordPara Is Nothing)
            Dim labelText As String
            Dim tabPos As Integer

            ' Paragraphs beyond the number of RTF lines are skipped. Only numbered list types are
            ' compared, and bullet lists are left alone.
            If paraIndex < in_rtf.Lines.Length AndAlso Not (wordPara.Range.ListFormat Is Nothing) Then
                If wordPara.Range.ListFormat.ListType = Microsoft.Office.Interop.Word.WdListType.wdListListNumOnly Or _
                        wordPara.Range.ListFormat.ListType = Microsoft.Office.Interop.Word.WdListType.wdListMixedNumbering Or _
                        wordPara.Range.ListFormat.ListType = Microsoft.Office.Interop.Word.WdListType.wdListOutlineNumbering Or _
                        wordPara.Range.ListFormat.ListType = Microsoft.Office.Interop.Word.WdListType.wdListSimpleNumbering Then

                    ' The label is the text before the first tab. A line with no tab is taken to
                    ' have no label.
                    tabPos = in_rtf.Lines(paraIndex).IndexOf(vbTab)
                    If 0 <= tabPos Then
                        labelText = in_rtf.Lines(paraIndex).Substring(0, tabPos)
                    Else
                        labelText = ""
                    End If

                    If wordPara.Range.ListFormat.ListString <> labelText Then
                        If String.IsNullOrEmpty(labelText) Then
                            ' For example, if Word shows "2." and the line is "Text", the line
                            ' becomes "2.", tab, "Text". If the line was "1.", tab, "Text", the
                            ' substring from the tab is kept and the result is again "2.", tab,
                            ' "Text".
                            lines(paraIndex) = wordPara.Range.ListFormat.ListString & vbTab & in_rtf.Lines(paraIndex)
                        Else
                            ' Only the leading label is changed; the rest of the line is kept.
                            lines(paraIndex) = wordPara.Range.ListFormat.ListString & in_rtf.Lines(paraIndex).Substring(tabPos)
                        End If
                        changed = True
                    Else
                        lines(paraIndex) = in_rtf.Lines(paraIndex)
                    End If
                Else
                    lines(paraIndex) = in_rtf.Lines(paraIndex)
                End If
            End If

            wordPara = wordPara.Next
            paraIndex = paraIndex + 1
        Loop

        If changed Then
            in_rtf.Lines = lines
        End If
    End Sub


    ' Specifically tailored for Word to Word syncing
    ' when updating this object.
    ' Replace the original RTF in ranges with tags
    ' extract plain text from the object, then replace 
    ' tags back with RTF.
    Private Sub SyncTextRange(ByVal in_range As Microsoft.Office.Interop.Word.Range)

        Dim wordPara As Microsoft.Office.Interop.Word.Paragraph = Nothing
        Dim paraIndex As Integer = 0
        Dim paraCount As Integer
        Dim rtfBox As New RichTextBox

        If in_range.Paragraphs Is Nothing Then Exit Sub

        ' Empty display text replaces the whole range with a single space, and no per-paragraph
        ' matching is done.
        If m_displayText.Trim = "" Then
            in_range.Text = " "
            Exit Sub
        End If

        paraCount = in_range.Paragraphs.Count
        wordPara = in_range.Paragraphs.First
        rtfBox.Rtf = Me.m_rtf

        ' First paras to numbered lines in the rtf text.
        Do While paraIndex < paraCount
            Dim replaceRange As Microsoft.Office.Interop.Word.Range
            replaceRange = wordPara.Range

            ' If last paragragh adjust range to to the end of the original 
            ' range dragged. This means we catch all remaining RTF 
            ' from partially dragged parargraphs.
            If paraIndex = paraCount - 1 Then
                ' The last paragraph is stretched to the end of in_range, so that text from a
                ' partly covered final paragraph is matched as well.
                replaceRange.End = in_range.End
            End If

            ' Get the text from the object, using the same
            ' range as the word paragraph.
            Dim paraText As String

            ' A paragraph that reaches outside in_range is matched against the whole range's text
            ' instead of its own.
            If replaceRange.InRange(in_range) Then
                paraText = replaceRange.Text
            Else
                paraText = in_range.Text
            End If

            ' Get the associated line in the RTF text.
            '
            If paraIndex < rtfBox.Lines.Length Then
                If Not (replaceRange.ListFormat Is Nothing) Then
                    Dim lineText As String
                    Dim tablPos As Integer

                    tablPos = rtfBox.Lines(paraIndex).IndexOf(vbTab)
                    ' For list paragraphs, the label before the first tab is removed so that only
                    ' the body of the line replaces the Word text. A tab at position 0 is not
                    ' treated as a label separator.
                    If tablPos > 0 Then
                        lineText = rtfBox.Lines(paraIndex).Substring(tablPos)
                        If lineText.Chars(0) = vbTab Then
                            lineText = lineText.Substring(1)
                        End If
                    Else
                        lineText = rtfBox.Lines(paraIndex)
                    End If

                    ' Both texts pass through StripControlChars with KeepCRLF False. Line breaks
                    ' become null characters, which lets ReplaceInRange recognise a paragraph made
                    ' only of a break.
                    ReplaceInRange(wordPara.Range, StripControlChars(paraText, "", False), StripControlChars(lineText, "", False))
                Else
                    ReplaceInRange(wordPara.Range, StripControlChars(paraText, "", False), StripControlChars(rtfBox.Lines(paraIndex), "", False))
                End If
            Else
                ' Rest of delete range contains no paragraphs.
                replaceRange.Text = ""
            End If

            wordPara = wordPara.Next
            paraIndex = paraIndex + 1
        Loop

        ' In the RTF text we may have additional lines added, in which case we put them at the
        ' end of the deletion range, as whole lines.
        ' Seems to cause an error when trying to add CLCF to a CRLF.
        Do While paraIndex <= rtfBox.Lines.Length - 1
            ' Empty extra lines are skipped. Each non-empty line is appended after in_range,
            ' preceded by an LF.
            If rtfBox.Lines(paraIndex).Length > 0 Then
                in_range.InsertAfter(vbLf + rtfBox.Lines(paraIndex))
            End If
            paraIndex = paraIndex + 1
        Loop
    End Sub

    Private Sub ReplaceInRange(ByVal in_range As Microsoft.Office.Interop.Word.Range, ByVal in_toReplace As String, ByVal in_replaceWith As String)
        Dim replaceIndex As Integer
        Dim stringWindow As Integer
        Dim replaceLength As Integer
        Dim replaceString As String

        ' Text under 255 characters is replaced with one Find and Replace. A single null character
        ' stands for an empty paragraph from StripControlChars, and the new text is inserted
        ' before the range instead.
        If in_toReplace.Length < 255 Then
            If in_toReplace.Length = 1 AndAlso vbNullChar = in_toReplace.Chars(0) Then
                in_range.InsertBefore(in_replaceWith)
            Else
                in_range.Find.Execute(FindText:=in_toReplace, ReplaceWith:=in_replaceWith, Replace:=Microsoft.Office.Interop.Word.WdReplace.wdReplaceOne)
            End If
        Else
            ' Longer text is removed in roughly equal pieces and the replacement is added at the
            ' end. For 600 characters: 600 Mod 255 is 90, so the piece count is 600 / 255 + 1
            ' rounded, which is 3, and each window is 600 / 3 = 200. Pieces 0 to 200 and 200 to
            ' 400 are removed in the loop, and the remainder from 400 is removed before exiting.
            If in_toReplace.Length Mod 255 = 0 Then
                replaceLength = in_toReplace.Length / 255
            Else
                replaceLength = (in_toReplace.Length / 255) + 1
            End If

            stringWindow = in_toReplace.Length / replaceLength

            For replaceIndex = 0 To replaceLength - 1
                If in_toReplace.Length > (replaceIndex * stringWindow) + stringWindow Then
                    replaceString = in_toReplace.Substring(replaceIndex * stringWindow, stringWindow)
                Else
                    replaceString = in_toReplace.Substring(replaceIndex * stringWindow)
                    in_range.Find.Execute(FindText:=replaceString, ReplaceWith:="", Replace:=Microsoft.Office.Interop.Word.WdReplace.wdReplaceOne)
                    Exit For
                End If

                in_range.Find.Execute(FindText:=replaceString, ReplaceWith:="", Replace:=Microsoft.Office.Interop.Word.WdReplace.wdReplaceOne)
            Next

            ' The replacement is appended after the range instead of placed where the removed text
            ' was.
            in_range.InsertAfter(in_replaceWith)
        End If

    End Sub

    Public Overrides Function IsDocumentOpen(ByVal in_document As KNDocument) As Boolean
        Dim myDoc As Microsoft.Office.Interop.Word.Document
        ' FindOpenDocument runs with ignoreHiddenApp True, so a copy held only by a hidden Word
        ' instance is closed and counts as not open.
        myDoc = Me.FindOpenDocument(in_document)
        If Not myDoc Is Nothing Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Sub CloseObject(ByVal in_obj As KNLegacyObject)
        Dim myDoc As Microsoft.Office.Interop.Word.Document
        ' A copy in a hidden instance is already closed inside FindOpenDocument. Only a visible
        ' copy reaches the Close below.
        myDoc = Me.FindOpenDocument(in_obj.Document)

        ' If doc is already open, close it.
        On Error Resume Next
        If Not myDoc Is Nothing Then
            ' If was open we can just close without saving,
            ' if was closed then it will be local and can also be 
            ' closed without saving.
            myDoc.Close(False)
        End If
    End Sub

End Class
