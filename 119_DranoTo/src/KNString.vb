' Splits a text into word tokens and treats numeric tokens as parameters: plain numbers, "$" or
' "#" amounts, and numbers followed by a known unit. It ties those tokens to a saved KNParameters
' set so that edited text keeps its parameters. Each saved parameter carries a "|KEY=value"
' Reference string that records its word position, its token text, its unit and its neighbouring
' words. The ParametersSet setter parses these, and the ParameterString setter then matches each
' numeric token in order against them, sorting tokens into a kept list and an added list. Reading
' ParametersSet merges both lists by word position into a fresh KNParameters and rewrites every
' Reference from the current text. ParametersSet must be assigned before ParameterString, as the
' two-argument constructor does, because matching reads the parsed records and only the
' ParametersSet setter clears the kept and added lists.
Option Strict On
Imports System.Runtime.CompilerServices
Public Class KNString
    ''' <summary>
    ''' Working record for one parameter: the Reference tags parsed into fields, the token position
    ''' in index, and the linked KNParameter.
    ''' </summary>
    Private Class KNStringPara
        Public PrevID As String
        Public NextID As String
        Public PrevW1 As String
        Public NextW1 As String
        Public PrevW2 As String
        Public NextW2 As String
        Public ID As String
        Public index As Integer
        Public unit As String
        Public value As String
        Public CountIndex As Integer
        Public Para As KNParameter
    End Class
    Private Class SortByIndexClass
        Implements IComparer
        ''' <summary>
        ''' Orders records by ascending word position; for example, indexes 7 and 3 give 4, so the
        ''' record at 3 comes first.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim xo As KNStringPara = DirectCast(x, KNStringPara)
            Dim yo As KNStringPara = DirectCast(y, KNStringPara)
            Return xo.index - yo.index
        End Function
    End Class
    ''' <summary>
    ''' m_StrParas holds records parsed from the saved parameters, sorted by index. m_KeepParas
    ''' holds those matched in the current text, m_AddParas holds numeric tokens with no match, and
    ''' m_AllWord holds the KNStringWord tokens of the current text.
    ''' </summary>
    Private m_StrParas As New ArrayList
    Private m_String As String
    Private m_AllWord As New ArrayList
    Private m_KeepParas As New ArrayList
    Private m_AddParas As New ArrayList
    ''' <summary>
    ''' Largest numeric name suffix seen so far. NextParaNo raises it before each use, so serials
    ''' keep rising within one parameter set.
    ''' </summary>
    Private m_NextSerial As Integer  'Next Index to used while added new Paras
    Public Property ParametersSet() As KNParameters
        Get
            ' Each read rebuilds the whole set and calls SetAddParas for every added token, which
            ' draws new serials, so two reads name the same new parameters differently.
            Return GenerateSaveParameters()
        End Get
        Set(ByVal in_Parameters As KNParameters)
            SetParaProcessData(in_Parameters)
        End Set
    End Property
    Public ReadOnly Property NewParamCount() As Integer
        Get
            ' Number of numeric tokens in the last assigned text that matched no saved record.
            Return m_AddParas.Count
        End Get
    End Property
    Public Function NewParameterByIndex(ByVal idx As Integer) As KNParameter
        ' Builds the parameter for the idx-th unmatched token; each call draws a new serial, so
        ' the name changes from call to call.
        Return SetAddParas(idx).Parameter
    End Function

    Public WriteOnly Property ParameterString() As String
        Set(ByVal in_string As String)
            ' Every CRLF, lone CR and lone LF becomes CRLF before tokenising, so "a", CR, "b", LF,
            ' "c" becomes "a", CRLF, "b", CRLF, "c", and CutString can rely on each LF following a
            ' CR.
            m_AllWord = CutString(in_string.Replace(ControlChars.CrLf, ControlChars.Lf).Replace(ControlChars.Cr, ControlChars.Lf).Replace(ControlChars.Lf, ControlChars.CrLf))
            ' iSrtPara is the first saved record still open for matching. Matching only moves
            ' forward, so saved records are claimed in position order and each at most once.
            Dim iSrtPara As Integer = 0
            Dim i As Integer
            For wPos As Integer = 0 To m_AllWord.Count - 1
                If DirectCast(m_AllWord(wPos), KNStringWord).IsAParaMeter() Then
                    'check to see if it is the parameter
                    'get prev and next word
                    For i = iSrtPara To m_StrParas.Count - 1
                        If IsTheParaMeter(wPos, DirectCast(m_StrParas(i), KNStringPara)) Then
                            DirectCast(m_StrParas(i), KNStringPara).index = wPos
                            m_KeepParas.Add(m_StrParas(i))
                            ' The next token searches only past this record, so any earlier
                            ' unmatched records can no longer match and are left out of later
                            ' saves.
                            iSrtPara = i + 1
                            Exit For
                        End If
                    Next
                    ' After a full For loop, i equals m_StrParas.Count, which marks "no match";
                    ' Exit For leaves i at the matched record. For example, with 3 records already
                    ' claimed, iSrtPara is 3, the loop body never runs, and i = 3 > 2, so the
                    ' token is added as new.
                    If i > m_StrParas.Count - 1 Then  'A New parameter is added before next save
                        Dim NewPara As New KNStringPara
                        NewPara.index = wPos
                        m_AddParas.Add(NewPara)
                    End If
                End If
            Next
        End Set
    End Property
    Friend ReadOnly Property Words() As ArrayList
        Get
            Return m_AllWord
        End Get
    End Property
    ''' <summary>
    ''' Resets all matching state and turns each saved parameter into a record. A parameter with an
    ''' empty Reference gets a record at index 0 with no context, carrying only its value and clone.
    ''' </summary>
    Private Sub SetParaProcessData(ByVal in_Parameters As KNParameters)
        m_NextSerial = 0
        m_KeepParas.Clear()
        m_AddParas.Clear()
        m_StrParas.Clear()
        ' A failing statement, such as a non-numeric Index tag or name suffix, is skipped and the
        ' loop continues with the remaining statements and parameters.
        On Error Resume Next
        For i As Integer = 0 To in_Parameters.Count - 1
            Dim NewStrPara As New KNStringPara
            Dim oPara As KNParameter = in_Parameters.Item(i)
            If Not String.IsNullOrEmpty(oPara.Reference) Then
                ' Line breaks are normalised as in ParameterString, so stored neighbour words such
                ' as CRLF compare equal to freshly cut tokens.
                Dim strPara As String = oPara.Reference.Replace(ControlChars.CrLf, ControlChars.Lf).Replace(ControlChars.Cr, ControlChars.Lf).Replace(ControlChars.Lf, ControlChars.CrLf)
                NewStrPara.index = CType(GetTag(strPara, "Index"), Integer)
                NewStrPara.ID = GetTag(strPara, "IDS")
                NewStrPara.PrevID = GetTag(strPara, "Prev")
                NewStrPara.NextID = GetTag(strPara, "Next")
                NewStrPara.PrevW1 = GetTag(strPara, "KPWS1")
                NewStrPara.NextW1 = GetTag(strPara, "KNWS1")
                NewStrPara.PrevW2 = GetTag(strPara, "KPWS2")
                NewStrPara.NextW2 = GetTag(strPara, "KNWS2")
                NewStrPara.unit = GetTag(strPara, "EUnit")
            End If
            NewStrPara.value = oPara.Value
            NewStrPara.Para = oPara.Clone()
            m_StrParas.Add(NewStrPara)
            ' The last dot-separated part of the name is the serial; for example, "Constraint.7"
            ' gives 7, and m_NextSerial ends as the largest such serial.
            Dim sName() As String = oPara.Name.Split("."c)
            Dim sSerial As String = sName(CType(UBound(sName), Integer))
            If IsNumeric(sSerial) And Integer.Parse(sSerial) > m_NextSerial Then
                m_NextSerial = Integer.Parse(sSerial)
            End If
        Next
        ' Sorting by stored position lets the forward-only scan in ParameterString meet saved
        ' records in text order.
        m_StrParas.Sort(New SortByIndexClass)
    End Sub

    ''' <summary>
    ''' Unit rules: "$" for a dollar amount. For a plain number, the longest run of one to three
    ''' following tokens that the unit table lists; for example, "10", "m", "/", "s" tries "m/s",
    ''' then "m/", then "m". Otherwise, the text after a leading number.
    ''' </summary>
    Private Function GetUnit(ByRef Index As Integer) As String
        Dim sUnit As String = ""
        Dim kk As KNStringWord = DirectCast(m_AllWord(Index), KNStringWord)
        Dim sTxt As String = kk.word
        If sTxt.Substring(0, 1) = "$" And IsNumeric(sTxt.Substring(1)) Then
            sUnit = "$"
        ElseIf kk.isNumber Then
            Dim rsUnit As String = ""
            Dim sNext3 As String = GetnextWord(Index, 3)
            Dim sNext2 As String = GetnextWord(Index, 2)
            Dim sNext As String = GetnextWord(Index, 1)
            If sNext3 <> "" Then
                rsUnit = KNStringWord.isUnit(sNext & sNext2 & sNext3)
            End If
            If rsUnit = "" AndAlso sNext2 <> "" Then rsUnit = KNStringWord.isUnit(sNext & sNext2)
            If rsUnit = "" AndAlso sNext <> "" Then rsUnit = KNStringWord.isUnit(sNext)
            sUnit = rsUnit
        Else
            ' Shortens from the right until the prefix is numeric, so "12mm" stops at "12" and
            ' leaves "mm". If no prefix is numeric, iPosi reaches 0 and the whole token is looked
            ' up as a unit.
            Dim iPosi As Integer = sTxt.Length
            While Not IsNumeric(sTxt.Substring(0, iPosi)) And iPosi > 0
                iPosi = iPosi - 1
            End While
            Dim clLast As String = sTxt.Substring(iPosi)
            Dim re As String = KNStringWord.isUnit(clLast)
            If re <> "" Then
                sUnit = re
            End If
        End If
        Return sUnit
    End Function

    ''' <summary>
    ''' Returns the numeric text of the token: the token itself without a leading "$", the rest
    ''' after a one-character prefix such as "#" or "$", or the longest numeric prefix ("12mm" gives
    ''' "12"). When no prefix is numeric, iPosi falls to -1 and the result is "".
    ''' </summary>
    Private Function GetValue(ByRef Index As Integer) As String
        Dim sValue As String = ""
        Dim sTxt As String = DirectCast(m_AllWord.Item(Index), KNStringWord).word
        If IsNumeric(sTxt) Then
            sValue = sTxt
            If sTxt.Substring(0, 1) = "$" Then
                sValue = sTxt.Substring(1)
            End If
        Else
            If IsNumeric(sTxt.Substring(1)) Then
                sValue = sTxt.Substring(1)
                Return sValue
            End If
            Dim iPosi As Integer = sTxt.Length - 1
            While Not IsNumeric(sTxt.Substring(0, iPosi + 1)) And iPosi >= 0
                iPosi = iPosi - 1
            End While
            sValue = sTxt.Substring(0, iPosi + 1)
        End If
        Return sValue
    End Function

    ''' <summary>
    ''' Raises m_NextSerial to the largest serial among the records' parameter names, then returns
    ''' one more and keeps that value. After a saved "Constraint.7", successive calls give 8, 9 and
    ''' 10.
    ''' </summary>
    Private Function NextParaNo() As Integer
        'Get the Next Parameter Serial Number
        On Error Resume Next
        Dim oKNPara As KNStringPara
        For Each oKNPara In m_StrParas
            If Not oKNPara.Para Is Nothing Then
                Dim sName() As String = oKNPara.Para.Name.Split("."c)
                Dim sSerial As String = sName(CType(UBound(sName), Integer))
                If IsNumeric(sSerial) And Integer.Parse(sSerial) > m_NextSerial Then
                    m_NextSerial = Integer.Parse(sSerial)
                End If
            End If
        Next
        m_NextSerial += 1
        Return m_NextSerial
    End Function

    ''' <summary>
    ''' Creates "Constraint.&lt;serial&gt;" for the ind-th unmatched token, takes its unit and value
    ''' from the text, records the token and its context in Reference, and links parameter and token
    ''' both ways.
    ''' </summary>
    Private Function SetAddParas(ByRef ind As Integer) As KNStringWord
        Dim NewStringPara As KNStringPara = DirectCast(m_AddParas.Item(ind), KNStringPara)
        Dim newpara As New KNParameter
        newpara.Name = "Constraint." & CStr(NextParaNo())
        newpara.Unit = GetUnit(NewStringPara.index)
        ' Round-tripping through Double normalises the text under the current culture; for
        ' example, "12.50" becomes "12.5".
        newpara.Value = CType(CType(GetValue(NewStringPara.index), Double), String)
        newpara.Reference = SetTag(newpara.Reference, "EUnit", newpara.Unit)
        ' Prev and Next hold the nearest non-separator words, while KPWS and KNWS hold the exact
        ' tokens one and two positions away. SetParaProcessData reads these back and
        ' IsTheParaMeter compares them.
        newpara.Reference = SetTag(newpara.Reference, "Prev", GetPrevWord(NewStringPara.index))
        newpara.Reference = SetTag(newpara.Reference, "KPWS1", GetPrevWord(NewStringPara.index, 1))
        newpara.Reference = SetTag(newpara.Reference, "KPWS2", GetPrevWord(NewStringPara.index, 2))
        newpara.Reference = SetTag(newpara.Reference, "Next", GetnextWord(NewStringPara.index))
        newpara.Reference = SetTag(newpara.Reference, "KNWS1", GetnextWord(NewStringPara.index, 1))
        newpara.Reference = SetTag(newpara.Reference, "KNWS2", GetnextWord(NewStringPara.index, 2))
        newpara.Reference = SetTag(newpara.Reference, "Index", CType(NewStringPara.index, String))

        newpara.Reference = SetTag(newpara.Reference, "IDS", DirectCast(m_AllWord.Item(NewStringPara.index), KNStringWord).word)
        newpara.Direction = "In"
        NewStringPara.Para = newpara
        DirectCast(m_AllWord.Item(NewStringPara.index), KNStringWord).Parameter = newpara
        Return DirectCast(m_AllWord.Item(NewStringPara.index), KNStringWord)
    End Function
    ''' <summary>
    ''' Refreshes a matched saved parameter from its current token, keeping its name and updating
    ''' value, unit and context tags.
    ''' </summary>
    Private Function SetKeepParas(ByRef ind As Integer) As KNStringWord
        Dim StringPara As KNStringPara = DirectCast(m_KeepParas.Item(ind), KNStringPara)
        Dim para As KNParameter = StringPara.Para
        Dim sUnit As String = GetUnit(StringPara.index)
        ' The unit follows the text only while it still equals the EUnit recorded at the last
        ' save. A unit that differs from that record stays, though the record itself is rewritten
        ' below.
        If GetTag(para.Reference, "EUnit") = para.Unit Then
            para.Unit = sUnit
        End If
        para.Value = CType(CType(GetValue(StringPara.index), Double), String)
        para.Reference = SetTag(para.Reference, "EUnit", sUnit)
        para.Reference = SetTag(para.Reference, "Prev", GetPrevWord(StringPara.index))
        para.Reference = SetTag(para.Reference, "KPWS1", GetPrevWord(StringPara.index, 1))
        para.Reference = SetTag(para.Reference, "KPWS2", GetPrevWord(StringPara.index, 2))
        para.Reference = SetTag(para.Reference, "Next", GetnextWord(StringPara.index))
        para.Reference = SetTag(para.Reference, "KNWS1", GetnextWord(StringPara.index, 1))
        para.Reference = SetTag(para.Reference, "KNWS2", GetnextWord(StringPara.index, 2))
        para.Reference = SetTag(para.Reference, "Index", CType(StringPara.index, String))
        para.Reference = SetTag(para.Reference, "IDS", DirectCast(m_AllWord.Item(StringPara.index), KNStringWord).word)
        para.Direction = "In"
        DirectCast(m_AllWord.Item(StringPara.index), KNStringWord).Parameter = para
        Return DirectCast(m_AllWord.Item(StringPara.index), KNStringWord)
    End Function

    ''' <summary>
    ''' Nearest preceding token that is not a one-character separator; longer tokens such as CRLF
    ''' count as words; "" when there is none.
    ''' </summary>
    Private Function GetPrevWord(ByVal in_index As Integer) As String
        For i As Integer = in_index - 1 To 0 Step -1
            Dim Kc As KNStringWord = DirectCast(m_AllWord(i), KNStringWord)
            If Not Kc.isSeperator Then
                Return Kc.word
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The token exactly in_Related positions back, separators included, or "" before the start.
    ''' </summary>
    Private Function GetPrevWord(ByVal in_index As Integer, ByVal in_Related As Integer) As String
        If in_index - in_Related >= 0 Then
            Return DirectCast(m_AllWord(in_index - in_Related), KNStringWord).word
        End If
        Return ""
    End Function

    ''' <summary>
    ''' The token exactly in_Related positions ahead, separators included, or "" past the end.
    ''' </summary>
    Private Function GetnextWord(ByVal in_index As Integer, ByVal in_Related As Integer) As String
        If in_index + in_Related < m_AllWord.Count Then
            Return DirectCast(m_AllWord(in_index + in_Related), KNStringWord).word
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Nearest following token that is not a one-character separator, or "".
    ''' </summary>
    Private Function GetnextWord(ByVal in_index As Integer) As String
        For i As Integer = in_index + 1 To m_AllWord.Count - 1
            Dim Kc As KNStringWord = DirectCast(m_AllWord(i), KNStringWord)
            If Not Kc.isSeperator Then
                Return Kc.word
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Both lists are already ordered by index, so they are merged like a sorted merge step. For
    ''' example, kept tokens at 4 and 10 and added tokens at 2, 7 and 12 come out as 2, 4, 7, 10,
    ''' 12.
    ''' </summary>
    Private Function GenerateSaveParameters() As KNParameters
        'string of keepParas index
        'string of addparas index
        Dim rst As New KNParameters
        Dim iCount As Integer
        Dim i As Integer = 0
        ' With no matched token, only new parameters exist, and they are emitted in text order.
        If m_KeepParas.Count = 0 Then
            'new string, not a replacement string
            For iaddpara As Integer = 0 To m_AddParas.Count - 1
                Dim Kc As KNStringWord = SetAddParas(iaddpara)
                Dim ind As Integer = rst.Add(Kc.Parameter)
                ' Re-links the token to the object the collection returns at the position Add
                ' reported.
                Kc.Parameter = rst.Item(ind)
                iCount += 1
            Next
            Return rst
        End If
        For iKPara As Integer = 0 To m_KeepParas.Count - 1
            While i < m_AddParas.Count
                If DirectCast(m_AddParas(i), KNStringPara).index < DirectCast(m_KeepParas(iKPara), KNStringPara).index Then
                    Dim Kc As KNStringWord = SetAddParas(i)
                    Dim ind As Integer = rst.Add(Kc.Parameter)
                    Kc.Parameter = rst.Item(ind)
                    i += 1
                    iCount += 1
                Else
                    Exit While
                End If
            End While
            Dim kq As KNStringWord = SetKeepParas(iKPara)
            Dim ind1 As Integer = rst.Add(kq.Parameter)
            kq.Parameter = rst.Item(ind1)
        Next
        ' Added tokens that lie after the last kept one.
        While i < m_AddParas.Count
            Dim Kc As KNStringWord = SetAddParas(i)
            Dim ind As Integer = rst.Add(Kc.Parameter)
            Kc.Parameter = rst.Item(ind)
            iCount += 1
            i += 1
        End While
        Return rst
    End Function

    ''' <summary>
    ''' Scores a record against the token at wPos: one point for the same token text and one per
    ''' matching neighbour. Records without KPWS/KNWS tags need 2 of 3 points, others 4 of 7, so an
    ''' edited number between unchanged words still matches, e.g. "5" changed to "6" scores 2 of 3.
    ''' </summary>
    Private Function IsTheParaMeter(ByRef wPos As Integer, ByRef strPara As KNStringPara) As Boolean
        Dim iMatch As Integer = 0
        Dim iPrev As String = GetPrevWord(wPos)
        Dim iNext As String = GetnextWord(wPos)
        Dim iPrev1 As String = GetPrevWord(wPos, 1)
        Dim iNext1 As String = GetnextWord(wPos, 1)
        Dim iPrev2 As String = GetPrevWord(wPos, 2)
        Dim iNext2 As String = GetnextWord(wPos, 2)

        If DirectCast(m_AllWord(wPos), KNStringWord).word = strPara.ID Then
            iMatch += 1
        End If
        If (strPara.PrevW1 & strPara.PrevW2 & strPara.NextW1 & strPara.NextW2).Length = 0 Then
            'only previous and next word is used
            If iPrev = strPara.PrevID Then iMatch += 1
            If iNext = strPara.NextID Then iMatch += 1
            Return (iMatch >= 2)
        End If

        'others are used
        If iPrev = strPara.PrevID Then iMatch += 1
        If iNext = strPara.NextID Then iMatch += 1
        If iPrev1 = strPara.PrevW1 Then iMatch += 1
        If iNext1 = strPara.NextW1 Then iMatch += 1
        If iPrev2 = strPara.PrevW2 Then iMatch += 1
        If iNext2 = strPara.NextW2 Then iMatch += 1
        Return (iMatch >= 4)
    End Function

    ''' <summary>
    ''' Tokenises one character at a time. Spaces only end a word; "+", "-" and CR start their own
    ''' token; LF joins the preceding CR; other single non-alphanumeric characters become their own
    ''' tokens. Letters and digits join the previous token, so "x=-12mm" gives "x", "=", "-12",
    ''' "mm".
    ''' </summary>
    Private Function CutString(ByRef stxt As String) As ArrayList
        Dim rsWord As New ArrayList()
        Dim kc As KNStringWord
        Dim iSpace As Boolean = True
        ' Counts the LF characters read so far. rtfindex is index minus that count, a position in
        ' which each line break counts as one character; for "a", CRLF, "b", the "b" has index 3
        ' and rtfindex 2.
        Dim iseperaterLnn As Integer = 0
        For i As Integer = 0 To stxt.Length - 1
            If rsWord.Count > 0 Then kc = CType(rsWord.Item(rsWord.Count - 1), KNStringWord)
            Dim word As New KNStringWord(stxt, i, 1)
            Select Case word.word
                Case " "
                    iSpace = True
                Case "+", "-"  'for # The combind a character with number if the pre word is not number and current word is not number
                    word.rtfindex = word.index - iseperaterLnn
                    rsWord.Add(word)
                    iSpace = False
                Case ControlChars.Cr
                    word.rtfindex = word.index - iseperaterLnn
                    rsWord.Add(word)
                    iSpace = False
                Case ControlChars.Lf
                    kc.Append(word)
                    iSpace = True
                    iseperaterLnn = iseperaterLnn + 1
                Case Else
                    ' A character that keeps the previous token numeric joins it unless a space
                    ' came between: "-" then "5" forms "-5", and "1", ".", "5" forms "1.5". iSpace
                    ' starts True, so kc is not read before a token exists.
                    If Not iSpace AndAlso IsNumeric(kc.word & word.word) Then
                        kc.Append(word)
                    Else
                        If word.isSeperator Then
                            word.rtfindex = word.index - iseperaterLnn
                            rsWord.Add(word)
                            iSpace = True
                        Else
                            If iSpace Then
                                word.rtfindex = word.index - iseperaterLnn
                                rsWord.Add(word)
                                iSpace = False
                            Else
                                ' After letters, further letters or digits join the token, but
                                ' after a number a letter starts a new one, so "12mm" splits into
                                ' "12" and "mm".
                                If kc.isNumber Then
                                    If IsNumeric(kc.word & word.word) Then
                                        kc.Append(word)
                                    Else
                                        word.rtfindex = word.index - iseperaterLnn
                                        rsWord.Add(word)
                                    End If
                                Else
                                    kc.Append(word)
                                End If
                            End If
                        End If
                    End If
            End Select
        Next
        Return rsWord
    End Function

    ''' <summary>
    ''' Tags take the form "|KEY=value|KEY=value". The key is upper-cased, and the last part whose
    ''' first characters equal it, ignoring case, is replaced; otherwise a new part is appended, so
    ''' "" with Index and 3 gives "|INDEX=3". in_tag is ByRef and receives the new string too.
    ''' </summary>
    Private Function SetTag(ByRef in_tag As String, ByVal Key As String, ByRef NewValue As String) As String
        Dim iPrev As Integer = -1
        Key = Key.ToUpper()
        If in_tag = "" Then
            in_tag = in_tag & "|" & Key & "=" & NewValue
            Return in_tag
        End If
        Dim sPa As String()
        sPa = Split(in_tag, "|")
        For i As Integer = LBound(sPa) To UBound(sPa)
            If (sPa(i).Length >= Key.Length AndAlso sPa(i).ToUpper.Substring(0, Key.Length) = Key) Then
                iPrev = i
            End If
        Next
        If iPrev > -1 Then
            sPa(iPrev) = Key & "=" & NewValue
            in_tag = Join(sPa, "|")
        Else
            in_tag = in_tag & "|" & Key & "=" & NewValue
        End If
        Return in_tag
    End Function

    ''' <summary>
    ''' Case-insensitive lookup of the last part beginning with the key. Returns the text after its
    ''' first "=", or "" for an empty string or a missing key.
    ''' </summary>
    Private Function GetTag(ByRef in_tag As String, ByRef Key As String) As String
        Dim iPrev As Integer = -1
        If in_tag = "" Then
            Return ""
        End If
        Dim sPa As String()
        sPa = Split(in_tag, "|")
        For i As Integer = LBound(sPa) To UBound(sPa)
            If (sPa(i).Length >= Key.Length AndAlso sPa(i).ToUpper.Substring(0, Key.Length) = Key.ToUpper()) Then
                iPrev = i
            End If
        Next
        If iPrev > -1 Then
            Dim iPo As Integer = sPa(iPrev).IndexOf("=")
            Return sPa(iPrev).Substring(iPo + 1)
        End If
        Return ""
    End Function

    Public Sub New()
    End Sub
    Public Sub New(ByVal in_string As String, ByVal in_parameters As KNParameters)
        ParametersSet = in_parameters
        ParameterString = in_string
    End Sub
End Class
''' <summary>
''' One token: its start offset in the text, the rtfindex set by CutString, cached number and
''' separator flags, and the parameter linked to it.
''' </summary>
Friend Class KNStringWord
    Public word As String
    Public index As Integer
    Public rtfindex As Integer
    Public isNumber As Boolean
    Public isSeperator As Boolean
    Public combinded As Boolean = False
    Public Parameter As KNParameter
    Private Shared m_units As New KNUnits
    ''' <summary>
    ''' A span past the end of the text leaves every field at its default, so word stays Nothing.
    ''' </summary>
    Public Sub New(ByRef in_String As String, ByVal start_Offset As Integer, ByVal in_length As Integer)
        If start_Offset + in_length <= in_String.Length Then
            word = in_String.Substring(start_Offset, in_length)
            index = start_Offset
            isNumber = IsNumeric(word)
            isSeperator = IsSeperater()
        End If
    End Sub

    Public Sub New(ByVal start_Offset As Integer, ByVal in_word As String)
        word = in_word
        index = start_Offset
        isNumber = IsNumeric(word)
        isSeperator = IsSeperater()
    End Sub

    Public Function Append(ByVal in_KNword As KNStringWord) As KNStringWord
        ' Joins only a token that starts exactly where this one ends; otherwise it returns Nothing
        ' and leaves this token unchanged.
        If index + word.Length <> in_KNword.index Then
            Return Nothing
        End If
        word &= in_KNword.word
        ' Flags are recomputed after joining; for example, "1" plus "m" is no longer a number.
        isNumber = IsNumeric(word)
        isSeperator = IsSeperater()
        Return Me
    End Function

    Public Function Append(ByVal in_word As String) As KNStringWord
        word &= in_word
        isNumber = IsNumeric(word)
        isSeperator = IsSeperater()
        Return Me
    End Function

    ''' <summary>
    ''' A separator is exactly one character outside a-z, A-Z and 0-9, so "=" is one, but CRLF and
    ''' "-5" are not.
    ''' </summary>
    Private Function IsSeperater() As Boolean
        If word.Length <> 1 Then Return False
        Select Case word
            Case "a" To "z", "A" To "Z", "0" To "9"
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' A token is a parameter if it is numeric, a "#" or "$" followed by a number, or a numeric
    ''' prefix followed by a listed unit, e.g. "12mm" when "mm" is listed.
    ''' </summary>
    Public Function IsAParaMeter() As Boolean
        If word = "" Then
            Return False
        End If
        If isNumber Or (((word.Substring(0, 1) = "#") Or (word.Substring(0, 1) = "$")) And IsNumeric(word.Substring(1))) Then
            Return True
        End If
        'Check if Unit
        Dim sLnn As Integer = word.Length - 1
        ' sLnn ends at -1 when no prefix is numeric, which rejects the token.
        While Not IsNumeric(word.Substring(0, sLnn + 1)) And sLnn >= 0
            sLnn -= 1
        End While
        If sLnn < 0 Then Return False
        Dim clLast As String = word.Substring(sLnn + 1)
        Dim re As String = isUnit(clLast)
        If re <> "" Then
            Return True
        End If
        Return False
    End Function
    Public Function isUnit() As String
        Return isUnit(word)
    End Function
    ''' <summary>
    ''' Case-insensitive search over every synonym of every unit in every category. It returns the
    ''' synonym as stored, or "" when none matches; m_units is shared by all tokens.
    ''' </summary>
    Public Shared Function isUnit(ByRef ckUnit As String) As String
        Dim CheckUp As String = UCase(ckUnit)
        For Each cat As KNNameValue In m_units.Catergories
            For Each sub1 As KNNameValue In m_units(cat.Name)
                For Each sub2 As KNNameValue In m_units.Synonym(sub1.Name)
                    If UCase(sub2.Name) = CheckUp Then
                        Return sub2.Name
                    End If
                Next
            Next
        Next
        Return ""
    End Function
End Class
