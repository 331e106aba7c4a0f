' Shows a side-by-side comparison of two texts in two rich text boxes, striking out removed
' material and highlighting added material. Diff builds two RTF strings in StringBuilders. It then
' either runs a word-level comparison (CompareTextHandle, then TextOutput) or, in Ini mode, walks
' the sections (CompareIniHandle). In Ini mode, sections named in IniSections get a key-value
' comparison (OutputIniHandle) and the rest get the word comparison. Short text pieces become RTF
' fragments through a hidden RichTextBox, and SetSameLines pads the shorter side before each
' section so both boxes stay line-aligned. FileTypeSelect must be set before FromText and ToText,
' because their setters read it.
Imports System.Text
Imports System.Text.RegularExpressions
Imports IniDataSplit

Public Class DralaToControl
    Inherits System.Windows.Forms.UserControl

    Enum fileType
        Text = 0
        Ini = 1
    End Enum
    ''' <summary>
    ''' Hidden converter shared by ConverWord, SetStrike and SetBGColor; each call overwrites its
    ''' text and selection and returns the RTF as a string, so nothing carries over between calls.
    ''' </summary>
    Private m_rtfConv As New RichTextBox
    ''' <summary>
    ''' Times New Roman 10pt in regular and strikeout styles; ConverWord and SetBGColor use the
    ''' regular font, SetStrike the strikeout one.
    ''' </summary>
    Dim m_rtfConvNormalFont As New Font("Times New Roman", 10, FontStyle.Regular, GraphicsUnit.Point, 0)
    Dim m_rtfConvStrikeoutFont As New Font("Times New Roman", 10, FontStyle.Strikeout, GraphicsUnit.Point, 0)

    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    'file type property
    <System.ComponentModel.DescriptionAttribute("Please select compare type.")> _
    Public Property FileTypeSelect() As fileType
        Get
            Return CType(m_fileType, fileType)
        End Get
        Set(ByVal Value As fileType)
            ' Stored as an Integer; the rest of the class tests for the value 1 to mean Ini mode.
            m_fileType = CInt(Value)
        End Set
    End Property

    'control space property
    <System.ComponentModel.DescriptionAttribute("Please set pixel between two box.")> _
    Public Property ControlSpace() As Integer
        Get
            Return m_ControlSpace
        End Get
        Set(ByVal Value As Integer)
            m_ControlSpace = Value
            ' Re-runs the layout at once; the resize handler does not read sender or e, so Nothing
            ' is enough.
            Call DralaToControl_Resize(Nothing, Nothing)
        End Set
    End Property

    'scroll sync property
    <System.ComponentModel.DescriptionAttribute("Please select scroll-sync state.")> _
    Public Property ScrollSync() As Boolean
        Get
            Return m_ScrollSync
        End Get
        Set(ByVal Value As Boolean)
            m_ScrollSync = Value
        End Set
    End Property

    'INI sections property
    <System.ComponentModel.DescriptionAttribute("Please set Ini sections(key=value), If there are more than one,Please use comma to separate.")> _
    Public Property IniSections() As String
        Get
            Return m_IniSections
        End Get
        Set(ByVal Value As String)
            m_IniSections = Value
        End Set
    End Property

    'control's border
    <System.ComponentModel.DescriptionAttribute("Please set control's border.")> _
    Public Property BorderSpace() As Integer
        Get
            Return m_BorderSpace
        End Get
        Set(ByVal Value As Integer)
            m_BorderSpace = Value
            Call DralaToControl_Resize(Nothing, Nothing)
        End Set
    End Property

    'from text property
    <System.ComponentModel.DescriptionAttribute("Please set previous data.")> _
    Public Property FromText() As String
        Get
            Return m_FromText
        End Get
        Set(ByVal Value As String)
            ' The file type is read at the moment the text is assigned, so FileTypeSelect must be
            ' set first. In Ini mode a line break is added in front of the text.
            If m_fileType = 1 Then
                Value = ControlChars.NewLine & Value.Replace(ControlChars.NewLine, vbLf).Replace(vbCr, vbLf).Replace(vbLf, ControlChars.NewLine)
            End If
            ' Normalizes every line ending to CRLF: CRLF becomes LF, a lone CR becomes LF, then
            ' each LF becomes CRLF, so "a<CR>b" ends as "a<CRLF>b<CRLF>" once the trailing CRLF is
            ' appended. Replacing CRLF first keeps it from turning into two breaks.
            m_FromText = Value.Replace(ControlChars.NewLine, vbLf).Replace(vbCr, vbLf).Replace(vbLf, ControlChars.NewLine) & ControlChars.NewLine
        End Set
    End Property

    'to text property
    <System.ComponentModel.DescriptionAttribute("Please set changed data.")> _
    Public Property ToText() As String
        Get
            Return m_ToText
        End Get
        Set(ByVal Value As String)
            If m_fileType = 1 Then
                Value = ControlChars.NewLine & Value.Replace(ControlChars.NewLine, vbLf).Replace(vbCr, vbLf).Replace(vbLf, ControlChars.NewLine)
            End If
            ' Same normalization and trailing CRLF as FromText.
            m_ToText = Value.Replace(ControlChars.NewLine, vbLf).Replace(vbCr, vbLf).Replace(vbLf, ControlChars.NewLine) & ControlChars.NewLine
        End Set
    End Property

    'HighlightColor property
    <System.ComponentModel.DescriptionAttribute("Please set highlight color.")> _
    Public Property HighlightColor() As System.Drawing.Color
        Get
            Return m_HighlightColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            ' Read by Diff when it writes the From side's colour table.
            m_HighlightColor = Value
        End Set
    End Property

    'from visible property
    <System.ComponentModel.DescriptionAttribute("Please select from text visible.")> _
       Public Property FromVisible() As Boolean
        Get
            Return m_FromVisible
        End Get
        Set(ByVal Value As Boolean)
            m_FromVisible = Value
            ' Visibility changes re-run the layout so the remaining box can take the whole width.
            Call DralaToControl_Resize(Nothing, Nothing)
        End Set
    End Property

    'to visible property
    <System.ComponentModel.DescriptionAttribute("Please select to text visible.")> _
    Public Property ToVisible() As Boolean
        Get
            Return m_ToVisible
        End Get
        Set(ByVal Value As Boolean)
            m_ToVisible = Value
            Call DralaToControl_Resize(Nothing, Nothing)
        End Set
    End Property

    'Zoom property
    <System.ComponentModel.DescriptionAttribute("Set to text visible.")> _
    Public WriteOnly Property ZoomFactor() As Integer
        Set(ByVal Value As Integer)
            ' The value is a percentage: 150 gives a zoom of 1.5 on both boxes.
            FromTextBox.ZoomFactor = Value / 100
            ToTextBox.ZoomFactor = Value / 100
        End Set
    End Property

    'main diff method
    Public Sub Diff()
        ' Empties both boxes so the final SelectedRtf assignments insert into empty controls, and
        ' starts fresh builders that every later helper appends to.
        FromTextBox.Text = ""
        ToTextBox.Text = ""
        sb_FromTextbox = New StringBuilder()
        sb_ToTextbox = New StringBuilder()

        ' Each side opens an RTF document with a Times New Roman font table; only the From side
        ' also gets a colour table, holding HighlightColor as entry 1.
        sb_FromTextbox.Append("{\rtf1\ansi\ansicpg932\deff0\deflang1033\deflangfe1041{\fonttbl{\f0\fnil\fcharset0 Times New Roman;}{\f1\fnil Times New Roman;}}")
        sb_FromTextbox.Append("{\colortbl;\red" + m_HighlightColor.R.ToString() + "\green" + m_HighlightColor.G.ToString() + "\blue" + m_HighlightColor.B.ToString() + ";}")

        sb_ToTextbox.Append("{\rtf1\ansi\ansicpg932\deff0\deflang1033\deflangfe1041{\fonttbl{\f0\fnil\fcharset0 Times New Roman;}{\f1\fnil Times New Roman;}}")

        Try
            ' Ini mode walks the sections; any other type diffs the whole texts as one block with
            ' no heading.
            If m_fileType = 1 Then
                CompareIniHandle()
            Else
                Call CompareTextHandle("", m_FromText, m_ToText)
            End If

            ' The accumulated RTF is loaded into the boxes once at the end; SetSameLines may have
            ' loaded and cleared them in between, but only to count lines.
            FromTextBox.SelectedRtf = sb_FromTextbox.ToString()
            ToTextBox.SelectedRtf = sb_ToTextbox.ToString()
        Catch ex As Exception
            ' Rethrows unchanged, so callers see any error raised by the comparison helpers.
            Throw
        End Try
    End Sub

    '-----------------------------------------------------------------------
    'Function name	    : スプリットする場合
    '-----------------------------------------------------------------------
    Public Sub CompareIniHandle()
        ' Public, but it appends to the builders that Diff creates and starts with RTF headers, so
        ' it only works when called through Diff.
        Dim i As Integer
        Dim strFromSectionValue As String
        Dim strToSectionValue As String

        Try
            ' Makes sure each text ends with CRLF before its sections are split out.
            If Strings.Right(m_FromText, 2) <> vbCrLf Then m_FromText &= vbCrLf
            If Strings.Right(m_ToText, 2) <> vbCrLf Then m_ToText &= vbCrLf

            ' Both header collections are kept in fields because CheckToSection and
            ' OutputLeftSetion read them. Only sections found in the From text drive this loop;
            ' sections found only in the To text are added afterwards by OutputLeftSetion.
            AryFromText = iniDataSplit.getsectionsname(m_FromText)
            AryToText = iniDataSplit.getsectionsname(m_ToText)


            For i = 0 To AryFromText.Count - 1
                ' Sections whose header matches a name in IniSections get the key-value
                ' comparison, and the others get the word comparison. Either way, SetSameLines
                ' first pads the shorter side so the section starts on the same line in both
                ' boxes.
                If Flagcheck(AryFromText.Item(i).ToString()) Then
                    '値を判定する
                    Call SetSameLines()
                    strFromSectionValue = iniDataSplit.getsectionstring(m_FromText, AryFromText.Item(i).ToString())
                    ' True when the section exists in both texts.
                    If CheckToSection(AryFromText.Item(i).ToString()) Then
                        '{}を入れない対応
                        If Trim(strFromSectionValue.Replace(vbCrLf, "")) <> "" Then
                            strToSectionValue = iniDataSplit.getsectionstring(m_ToText, AryFromText.Item(i).ToString())
                            ' When both bodies have content, the key-value diff runs on each with
                            ' a leading CRLF, and OutputIniHandle lays out its result. Remove(0,
                            ' 2) drops the first two characters of the header match before it is
                            ' shown. If the To body is empty, the header goes to both sides and
                            ' the whole From body is struck out.
                            If Trim(strToSectionValue.Replace(vbCrLf, "")) <> "" Then
                                '２つ対応
                                m_keyValueDiff.diff(vbCrLf & strFromSectionValue, vbCrLf & strToSectionValue)
                                Call OutputIniHandle(AryFromText.Item(i).ToString().Remove(0, 2))
                            Else
                                sb_FromTextbox.Append(ConverWord("" + AryFromText.Item(i).ToString().Remove(0, 2)))
                                sb_FromTextbox.Append(SetStrike("" + strFromSectionValue))
                                sb_ToTextbox.Append(ConverWord(AryFromText.Item(i).ToString().Remove(0, 2)))
                            End If
                        Else
                            ' Empty From body: the header goes to both sides, and the To body is
                            ' shown plainly on the To side and highlighted on the From side as
                            ' added text.
                            sb_FromTextbox.Append(ConverWord("" + AryFromText.Item(i).ToString().Remove(0, 2)))
                            strToSectionValue = IniDataSplit.getsectionstring(m_ToText, AryFromText.Item(i).ToString())
                            sb_ToTextbox.Append(ConverWord("" + AryFromText.Item(i).ToString().Remove(0, 2)))
                            sb_ToTextbox.Append(ConverWord("" + strToSectionValue))
                            sb_FromTextbox.Append(SetBGColor(strToSectionValue))

                        End If
                    Else
                        ' Section missing from the To text: header and body are struck out on the
                        ' From side only; the To side gets nothing here and is padded by the next
                        ' SetSameLines.
                        sb_FromTextbox.Append(SetStrike("" + AryFromText.Item(i).ToString().Remove(0, 2) + strFromSectionValue))
                    End If
                Else
                    Call SetSameLines()

                    strFromSectionValue = IniDataSplit.getsectionstring(m_FromText, AryFromText.Item(i).ToString())
                    If CheckToSection(AryFromText.Item(i).ToString()) Then
                        strToSectionValue = IniDataSplit.getsectionstring(m_ToText, AryFromText.Item(i).ToString())
                        If strFromSectionValue.Replace(vbCrLf, "").Trim() <> "" Then
                            ' Word-level comparison of the two section bodies; CompareTextHandle
                            ' writes the header to both sides first.
                            Call CompareTextHandle(AryFromText.Item(i).ToString().Remove(0, 2), strFromSectionValue, strToSectionValue)
                        Else
                            '２はセクションがない対応
                            sb_FromTextbox.Append(ConverWord("" + AryFromText.Item(i).ToString().Remove(0, 2)))
                            ' Same layout as the empty-body case of the key-value branch.
                            strToSectionValue = IniDataSplit.getsectionstring(m_ToText, AryFromText.Item(i).ToString())
                            sb_ToTextbox.Append(ConverWord("" + AryFromText.Item(i).ToString().Remove(0, 2) + strToSectionValue))
                            sb_FromTextbox.Append(SetBGColor(strToSectionValue))

                        End If
                    Else
                        ' As in the key-value branch, a section missing from the To text is struck
                        ' out on the From side.
                        sb_FromTextbox.Append(SetStrike(AryFromText.Item(i).ToString().Remove(0, 2) + strFromSectionValue))
                    End If
                End If

            Next


            ' Aligns the sides after the last From section, before the To-only sections are
            ' appended.
            Call SetSameLines()
            Call OutputLeftSetion()
        Catch

            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Lays out one key-value section from m_keyValueDiff's result arrays, where row 0 is the key, row 1
    ''' the value and row 2 a status of "S", "D" or "I".
    ''' </summary>
    Private Sub OutputIniHandle(ByVal i_strSectionName As String)
        Dim lngLeftText As Long
        Dim intDiffPos As Integer
        Dim keyValueDiff As CKeyValueDiff
        Dim lngFromRecCount As Long
        Dim lngToRecCount As Long
        Dim lngOriFromTextLength As Long

        Try
            lngOriFromTextLength = Len(FromTextBox.Text)
            sb_FromTextbox.Append(ConverWord(i_strSectionName))
            sb_ToTextbox.Append(ConverWord(i_strSectionName))
            keyValueDiff = m_keyValueDiff
            ' UBound on dimension 2 gives the last row index of each result, so a result with
            ' three rows gives 2.
            lngFromRecCount = UBound(keyValueDiff.AryFromText, 2)
            lngToRecCount = UBound(keyValueDiff.AryToText, 2)
            ' intDiffPos ends as the index of the last row in the leading run whose status is "S"
            ' or "D", or stays -1 if the first row is neither.
            intDiffPos = -1

            ' The run is measured on whichever array has more rows. Example: statuses S, D, I, S
            ' give intDiffPos = 1, so rows 0 and 1 are printed side by side and only rows from 2
            ' on are checked for "I".
            If lngFromRecCount >= lngToRecCount Then
                For lngLeftText = 0 To lngFromRecCount
                    If keyValueDiff.AryFromText(2, lngLeftText) <> "S" And keyValueDiff.AryFromText(2, lngLeftText) <> "D" Then
                        Exit For
                    End If
                    intDiffPos += 1
                Next lngLeftText
            Else
                For lngLeftText = 0 To lngToRecCount
                    If keyValueDiff.AryToText(2, lngLeftText) <> "S" And keyValueDiff.AryToText(2, lngLeftText) <> "D" Then
                        Exit For
                    End If
                    intDiffPos += 1
                Next lngLeftText
            End If

            If intDiffPos > -1 Then
                ' Rows in the leading run are written to both sides in step, using the same row
                ' number in both arrays, with the status always taken from the From array.
                For lngLeftText = 0 To intDiffPos
                    Select Case (keyValueDiff.AryFromText(2, lngLeftText))
                        ' Unchanged entry: key=value, or just the value when the key is blank, on
                        ' both sides; rows with an empty value are left out. The To side prints
                        ' the From array's key and value and only tests that the To value is
                        ' non-empty.
                        Case "S"
                            With sb_FromTextbox
                                If keyValueDiff.AryFromText(1, lngLeftText) <> "" Then
                                    If Trim(keyValueDiff.AryFromText(0, lngLeftText)) <> "" Then
                                        .Append(ConverWord("" & keyValueDiff.AryFromText(0, lngLeftText) & "=" & keyValueDiff.AryFromText(1, lngLeftText) & vbCrLf))
                                    Else
                                        .Append(ConverWord("" & keyValueDiff.AryFromText(1, lngLeftText) & vbCrLf))
                                    End If
                                End If
                            End With
                            With sb_ToTextbox
                                If keyValueDiff.AryToText(1, lngLeftText) <> "" Then
                                    If Trim(keyValueDiff.AryFromText(0, lngLeftText)) <> "" Then
                                        .Append(ConverWord("" & keyValueDiff.AryFromText(0, lngLeftText) & "=" & keyValueDiff.AryFromText(1, lngLeftText) & vbCrLf))
                                    Else
                                        .Append(ConverWord("" & keyValueDiff.AryFromText(1, lngLeftText) & vbCrLf))
                                    End If
                                End If
                            End With
                        ' Changed entry: the From side shows key=, the old value struck out, a
                        ' space and the new value highlighted. The To side shows key=new value in
                        ' plain text, or only the key when the new value is empty.
                        Case "D"
                            With sb_FromTextbox

                                If keyValueDiff.AryFromText(0, lngLeftText) <> "" Then
                                    .Append(ConverWord("" & keyValueDiff.AryFromText(0, lngLeftText) & "="))
                                    If keyValueDiff.AryFromText(1, lngLeftText) <> "" Then
                                        .Append(SetStrike("" & keyValueDiff.AryFromText(1, lngLeftText)))

                                        .Append(ConverWord(" "))
                                    End If
                                    If keyValueDiff.AryToText(1, lngLeftText) <> "" Then
                                        .Append(SetBGColor("" & keyValueDiff.AryToText(1, lngLeftText) & vbCrLf))


                                    Else
                                        .Append(ConverWord(vbCrLf))
                                    End If
                                Else
                                    ' With no From key, only the new value is highlighted on the
                                    ' From side.
                                    If keyValueDiff.AryToText(1, lngLeftText) <> "" Then
                                        .Append(SetBGColor("" & keyValueDiff.AryToText(1, lngLeftText) & vbCrLf))
                                    End If
                                End If

                            End With

                            With sb_ToTextbox

                                If keyValueDiff.AryToText(0, lngLeftText) <> "" Then
                                    If keyValueDiff.AryToText(1, lngLeftText) <> "" Then
                                        .Append(ConverWord("" & keyValueDiff.AryToText(0, lngLeftText) & "=" & keyValueDiff.AryToText(1, lngLeftText) & vbCrLf))
                                    Else
                                        .Append(ConverWord("" & keyValueDiff.AryToText(0, lngLeftText) & vbCrLf))
                                    End If
                                Else
                                    If keyValueDiff.AryToText(1, lngLeftText) <> "" Then
                                        .Append(ConverWord("" & keyValueDiff.AryToText(1, lngLeftText) & vbCrLf))
                                    End If
                                End If

                            End With

                    End Select
                Next lngLeftText
            End If


            ' Rows after the run that are marked "I" in the From result are struck out on the From
            ' side only.
            If lngFromRecCount > intDiffPos Then
                For lngLeftText = intDiffPos + 1 To lngFromRecCount
                    If keyValueDiff.AryFromText(2, lngLeftText) = "I" And keyValueDiff.AryFromText(1, lngLeftText) <> "" Then
                        If Trim(keyValueDiff.AryFromText(0, lngLeftText)) <> "" Then
                            sb_FromTextbox.Append(SetStrike("" & keyValueDiff.AryFromText(0, lngLeftText) & "=" & keyValueDiff.AryFromText(1, lngLeftText) & vbCrLf))
                        Else
                            sb_FromTextbox.Append(SetStrike("" & keyValueDiff.AryFromText(1, lngLeftText) & vbCrLf))
                        End If
                    End If
                Next lngLeftText
            End If

            ' Rows after the run that are marked "I" in the To result are written plainly on the
            ' To side and highlighted on the From side, so the From box shows both removed and
            ' added entries.
            If lngToRecCount > intDiffPos Then
                For lngLeftText = intDiffPos + 1 To lngToRecCount
                    If keyValueDiff.AryToText(2, lngLeftText) = "I" And keyValueDiff.AryToText(1, lngLeftText) <> "" Then
                        If Trim(keyValueDiff.AryToText(0, lngLeftText)) <> "" Then
                            sb_ToTextbox.Append(ConverWord("" & keyValueDiff.AryToText(0, lngLeftText) & "=" & keyValueDiff.AryToText(1, lngLeftText) & vbCrLf))
                            sb_FromTextbox.Append(SetBGColor("" & keyValueDiff.AryToText(0, lngLeftText) & "=" & keyValueDiff.AryToText(1, lngLeftText) & vbCrLf))
                        Else
                            sb_ToTextbox.Append(ConverWord("" & keyValueDiff.AryToText(1, lngLeftText) & vbCrLf))
                            sb_FromTextbox.Append(SetBGColor("" & keyValueDiff.AryToText(1, lngLeftText) & vbCrLf))
                        End If
                    End If
                Next lngLeftText
            End If
            ' Ends the section with an empty paragraph on the From side only; the next
            ' SetSameLines evens out the To side.
            sb_FromTextbox.Append("{\par}")

            ' オブジェクトの解放
            keyValueDiff = Nothing

        Catch
            Throw
        End Try
    End Sub

    '-----------------------------------------------------------------------
    'Function name	    : スプリットしない場合
    '-----------------------------------------------------------------------
    Private Sub CompareTextHandle(ByVal i_strSectionName As String, ByVal i_strFrom As String, ByVal i_strTo As String)
        Dim straryFromText() As String
        Dim straryToText() As String

        Dim strptFromText() As String
        Dim strptToText() As String

        Dim strpttempFromText As String
        Dim strpttempToText As String

        Dim lngLeftText As Long
        Dim strDiffInfo As String

        Dim textProcessor As New CTextProcessor

        Try
            ' An empty name means whole-text mode, where no heading is written.
            If i_strSectionName <> "" Then
                sb_FromTextbox.Append(ConverWord(i_strSectionName))
                sb_ToTextbox.Append(ConverWord(i_strSectionName))
            End If

            ' From file
            i_strFrom = i_strFrom.Replace(",", " ,")
            ' Makes punctuation its own token: ",", ".", "!" and "?" each get a space in front.
            ' Every CRLF gets a space before it, so the break sticks to the front of the next
            ' word. Spaces are then trimmed and collapsed, and the space after each CRLF is
            ' removed. Example: "Hi, there.<CRLF>Bye" becomes the tokens "Hi", ",", "there", ".",
            ' "<CRLF>Bye".
            i_strFrom = i_strFrom.Replace(".", " .")
            i_strFrom = i_strFrom.Replace("!", " !")
            i_strFrom = i_strFrom.Replace("?", " ?")
            i_strFrom = i_strFrom.Replace(vbCrLf, " " & vbCrLf)
            i_strFrom = Regex.Replace(Trim(i_strFrom), "\ +", " ")
            i_strFrom = i_strFrom.Replace(vbCrLf & " ", vbCrLf)
            i_strFrom = Regex.Replace(i_strFrom, "\ +", " ")
            ' This display array keeps the line breaks. An empty entry is appended at the end, and
            ' the identical-case loops in TextOutput stop just before it.
            straryFromText = i_strFrom.Split(CChar(" "))
            ReDim Preserve straryFromText(UBound(straryFromText) + 1)
            straryFromText(UBound(straryFromText)) = ""

            ' A second token list without line breaks is built for the comparison itself; for the
            ' example above it is "Hi", ",", "there", ".", "Bye".
            i_strFrom = i_strFrom.Replace(vbCrLf, "")
            i_strFrom = Regex.Replace(i_strFrom, "\ +", " ")
            strptFromText = i_strFrom.Split(CChar(" "))

            ' To file
            i_strTo = i_strTo.Replace(",", " ,")
            ' Same tokenization for the new text.
            i_strTo = i_strTo.Replace(".", " .")
            i_strTo = i_strTo.Replace("!", " !")
            i_strTo = i_strTo.Replace("?", " ?")
            i_strTo = i_strTo.Replace(vbCrLf, " " & vbCrLf)
            i_strTo = Regex.Replace(Trim(i_strTo), "\ +", " ")
            i_strTo = i_strTo.Replace(vbCrLf & " ", vbCrLf)
            i_strTo = Regex.Replace(i_strTo, "\ +", " ")
            straryToText = i_strTo.Split(CChar(" "))
            ReDim Preserve straryToText(UBound(straryToText) + 1)
            straryToText(UBound(straryToText)) = ""

            i_strTo = i_strTo.Replace(vbCrLf, "")
            i_strTo = Regex.Replace(i_strTo, "\ +", " ")
            strptToText = i_strTo.Split(CChar(" "))

            ' Non-blank tokens are joined one per line, each ending in CRLF, which is the form
            ' handed to the text processor.
            For lngLeftText = 0 To UBound(strptFromText)
                If Trim(strptFromText(lngLeftText)) <> "" Then
                    strpttempFromText = strpttempFromText & strptFromText(lngLeftText) & vbCrLf
                End If
            Next

            ' The return value of this first call is ignored; the return of the second call, made
            ' with the new text, is the diff script that TextOutput reads.
            textProcessor.ProcessText(strpttempFromText)

            For lngLeftText = 0 To UBound(strptToText)
                If Trim(strptToText(lngLeftText)) <> "" Then
                    strpttempToText = strpttempToText & strptToText(lngLeftText) & vbCrLf
                End If
            Next

            strDiffInfo = textProcessor.ProcessText(strpttempToText)
            ' TextOutput writes the result from the display arrays, which still hold the line
            ' breaks.
            Call TextOutput(strDiffInfo, straryFromText, straryToText)

        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' True when some header in the To text equals the given header exactly, leading line-break
    ''' characters included; found by a linear scan.
    ''' </summary>
    Private Function CheckToSection(ByVal i_SectionName As String) As Boolean
        Dim returnValue As Boolean = False

        For llooptemp2 As Long = 0 To AryToText.Count - 1
            If AryToText.Item(llooptemp2).Value = i_SectionName Then
                returnValue = True
                Exit For
            End If
        Next
        Return returnValue

    End Function

    ''' <summary>
    ''' Appends each To section whose header matches no From header: plain on the To side and
    ''' highlighted on the From side, after aligning lines. Here the header is used whole, without
    ''' dropping its first two characters.
    ''' </summary>
    Private Sub OutputLeftSetion()
        Dim isOutput As Boolean
        Dim o_strSectionValue As String

        If AryToText.Count <> 0 Then
            For llooptemp As Long = 0 To AryToText.Count - 1
                isOutput = False
                For llooptemp1 As Long = 0 To AryFromText.Count - 1
                    If AryToText.Item(llooptemp).Value = AryFromText.Item(llooptemp1).Value Then
                        isOutput = True
                    End If
                Next
                If isOutput = False Then
                    Call SetSameLines()
                    o_strSectionValue = IniDataSplit.getsectionstring(m_ToText, AryToText.Item(llooptemp).ToString())
                    sb_ToTextbox.Append(ConverWord("" + AryToText.Item(llooptemp).ToString() + o_strSectionValue))
                    sb_FromTextbox.Append(SetBGColor("" + AryToText.Item(llooptemp).ToString() + o_strSectionValue))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Loads what has been built so far into the boxes only to count lines, pads the side with
    ''' fewer lines with empty paragraphs, then empties the boxes again. The builders keep
    ''' everything, so each call renders the full text built so far. Example: UBound 4 on From and 7
    ''' on To adds three "{\par}" on the From side; an empty box gives -1, which is raised to 0.
    ''' </summary>
    Private Sub SetSameLines()
        FromTextBox.SelectedRtf = sb_FromTextbox.ToString()
        ToTextBox.SelectedRtf = sb_ToTextbox.ToString()

        Dim llngFromCount As Long = UBound(FromTextBox.Lines)
        Dim llngToCount As Long = UBound(ToTextBox.Lines)

        If llngFromCount < 0 Then
            llngFromCount = 0
        End If
        If llngToCount < 0 Then
            llngToCount = 0
        End If

        If llngFromCount < llngToCount Then
            For li As Long = 1 To llngToCount - llngFromCount
                sb_FromTextbox.Append("{\par}")
            Next
        ElseIf llngFromCount > llngToCount Then
            For li As Long = 1 To llngFromCount - llngToCount
                sb_ToTextbox.Append("{\par}")
            Next
        End If
        FromTextBox.Text = ""
        ToTextBox.Text = ""

    End Sub

    ''' <summary>
    ''' True when the header, with CR and LF removed, equals "[name]" for any name in IniSections
    ''' split on commas. Names are not trimmed, so "A, B" matches "[A]" and "[ B]" but not "[B]".
    ''' With the default "Parameter", only "[Parameter]" matches.
    ''' </summary>
    Private Function Flagcheck(ByVal i_String As String) As Boolean
        Dim returnValue1 As Boolean = False
        Dim IniSectionsArry() As String = IniSections.Split(CChar(","))
        For loop1 As Integer = 0 To UBound(IniSectionsArry)
            If i_String.Replace(vbCr, "").Replace(vbLf, "") = "[" + IniSectionsArry(loop1) + "]" Then
                returnValue1 = True
                Exit For
            End If
        Next
        Return returnValue1
    End Function

    ''' <summary>
    ''' Keeps the opening brace and drops everything up to the font table, turning a full RTF string
    ''' from the converter into a braced group that can be appended inside the document Diff
    ''' started. Example: "{\rtf1\ansi...{\fonttbl..." becomes "{{\fonttbl...". The input must
    ''' contain a font table.
    ''' </summary>
    Private Function RemoveRtfHeader(ByVal in_rtf As String) As String
        Dim idx As Integer = in_rtf.IndexOf("{\fonttbl") - 1
        Return in_rtf.Remove(1, idx)
    End Function

    ''' <summary>
    ''' Turns plain text into an RTF fragment in the regular font; removing "\highlight1" after
    ''' "\pard" keeps the fragment from referring to a highlight colour.
    ''' </summary>
    Private Function ConverWord(ByVal i_str As String) As String
        m_rtfConv.Text = i_str
        m_rtfConv.SelectAll()
        m_rtfConv.SelectionFont = m_rtfConvNormalFont
        ConverWord = RemoveRtfHeader(m_rtfConv.SelectedRtf.Replace("pard\highlight1", "pard"))
    End Function

    ''' <summary>
    ''' Same conversion in the strikeout font, used for removed text.
    ''' </summary>
    Private Function SetStrike(ByVal i_str As String) As String
        m_rtfConv.Text = i_str
        m_rtfConv.SelectAll()
        m_rtfConv.SelectionFont = m_rtfConvStrikeoutFont
        SetStrike = RemoveRtfHeader(m_rtfConv.SelectedRtf.Replace("pard\highlight1", "pard"))
    End Function

    ''' <summary>
    ''' Same conversion with a yellow background, used for added text; unlike the other two
    ''' converters, it keeps the highlight reference.
    ''' </summary>
    Private Function SetBGColor(ByVal i_str As String) As String
        m_rtfConv.Text = i_str
        m_rtfConv.SelectAll()
        m_rtfConv.SelectionFont = m_rtfConvNormalFont
        m_rtfConv.SelectionBackColor = Color.Yellow
        SetBGColor = RemoveRtfHeader(m_rtfConv.SelectedRtf)
    End Function

    ''' <summary>
    ''' Reads the diff script through CText and writes both sides. The line at index 1 is either the
    ''' identical or the changed marker. After the changed marker, "s:N:" copies N tokens on both
    ''' sides, "d:N:" strikes out N From tokens, and "i:" plus a word inserts it. llngFrompos and
    ''' llngTopos are the current positions in the From and To token arrays.
    ''' </summary>
    Private Sub TextOutput(ByVal i_DiffScript As String, ByVal aryFrom() As String, ByVal aryTo() As String)
        Dim lngWork As Long
        Dim lngWork2 As Long
        Dim lngWork3 As Long
        Dim objText As CText

        Dim objTextLine As CTextLine
        Dim objTextLineOld As CTextLine
        Dim strLine As String
        Dim strWork As String
        Dim lngPos As Long
        Dim lngRows As Long
        Dim llngFrompos As Long = 0
        Dim llngTopos As Long = 0

        objText = New CText
        lngWork = 1
        objText.AddText(i_DiffScript, True)
        objTextLine = CType(objText.TextLines(lngWork), CTextLine)
        ' Each line's last two characters, its CRLF, are removed before comparing.
        strLine = objTextLine.LineText.Remove(Len(objTextLine.LineText) - 2, 2)

        If strLine = csIdentical Then
            ' Identical texts: each token is written plainly, followed by a space unless the next
            ' token contains ",", ".", "!" or "?". Example: "Hi", ",", "there", ".", "" gives "Hi,
            ' there.".
            For lngWork = 0 To UBound(aryFrom) - 1
                ' Is it last Array
                If lngWork <> (UBound(aryFrom) - 1) Then

                    ' Is it last word
                    If aryFrom(lngWork + 1).LastIndexOf(",") = -1 And aryFrom(lngWork + 1).LastIndexOf(".") = -1 And aryFrom(lngWork + 1).LastIndexOf("!") = -1 And aryFrom(lngWork + 1).LastIndexOf("?") = -1 Then
                        sb_FromTextbox.Append(ConverWord(aryFrom(lngWork) + " "))

                    Else
                        sb_FromTextbox.Append(ConverWord(aryFrom(lngWork)))
                    End If
                Else
                    sb_FromTextbox.Append(ConverWord(aryFrom(lngWork)))

                End If
            Next


            For lngWork = 0 To UBound(aryTo) - 1
                ' Is it last Array
                If lngWork <> (UBound(aryTo) - 1) Then

                    ' Is it last word
                    If aryTo(lngWork + 1).LastIndexOf(",") = -1 And aryTo(lngWork + 1).LastIndexOf(".") = -1 And aryTo(lngWork + 1).LastIndexOf("!") = -1 And aryTo(lngWork + 1).LastIndexOf("?") = -1 Then
                        sb_ToTextbox.Append(ConverWord(aryTo(lngWork) + " "))
                    Else
                        sb_ToTextbox.Append(ConverWord(aryTo(lngWork)))
                    End If
                Else
                    sb_ToTextbox.Append(ConverWord(aryTo(lngWork)))
                End If
            Next

            Exit Sub
        ElseIf strLine = csChanged Then

            ' Instructions start at index 2, right after the marker line.
            For lngWork = 2 To objText.TextLines.Count - 1
                ' 次行を
                objTextLine = CType(objText.TextLines(lngWork), CTextLine)
                strLine = objTextLine.LineText.Remove(Len(objTextLine.LineText) - 2, 2)

                Select Case (Strings.Left(strLine, 2))

                    Case csSkip
                        ' The count sits between the prefix and the next colon: for "s:12:", InStr
                        ' finds the colon at 5 and Mid reads the two characters "12".
                        lngPos = InStr(3, strLine, ":")
                        lngRows = CLng(Mid(strLine, 3, lngPos - 3))

                        ' Skipped tokens are equal on both sides, so both positions move forward
                        ' together, with the same spacing rule as the identical case; a token at
                        ' the last array index is not written.
                        For lngWork2 = 1 To lngRows
                            If Strings.Right(Trim(aryFrom(llngFrompos)), 2) <> vbCrLf Then
                                If llngFrompos < UBound(aryFrom) Then
                                    If aryFrom(llngFrompos + 1).LastIndexOf(",") = -1 And aryFrom(llngFrompos + 1).LastIndexOf(".") = -1 And aryFrom(llngFrompos + 1).LastIndexOf("!") = -1 And aryFrom(llngFrompos + 1).LastIndexOf("?") = -1 Then
                                        sb_FromTextbox.Append(ConverWord(aryFrom(llngFrompos) + " "))
                                    Else
                                        sb_FromTextbox.Append(ConverWord(aryFrom(llngFrompos)))
                                    End If
                                End If
                            Else
                                sb_FromTextbox.Append(ConverWord(aryFrom(llngFrompos)))
                            End If


                            If Strings.Right(Trim(aryTo(llngTopos)), 2) <> vbCrLf Then
                                ' Is it last word
                                If llngTopos < UBound(aryTo) Then
                                    If aryTo(llngTopos + 1).LastIndexOf(",") = -1 And aryTo(llngTopos + 1).LastIndexOf(".") = -1 And aryTo(llngTopos + 1).LastIndexOf("!") = -1 And aryTo(llngTopos + 1).LastIndexOf("?") = -1 Then
                                        sb_ToTextbox.Append(ConverWord(aryTo(llngTopos) + " "))
                                    Else
                                        sb_ToTextbox.Append(ConverWord(aryTo(llngTopos)))
                                    End If
                                End If
                            Else
                                sb_ToTextbox.Append(ConverWord(aryTo(llngTopos)))
                            End If

                            llngFrompos = llngFrompos + 1
                            llngTopos = llngTopos + 1
                        Next

                    Case csDelete
                        lngPos = InStr(3, strLine, ":")
                        lngRows = CLng(Mid(strLine, 3, lngPos - 3))

                        ' Each deleted From token is struck out. A struck space follows it except
                        ' before punctuation, and after the last deleted token the space is plain
                        ' so the strikeout ends at the word. Only the From position moves.
                        For lngWork2 = 1 To lngRows
                            sb_FromTextbox.Append(SetStrike(aryFrom(llngFrompos)))
                            If lngWork2 < lngRows Then
                                If llngFrompos < UBound(aryFrom) Then
                                    If aryFrom(llngFrompos + 1).LastIndexOf(",") = -1 And aryFrom(llngFrompos + 1).LastIndexOf(".") = -1 And aryFrom(llngFrompos + 1).LastIndexOf("!") = -1 And aryFrom(llngFrompos + 1).LastIndexOf("?") = -1 Then

                                        sb_FromTextbox.Append(SetStrike(" "))
                                    End If
                                End If
                            Else
                                If llngFrompos < UBound(aryFrom) Then
                                    If aryFrom(llngFrompos + 1).LastIndexOf(",") = -1 And aryFrom(llngFrompos + 1).LastIndexOf(".") = -1 And aryFrom(llngFrompos + 1).LastIndexOf("!") = -1 And aryFrom(llngFrompos + 1).LastIndexOf("?") = -1 Then

                                        sb_FromTextbox.Append(" ")
                                    End If
                                End If

                            End If
                            llngFrompos = llngFrompos + 1
                        Next
                    Case csInsert
                        '改行の場合
                        If InStr(aryTo(llngTopos), vbCrLf) > 0 Then
                            sb_FromTextbox.Append("{\par}")
                            sb_ToTextbox.Append("{\par}")
                        End If
                        ' The inserted word comes from the instruction after "i:" and is
                        ' highlighted on the From side.
                        sb_FromTextbox.Append(SetBGColor(Mid(strLine, 3)))
                        ' Looks at the next non-empty instruction. If it is another insert, the
                        ' following space is highlighted too, so a run of inserted words shows as
                        ' one block; otherwise the space is plain.
                        For lngWork3 = lngWork + 1 To objText.TextLines.Count - 1
                            objTextLineOld = CType(objText.TextLines(lngWork3), CTextLine)
                            strWork = objTextLineOld.LineText.Remove(Len(objTextLineOld.LineText) - 2, 2)
                            If strWork <> "" Then
                                If strWork.Substring(0, 1) = "i" Then
                                    sb_FromTextbox.Append(SetBGColor(" "))
                                Else
                                    sb_FromTextbox.Append(" ")
                                End If
                                Exit For
                            End If
                        Next
                        ' The To side shows the word plainly with a space; only the To position
                        ' moves.
                        sb_ToTextbox.Append(ConverWord(Mid(strLine, 3) + " "))
                        llngTopos = llngTopos + 1
                End Select
            Next
        End If
    End Sub

    Private Sub DralaToControl_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Dim wid As Integer
        Dim hei As Integer
        Dim locateX As Integer = Location.X
        Dim locateY As Integer = Location.Y

        ' When both boxes are visible, the width left after two borders and the gap is split
        ' evenly. Example: width 410, border 10 and gap 10 give boxes 190 wide, with To starting
        ' at x = 210. With one box visible it fills the inner area; with none, both are hidden.
        If m_FromVisible And m_ToVisible Then
            wid = (Me.Width - m_BorderSpace * 2 - m_ControlSpace) \ 2
            hei = Me.Height - m_BorderSpace * 2

            FromTextBox.Location = New Point(m_BorderSpace, m_BorderSpace)
            FromTextBox.Size = New Size(wid, hei)
            ToTextBox.Location = New Point(wid + m_ControlSpace + m_BorderSpace, m_BorderSpace)
            ToTextBox.Size = New Size(wid, hei)

            FromTextBox.Visible = True
            ToTextBox.Visible = True
        ElseIf m_FromVisible Then
            wid = Me.Width - m_BorderSpace * 2
            hei = Me.Height - m_BorderSpace * 2

            FromTextBox.Location = New Point(m_BorderSpace, m_BorderSpace)
            FromTextBox.Size = New Size(wid, hei)

            ToTextBox.Visible = False
            FromTextBox.Visible = True
        ElseIf m_ToVisible Then
            wid = Me.Width - m_BorderSpace * 2
            hei = Me.Height - m_BorderSpace * 2

            ToTextBox.Location = New Point(m_BorderSpace, m_BorderSpace)
            ToTextBox.Size = New Size(wid, hei)

            FromTextBox.Visible = False
            ToTextBox.Visible = True
        Else
            FromTextBox.Visible = False
            ToTextBox.Visible = False
        End If

        ' Puts the control's own Location back to the value read at the start.
        Me.Location = New Point(locateX, locateY)
    End Sub

    Private Sub DralaToControl_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' ScrollSync is read only here, on load, so changing it later does not add or remove
        ' syncing; when on, both boxes are synced on both scroll bars.
        If ScrollSync Then
            objScrollSync.ScrollBarToSync = ScrollBars.Both
            objScrollSync.AddControl(FromTextBox)
            objScrollSync.AddControl(ToTextBox)
        End If
    End Sub

    'from text variable
    Private m_FromText As String
    'to text variable
    Private m_ToText As String
    'highlight color variable
    Private m_HighlightColor As System.Drawing.Color = Color.Yellow

    'from ini data handle
    Private Const csIdentical As String = ":identical:"
    ''' <summary>
    ''' Markers and instruction prefixes that TextOutput compares against the diff script lines.
    ''' </summary>
    Private Const csChanged As String = ":changed:"

    Private Const csInsert As String = "i:"
    Private Const csDelete As String = "d:"
    Private Const csSkip As String = "s:"

    ''' <summary>
    ''' Section header matches from both texts, filled in CompareIniHandle and read by
    ''' CheckToSection and OutputLeftSetion.
    ''' </summary>
    Private AryFromText As MatchCollection
    Private AryToText As MatchCollection
    ''' <summary>
    ''' Filled by diff() in CompareIniHandle just before OutputIniHandle reads its result arrays, so
    ''' the two calls must stay in that order.
    ''' </summary>
    Private m_keyValueDiff As New CKeyValueDiff
    Private iniDataSplit As New CIniDataSplit

    'File type Variable
    Private m_fileType As Integer = fileType.Ini
    'Control space variable
    Private m_ControlSpace As Integer = 10
    'border variable
    Private m_BorderSpace As Integer = 10
    'Scroll sync variable
    Private m_ScrollSync As Boolean = True
    'INI section variable
    Private m_IniSections As String = "Parameter"

    ''' <summary>
    ''' Scroll synchronizer that the Load handler registers both boxes with.
    ''' </summary>
    Private objScrollSync As New clsRTFScrollSync()

    'from visible variable
    Private m_FromVisible As Boolean = True
    'to visible variable
    Private m_ToVisible As Boolean = True

    'from textbox show string
    Private sb_FromTextbox As System.Text.StringBuilder
    'to textbox show string
    Private sb_ToTextbox As System.Text.StringBuilder

End Class
