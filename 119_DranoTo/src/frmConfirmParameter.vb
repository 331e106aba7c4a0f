' Dialog that shows a piece of text with the parameters found in it, lets the user choose which to
' keep, rename them and pair each one with an entry of the supplied match list, then hands back a
' consolidated set. SetupForm normalizes the text and calls SetupFormData, which parses it into
' words (m_Allwords) and builds the editable list (m_editParameters) beside the match list
' (m_MatchParameters), while ParameterMatchs records the pairs between the two by ID. The text
' box, the two grids and the Associate/Disassociate buttons are kept in step through the shared
' indexes m_editIndex and m_matchIndex, with static flags stopping their change events from
' recursing. GenerateDisplayText rebuilds the RTF after every pairing change, and OK runs
' GetParameters to validate names and remap IDs before sending each result to g_client.
Partial Friend Class frmConfirmParameter
    Inherits System.Windows.Forms.Form
    Private m_disposedValue As Boolean
    ''' <summary>
    ''' Off-screen RichTextBox used only as a converter: each helper loads one word into it, formats
    ''' all of it and reads back SelectedRtf, so every fragment shares one font and colour encoding.
    ''' </summary>
    Private m_rtfConv As New RichTextBox
    ''' <summary>
    ''' Fonts applied by the converters; ConverWord, SetHighlightColor and SetLinkedColor use the
    ''' regular one and SetStrike the strikeout one.
    ''' </summary>
    Private m_rtfConvNormalFont As New Font("Times New Roman", 10, FontStyle.Regular, GraphicsUnit.Point, 0)
    Private m_rtfConvStrikeoutFont As New Font("Times New Roman", 10, FontStyle.Strikeout, GraphicsUnit.Point, 0)
    ''' <summary>
    ''' One pairing of an edit-list parameter (fromID) with a match-list parameter (toID), both held
    ''' as ID strings.
    ''' </summary>
    Private Class ParameterMatch
        Public fromID As String
        Public toID As String
        Public Sub New(ByVal in_fromID As String, ByVal in_toID As String)
            fromID = in_fromID
            toID = in_toID
        End Sub
    End Class
    ''' <summary>
    ''' Ordered list of pairs. Every lookup is a linear scan that returns the first hit, and
    ''' AddMatch does not check for an existing pair, so with duplicates the earliest pair wins. An
    ''' empty string means "no pair", which callers test with = "" or Len = 0.
    ''' </summary>
    Private Class ParameterMatchs
        Private m_AllMatchs As ArrayList
        Public Sub New()
            m_AllMatchs = New ArrayList
        End Sub
        Friend Sub AddMatch(ByVal fromID As String, ByVal toID As String)
            Dim t_Match As New ParameterMatch(fromID, toID)
            m_AllMatchs.Add(t_Match)
        End Sub
        Friend Sub Clear()
            m_AllMatchs.Clear()
        End Sub
        Friend Sub RemoveMatch(ByVal fromID As String)
            For Each aMatch As ParameterMatch In m_AllMatchs
                If aMatch.fromID = fromID Then
                    ' Leaving right after Remove matters: ArrayList enumerators fail once the list
                    ' changes, so only the first pair with this fromID is removed.
                    m_AllMatchs.Remove(aMatch)
                    Exit Sub
                End If

            Next
        End Sub
        ''' <summary>
        ''' Null-tolerant overload; a missing parameter has no pair and yields "".
        ''' </summary>
        Friend Function GetMatchID(ByVal in_editParameter As KNParameter) As String

            If in_editParameter Is Nothing Then
                GetMatchID = ""
            Else
                GetMatchID = GetMatchID(in_editParameter.ID)
            End If
        End Function
        ''' <summary>
        ''' Maps an edit ID to its match ID: after AddMatch("A","B"), GetMatchID("A") is "B" and
        ''' GetMatchID("B") is "".
        ''' </summary>
        Friend Function GetMatchID(ByVal in_editID As String) As String
            For Each aMatch As ParameterMatch In m_AllMatchs
                If in_editID = aMatch.fromID Then
                    Return aMatch.toID
                End If
            Next
            Return ""
        End Function
        Friend Function GetEditID(ByVal in_matchParameter As KNParameter) As String
            If in_matchParameter Is Nothing Then
                GetEditID = ""
            Else
                GetEditID = GetEditID(in_matchParameter.ID)
            End If
        End Function
        ''' <summary>
        ''' Reverse of GetMatchID: for the pair above, GetEditID("B") is "A".
        ''' </summary>
        Friend Function GetEditID(ByVal in_matchID As String) As String

            For Each aMatch As ParameterMatch In m_AllMatchs
                If in_matchID = aMatch.toID Then
                    Return aMatch.fromID
                End If
            Next
            Return ""
        End Function
    End Class
    ''' <summary>
    ''' Set by SetupFormData when parsing finds any parameter, and cleared again by the Load
    ''' handler.
    ''' </summary>
    Private m_needConfirm As Boolean
    ''' <summary>
    ''' Words of the parsed text in order; each has its text, its character index, an rtfindex used
    ''' as the selection start in txtDisplayText and, for parameter words, the parameter it refers
    ''' to.
    ''' </summary>
    Private m_Allwords As ArrayList
    Private m_newText As String
    ''' <summary>
    ''' Pairs between m_editParameters and m_MatchParameters; cleared and reseeded on every
    ''' SetupFormData call.
    ''' </summary>
    Private m_ParametersMatchs As New ParameterMatchs
    Private m_currentWord As KNStringWord
    ''' <summary>
    ''' Current rows of the edit and match grids, -1 for none; the grid paint callbacks compare row
    ''' numbers against these to draw highlights, and the Associate/Disassociate handlers read them
    ''' to pick the pair.
    ''' </summary>
    Private m_editIndex, m_matchIndex As Integer
    ''' <summary>
    ''' Rows bound to grdEditParameters; the Include flag of each row decides whether GetParameters
    ''' returns it.
    ''' </summary>
    Private m_editParameters As KNParameters
    ''' <summary>
    ''' The caller's list bound to grdMatchParameters; SetupFormData may swap its KNDB0 entries for
    ''' edit-list entries.
    ''' </summary>
    Private m_MatchParameters As KNParameters
    ''' <summary>
    ''' Result of the last OK press; Nothing when validation failed.
    ''' </summary>
    Private m_retParas As KNParameters

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' Captions are set after InitializeComponent because the controls only exist once it has
        ' run.
        cmdSelectAll.Text = GetLocalizedString("SelectAllButton")
        cmdDeSelectAll.Text = GetLocalizedString("DeselectAllButton")
        cmdOK.Text = GetLocalizedString("OKButton")
        Label1.Text = GetLocalizedString("strRequirementText")
        Label4.Text = GetLocalizedString("strIdentifiedParams")
        Label3.Text = GetLocalizedString("strPrevAssignedParams")
        cmdAssociate.Text = GetLocalizedString("AssociateButton")
        cmdDisassociate.Text = GetLocalizedString("DisassociateButton")
        cmdRevert.Text = GetLocalizedString("ResetButton")
        grdMatchParameters.CaptionText = GetLocalizedString("strPrevAssignedParams1")
        Me.Text = GetLocalizedString("strExtractParams")
    End Sub

    'It populates the combo box and the data grid with parameters
    '-Windows dimensions
    '-Rich text box datasource
    '-Parameter list per table
    Public Sub SetupForm(ByRef in_matchList As KNParameters, ByRef in_MatchText As String, ByRef in_newText As String)
        ' The three Replace calls turn every line break into CRLF: CRLF and lone CR first become
        ' LF, then each LF becomes CRLF, e.g. "a" CR "b" CR LF "c" ends as "a" CRLF "b" CRLF "c".
        ' Handling CRLF first keeps it from becoming two breaks.
        Dim t_strNewText As String
        m_MatchParameters = in_matchList
        t_strNewText = in_newText.Replace(vbCrLf, vbLf)
        t_strNewText = t_strNewText.Replace(vbCr, vbLf)
        t_strNewText = t_strNewText.Replace(vbLf, vbCrLf)
        m_newText = t_strNewText
        ' Grid styles are built before SetupFormData binds data to the grids; HighLight then sets
        ' the button states from the match grid's current cell.
        SetEditTableStyle()
        SetMatchTableStyle()
        SetupFormData()
        HighLight()
    End Sub
    ''' <summary>
    ''' Rebuilds the edit list, word list and pairs from scratch out of m_newText and
    ''' m_MatchParameters, so Revert can call it again.
    ''' </summary>
    Public Sub SetupFormData()
        Dim t_knstr As New KNString
        m_currentWord = Nothing
        m_editIndex = -1
        m_matchIndex = -1
        m_ParametersMatchs.Clear()
        m_editParameters = New KNParameters

        ' KNString parses m_newText against the match list; the set read back afterwards is
        ' treated as the parameters found in the text, and its Words become the display words.
        t_knstr.ParametersSet = m_MatchParameters
        t_knstr.ParameterString = m_newText
        Dim t_editParameters As KNParameters = t_knstr.ParametersSet
        m_Allwords = t_knstr.Words
        m_needConfirm = (t_editParameters.Count > 0)
        ''''Add The existing parameters first
        For Each aPara As KNParameter In t_editParameters
            ' Default parameters never enter the edit list; parsed non-default ones start
            ' included.
            If Not aPara Is Nothing Then
                If Not aPara.IsDefault Then
                    aPara.Include = True
                    m_editParameters.Add(aPara)
                End If
            End If
        Next
        Dim matchedParameters As New ArrayList
        Dim matchedEditParameters As New ArrayList
        ''''Add Match Parameters
        For Each aPara As KNParameter In m_MatchParameters
            ' Match parameters not found in the text are appended too: those with direction IN
            ' start excluded, all others start included.
            If Not t_editParameters.Has(aPara.ID) Then
                If Not aPara.IsDefault Then
                    If Len(aPara.Direction) > 0 Then
                        If aPara.Direction.ToUpper = "IN" Then
                            ' Add returns the new row's index, which is used to reach the stored
                            ' entry and set Include on it.
                            m_editParameters(m_editParameters.Add(aPara)).Include = False
                        Else
                            Dim t_matchPara As KNParameter = m_editParameters(m_editParameters.Add(aPara))
                            t_matchPara.Include = True
                            ' An entry with ID KNDB0 is recorded so that, after the loop, the
                            ' match list's object is removed and the edit-list entry appended to
                            ' the match list in its place.
                            If aPara.ID = "KNDB0" Then
                                matchedEditParameters.Add(t_matchPara)
                                matchedParameters.Add(aPara)
                            End If
                        End If
                    Else
                        Dim t_matchPara As KNParameter = m_editParameters(m_editParameters.Add(aPara))
                        t_matchPara.Include = True
                        If aPara.ID = "KNDB0" Then
                            matchedEditParameters.Add(t_matchPara)
                            matchedParameters.Add(aPara)
                        End If
                    End If
                End If
            End If
        Next
        ' The swap runs after the loop because that loop is enumerating m_MatchParameters.
        For Each aPara As KNParameter In matchedParameters
            m_MatchParameters.Remove(aPara)
        Next
        For Each aPara As KNParameter In matchedEditParameters
            m_MatchParameters.Add(aPara)
        Next
        ' With an empty match list the right-hand grid and pairing buttons are hidden, the window
        ' narrows from 704 to 472 pixels and the edit grid moves to the left edge.
        If m_MatchParameters.Count > 0 Then
            Me.Size = New System.Drawing.Size(704, 528)
            txtDisplayText.Width = 680
            grdEditParameters.Left = 240
            Label4.Left = 240
            Label3.Visible = True
            grdMatchParameters.Visible = True
            grdMatchParameters.DataSource = m_MatchParameters
            cmdAssociate.Visible = True
            cmdDisassociate.Visible = True
        Else
            Me.Size = New System.Drawing.Size(472, 528)
            txtDisplayText.Width = 456
            grdEditParameters.Left = 8
            Label4.Left = 8
            grdMatchParameters.Visible = False
            Label3.Visible = False
            cmdAssociate.Visible = False
            cmdDisassociate.Visible = False
        End If
        ' Each parameter word is pointed at the edit-list entry with the same ID, so lookups from
        ' a clicked word reach the grid's row object.
        For Each aStrword As KNStringWord In m_Allwords
            If Not aStrword.Parameter Is Nothing Then
                For Each aPara As KNParameter In m_editParameters
                    If aPara.ID = aStrword.Parameter.ID Then
                        aStrword.Parameter = aPara
                        Exit For
                    End If
                Next
            End If
        Next
        ' Parameters present in both lists start paired to themselves, so they show as linked in
        ' the text and keep their ID in GetParameters.
        For Each aPara As KNParameter In m_editParameters
            If m_MatchParameters.Has(aPara.ID) Then
                m_ParametersMatchs.AddMatch(aPara.ID, aPara.ID)
            End If
            aPara.IsExistingPara = True
        Next
        ' The display text is built after the pairs exist because its colouring depends on them.
        GenerateDisplayText()
        grdEditParameters.DataSource = m_editParameters
    End Sub
    Public Function NeedConfirm() As Boolean
        NeedConfirm = m_needConfirm
    End Function
    ''' <summary>
    ''' Returns what the last OK press produced, which is Nothing if the names failed validation.
    ''' </summary>
    Public Function GetConsolidatedParameters() As KNParameters
        GetConsolidatedParameters = m_retParas
    End Function
    ''' <summary>
    ''' Validates names, then builds the result in three passes: included parameters that appear in
    ''' the text and are paired take the paired match ID; other included ones keep their ID unless
    ''' it is already taken, in which case they become KNDB0; finally default match parameters not
    ''' yet present are appended. Excluded rows are left out.
    ''' </summary>
    Private Function GetParameters() As KNParameters
        Dim retValue As KNParameters
        retValue = New KNParameters
        ' With On Error Resume Next a runtime error inside skips to the following statement
        ' instead of leaving the function.
        On Error Resume Next

        ''Make sure the name are not empty and are unique
        For Each t_para As KNParameter In m_editParameters
            ' Names are trimmed in place, so the grid shows trimmed names even if validation then
            ' fails.
            t_para.Name = t_para.Name.Trim
        Next
        For Each t_para As KNParameter In m_editParameters
            If t_para.Include Then
                ' A blank or numeric name, e.g. "" or "12", stops the OK: the row is highlighted,
                ' a message is shown and Nothing is returned so the form stays open.
                If t_para.Name = "" OrElse IsNumeric(t_para.Name) Then
                    SelectEditParameter(t_para)
                    KNMsgBox("EmptyOrNumberParameterName")
                    Return Nothing
                End If
                ' Included rows are compared pairwise, and the first clash found is reported with
                ' the other row's name.
                For Each t_para2 As KNParameter In m_editParameters
                    If Not t_para Is t_para2 Then
                        If t_para2.Include Then
                            If t_para.Name = t_para2.Name Then
                                SelectEditParameter(t_para)
                                KNMsgBox("DuplicateParameterName", t_para2.Name)
                                Return Nothing
                            End If
                        End If
                    End If
                Next
            End If
        Next
        Dim matchedEditParameters As New ArrayList
        'First pass--map edit parameters
        For Each aPara As KNParameter In m_editParameters
            If aPara.Include Then
                Dim t_matchID As String = m_ParametersMatchs.GetMatchID(aPara)
                Dim t_KNword As KNStringWord = Parameter2KNword(aPara)
                ' A parameter with no word in the text is never remapped, even if paired; an IN
                ' one first loses its Reference and Direction.
                If t_KNword Is Nothing Then
                    If Not aPara.Direction Is Nothing Then
                        If aPara.Direction.ToUpper = "IN" Then

                            aPara.Reference = ""
                            aPara.Direction = ""
                        End If
                    End If
                    matchedEditParameters.Add(aPara)
                ElseIf t_matchID <> "" Then
                    ' Paired and present in the text: the edit parameter takes over the match ID,
                    ' e.g. edit ID "P3" paired with "P1" is returned as "P1".
                    aPara.ID = t_matchID
                    retValue.Add(aPara)
                Else
                    matchedEditParameters.Add(aPara)
                End If

            End If
        Next
        'Second pass--restore the exsiting parameters
        For Each aPara As KNParameter In matchedEditParameters
            ' Runs after every remapped parameter is in retValue, so an ID already taken, e.g. an
            ' unpaired "P1" beside a remapped "P1", is reset to "KNDB0".
            If retValue.Has(aPara.ID) Then
                aPara.ID = "KNDB0"
            End If
            retValue.Add(aPara)
        Next
        'Third pass--restore the default parameters
        For Each aPara As KNParameter In m_MatchParameters
            ' Default parameters never entered the edit list, so they are carried over from the
            ' match list unless their ID is already present.
            If aPara.IsDefault And Not retValue.Has(aPara.ID) Then
                retValue.Add(aPara)
            End If
        Next
        GetParameters = retValue
    End Function
	Private Sub cmdDeSelectAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDeSelectAll.Click
		' Only Include changes; the Refresh repaints the check boxes from the new values.
		For Each aPara As KNParameter In m_editParameters
            If aPara.Include And Not aPara.IsDefault Then
                aPara.Include = False
            End If
        Next
		grdEditParameters.Refresh()
	End Sub
	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click

		' m_retParas is overwritten even on failure, so GetConsolidatedParameters then returns
		' Nothing.
		Dim paras As KNParameters = GetParameters()
        m_retParas = paras
        If Not paras Is Nothing Then
            For Each aPara As KNParameter In paras
                ' Each consolidated parameter goes to g_client before the form hides; hiding
                ' instead of closing leaves the instance for the caller to read.
                g_client.UpdateParameter(aPara)
            Next
            Me.Visible = False
        End If

	End Sub
	Private Sub cmdSelectAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelectAll.Click
		For Each aPara As KNParameter In m_editParameters
            If Not aPara.Include Then
                aPara.Include = True
            End If
        Next
		grdEditParameters.Refresh()
	End Sub
    Private Sub frmConfirmParameter_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Load runs when the form is first shown, so NeedConfirm reports the parse result only if
        ' read before the form is displayed.
        m_needConfirm = False
    End Sub

	''' <summary>
	''' Builds the edit grid's columns: an Include check box, editable Name and NormalizedValue text
	''' boxes and a Unit column of type DataGridUnit, each wired to a callback that decides per row
	''' whether it is enabled, marked or highlighted.
	''' </summary>
	Private Sub SetEditTableStyle()
		Dim GridTableStyle1 As New DataGridTableStyle
		' For a bound list the DataGrid applies a style only when MappingName equals the list's
		' type name.
		GridTableStyle1.MappingName = "KNParameters"
		''Add a check box column style
        Dim CheckBoxCol As New DataGridEnabledCheckBoxColumn
		CheckBoxCol.MappingName = "Include"
		CheckBoxCol.HeaderText = GetLocalizedString("headerSelect")
		CheckBoxCol.Width = 40
		CheckBoxCol.AllowNull = False
		GridTableStyle1.GridColumnStyles.Add(CheckBoxCol)
        AddHandler CheckBoxCol.CheckEnableStatus, AddressOf CheckEnableSelCheckBox
		''Add textbox column style
        Dim textBoxCol As New DataGridEnabledTextColumn
		textBoxCol.MappingName = "Name"
		textBoxCol.HeaderText = GetLocalizedString("headerName")
		textBoxCol.Width = 150
		GridTableStyle1.GridColumnStyles.Add(textBoxCol)
		AddHandler textBoxCol.CheckEnableStatus, AddressOf CheckValueEnable
		grdEditParameters.TableStyles.Add(GridTableStyle1)
		''Add textbox column style
        textBoxCol = New DataGridEnabledTextColumn
		textBoxCol.MappingName = "NormalizedValue"
		textBoxCol.HeaderText = GetLocalizedString("headerValue")
		textBoxCol.Width = 150
		GridTableStyle1.GridColumnStyles.Add(textBoxCol)
        AddHandler textBoxCol.CheckEnableStatus, AddressOf CheckValueEnable

        grdEditParameters.TableStyles.Add(GridTableStyle1)

        ''Add the combobox
		Dim ComboBoxCol As New DataGridUnit
		ComboBoxCol.MappingName = "Unit"
		ComboBoxCol.HeaderText = GetLocalizedString("headerUnit")
		' The unit column gets the width left after the 40 + 150 + 150 pixel columns, minus 5 more
		' pixels.
		ComboBoxCol.Width = grdEditParameters.Width - 345
		GridTableStyle1.GridColumnStyles.Add(ComboBoxCol)
		AddHandler ComboBoxCol.CheckEnableStatus, AddressOf CheckValueEnable

		GridTableStyle1.RowHeadersVisible = False
		grdEditParameters.TableStyles.Add(GridTableStyle1)
	End Sub
    ''' <summary>
    ''' Check boxes are disabled for default parameters, and a failed row lookup also disables them.
    ''' </summary>
    Private Sub CheckEnableSelCheckBox(ByVal sender As Object, ByVal e As DataGridEnableEventArgs)
        Try
            Dim t_para As KNParameter = m_editParameters(e.RowNumber)
            If Not t_para Is Nothing Then
                If t_para.IsDefault Then
                    e.Enable = False
                Else
                    e.Enable = True
                End If
            End If
        Catch ex As Exception
            e.Enable = False
        End Try
    End Sub
    Private Sub CheckValueEnable(ByVal sender As Object, ByVal e As DataGridEnableEventArgs)
        Try
            Dim t_para As KNParameter = m_editParameters(e.RowNumber)
            If Not t_para Is Nothing Then
                If t_para.IsDefault Then
                    e.Enable = False
                Else
                    e.Enable = True
                End If
                ' Marked flags an IN parameter that still lacks a pair, i.e. one waiting to be
                ' associated.
                e.Marked = (m_ParametersMatchs.GetMatchID(t_para) = "") AndAlso Not t_para.Direction Is Nothing AndAlso t_para.Direction.ToUpper = "IN"
            End If
            ' The row equal to m_editIndex is drawn highlighted, so changing m_editIndex and
            ' refreshing moves the highlight.
            If e.RowNumber = m_editIndex Then
                e.Highlight = True
            Else
                e.Highlight = False
            End If
        Catch ex As Exception
            e.Enable = False
            e.Highlight = False
        End Try
    End Sub
	''' <summary>
	''' Match grid columns are read-only and use CheckValueEnable2; its unit column takes the width
	''' left after two 85-pixel columns, minus 5.
	''' </summary>
	Private Sub SetMatchTableStyle()
		Dim GridTableStyle1 As New DataGridTableStyle
		GridTableStyle1.MappingName = "KNParameters"
		''Add textbox column style
        Dim textBoxCol As New DataGridEnabledTextColumn
		textBoxCol.MappingName = "Name"
		textBoxCol.HeaderText = GetLocalizedString("headerName")
		textBoxCol.Width = 85
		textBoxCol.ReadOnly = True
        GridTableStyle1.GridColumnStyles.Add(textBoxCol)
        AddHandler textBoxCol.CheckEnableStatus, AddressOf CheckValueEnable2
        grdMatchParameters.TableStyles.Add(GridTableStyle1)
        ''Add textbox column style
        textBoxCol = New DataGridEnabledTextColumn
        textBoxCol.MappingName = "NormalizedValue"
        textBoxCol.HeaderText = GetLocalizedString("headerValue")
        textBoxCol.Width = 85
        textBoxCol.ReadOnly = True
        GridTableStyle1.GridColumnStyles.Add(textBoxCol)
        AddHandler textBoxCol.CheckEnableStatus, AddressOf CheckValueEnable2
        grdMatchParameters.TableStyles.Add(GridTableStyle1)
        textBoxCol = New DataGridEnabledTextColumn
        textBoxCol.MappingName = "Unit"
        textBoxCol.HeaderText = GetLocalizedString("headerUnit")
        textBoxCol.Width = grdMatchParameters.Width - 175
        GridTableStyle1.GridColumnStyles.Add(textBoxCol)
        AddHandler textBoxCol.CheckEnableStatus, AddressOf CheckValueEnable2
        GridTableStyle1.RowHeadersVisible = False
        grdMatchParameters.TableStyles.Add(GridTableStyle1)
    End Sub
    ''' <summary>
    ''' Highlights the row at m_matchIndex and marks enabled, non-default match parameters that no
    ''' edit parameter is paired with yet.
    ''' </summary>
    Private Sub CheckValueEnable2(ByVal sender As Object, ByVal e As DataGridEnableEventArgs)
        Try
            If e.RowNumber = m_matchIndex Then
                e.Highlight = True
            Else
                e.Highlight = False
            End If
            Dim t_para As KNParameter = m_MatchParameters(e.RowNumber)
            If Not t_para Is Nothing Then
                If t_para.IsDefault Then
                    e.Enable = False
                Else
                    e.Enable = True
                End If
                If e.Enable Then
                    e.Marked = ("" = m_ParametersMatchs.GetEditID(t_para))
                End If

            End If
            
        Catch ex As Exception
            e.Enable = False
            e.Highlight = False
        End Try
    End Sub
	''' <summary>
	''' Builds one RTF colour-table entry, e.g. Color.Yellow (255,255,0) gives
	''' "\red255\green255\blue0;".
	''' </summary>
	Private Function ColorString(ByVal in_Color As System.Drawing.Color) As String
        ColorString = "\red" & CStr(in_Color.R) & "\green" & CStr(in_Color.G) & "\blue" & CStr(in_Color.B) & ";"
    End Function
	''' <summary>
	''' Rebuilds txtDisplayText's RTF from m_Allwords, restoring the gaps between words as spaces
	''' and formatting each word: unpaired parameter words through SetHighlightColor (yellow
	''' background), paired ones through SetLinkedColor, plain words through ConverWord.
	''' </summary>
	Private Sub GenerateDisplayText()

		Dim t_index As Integer
		Dim t_str As String

        Dim t_rtfindexOffset As Integer

		t_str = "{\rtf1\ansi\ansicpg932\deff0\deflang1033\deflangfe1041"
		t_str = t_str & "{\fonttbl{\f0\fnil\fcharset0 Times New Roman;}{\f1\fnil Times New Roman;}}"
		' The colour table starts with an empty entry, so Yellow and LightGray are colours 1 and
		' 2.
		t_str = t_str & "{\colortbl;" & ColorString(Color.Yellow) & ColorString(Color.LightGray) & " }"
		t_index = 0
		For Each aWord As KNStringWord In m_Allwords
			''Append the sapce befor the current word
			If aWord.index > t_index Then
                ' The gap is the difference in character index: a word "abc" at 0 sets t_index to
                ' 3, so a next word at 6 gets three spaces before it.
                t_rtfindexOffset = aWord.index - t_index
                t_str = t_str & New String(" "c, t_rtfindexOffset)
            End If
            ''then append the new word
            If Not aWord.Parameter Is Nothing Then
                If Len(m_ParametersMatchs.GetMatchID(aWord.Parameter)) = 0 Then
                    t_str = t_str & SetHighlightColor(aWord.word)
                Else
                    t_str = t_str & SetLinkedColor(aWord.word)
                End If
            Else
                t_str = t_str & ConverWord(aWord.word)
            End If
            t_index = aWord.index + Len(aWord.word)
        Next
        txtDisplayText.Rtf = t_str
    End Sub
    ''' <summary>
    ''' Drops a converter fragment's RTF header up to its font table but keeps the opening brace,
    ''' e.g. "{\rtf1\ansi{\fonttbl..." becomes "{{\fonttbl...". The fragment must contain
    ''' "{\fonttbl"; otherwise the count is -2 and Remove raises.
    ''' </summary>
    Private Function RemoveRtfHeader(ByVal in_rtf As String) As String

        Dim t_paraindex As Integer = in_rtf.IndexOf("{\fonttbl") - 1
        RemoveRtfHeader = in_rtf.Remove(1, t_paraindex)

    End Function
    ''' <summary>
    ''' Formats a plain word in the regular font; removing "\highlight1" after "pard" keeps the word
    ''' from carrying a background colour.
    ''' </summary>
    Private Function ConverWord(ByVal i_str As String) As String
        m_rtfConv.Text = i_str

        m_rtfConv.SelectAll()
        m_rtfConv.SelectionFont = m_rtfConvNormalFont
        ConverWord = RemoveRtfHeader(m_rtfConv.SelectedRtf.Replace("pard\highlight1", "pard"))
    End Function
    Private Function SetStrike(ByVal i_str As String) As String
        m_rtfConv.Text = i_str
        m_rtfConv.SelectAll()
        m_rtfConv.SelectionFont = m_rtfConvStrikeoutFont
        SetStrike = RemoveRtfHeader(m_rtfConv.SelectedRtf.Replace("pard\highlight1", "pard"))
    End Function
    Private Function SetHighlightColor(ByVal i_str As String) As String
        m_rtfConv.Text = i_str
        m_rtfConv.SelectAll()
        m_rtfConv.SelectionFont = m_rtfConvNormalFont
        m_rtfConv.SelectionBackColor = Color.Yellow
        SetHighlightColor = RemoveRtfHeader(m_rtfConv.SelectedRtf)
    End Function

    ''' <summary>
    ''' Like SetHighlightColor, except that the fragment's highlight reference is switched from
    ''' colour 1 to colour 2.
    ''' </summary>
    Private Function SetLinkedColor(ByVal i_str As String) As String
        m_rtfConv.Text = i_str
        m_rtfConv.SelectAll()
        m_rtfConv.SelectionFont = m_rtfConvNormalFont
        m_rtfConv.SelectionBackColor = Color.Aqua
        SetLinkedColor = RemoveRtfHeader(m_rtfConv.SelectedRtf.Replace("pard\highlight1", "pard\highlight2"))
    End Function
	''' <summary>
	''' Syncs the text selection, the match grid and the buttons to the edit grid's new current row;
	''' the static flag stops re-entry while the selection calls below raise further events.
	''' </summary>
	Private Sub grdEditParameters_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdEditParameters.CurrentCellChanged
        Static bChecking As Boolean = False
        If bChecking Then Exit Sub

        Dim t_edtPara As KNParameter
        Dim t_matchid As String


        Dim t_matchPara As KNParameter
        Dim t_editid As String


        ''If they select an empty appending blank at the end. Don't
        ''change the highlight. set the focus to the first
        If grdEditParameters.CurrentCell.RowNumber = m_editParameters.Count - 1 Then
            t_edtPara = m_editParameters(m_editParameters.Count - 1)
            If Not t_edtPara Is Nothing Then
                If t_edtPara.Name.Trim = "" AndAlso t_edtPara.Value = "" Then
                    ' Moving to row 0 raises this event again before bChecking is set, so the
                    ' handler reruns for that row.
                    grdEditParameters.CurrentCell = New DataGridCell(0, grdEditParameters.CurrentCell.ColumnNumber)
                    Exit Sub
                End If
            End If
        End If
        bChecking = True
        
        m_editIndex = grdEditParameters.CurrentCell.RowNumber


        t_edtPara = m_editParameters(m_editIndex)
        SelectEditParameter(t_edtPara)
        t_matchid = m_ParametersMatchs.GetMatchID(t_edtPara)
        t_matchPara = m_MatchParameters(m_matchIndex)

        ' Pairing is offered only when neither side is paired: Associate then needs an IN edit
        ' parameter and a non-default match row, and Disassociate is off.
        t_editid = m_ParametersMatchs.GetEditID(t_matchPara)
            ''If the selected parameter is not matched and the match parameter is not selected
        If ((Not t_edtPara Is Nothing) AndAlso (Not t_matchPara Is Nothing) AndAlso (t_matchid = "")) And (t_editid = "") Then
            ''If the selected parameter is IN
            If t_edtPara.Direction Is Nothing Then
                cmdAssociate.Enabled = False
            ElseIf t_edtPara.Direction.ToUpper = "IN" Then
                cmdAssociate.Enabled = Not t_matchPara.IsDefault
            Else
                cmdAssociate.Enabled = False
            End If
            cmdDisassociate.Enabled = False
        Else
            ' Otherwise the word is selected in the text and the paired match row, if any, is made
            ' current; Disassociate is offered only for a paired IN parameter.
            SelectDisplaytext(Parameter2KNword(t_edtPara))
            t_matchPara = m_MatchParameters(m_ParametersMatchs.GetMatchID(t_edtPara))
            SelectMatchParameter(t_matchPara)
            m_editIndex = grdEditParameters.CurrentCell.RowNumber
            If (Not t_edtPara Is Nothing) And (Not t_matchPara Is Nothing) Then
                cmdAssociate.Enabled = False
                If t_edtPara.Direction Is Nothing Then
                    cmdDisassociate.Enabled = False
                ElseIf t_edtPara.Direction.ToUpper = "IN" Then
                    cmdDisassociate.Enabled = True
                Else
                    cmdDisassociate.Enabled = False
                End If

            Else
                cmdAssociate.Enabled = False
                cmdDisassociate.Enabled = False
            End If
        End If
        bChecking = False
    End Sub

    ''' <summary>
    ''' Finds the row with this ID and makes it the match grid's current cell, which raises its
    ''' CurrentCellChanged and so HighLight. An empty ID sets the index to -1; an ID not found
    ''' leaves m_matchIndex as it was.
    ''' </summary>
    Private Sub SelectMatchParameter(ByVal in_matchID As String)
        ''First find the index of the para
        If in_matchID = "" Then
            m_matchIndex = -1
        Else
            For aRow As Integer = 0 To m_MatchParameters.Count - 1
                If m_MatchParameters(aRow).ID = in_matchID Then
                    m_matchIndex = aRow
                    Exit For
                End If
            Next
        End If
        ''Set Current Cell
        If (Not m_matchIndex = -1) And Not (grdMatchParameters.CurrentCell.RowNumber = m_matchIndex) Then
            grdMatchParameters.CurrentCell = New DataGridCell(m_matchIndex, grdMatchParameters.CurrentCell.ColumnNumber)
        Else
            grdMatchParameters.ResetSelectionBackColor()
        End If
        ' Refresh reruns CheckValueEnable2 so the highlight follows m_matchIndex.
        grdMatchParameters.Refresh()
    End Sub
    Private Sub SelectMatchParameter(ByVal in_matchParameter As KNParameter)
        If in_matchParameter Is Nothing Then
            SelectMatchParameter("")
        Else
            SelectMatchParameter(in_matchParameter.ID)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the match version, this moves only the painted highlight through m_editIndex and
    ''' never the grid's current cell; an ID not found leaves the index as it was.
    ''' </summary>
    Private Sub SelectEditParameter(ByVal in_editID As String)
        ''First find the index of the para
        If in_editID = "" Then
            m_editIndex = -1
            grdEditParameters.ResetSelectionBackColor()
        Else
            For aRow As Integer = 0 To m_editParameters.Count - 1
                If m_editParameters(aRow).ID = in_editID Then
                    m_editIndex = aRow
                    Exit For
                End If
            Next
        End If
    
        grdEditParameters.Refresh()
	End Sub
    Private Sub SelectEditParameter(ByVal in_editParameter As KNParameter)
        If in_editParameter Is Nothing Then
            SelectEditParameter("")
        Else
            SelectEditParameter(in_editParameter.ID)
        End If
    End Sub
    ''' <summary>
    ''' Follows the caret in the text: the word under it is selected whole and its parameter
    ''' highlighted in both grids. Buttons are turned off first; Disassociate comes back only for a
    ''' paired word, and Associate stays off here.
    ''' </summary>
    Private Sub txtDisplayText_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDisplayText.SelectionChanged
        Static bChecking As Boolean = False
        Dim t_knword As KNStringWord
        t_knword = KNwordInString(txtDisplayText.SelectionStart)
        cmdAssociate.Enabled = False
        cmdDisassociate.Enabled = False

        ' SelectDisplaytext changes the selection, which raises this event again; the static flag
        ' makes that nested call only turn the buttons off before the outer call finishes.
        If Not bChecking Then
            bChecking = True
            m_currentWord = t_knword
            SelectDisplaytext(t_knword)
            If Not t_knword Is Nothing Then
                SelectEditParameter(t_knword.Parameter)
                If t_knword.Parameter Is Nothing Then
                    SelectMatchParameter("")
                Else
                    SelectMatchParameter(m_ParametersMatchs.GetMatchID(t_knword.Parameter.ID))
                    If m_ParametersMatchs.GetMatchID(t_knword.Parameter.ID) <> "" Then
                        cmdDisassociate.Enabled = True
                    End If
                End If

            Else
                SelectEditParameter("")
                SelectMatchParameter("")
            End If
            bChecking = False
        End If
    End Sub

    ''' <summary>
    ''' For a word, selects it from rtfindex over its trimmed length, touching the selection only
    ''' when it differs. Without a word, a caret on a non-space character moves to the start, and a
    ''' caret already at 0 with nothing selected is left alone.
    ''' </summary>
    Private Sub SelectDisplaytext(ByVal in_word As KNStringWord)
        If in_word Is Nothing Then
            If txtDisplayText.SelectionStart = 0 And txtDisplayText.SelectionLength = 0 Then
                Exit Sub
            End If
            If txtDisplayText.SelectionStart < txtDisplayText.Text.Length - 1 Then
                If txtDisplayText.Text.Substring(txtDisplayText.SelectionStart, 1) <> " " Then
                    txtDisplayText.SelectionStart = 0
                    txtDisplayText.SelectionLength = 0
                End If
            End If
        Else
            If txtDisplayText.SelectionStart <> in_word.rtfindex Then
                txtDisplayText.SelectionStart = in_word.rtfindex
                txtDisplayText.SelectionLength = in_word.word.Trim.Length
            Else
                If txtDisplayText.SelectionLength <> in_word.word.Trim.Length Then
                    txtDisplayText.SelectionLength = in_word.word.Trim.Length
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the first word whose span from rtfindex over its trimmed length holds the position,
    ''' e.g. "abc " at rtfindex 10 covers 10 to 12; positions on spaces give Nothing.
    ''' </summary>
    Private Function KNwordInString(ByVal index As Integer) As KNStringWord
        For Each word As KNStringWord In m_Allwords
            If word.rtfindex <= index Then
                If word.rtfindex + Len(word.word.Trim) > index Then
                    Return word
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' First word that refers to a parameter with the same ID, or Nothing.
    ''' </summary>
    Private Function Parameter2KNword(ByVal in_Parameter As KNParameter) As KNStringWord
        If in_Parameter Is Nothing Then
            Parameter2KNword = Nothing
            Exit Function
        End If
        For Each aStrword As KNStringWord In m_Allwords
            If Not aStrword.Parameter Is Nothing Then
                If aStrword.Parameter.ID = in_Parameter.ID Then
                    Return aStrword

                End If
            End If
        Next
        Return Nothing
    End Function
	''' <summary>
	''' Row of the edit parameter with this ID, or -1 when it is absent or Nothing.
	''' </summary>
	Private Function ReturnParameterRow(ByVal in_parameter As KNParameter) As Integer
        If in_parameter Is Nothing Then
            ReturnParameterRow = -1
        Else
            For aRow As Integer = 0 To m_editParameters.Count - 1
                If m_editParameters(aRow).ID = in_parameter.ID Then
                    Return aRow
                End If
            Next
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Next free numeric suffix: the part after the last dot of each name is read as a number and
    ''' the largest plus one returned, e.g. "Width.2", "Depth.5" and "Height" give 6; with no
    ''' numeric suffix the result is 1.
    ''' </summary>
    Private Function ParameterNextSerial(ByVal in_Parameters As KNParameters) As Integer
        On Error Resume Next
        Dim maxvalue As Integer = 0
        Dim nameVector As String()
        Dim serial As String
        For Each aPara As KNParameter In in_Parameters
            If Not aPara Is Nothing Then
                nameVector = aPara.Name.Split("."c)
                serial = nameVector(UBound(nameVector))
                If IsNumeric(serial) And (Integer.Parse(serial) > maxvalue) Then
                    maxvalue = Integer.Parse(serial)
                End If
            End If
        Next
        Return maxvalue + 1
    End Function
    ''' <summary>
    ''' Asks first, then rebuilds the lists and pairs from the stored text and clears both grid
    ''' highlights.
    ''' </summary>
    Private Sub cmdRevert_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRevert.Click
        If KNMsgBox("RevertChangesYesNo", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
            SetupFormData()
            SelectEditParameter("")
            SelectMatchParameter("")
        End If
    End Sub

    ''' <summary>
    ''' Pairs the current edit row with the current match row, gives the edit parameter the match's
    ''' name and recolours the text so the word shows as linked.
    ''' </summary>
    Private Sub cmdAssociate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAssociate.Click
        Dim t_matchPara As KNParameter = m_MatchParameters(m_matchIndex)
        Dim t_editPara As KNParameter = m_editParameters(m_editIndex)
        m_ParametersMatchs.AddMatch(t_editPara.ID, t_matchPara.ID)
        t_editPara.Name = t_matchPara.Name
        GenerateDisplayText()
        SelectEditParameter(t_editPara)
        SelectMatchParameter(t_matchPara)
        cmdAssociate.Enabled = False
        cmdDisassociate.Enabled = True

    End Sub

    ''' <summary>
    ''' Removes the current edit row's pair and renames it with a fresh ".n" suffix so it no longer
    ''' shares the match parameter's name, e.g. "Width" becomes "Width.3" when the highest suffix is
    ''' 2.
    ''' </summary>
    Private Sub cmdDisassociate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDisassociate.Click
        Dim t_editPara As KNParameter = m_editParameters(m_editIndex)
        Dim t_matchPara As KNParameter = m_MatchParameters(m_matchIndex)

        If t_editPara Is Nothing Or t_matchPara Is Nothing Then Exit Sub
		m_ParametersMatchs.RemoveMatch(t_editPara.ID)
		t_editPara.Name = t_editPara.Name & "." & ParameterNextSerial(m_editParameters)
		GenerateDisplayText()
		SelectEditParameter(t_editPara)
		SelectMatchParameter("")
		cmdDisassociate.Enabled = False
	End Sub
	Private Sub grdMatchParameters_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdMatchParameters.CurrentCellChanged
		HighLight()
	End Sub
	''' <summary>
	''' Syncs the edit grid, text selection and buttons to the match grid's current row; SetupForm
	''' also calls it once. Default match rows turn both buttons off and stop there.
	''' </summary>
	Private Sub HighLight()
        Static bChecking As Boolean = False
        If bChecking Then Exit Sub
        Dim t_matchPara As KNParameter
        Dim t_editID As String
        Dim t_editPara As KNParameter
        Dim t_matchID As String

		If Not bChecking Then
            ''If they select an empty appending blank at the end. Don't
            ''change the highlight. set the focus to the first
            If grdMatchParameters.CurrentCell.RowNumber = m_MatchParameters.Count - 1 Then
                t_matchPara = m_MatchParameters(m_MatchParameters.Count - 1)
                If Not t_matchPara Is Nothing Then
                    If t_matchPara.Name.Trim = "" AndAlso t_matchPara.Value = "" Then
                        ' Moving to row 0 raises the change event and re-enters this method for
                        ' that row.
                        grdMatchParameters.CurrentCell = New DataGridCell(0, grdMatchParameters.CurrentCell.ColumnNumber)
                        Exit Sub
                    End If
                End If
            End If
			bChecking = True
			m_matchIndex = grdMatchParameters.CurrentCell.RowNumber

			t_matchPara = m_MatchParameters(m_matchIndex)
			If Not t_matchPara Is Nothing Then
                If t_matchPara.IsDefault Then
                    cmdAssociate.Enabled = False
                    cmdDisassociate.Enabled = False
                    bChecking = False
                    Exit Sub
                End If
            End If
            SelectMatchParameter(t_matchPara)
            t_editID = m_ParametersMatchs.GetEditID(t_matchPara)

            ' The edit row is read only when m_editIndex is in range, so with no edit selection
            ' t_editPara stays Nothing and the else branch runs.
            If m_editIndex >= 0 And m_editIndex < m_editParameters.Count Then
                t_editPara = m_editParameters(m_editIndex)
                t_matchID = m_ParametersMatchs.GetMatchID(t_editPara)
            End If
            ''If the selected parameter is not matched and the match parameter is not matched either
            If ((Not t_editPara Is Nothing) AndAlso (Not t_matchPara Is Nothing) AndAlso (t_matchID = "")) And (t_editID = "") Then
                ' Both sides unpaired: Associate is offered only for an IN edit parameter.
                If t_editPara.Direction Is Nothing Then
                    cmdAssociate.Enabled = False
                ElseIf t_editPara.Direction.ToUpper = "IN" Then
                    cmdAssociate.Enabled = True
                Else
                    cmdAssociate.Enabled = False
                End If
                cmdDisassociate.Enabled = False

            Else
                ' Otherwise the edit parameter paired with this match row, found by its ID, is
                ' selected in the grid and in the text.
                t_matchID = m_ParametersMatchs.GetEditID(t_matchPara)
                t_editPara = m_editParameters(t_matchID)
                SelectDisplaytext(Parameter2KNword(t_editPara))
                SelectEditParameter(t_matchID)
                m_matchIndex = grdMatchParameters.CurrentCell.RowNumber
                If (Not t_editPara Is Nothing) And (Not t_matchPara Is Nothing) Then
                    cmdAssociate.Enabled = False
                    If t_editPara.Direction Is Nothing Then
                        cmdDisassociate.Enabled = False
                    ElseIf t_editPara.Direction.ToUpper = "IN" Then
                        cmdDisassociate.Enabled = True
                    Else
                        cmdDisassociate.Enabled = False
                    End If
                Else
                    cmdAssociate.Enabled = False
                    cmdDisassociate.Enabled = False
                End If


            End If
            bChecking = False

        End If
    End Sub

End Class
