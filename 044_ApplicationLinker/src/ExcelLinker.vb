' Links parameters held in Excel workbooks to legacy objects. Each parameter is a row of three
' adjacent cells (name, value, unit) covered by a workbook defined name, and each linked block
' gets a further numbered name. Every public override saves the thread culture, switches to en-US,
' calls a matching ENU worker and then restores the culture. The workers find the workbook through
' the COM running object table in a visible Excel, or ask the repository to open it and poll until
' it appears. Export writes outgoing parameters below the active cell, and import turns selected
' rows into incoming parameters. Both work on the shared m_parameters collection and on
' m_document, which SetDocument resolves from the active workbook's path.
Imports System
Imports System.IO
Imports System.Threading
Imports System.Globalization
Imports System.Drawing
Imports System.Collections
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports VB = Microsoft.VisualBasic
Imports Excel = Microsoft.Office.Interop.Excel
Imports DranoTo

'****************************************************************************************'
'
'       Class ExcelLinker implments a generic application linker
'
'****************************************************************************************'

Public Class ExcelLinker
    Inherits CoreApplicationLinkerBase

    ''' <summary>
    ''' Creates a COM bind context. GetDocInVisibleApp uses it to reach the running object table and
    ''' to bind monikers. The returned HRESULT is ignored there, and the caller only tests the out
    ''' parameter for Nothing.
    ''' </summary>
    Declare Function CreateBindCtx Lib "ole32.dll" ( _
       ByVal reserved As Int32, _
       ByRef ppbc As IBindCtx) As Int32

    ' strings for cell comments
    ' add any chars you don't want to allow
    ' here
    Private CategoryBlock As String
    ''' <summary>
    ''' These strings, together with CategoryBlock, are written into the Comment of each defined
    ''' name this class creates. CategoryBlock is also compared against Name.Comment in
    ''' GetAffectRangeName to recognise block names, so changing these values changes which existing
    ''' names are counted.
    ''' </summary>
    Private CategoryParamIN As String
    Private CategoryparamOUT As String
    ''' <summary>
    ''' NormalizedRangeName replaces each character of this string with an underscore, including
    ''' space, punctuation, quote and the CR/LF pair. For example, "Max Load (kg)" becomes
    ''' "Max_Load__kg_", which can then be used inside a defined name.
    ''' </summary>
    Private Const IllegalChars As String = " ,.!@#$%^&*()<>\|{}[];:~`'+-/""" & vbCrLf
    ''' <summary>
    ''' Interface id passed to IMoniker.BindToObject when binding running objects in
    ''' GetDocInVisibleApp.
    ''' </summary>
    Private IID_IDispach As Guid

    '************************************************************************************
    '
    '************************************************************************************
    Public Overrides ReadOnly Property CanExtractContent() As Boolean
        Get
            ' This linker reports that it cannot extract document content.
            CanExtractContent = False
        End Get
    End Property

    '***********************************************************************************
    'Method:    Get background color of the linker (Currently is not used)
    'Inputs:    none
    'Returns:   Color  argb
    '***********************************************************************************
    Public Overrides Function GetBackgroundColor() As Color
        ' Opaque light green, built from ARGB 255, 192, 255, 192.
        GetBackgroundColor = System.Drawing.Color.FromArgb(255, 192, 255, 192)
    End Function

    '***********************************************************************************
    'Method:    Get class name
    'Inputs:    none
    'Returns:   string cls
    '***********************************************************************************
    Public Overrides Function GetClassName() As String
        GetClassName = "ApplicationLinker.ExcelLinker"
    End Function

    '***********************************************************************************
    'Method:    Return the name of this application linker
    'Inputs:    none
    'Returns:   String name
    '***********************************************************************************
    Public Overrides Function GetLinkerName() As String
        GetLinkerName = "ExcelLinker"
    End Function

    '***********************************************************************************
    'Method:    Breaks the link between an Excel document and a KollabNet object
    '           including all its children
    'Inputs:    KNLegacyObject
    'Returns:   boolean isSuccess
    '***********************************************************************************
    Public Overrides Function BreakLink(ByVal in_object As KNLegacyObject) As Boolean
        ' This wrapper pattern repeats for every public entry point. It saves the caller's culture
        ' and forces en-US while the worker runs, so numbers converted to text (for example in
        ' validation formulas) use a dot as the decimal separator. The saved culture is put back
        ' afterwards. An exception from the worker is swallowed, and the function then returns its
        ' default, False.
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
            ' False makes the worker open the related document if it is not already open.
            BreakLink = BreakLinkENU(in_object, False)
        Catch ex As System.Exception
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        System.Threading.Thread.CurrentThread.CurrentCulture = culture
    End Function

    '***********************************************************************************
    'Method:    Breaks the link between an Excel document and a KollabNet object
    '           including all its children
    'Inputs:    KNLegacyObject
    'Returns:   boolean isSuccess
    '***********************************************************************************
    Public Overrides Function BreakLinkForOpenDocument(ByVal in_object As KNLegacyObject) As Boolean
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
            ' True restricts the worker to a workbook that is already open in a visible Excel;
            ' nothing is opened.
            BreakLinkForOpenDocument = BreakLinkENU(in_object, True)
        Catch ex As System.Exception
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        System.Threading.Thread.CurrentThread.CurrentCulture = culture
    End Function

    '***********************************************************************************
    'Method:    Breaks the link between an Excel document and a KollabNet object
    '           including all its children
    'Inputs:    KNLegacyObject, in_forOpenOnly
    'Returns:   boolean isSuccess
    'History:   8.0.1
    '***********************************************************************************
    Private Function BreakLinkENU(ByVal in_object As KNLegacyObject, ByVal in_forOpenOnly As Boolean) As Boolean
        ' Every failing statement below is skipped rather than aborting. Missing names or failed
        ' COM calls therefore do not stop the unlink, and the function still reaches Save and
        ' returns True.
        On Error Resume Next
        Dim doc As Excel.Workbook
        Dim currentCell, ra As String
        Dim refList() As String
        Dim markerRange As Excel.Name
        Dim p As KNParameter
        Dim tempPara As KNParameter

        ' OpenRelatedDocument can open the workbook through the repository, whereas
        ' FindOpenRelatedDocumentENU only looks for one already running.
        If Not in_forOpenOnly Then
            doc = OpenRelatedDocument(in_object, False, False)
        Else
            doc = FindOpenRelatedDocumentENU(in_object)
        End If

        If doc Is Nothing Then Return False

        ' A read-only workbook cannot be saved, so the unlink is refused before any name is
        ' touched.
        If doc.ReadOnly Then Return False

        If m_parameters IsNot Nothing Then
            ' Break all ranges
            For Each p In m_parameters
                If p.Direction = "Out" Then
                    BreakParameterLink(doc, p)
                    System.Windows.Forms.Application.DoEvents()
                End If
            Next

            For Each p In m_parameters
                If p.Direction = "In" Then
                    BreakParameterLink(doc, p)
                    System.Windows.Forms.Application.DoEvents()
                End If
            Next
        End If

        ' Break block markers and name ranges

        If Not in_object.Reference Is Nothing Then
            If 0 < in_object.Reference.Length Then
                ' The object's reference is a colon-separated list of defined names.
                ' ImportParametersFromCell builds it, for instance "P_Old_2_2:P_1" with a naming
                ' prefix P, and each part is looked up and removed in turn.
                refList = in_object.Reference.Split(CChar(":"))

                For Each ra In refList
                    markerRange = doc.Names.Item(ra)

                    If Not markerRange Is Nothing Then
                        ' An object with no parameters has no per-row names to unlink. Every other
                        ' name whose range lies wholly inside the block is therefore collected, so
                        ' it can be deleted after the block itself.
                        If m_parameters Is Nothing OrElse 0 = m_parameters.Count Then
                            Dim rangeList As New ArrayList

                            For i As Integer = 1 To doc.Names.Count
                                ' Make sure that the name is not a block marker
                                ' if yes, Excel will crash on Intersect
                                If doc.Names.Item(i).Name <> markerRange.Name Then
                                    If Not doc.Names.Item(i).RefersToRange Is Nothing Then
                                        ' Check if cell range intersects with the block marker
                                        Dim r As Excel.Range = doc.Application.Intersect(markerRange.RefersToRange, doc.Names.Item(i).RefersToRange)
                                        ' Check if cell range matches the block marker
                                        If Not r Is Nothing Then
                                            ' The name is kept only if its intersection with the
                                            ' block is the whole name. For a block A1:C3, a name
                                            ' on A2:C2 intersects as A2:C2 and is collected. A
                                            ' name on C3:E3 intersects only as C3, so it is left
                                            ' alone.
                                            If doc.Names.Item(i).RefersToRange.Address = r.Address Then
                                                rangeList.Add(doc.Names.Item(i))
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                            ' Break block markers
                            tempPara = New KNParameter

                            ' The temporary parameter only carries the block's name.
                            ' BreakParameterLink then resets the fill and validation of the whole
                            ' block and deletes the block name.
                            tempPara.Reference = ra
                            BreakParameterLink(doc, tempPara)

                            ' The collected inner names are deleted only as names. Their cells
                            ' were already reset together with the block.
                            For Each thisRange As Excel.Name In rangeList
                                thisRange.Delete()
                            Next
                        Else
                            ' Break markers and mappings from openAsWordLinkerDialog
                            markerRange.Delete()
                        End If
                    End If
                Next
            End If
        End If

        ' Saving persists the removed names and the reset formatting. The reference is released
        ' and the workbook stays open.
        doc.Save()
        doc = Nothing

        Return True
    End Function

    '***********************************************************************************
    'Method:    Opens the Excel document related to an object
    '           if the document couldn't be found or opened then NOTHING is returned
    'Inputs:    KNLegacyObject
    'Returns:   Excel.workbook document
    '***********************************************************************************
    Private Function OpenRelatedDocument(ByVal in_object As KNLegacyObject, ByRef out_newOpen As Boolean, ByRef out_newDoc As Boolean) As Excel.Workbook
        ' Same culture wrapper as above. The two ByRef flags pass straight through to the worker,
        ' so callers learn whether Excel or the workbook was newly opened.
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture

        OpenRelatedDocument = Nothing
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
            OpenRelatedDocument = OpenRelatedDocumentENU(in_object, out_newOpen, out_newDoc)
        Catch ex As System.Exception
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        System.Threading.Thread.CurrentThread.CurrentCulture = culture
    End Function

    ''' <summary>
    ''' Only looks up the object's document among open workbooks; it never opens anything.
    ''' </summary>
    Private Function FindOpenRelatedDocumentENU(ByVal in_object As KNLegacyObject) As Excel.Workbook
        Return FindOpenDocumentENU(in_object.Document)
    End Function

    ''' <summary>
    ''' Finds a workbook by its local path in a visible Excel. It returns Nothing for a null
    ''' document, when no Excel is running, when the workbook is not found, or when it sits in a
    ''' hidden instance.
    ''' </summary>
    Private Function FindOpenDocumentENU(ByVal in_document As KNDocument) As Excel.Workbook
        If in_document Is Nothing Then
            Return Nothing
        End If

        Dim app As Excel.Application = Nothing

        ' The instance returned here only serves as a presence check. The workbook itself is
        ' searched through the running object table, which can reach workbooks in other Excel
        ' processes.
        app = CType(GetObject(, "Excel.Application"), Excel.Application)
        If app Is Nothing Then
            Return Nothing
        End If

        Try
            ' Upper-casing gives a case-insensitive path comparison, matching how
            ' GetDocInVisibleApp compares FullName.
            Dim in_path As String = in_document.GetLocalPath().ToUpper

            Dim doc As Excel.Workbook = GetDocInVisibleApp(in_path)
            If Not doc Is Nothing Then
                ' A workbook held by a hidden Excel instance is treated as not open.
                If Not doc.Application.Visible Then
                    Return Nothing
                Else
                    Return doc
                End If
            End If
        Catch ex As System.Exception
            Return Nothing
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Finds or opens the object's workbook in this order. First, an open workbook in a visible
    ''' Excel is reused. Outside test mode, the repository opens it and the method waits for it. In
    ''' test mode, the file is opened directly in a visible or newly created Excel. out_newOpen
    ''' reports a newly started Excel, and out_newDoc reports a workbook not found already open.
    ''' </summary>
    Private Function OpenRelatedDocumentENU(ByVal in_object As KNLegacyObject, ByRef out_newOpen As Boolean, ByRef out_newDoc As Boolean) As Excel.Workbook

        Dim doc As Excel.Workbook = Nothing
        Dim app As Excel.Application
        Dim qw As Boolean
        Dim in_path As String

        ' Both flags start False, so early returns report that nothing new was opened.
        out_newOpen = False
        out_newDoc = False

        in_path = in_object.Document.GetLocalPath().ToUpper

        ' From here on, errors are skipped. For example, a failing Workbooks.Open leaves doc as
        ' Nothing, which the caller treats as not found.
        On Error Resume Next

        doc = FindOpenDocumentENU(in_object.Document)
        If Not doc Is Nothing Then
            out_newDoc = False
            Return doc
        End If

        ' If the reference is not set (ex. from testcase) then we cannot clear out reference set
        ' by other thread/user
        If Not in_object.IsTestMode Then
            ' The repository opens the document itself. OpenDocumentPW then waits until the
            ' workbook shows up in a visible Excel, so the ReadOnly mode of the object decides how
            ' it is opened.
            doc = OpenDocumentPW(in_object.Document, in_object.IsReadOnlyMode)
            out_newDoc = True

            Return doc
        End If

        ' This direct-open path is reached only for objects in test mode.
        app = GetVisibleApp()
        If app Is Nothing Then
            ' No visible Excel exists, so a new instance is started and made visible. out_newOpen
            ' records that this linker launched it.
            app = CType(VB.CreateObject("Excel.Application", ""), Excel.Application)

            If app Is Nothing Then
                VB.MsgBox(GetLocalizedString("ApplicationMissing"), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
                Return doc
            Else
                app.Visible = True
                out_newOpen = True
            End If
        End If

        ' Alerts are turned off so that closing and opening below raise no prompts. The previous
        ' setting is restored before returning.
        qw = app.DisplayAlerts
        app.DisplayAlerts = False

        ' A workbook already loaded in this instance under the same full path is reused as is.
        For Each f As Object In app.Workbooks
            If f.FullName.ToUpper = in_path Then
                doc = f
                Exit For
            End If
        Next

        If doc Is Nothing Then
            ' Excel cannot hold two workbooks with the same file name. Any workbook of that name
            ' from another folder is therefore saved and closed before the target file is opened.
            For Each w As Object In app.Workbooks
                If w.Name = in_object.Document.Name Then
                    w.Close(True)
                    Exit For
                End If
            Next

            ' The second argument of Workbooks.Open is UpdateLinks.
            doc = app.Workbooks.Open(in_object.Document.GetLocalPath(), True)
            out_newDoc = True
        End If

        app.DisplayAlerts = qw

        Return doc
    End Function

    ''' <summary>
    ''' Asks the repository to open the document, then polls once a second for up to 120 seconds
    ''' until FindOpenDocumentENU sees it in a visible Excel. It returns Nothing if the repository
    ''' refuses or the wait times out. For example, a workbook that appears after about five polls
    ''' is returned then.
    ''' </summary>
    Private Function OpenDocumentPW(ByVal in_document As KNDocument, ByVal in_readOnly As Boolean) As Excel.Workbook
        Dim repositorySystem As New DranoTo.KNSystem
        If Not repositorySystem.Repository.OpenObject(in_document, in_readOnly) Then
            Return Nothing
        End If

        Dim timeout As DateTime = DateTime.Now.AddSeconds(120)
        Dim doc As Excel.Workbook = Nothing

        While doc Is Nothing
            If DateTime.Now > timeout Then
                Return Nothing
            End If

            Try
                doc = FindOpenDocumentENU(in_document)
                If Not doc Is Nothing Then
                    Return doc
                End If
            Catch ex As System.Exception
            End Try

            ' Sleeping between polls, then pumping messages, keeps the host UI alive during the
            ' wait.
            System.Threading.Thread.Sleep(1000)
            Application.DoEvents()
        End While

        Return doc
    End Function

    '************** BreakParameterLink ************************************************
    Private Sub BreakParameterLink(ByVal in_doc As Excel.Workbook, ByVal in_p As KNParameter)
        ' Each step is best effort. If the name is missing, the cell reset is skipped, but the
        ' parameter is still cleared below.
        On Error Resume Next

        ' The name's range gets its fill reset and its validation removed, which undoes the
        ' colouring and value lock that export and import added. The name itself is then deleted.
        Dim markerRange As Object = in_doc.Names.Item(in_p.Reference)
        If Not markerRange Is Nothing Then
            Dim rg As Excel.Range = markerRange.RefersToRange
            rg.Cells.Interior.ColorIndex = 0
            rg.Validation.Delete()
            markerRange.Delete()
        End If
        ' Clearing Reference and Direction always marks the parameter as unlinked, whether or not
        ' a name was found in the workbook.
        in_p.Reference = ""
        in_p.Direction = ""
    End Sub

    ''' <summary>
    ''' Closes and saves the first open workbook whose full path equals m_document's local path,
    ''' compared in upper case. m_document must already be set. Errors are ignored.
    ''' </summary>
    Public Overrides Sub CloseDocument()
        On Error Resume Next
        Dim app As Excel.Application = CType(GetObject(, "Excel.Application"), Excel.Application)
        If app Is Nothing Then
            Exit Sub
        End If

        Dim doc As Excel.Workbook
        For Each doc In app.Workbooks
            If doc.FullName.ToUpper = m_document.GetLocalPath().ToUpper Then
                doc.Close(True)
                Exit For
            End If
        Next
    End Sub

    '***********************************************************************************
    'Method:    Returns the active object from an Excel document.
    '           If no object is active, NOTHING is returned.
    'Inputs:    in_parseText - True:  Objects including values will be parsed
    '           in_parseText - False: Only named ranges are returned
    '                          out_affectedNodes - If the selection cannot be made, then this
    '                          contains the list of nodes already linked (KNNode)
    'Returns:   a valid KollabNet object
    'Compatibility: Excel 97/2000/2002
    'History:   8.0
    '***********************************************************************************
    Public Overrides Function GetSelectedObject(ByVal in_parseText As Boolean, ByVal out_affectedNodes As ArrayList) As KNLegacyObject
        ' Culture wrapper around GetSelectedObjectENU. On an exception, Nothing is returned and
        ' out_affectedNodes keeps whatever the worker had put into it.
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture

        GetSelectedObject = Nothing
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
            GetSelectedObject = GetSelectedObjectENU(in_parseText, out_affectedNodes)
        Catch ex As System.Exception
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        System.Threading.Thread.CurrentThread.CurrentCulture = culture
    End Function

    ''' <summary>
    ''' Returns a visible Excel instance. If the instance GetObject finds is hidden, the running
    ''' object table is searched for any workbook in a visible instance, and that workbook's
    ''' Application is used. Otherwise it returns Nothing, including on any exception.
    ''' </summary>
    Private Function GetVisibleApp() As Excel.Application

        GetVisibleApp = Nothing

        Try
            Dim app As Excel.Application = Nothing
            app = CType(GetObject(, "Excel.Application"), Excel.Application)
            If app Is Nothing Then
                Return Nothing
            End If

            If app.Visible Then
                Return app
            End If

            Dim d As Excel.Workbook = GetDocInVisibleApp(Nothing)
            If d Is Nothing Then
                Return Nothing
            End If

            Return d.Application
        Catch ex As System.Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Walks the running object table one moniker at a time and binds each entry to an object.
    ''' Entries that fail to bind, or are not workbooks, are skipped. With a Nothing path, the first
    ''' workbook in a visible instance is returned. Otherwise the FullName must match the path
    ''' case-insensitively and the instance must be visible.
    ''' </summary>
    Private Function GetDocInVisibleApp(ByVal path As String) As Excel.Workbook

        GetDocInVisibleApp = Nothing

        Try
            Dim lpbc As IBindCtx = Nothing
            Call CreateBindCtx(0, lpbc)
            If lpbc Is Nothing Then
                Return Nothing
            End If

            Dim rot As IRunningObjectTable = Nothing
            lpbc.GetRunningObjectTable(rot)
            If rot Is Nothing Then
                Return Nothing
            End If

            Dim enumMoniker As IEnumMoniker
            enumMoniker = Nothing
            rot.EnumRunning(enumMoniker)
            If enumMoniker Is Nothing Then
                Return Nothing
            End If

            Do
                ' One moniker is requested per Next call, so moniker holds a single element.
                Dim celtFetched As Int32 = 1
                Dim moniker() As IMoniker = Nothing
                Dim pceltFeched As IntPtr = CType(Nothing, IntPtr)
                Dim hresult As Int32 = 0

                ReDim moniker(0)
                ' An HRESULT of 0 means one moniker was returned. Any other value, including the
                ' end of the table, stops the walk.
                hresult = enumMoniker.Next(celtFetched, moniker, pceltFeched)
                If 0 <> hresult Then
                    Exit Do
                End If

                Dim runningObject As Object = Nothing
                Try
                    moniker(0).BindToObject(lpbc, Nothing, IID_IDispach, runningObject)
                Catch ex As System.Exception
                    ' Hide exception for now
                    Continue Do
                End Try

                If runningObject Is Nothing Then
                    Continue Do
                End If

                ' The table also lists non-Excel objects, and this type test keeps only workbooks.
                If TypeOf runningObject Is Excel.Workbook Then
                    Dim doc As Excel.Workbook = CType(runningObject, Excel.Workbook)

                    If path Is Nothing Then
                        If Not doc.Application.Visible Then Continue Do

                        Return doc
                    End If

                    If doc.FullName.ToUpper = path.ToUpper AndAlso _
                        doc.Application.Visible Then
                        Return doc
                    End If
                End If
            Loop
        Catch ex As System.Exception
            Return Nothing
        End Try

        Return Nothing
    End Function

    '***********************************************************************************
    'Method:    Makes sure that the given document is the active one
    'Inputs:
    'Returns:   none
    '***********************************************************************************
    Public Overrides Sub SetActiveDocument()
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
            SetActiveDocumentENU()
        Catch ex As System.Exception
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        System.Threading.Thread.CurrentThread.CurrentCulture = culture
    End Sub

    Private Sub SetActiveDocumentENU()
        ' m_document is cleared first, so it stays Nothing if any check below fails or an
        ' exception is swallowed.
        m_document = Nothing

        Try
            Dim app As Excel.Application = Nothing

            app = GetVisibleApp()

            If app Is Nothing Then
                VB.MsgBox(GetLocalizedString("ApplicationMissing"), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
                Exit Sub
            End If

            Dim doc As Excel.Workbook = app.ActiveWorkbook
            ' An unsaved workbook has an empty Path and no file to link, so the user is asked to
            ' save it first.
            If doc Is Nothing OrElse doc.Path = "" Then
                doc = Nothing
                VB.MsgBox(GetLocalizedString("SaveDocumentFirst"), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
                Exit Sub
            End If

            ' A workbook counts as read-only if either the file attribute is set or Excel opened
            ' it read-only.
            Dim isReadOnly As Boolean = ((File.GetAttributes(doc.FullName) And FileAttributes.ReadOnly) <> 0)
            If isReadOnly Or doc.ReadOnly Then
                VB.MsgBox(GetLocalizedString("ReadOnlyFile"), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
                Exit Sub
            End If

            ' SetDocument is given the folder and the file name and resolves m_document from them.
            SetDocument(doc.Path, doc.Name)

        Catch ex As System.Exception
        End Try

    End Sub

    ''' <summary>
    ''' Links the current Excel selection. It requires a visible Excel with a saved, writable active
    ''' workbook. It saves that workbook, resolves and checks out m_document, and makes sure the
    ''' workbook is the repository's local copy. It then exports or imports parameters at the
    ''' selection. On success it returns a new legacy object whose Reference is the string produced
    ''' by the export or import; otherwise it returns Nothing.
    ''' </summary>
    Private Function GetSelectedObjectENU(ByVal in_parseText As Boolean, ByVal out_affectedNodes As ArrayList) As KNLegacyObject
        Dim app As Excel.Application
        Dim qw As Boolean
        Dim doc As Excel.Workbook
        Dim docEditor As String

        GetSelectedObjectENU = Nothing

        ' Errors are skipped from here on, so a failing COM call leaves variables unchanged and
        ' execution goes on to the checks that follow.
        On Error Resume Next
        app = Nothing

        Dim m As KNSystem
        Dim ret As KNLegacyObject = Nothing

        app = GetVisibleApp
        If app Is Nothing Then
            VB.MsgBox(GetLocalizedString("ApplicationMissing"), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
            Exit Function
        End If

        m = New KNSystem()

        doc = app.ActiveWorkbook

        If doc Is Nothing OrElse doc.Path = "" Then
            doc = Nothing
            VB.MsgBox(GetLocalizedString("SaveDocumentFirst"), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
            Exit Function
        End If

        Dim isReadOnly As Boolean = ((File.GetAttributes(doc.FullName) And FileAttributes.ReadOnly) <> 0)
        If isReadOnly Or doc.ReadOnly Then
            VB.MsgBox(GetLocalizedString("ReadOnlyFile"), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
            Exit Function
        End If

        ' Saving without prompts makes the file on disk match what the user sees before it is
        ' linked. The alert setting is restored on every exit path after this.
        qw = app.DisplayAlerts
        app.DisplayAlerts = False
        doc.Save()

        SetDocument(doc.Path, doc.Name)

        If m_document Is Nothing Then
            app.DisplayAlerts = qw
            Return Nothing
        End If

        docEditor = m_document.Editor

        ' Three cases apply. If the current user already edits the document, linking goes ahead.
        ' If nobody edits it, it is checked out first. If another user edits it, the user is told
        ' who holds it and linking stops.
        If docEditor <> m.GetCurrentUser.Name Then
            If docEditor = "" Then
                m_document.CheckOut()
            Else
                VB.MsgBox(String.Format(GetLocalizedString("DocumentCheckedOut"), docEditor), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
                app.DisplayAlerts = qw
                Exit Function
            End If
        End If

        ' If the open workbook is not the repository's local copy, it is saved over that local
        ' path and closed. It is then reopened through the repository. app is switched to the
        ' instance that holds the reopened workbook.
        If doc.FullName.ToLower <> m_document.GetLocalPath.ToLower Then
            doc.SaveAs(m_document.GetLocalPath())
            doc.Close()
            doc = OpenDocumentPW(m_document, False)
            If doc Is Nothing Then
                app.DisplayAlerts = qw
                Return Nothing
            End If
            app = doc.Application
        End If

        If doc.FullName.ToLower = m_document.GetLocalPath.ToLower Then
            Dim ret_t As String

            ' An empty active cell with at most one selected cell means export: unlinked
            ' parameters are written below that cell. Anything else means import of the selected
            ' rows. For example, selecting only an empty B2 exports, while selecting A1:A3 or a
            ' filled cell imports.
            If app.ActiveCell.Text = "" Then
                If app.Selection Is Nothing OrElse app.Selection.cells.count <= 1 Then
                    ret_t = ExportParametersToCell(app, out_affectedNodes)
                Else
                    ret_t = ImportParametersFromCell(app, out_affectedNodes)
                End If
            Else
                ret_t = ImportParametersFromCell(app, out_affectedNodes)
            End If

            ' An empty string means the export or import was refused. Otherwise the workbook is
            ' saved, and a legacy object of this linker's registered type is built. Its Reference
            ' is the returned name list, which is also kept as m_shortText.
            If ret_t <> "" Then
                doc.Save()

                Dim appLinkers As ApplicationLinkers = m.GetApplicationLinkers()

                Dim objType As KNLegacyObjectType = appLinkers.GetLegacyTypeForLinker("ExcelLinker")

                ret = New KNLegacyObject
                ret.Document = m_document
                ret.LegacyObjectType = objType
                ret.Reference = ret_t
                m_shortText = ret_t
            End If
        Else
            VB.MsgBox(GetLocalizedString("UnkownError"), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
        End If

        ' The user's DisplayAlerts setting is restored on the normal exit as well.
        app.DisplayAlerts = qw

        doc = Nothing
        app = Nothing

        Return ret
    End Function

    ''' <summary>
    ''' Orders Excel ranges by column number. The column difference serves as the negative, zero or
    ''' positive result that IComparer expects.
    ''' </summary>
    Private Class SortCellByComparer
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim i As Excel.Range = x
            Dim j As Excel.Range = y

            Return i.Column - j.Column
        End Function
    End Class

    ''' <summary>
    ''' Used to order the selected cells left to right, so that each row's range is anchored at its
    ''' leftmost selected cell.
    ''' </summary>
    Private Class SortCellByColComparer
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim i As Excel.Range = x
            Dim j As Excel.Range = y

            Return i.Column - j.Column
        End Function
    End Class

    ''' <summary>
    ''' Orders row ranges top to bottom before they are validated and imported.
    ''' </summary>
    Private Class SortCellByRowComparer
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim i As Excel.Range = x
            Dim j As Excel.Range = y

            Return i.Row - j.Row
        End Function
    End Class

    '******************* ExportParametersToCell ******************************************
    Private Function ExportParametersToCell(ByVal app As Excel.Application, ByVal out_affectedNodes As ArrayList) As String
        ' Make sure that there is at least one cell to put the 
        ' name inside the spreadsheet
        Dim tempPara As KNParameter
        ' The naming prefix comes from the document's naming scheme and starts every name created
        ' below.
        Dim kn As New DranoTo.RequirementNaming
        kn.Scheme = m_document.NamingScheme

        Dim legacyObjects() As DranoTo.KNLegacyObject = m_document.GetLegacyObjects

        Dim c As Excel.Range = app.ActiveCell
        Dim doc As Excel.Workbook = app.ActiveWorkbook

        'Q21898
        Dim smallCount As Integer = 0
        ' In the first pass, unlinked parameters are counted and the three target cells for each
        ' one are checked for emptiness. c(n) on the single active cell goes n-1 rows down, and
        ' Next moves one column right. With B2 active and two unlinked parameters, B2:D2 and B3:D3
        ' must be empty.
        For Each p As KNParameter In m_parameters
            Dim ra As String = GetRangeName(p, kn.Prefix)

            If p.Reference = "" AndAlso Not ParameterExists(doc, ra) Then
                smallCount += 1

                If c(smallCount).Text <> "" _
                  Or c(smallCount).Next.Text <> "" _
                  Or c(smallCount).Next.Next.Text <> "" Then

                    VB.MsgBox(GetLocalizedString("NotEnoughSpace"), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
                    Return ""
                End If

                If ParameterExists(doc, ra) Then
                    VB.MsgBox(String.Format(GetLocalizedString("AlreadyLinked"), p.Name, ra), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
                End If
            Else
                VB.MsgBox(String.Format(GetLocalizedString("AlreadyLinked"), p.Name, ra), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
            End If
        Next

        'Q21898 from above, smallCount is the number of empty parameters found.
        ' if this document is over, set the AffectedRangeName to a short empty cell range
        If smallCount = 0 Then
            Return ""
        End If

        ' The block spans from the active cell to the third column of the last row. From B2 with
        ' two parameters, that is B2:D3.
        Dim Range As Excel.Range = app.Range(c, c(smallCount).Next.Next)
        ' The block must not overlap ranges of an object that already has linked nodes; those
        ' nodes are reported through out_affectedNodes.
        If AlreadyInKollabNet(app, Range, out_affectedNodes, legacyObjects) Then
            VB.MsgBox(GetLocalizedString("NotEnoughSpace"), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
            Return ""
        End If

        ' In the second pass, rows restart at 1 and the same unlinked parameters fill the rows
        ' checked above. Each gets a name over its three cells, an Out direction and a Reference
        ' equal to that name. Its cells are filled with the name, the referred parameter's value
        ' and its unit, coloured lime, and the value is kept for validation.
        smallCount = 1
        Dim outValues As New ArrayList

        For Each p As KNParameter In m_parameters
            tempPara = p.GetReferredParameter(Nothing)

            Dim r As String = GetRangeName(p, kn.Prefix)

            If p.Reference Is Nothing Then p.Reference = ""

            ' check if the name is already used
            If p.Reference = "" AndAlso Not ParameterExists(doc, r) Then
                Dim m As Excel.Name

                Dim rg As Excel.Range = app.Range(c(smallCount), c(smallCount).Next.Next)

                m = doc.Names.Add(r, rg)
                m.Comment = CategoryparamOUT
                p.Reference = r
                p.Direction = "Out"

                app.ActiveCell(smallCount) = p.Name
                app.ActiveCell(smallCount).Next = tempPara.Value
                app.ActiveCell(smallCount).Next.Next = tempPara.Unit

                app.ActiveCell(smallCount).Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Lime)
                app.ActiveCell(smallCount).Next.Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Lime)
                app.ActiveCell(smallCount).Next.Next.Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Lime)

                outValues.Add(tempPara.Value)
                smallCount += 1
            Else
                VB.MsgBox(String.Format(GetLocalizedString("AlreadyLinked"), p.Name, r), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
            End If
        Next

        Dim affectedRangeName As String

        ' The block name is the next free numbered name under the prefix; see GetAffectRangeName.
        affectedRangeName = GetAffectRangeName(doc, kn.Prefix)

        Dim rng As Excel.Name
        rng = doc.Names.Add(affectedRangeName, Range)
        rng.Comment = CategoryBlock

        If Not Range.Validation Is Nothing Then
            Range.Validation.Delete()
        End If
        ' Each row gets a custom stop-style validation whose formula requires the value cell to
        ' equal the exported value, so edits to it are rejected. For row 1 from B2 with value 3.5,
        ' the formula is "$C$2=3.5". CStr writes 3.5 with a dot because of the en-US culture set
        ' by the wrapper.
        For row As Integer = 1 To outValues.Count
            With app.Range(c(row), c(row).Next.Next).Validation
                .Add(Excel.XlDVType.xlValidateCustom, _
                                    Excel.XlDVAlertStyle.xlValidAlertStop, _
                                    Excel.XlFormatConditionOperator.xlEqual, _
                                    c(row).Next.Address + "=" + CStr(outValues(row - 1)), _
                                    "")

                ' ErrorTitle is set best effort; a failure does not stop the export.
                Try
                    .ErrorTitle = KNSystem.ProductLongTitle
                Catch ex As System.Exception
                End Try
                .ErrorMessage = GetLocalizedString("msgControlledCell")

            End With
        Next

        ' Export returns only the block name, unlike import, which also returns earlier
        ' references.
        ExportParametersToCell = affectedRangeName

        doc = Nothing

    End Function

    ''' <summary>
    ''' Compares names from the first underscore onward, ignoring the prefix. "P_7_Load" is reduced
    ''' to "_7_Load", and any workbook name whose own tail from its first underscore is the same
    ''' text counts as existing. The loop keeps scanning after a match, and the result is True if
    ''' any name matches.
    ''' </summary>
    Private Function ParameterExists(ByVal in_doc As Object, ByVal in_name As String) As Boolean

        ' Parameter has the following format
        ' Prefix_PName_Row_Col

        ' We are only interested in PName_Row_Col
        ' to find out is this is already linked

        Dim name As String
        Dim n As Excel.Name
        Dim justPmName As String
        Dim index As Integer

        justPmName = in_name.Substring(in_name.IndexOf("_"))
        index = -1

        If 0 >= justPmName.Length Then Return False

        ParameterExists = False

        For Each n In in_doc.Names
            index = n.Name.IndexOf("_")
            If 0 <= index Then
                name = n.Name.Substring(index)
                If Not String.IsNullOrEmpty(name) Then
                    If justPmName = name Then
                        ParameterExists = True
                    End If
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Turns each selected row into an incoming parameter. Rows are derived from the selection,
    ''' checked for overlap with linked objects, and all validated before anything is written. Each
    ''' row then becomes a named three-cell range, and the block gets a cyan fill and a numbered
    ''' block name. The returned reference joins the references previously held in m_parameters with
    ''' the new block name.
    ''' </summary>
    Public Function ImportParametersFromCell(ByVal app As Excel.Application, ByVal out_affectedNodes As ArrayList) As String
        Dim c As Excel.Range

        ' An empty selection cannot be imported; the message gets an empty argument.
        If app.Selection Is Nothing OrElse 0 = app.Selection.cells.count Then
            VB.MsgBox(String.Format(GetLocalizedString("NoRightSelection"), ""), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
            Return ""
        End If

        Dim firstRange As Excel.Range = Nothing
        Dim affectedRangeName As String
        Dim rangeList As New ArrayList
        Dim firstCells As New ArrayList

        For Each c In app.Selection.cells
            firstCells.Add(c)
        Next

        firstCells.Sort(New SortCellByColComparer)

        ' One three-cell range is kept per row. A cell starts a new range only if it lies outside
        ' the union of ranges kept so far. For a selection A1:C2, A1 gives A1:C1 and A2 gives
        ' A2:C2, while B1 through C2 fall inside the union and are skipped.
        For r As Integer = 0 To firstCells.Count - 1
            c = firstCells.Item(r)

            Dim r_range As Excel.Range = app.Range(c, c.Next.Next)

            If firstRange Is Nothing Then
                rangeList.Add(r_range)

                firstRange = r_range
            Else
                Dim r2 As Excel.Range = app.Intersect(firstRange, c)

                If r2 Is Nothing OrElse r2.Cells.Count <= 0 Then
                    rangeList.Add(r_range)

                    firstRange = app.Union(firstRange, r_range)
                End If
            End If
        Next

        Dim doc As Excel.Workbook = app.ActiveWorkbook
        Dim ref As String = ""

        Dim legacyObjects() As DranoTo.KNLegacyObject = m_document.GetLegacyObjects

        ' Refuses overlap with an object that already has linked nodes. No message is shown here,
        ' and the nodes are left in out_affectedNodes for the caller.
        If AlreadyInKollabNet(app, firstRange, out_affectedNodes, legacyObjects) Then
            Return ""
        End If

        Dim kn As New DranoTo.RequirementNaming
        kn.Scheme = m_document.NamingScheme
        Dim previousName As String = ""

        'Make sure rows are sorted
        rangeList.Sort(New SortCellByRowComparer)
        ' Validation pass: any bad row returns an empty string before any name or parameter is
        ' created, so the import is all or nothing.
        For Each r As Excel.Range In rangeList
            Dim cell As Excel.Range = r.Cells(1, 1)
            Dim cellName As String

            ' check if one single parameter name exists
            ' name = row_col
            ' selected range contains row/col
            If cell.Value Is Nothing Then
                VB.MsgBox(String.Format(GetLocalizedString("NameCannotBeNumber"), ""), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
                Return ""
            End If

            ' only use the first name and trim to 50 chars
            cellName = cell.Value.ToString
            If Len(cell.Text) > 50 Then
                cellName = Left(cellName, 50)
                If VB.MsgBox(String.Format(GetLocalizedString("ParameterNameTooLong"), cellName), MsgBoxStyle.YesNo, DranoTo.KNSystem.ProductLongTitle) = MsgBoxResult.No Then
                    Return ""
                End If
            End If

            ' Now, we only has 50 chars to work with
            ' we will strip off invalid chars and check if
            ' this name matches with existing parameter names
            cellName = NormalizedRangeName(cellName)

            ' After normalisation, a name must not be numeric or blank. "125" is refused, while
            ' "12.5" becomes "12_5" and passes because the dot is replaced.
            If IsNumeric(cellName) Or Trim(cellName) = "" Then
                ' this is not a string
                VB.MsgBox(String.Format(GetLocalizedString("NameCannotBeNumber"), cellName), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
                Return ""
            End If

            ' Rows are sorted, so comparing with the previous name catches equal names in adjacent
            ' rows. The loop below also rejects names equal to any existing parameter.
            If cellName = previousName Then
                VB.MsgBox(String.Format(GetLocalizedString("NameCannotBeNumber"), cellName), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
                Return ""
            End If

            previousName = cellName

            For Each para As KNParameter In m_parameters
                If para.Name = cellName Then
                    VB.MsgBox(String.Format(GetLocalizedString("NameCannotBeNumber"), cellName), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
                    Return ""
                End If
            Next

            ' see if we have already linked this parameter
            ' we use something like a GUID here. This is the same
            ' method of outputting parameters
            cellName = cellName & "_" & cell.Row & "_" & cell.Column

            ' The row and column suffix ties a name to its cell. "Load" in C3 with prefix P gives
            ' "P_Load_3_2", and an existing name of that text means the cell is already linked.
            If RangeNameExists(doc, kn.Prefix & "_" & cellName) Then
                VB.MsgBox(String.Format(GetLocalizedString("ParameterUsed"), cellName), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
                Return ""
            End If

            ' only 50 chars for these columns
            If Len(cell.Next.Text) > 50 Then
                ' Value and unit cells are limited to 50 displayed characters each, and the
                ' offending text is shown in the message.
                VB.MsgBox(String.Format(GetLocalizedString("ValueUnitColumnTooLong"), cell.Next.Text), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
                Return ""
            End If

            If Len(cell.Next.Next.Text) > 50 Then
                VB.MsgBox(String.Format(GetLocalizedString("ValueUnitColumnTooLong"), cell.Next.Next.Text), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
                Return ""
            End If
        Next

        ' This collects the references of parameters linked before this import. The names created
        ' below are not added to it.
        For Each p As KNParameter In m_parameters
            If p.Reference <> "" Then
                If 0 < ref.Length Then
                    ref += ":"
                End If
                ref += p.Reference
            End If
        Next

        ' Import parameters
        For Each r As Excel.Range In rangeList

            Dim r_range As Excel.Range = r
            Dim cell As Excel.Range = r_range.Cells(1, 1)

            ' The name is normalised in the same way as during validation. Value and unit are
            ' stored as text, or as an empty string for blank cells. The Reference follows the
            ' prefix_name_row_col pattern checked above, and the parameter is added to
            ' m_parameters before its name is created in the workbook.
            Dim p As New KNParameter()
            p.Direction = "In"
            ' only use the first name
            ' it cannot be numeric
            ' trim to 50 chars first
            If Len(cell.Value.ToString()) > 50 Then
                p.Name = NormalizedRangeName(Left(cell.Value.ToString(), 50))
            Else
                p.Name = NormalizedRangeName(cell.Value.ToString())
            End If
            If Not cell.Next.Value Is Nothing Then
                'Q23511
                p.Value = cell.Next.Value.ToString()
            Else
                p.Value = ""
            End If

            If Not cell.Next.Next.Value Is Nothing Then
                'Q23511
                p.Unit = cell.Next.Next.Value.ToString()
            Else
                p.Unit = ""
            End If

            'Q21898
            p.Reference = kn.Prefix & "_" & p.Name & "_" & cell.Row & "_" & cell.Column

            m_parameters.Add(p)

            Dim m As Excel.Name = doc.Names.Add(p.Reference, app.Range(cell, cell.Next.Next))

            m.Comment = CategoryParamIN
        Next

        ' Set block markers

        firstRange.Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Cyan)

        ' The block name is the next free numbered name and is recorded with the block category in
        ' its comment.
        affectedRangeName = GetAffectRangeName(doc, kn.Prefix)

        Dim rng As Excel.Name = doc.Names.Add(affectedRangeName, firstRange)
        rng.Comment = CategoryBlock
        ' For example, a previous reference "P_Old_2_2" and a new block "P_1" give
        ' "P_Old_2_2:P_1". With no previous references, only "P_1" is returned.
        If 0 < ref.Length Then
            ref += ":"
        End If

        'Q23117
        ref += affectedRangeName

        ImportParametersFromCell = ref
        doc = Nothing
    End Function

    ''' <summary>
    ''' Finds the highest number N among block-category names of the form prefix_N and returns
    ''' prefix_(N+1), or prefix_0 when there are none. For example, with P_0 and P_3 present, the
    ''' result is "P_4". Names with non-numeric suffixes are ignored.
    ''' </summary>
    Private Function GetAffectRangeName(ByVal in_doc As Excel.Workbook, ByVal in_prefix As String) As String
        'Q23362
        Dim index As Integer = -1
        Dim affectedRangeName As String = in_prefix + "_"

        For i As Integer = 1 To in_doc.Names.Count
            If CategoryBlock = in_doc.Names.Item(i).Comment Then
                Dim n As String = in_doc.Names.Item(i).Name
                If n.StartsWith(affectedRangeName) Then
                    Dim suffix As String = n.Substring(affectedRangeName.Length)
                    If IsNumeric(suffix) Then
                        Dim j As Integer = CInt(suffix)
                        index = CInt(IIf(index > j, index, j))
                    End If
                End If
            End If
        Next

        Return affectedRangeName & (index + 1)
    End Function

    Private Function AlreadyInKollabNet(ByVal app As Object, ByVal affectedRange As Excel.Range, ByVal out_affectedNodes As ArrayList, ByVal legacyObjects() As KNLegacyObject) As Boolean

        ' A list passed by the caller is emptied first, so it ends up holding only the nodes found
        ' in this call.
        If out_affectedNodes Is Nothing Then
            out_affectedNodes = New ArrayList
        Else
            out_affectedNodes.Clear()
        End If
        Dim i As Integer

        ' check if any of the cell overlaps with
        ' a legacy object
        On Error GoTo Abort

        ' Each legacy object whose ranges intersect the given range has its linked nodes passed to
        ' AddNodes with the list. The result becomes True once the list is non-empty, so an
        ' overlapping object without linked nodes does not block. Any error, such as a null array,
        ' jumps to Abort and leaves the result as it was, False by default.
        For i = LBound(legacyObjects) To UBound(legacyObjects)
            If IsCellInObject(app, affectedRange, legacyObjects(i)) Then
                ' add nodes & ranges already linked
                AddNodes(legacyObjects(i).GetLinkedNodes, out_affectedNodes)

                If out_affectedNodes.Count > 0 Then
                    AlreadyInKollabNet = True
                End If
            End If
        Next

Abort:

    End Function

    'Return True if selected range
    'overlaps with documented block

    Private Function IsCellInObject(ByVal app As Object, ByVal affectedRange As Object, ByVal in_legacyObject As KNLegacyObject) As Boolean

        ' Resolves each colon-separated part of the object's reference through app.Range, which
        ' accepts defined names. It returns True at the first part whose range shares a cell with
        ' the given range. If a part cannot be resolved, control jumps to Abort, so the result is
        ' True only when a match came earlier.
        Dim cellRange As Object
        Dim pr As String()
        Dim j As Integer

        On Error GoTo Abort

        pr = Split(in_legacyObject.Reference, ":")

        For j = 0 To UBound(pr)
            cellRange = app.Range(pr(j))

            If Not app.Intersect(affectedRange, cellRange) Is Nothing AndAlso _
               app.Intersect(affectedRange, cellRange).Cells.Count > 0 Then
                IsCellInObject = True
                Exit For
            End If

        Next

Abort:
        Err.Clear()
    End Function

    '***********************************************************************************
    'Method:    Replaces illegal chars and trims the name to 20 chars
    'Inputs:    String name
    'Returns:   String normalized name
    '***********************************************************************************
    Private Function NormalizedRangeName(ByVal in_name As String) As String
        Dim i As Integer
        ' The name is trimmed, each illegal character is turned into an underscore, and the result
        ' is cut to 20 characters. "  Pressure drop, max  " becomes "Pressure_drop__max".
        Dim name As String = Trim(in_name)

        For i = 1 To Len(IllegalChars)
            name = Replace(name, Mid(IllegalChars, i, 1), "_")
        Next

        If Len(name) > 20 Then
            name = Left(name, 20)
        End If

        Return name
    End Function

    Private Function GetRangeName(ByVal in_para As KNParameter, ByVal in_prefix As String) As String
        ' Builds prefix_ID_name. With prefix P, ID 7 and the name "Max Load", the result is
        ' "P_7_Max_Load". ParameterExists compares the part from "_7_" onward.
        Return in_prefix & "_" & in_para.ID & "_" & NormalizedRangeName(in_para.Name)
    End Function

    Private Function RangeNameExists(ByVal in_doc As Object, ByVal in_name As String) As Boolean
        ' Looks for an exact, full-name match. Any COM error ends the search with False.
        Try
            RangeNameExists = False

            For Each n As Object In in_doc.Names
                If n.Name = in_name Then
                    Return True
                End If
            Next
        Catch ex As System.Exception
        End Try
    End Function

    Private Function IsRangeEmpty(ByVal in_doc As Excel.Workbook, ByVal in_name As String) As Boolean
        ' If the name cannot be resolved, rg stays Nothing and the range counts as empty.
        On Error Resume Next

        Dim rg As Object = in_doc.Names.Item(in_name).RefersToRange
        If rg Is Nothing Then
            IsRangeEmpty = True
            Exit Function
        End If

        ' Only the first row's three cells (name, value, unit) are inspected.
        If rg.Cells(1, 1).text = "" And rg.Cells(1, 2).text = "" And rg.Cells(1, 3).text = "" Then
            IsRangeEmpty = True
        Else
            IsRangeEmpty = False
        End If
    End Function

    ''' <summary>
    ''' Compares a linked row with its parameter. Names are normalised on both sides, and values and
    ''' units are trimmed, so "42 " in the parameter matches 42 in the cell. An unresolvable name
    ''' sets out_removed and counts as a change. A parameter without a Reference counts as
    ''' unchanged.
    ''' </summary>
    Private Function IsCellChanged(ByVal in_doc As Excel.Workbook, ByVal in_p As KNParameter, ByRef out_removed As Boolean) As Boolean
        If in_p.Reference Is Nothing Then
            Return False
        End If

        If "" = in_p.Reference Then
            Return False
        End If

        Dim rg As Excel.Range = Nothing
        Dim cellName, cellUnit, cellValue As String

        Try
            rg = in_doc.Names.Item(in_p.Reference).RefersToRange
        Catch ex As System.Exception
            out_removed = True
            Return True
        End Try

        If rg Is Nothing Then
            out_removed = True
            Return True
        End If

        cellName = ""
        If Not rg.Cells(1, 1).Value Is Nothing Then
            cellName = rg.Cells(1, 1).Value.ToString
        End If

        If Len(cellName) > 50 Then
            cellName = NormalizedRangeName(Left(cellName, 50))
        Else
            cellName = NormalizedRangeName(cellName)
        End If

        cellValue = ""
        cellUnit = ""

        If Not rg.Cells(1, 2).Value Is Nothing Then
            cellValue = rg.Cells(1, 2).Value.ToString
        End If

        If Not rg.Cells(1, 3).Value Is Nothing Then
            cellUnit = rg.Cells(1, 3).Value.ToString
        End If

        Return cellName <> NormalizedRangeName(in_p.Name) Or _
               cellValue.Trim <> in_p.Value.Trim Or _
               cellUnit.Trim <> in_p.Unit.Trim
    End Function

    '***********************************************************************************
    'Method:    Checks if the cells of a linked object were changed or removed
    'Inputs:    KNLegacyObject, out_removed
    'Returns:   boolean isChanged
    '***********************************************************************************
    Public Overrides Function IsObjectChanged(ByVal in_object As KNLegacyObject, ByRef out_removed As Boolean) As Boolean
        ' out_removed is passed by reference to the worker, so a removal it detects reaches the
        ' caller even though the result goes through the wrapper.
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
            IsObjectChanged = IsObjectChangedENU(in_object, out_removed)
        Catch ex As System.Exception
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        System.Threading.Thread.CurrentThread.CurrentCulture = culture
    End Function

    ''' <summary>
    ''' Opens the related document and checks the parameters in order, stopping at the first changed
    ''' or removed one. If the document cannot be opened, False is returned and out_removed stays
    ''' False.
    ''' </summary>
    Private Function IsObjectChangedENU(ByVal in_object As KNLegacyObject, ByRef out_removed As Boolean) As Boolean
        On Error Resume Next
        Dim doc As Excel.Workbook
        Dim newOpen, newDoc As Boolean
        Dim p As KNParameter
        Dim isChanged As Boolean = False

        out_removed = False

        doc = OpenRelatedDocument(in_object, newOpen, newDoc)
        If doc Is Nothing Then
            Exit Function
        End If

        ' For objects in read-only mode, the Excel window is minimised, since the workbook is
        ' opened only to compare cells.
        If in_object.IsReadOnlyMode Then
            doc.Application.WindowState = Excel.XlWindowState.xlMinimized
        End If

        For Each p In m_parameters
            If IsCellChanged(doc, p, out_removed) Then
                isChanged = True
                Exit For
            End If
        Next

        doc = Nothing

        Return isChanged
    End Function

    '***********************************************************************************
    'Method:    Writes the parameter values of an object into the Excel document
    'Inputs:    KNLegacyObject, out_affectedDocument
    'Returns:   boolean isSuccess
    '***********************************************************************************
    Public Overrides Function SetSelectedObject(ByVal in_object As KNLegacyObject, ByVal out_affectedDocument As ArrayList) As Boolean
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
            SetSelectedObject = SetSelectedObjectENU(in_object, out_affectedDocument)
        Catch ex As System.Exception
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        System.Threading.Thread.CurrentThread.CurrentCulture = culture
    End Function

    ''' <summary>
    ''' Writes all outgoing parameters into their linked rows first, then reads all incoming ones
    ''' back from their rows, and saves the workbook. A read-only file is refused with a message.
    ''' Any exception shows a failure message, and the function returns False.
    ''' </summary>
    Public Function SetSelectedObjectENU(ByVal in_object As KNLegacyObject, ByVal out_affectedDocument As ArrayList) As Boolean
        Dim newOpen, newDoc As Boolean

        Try
            Dim doc As Excel.Workbook = OpenRelatedDocument(in_object, newOpen, newDoc)
            If doc Is Nothing Then
                Return False
            End If

            If (File.GetAttributes(doc.FullName) And FileAttributes.ReadOnly) <> 0 Then
                VB.MsgBox(GetLocalizedString("ReadOnlyFile"), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
                Return False
            End If

            Dim p As KNParameter

            For Each p In m_parameters
                If p.Direction = "Out" Then
                    SetOutput(doc, p)
                End If
            Next

            For Each p In m_parameters
                If p.Direction = "In" Then
                    SetInput(doc, p)
                End If
            Next

            doc.Save()
            doc = Nothing

            SetSelectedObjectENU = True
        Catch ex As System.Exception
            VB.MsgBox(String.Format(GetLocalizedString("FailedToUpdateApplication"), "Excel"), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
        End Try
    End Function

    '************** SetInput **********************************************************
    Private Sub SetInput(ByVal in_doc As Excel.Workbook, ByVal in_p As KNParameter)
        ' Copies the three cells of the parameter's named range into Name, Value and Unit, using
        ' an empty string for blank cells. The name is taken as it stands, not normalised. If the
        ' name cannot be resolved, the parameter keeps its previous values.
        Dim rg As Object

        Try
            rg = in_doc.Names.Item(in_p.Reference).RefersToRange

            If Not rg.Cells(1, 1).Value Is Nothing Then
                in_p.Name = rg.Cells(1, 1).Value.ToString
            Else
                in_p.Name = ""
            End If

            If Not rg.Cells(1, 2).Value Is Nothing Then
                in_p.Value = rg.Cells(1, 2).Value.ToString
            Else
                in_p.Value = ""
            End If

            If Not rg.Cells(1, 3).Value Is Nothing Then
                in_p.Unit = rg.Cells(1, 3).Value.ToString
            Else
                in_p.Unit = ""
            End If
        Catch ex As System.Exception
        End Try
    End Sub

    '************** SetOutput *********************************************************
    Private Sub SetOutput(ByVal in_doc As Excel.Workbook, ByVal in_p As KNParameter)
        ' Writes name, value and unit into the linked row and resets the validation lock to the
        ' shown value. If ReferenceID is set, the referred parameter's value is written when one
        ' is found. For a shown value of 3.5 in C5, the formula becomes "$C$5=3.5". Errors are
        ' skipped statement by statement.
        On Error Resume Next

        Dim rg As Object = in_doc.Names.Item(in_p.Reference).RefersToRange
        Dim refPara As KNParameter
        Dim shownValue As String = in_p.Value

        rg.Cells(1, 1) = in_p.Name

        If in_p.ReferenceID <> "" Then
            refPara = in_p.GetReferredParameter(New KNParameters)
            If Not refPara Is Nothing Then
                rg.Cells(1, 2) = refPara.Value
                shownValue = refPara.Value
            End If
        Else
            rg.Cells(1, 2) = in_p.Value
        End If

        rg.Cells(1, 3) = in_p.Unit

        With rg.Validation
            .Modify([Type]:=Excel.XlDVType.xlValidateCustom, _
                    AlertStyle:=Excel.XlDVAlertStyle.xlValidAlertStop, _
                    [Operator]:=Excel.XlFormatConditionOperator.xlEqual, _
                    Formula1:=rg.Cells(1, 2).Address + "=" + shownValue, _
                    Formula2:="")
        End With
    End Sub

    '***********************************************************************************
    'Method:    Shows the linked range of an object in Excel
    'Inputs:    KNLegacyObject
    'Returns:   none
    '***********************************************************************************
    Public Overrides Sub ShowObject(ByVal in_object As KNLegacyObject)
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
            ShowObjectENU(in_object)
        Catch ex As System.Exception
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        System.Threading.Thread.CurrentThread.CurrentCulture = culture
    End Sub

    ''' <summary>
    ''' Opens the related workbook, brings it to the front and selects the range of the first name
    ''' in the reference. The first word is tried first; if no name matches, the first
    ''' colon-separated part is tried. For "P_Load_3_2:P_1", the space split yields the whole
    ''' string, which fails, so "P_Load_3_2" is shown.
    ''' </summary>
    Private Sub ShowObjectENU(ByVal in_object As KNLegacyObject)
        Dim doc As Excel.Workbook
        Dim nameObj As Object
        Dim newOpen, newDoc As Boolean

        Try
            doc = OpenRelatedDocument(in_object, newOpen, newDoc)
            If doc Is Nothing Then
                Exit Sub
            End If

            doc.Application.Visible = True
            doc.Activate()

            Dim refList() As String = Split(in_object.Reference, " ")

            nameObj = Nothing
            Try
                nameObj = doc.Names.Item(refList(0))
            Catch ex As System.Exception
            End Try

            If nameObj Is Nothing Then
                refList = Split(in_object.Reference, ":")
                Try
                    nameObj = doc.Names.Item(refList(0))
                Catch ex As System.Exception
                End Try
            End If

            If Not nameObj Is Nothing Then
                Dim rg As Excel.Range = nameObj.RefersToRange
                ' The sheet is activated first because a range can be activated only on the active
                ' sheet.
                rg.Worksheet.Activate()
                rg.Activate()
                rg.Show()
            End If
        Catch ex As System.Exception
        End Try

        doc = Nothing
    End Sub

    '***********************************************************************************
    'Method:    Reads the latest input parameter values from the Excel document
    'Inputs:    KNLegacyObject
    'Returns:   boolean isSuccess
    '***********************************************************************************
    Public Overrides Function UpdateLatestObjectData(ByVal in_object As KNLegacyObject) As Boolean
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
            UpdateLatestObjectData = UpdateLatestObjectDataENU(in_object)
        Catch ex As System.Exception
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        System.Threading.Thread.CurrentThread.CurrentCulture = culture
    End Function

    ''' <summary>
    ''' Builds a new collection in which incoming parameters are clones refreshed from their cells,
    ''' and other parameters are carried over unchanged. m_parameters is replaced only after the
    ''' loop completes, so an exception mid-loop leaves the old collection in place. The workbook is
    ''' saved unless it was opened read-only.
    ''' </summary>
    Public Function UpdateLatestObjectDataENU(ByVal in_object As KNLegacyObject) As Boolean
        Dim newOpen, newDoc As Boolean
        Dim doc As Excel.Workbook
        Dim isSuccess As Boolean = True

        Try
            doc = OpenRelatedDocument(in_object, newOpen, newDoc)
            If Not doc Is Nothing Then
                Dim p, newPara As KNParameter
                Dim newParameters As New KNParameters

                For Each p In m_parameters
                    If p.Direction = "In" Then
                        newPara = p.Clone()
                        SetInput(doc, newPara)
                        newParameters.Add(newPara)
                    Else
                        newParameters.Add(p)
                    End If
                Next

                m_parameters = newParameters

                If Not doc.ReadOnly Then
                    doc.Save()
                End If

                doc = Nothing
            Else
                isSuccess = False
            End If
        Catch ex As System.Exception
            VB.MsgBox(String.Format(GetLocalizedString("FailedToUpdateApplication"), "Excel"), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
            isSuccess = False
        End Try

        Return isSuccess
    End Function

    '***********************************************************************************
    'Method:    Checks if the given document is open in a visible Excel
    'Inputs:    KNDocument
    'Returns:   boolean isOpen
    '***********************************************************************************
    Public Overrides Function IsDocumentOpen(ByVal in_document As KNDocument) As Boolean
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
            IsDocumentOpen = IsDocumentOpenENU(in_document)
        Catch ex As System.Exception
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        System.Threading.Thread.CurrentThread.CurrentCulture = culture
    End Function

    ''' <summary>
    ''' True only when the document is open in a visible Excel; a hidden instance counts as closed.
    ''' </summary>
    Public Function IsDocumentOpenENU(ByVal in_document As KNDocument) As Boolean
        Dim doc As Excel.Workbook = FindOpenDocumentENU(in_document)
        If Not doc Is Nothing Then
            Return True
        End If

        Return False
    End Function

    '***********************************************************************************
    'Method:    Closes the document of an object without saving
    'Inputs:    KNLegacyObject
    'Returns:   none
    '***********************************************************************************
    Public Overrides Sub CloseObject(ByVal in_obj As KNLegacyObject)
        ' Culture wrapper around CloseObjectENU; exceptions from closing are swallowed.
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
            CloseObjectENU(in_obj)
        Catch ex As System.Exception
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        System.Threading.Thread.CurrentThread.CurrentCulture = culture
    End Sub

    Private Sub CloseObjectENU(ByVal in_obj As KNLegacyObject)
        ' Only a workbook already open in a visible Excel is found, and it is closed without
        ' saving changes.
        Dim doc As Excel.Workbook = FindOpenRelatedDocumentENU(in_obj)

        On Error Resume Next

        If Not doc Is Nothing Then
            doc.Close(False)
        End If
    End Sub

End Class
