' Keeps a condition as text made of parenthesised comparisons joined by And or Or, such as "($1 >
' 5) And ($2 = 3)", where "$" plus an ID stands for a parameter in the attached KNParameters. The
' ConditionSections getter parses this text into KNConditionSection items through GetNextSegament,
' FindOperatorPosition and GetSegmentDetail, and its setter rebuilds the text through Append.
' IsSatisfied evaluates the condition in one VBScript engine shared by all instances, declaring
' each parameter as a script variable. When any parameter carries a unit, it first converts the
' operands to a common unit.
Partial Public Class KNCondition
    ''' <summary>
    ''' Text in the form parsed by ConditionSections, with segments such as "(a op b)" joined by "
    ''' And " or " Or ". SetupCondition turns Nothing into "", so string calls on it do not fail.
    ''' </summary>
    Private m_condition As String                                'condition string
    Private m_parameters As KNParameters
    ''' <summary>
    ''' Shared by every instance and created on the first IsSatisfied call.
    ''' EvalExpressionWithOutUnit and EvalExpressionWithUnit use it without checking, so they rely
    ''' on IsSatisfied having run first.
    ''' </summary>
    Private Shared m_script As MSScriptControl.ScriptControl     'shared script engine

    '------------------------------------------------------------------------------
    Public Sub SetupCondition(ByVal in_condition As String, ByVal in_parameters As KNParameters)
        ' Nothing is stored as "" because the parsing and building code compares with "" and calls
        ' string methods on this field.
        If in_condition Is Nothing Then
            m_condition = ""
        Else
            m_condition = in_condition
        End If

        ' The parameters are kept by reference, and the Each loops in the other members read them.
        m_parameters = in_parameters
    End Sub

    '------------------------------------------------------------------------------
    Public Function CloneCondition(ByVal in_idMap As ArrayList) As String
        Dim result As String
        Dim idmap As KNIDMap
        Dim pos As Integer
        result = m_condition

        For Each idmap In in_idMap
            pos = result.IndexOf("$" & idmap.ID)

            Do While pos >= 0
                ' pos + ID.Length + 1 is the index just after the match. A digit there means a
                ' longer ID, so mapping "1" to "7" turns "($1 = 5) And ($12 > 3)" into "($7 = 5)
                ' And ($12 > 3)" and leaves "$12" unchanged.
                If result.Length > pos + idmap.ID.Length + 1 _
                    AndAlso Not IsNumeric(result.Chars(pos + idmap.ID.Length + 1)) Then
                    result = result.Substring(0, pos) & "$" & idmap.MappedID & result.Substring(pos + idmap.ID.Length + 1)
                    ' The search goes on past the inserted ID, so the new text is not scanned
                    ' again at the same spot.
                    pos = result.IndexOf("$" & idmap.ID, pos + idmap.MappedID.Length)
                ElseIf result.Length = pos + idmap.ID.Length + 1 Then
                    result = result.Substring(0, pos) & "$" & idmap.MappedID
                    pos = -1
                Else
                    ' A digit follows the match, so it belongs to a longer ID. It is skipped and
                    ' the search resumes after it.
                    pos = result.IndexOf("$" & idmap.ID, pos + idmap.ID.Length)
                End If
            Loop
        Next

        CloneCondition = result
    End Function

    '------------------------------------------------------------------------------
    Public ReadOnly Property Condition() As String
        Get
            Return m_condition
        End Get
    End Property

    '------------------------------------------------------------------------------
    Public ReadOnly Property DisplayString() As String
        Get
            ' Builds a readable form of the condition by putting each parameter's Name in place of
            ' its "$ID". Leading spaces are trimmed from the ID before matching.
            Dim result As String
            Dim formulaPara As KNParameter
            result = m_condition

            For Each formulaPara In m_parameters
                result = ReplaceParameterID(result, LTrim(formulaPara.ID), formulaPara.Name)
            Next

            Return result
        End Get
    End Property

    '------------------------------------------------------------------------------
    ' replace "$" plus the ID only where no further digit follows, so "$1" leaves "$12" alone
    Friend Shared Function ReplaceParameterID(ByVal in_text As String, ByVal in_id As String, ByVal in_replacement As String) As String
        ' Nothing comes back as Nothing, so the callers that chain replacements keep it as it is.
        If in_text Is Nothing Then Return Nothing
        ' The ID is escaped so that it matches literally. Each "$" in the replacement is doubled
        ' because Regex.Replace treats "$" as a group reference. Appending "" turns a Nothing
        ' replacement into an empty string.
        Return System.Text.RegularExpressions.Regex.Replace(in_text, "\$" & System.Text.RegularExpressions.Regex.Escape(in_id) & "(?!\d)", (in_replacement & "").Replace("$", "$$"))
    End Function

    '------------------------------------------------------------------------------
    Public Property ConditionSections() As KNConditionSections
        Get
            Dim segs As String
            Dim pos As Integer
            Dim operand1 As String = ""
            Dim operand2 As String = ""
            Dim operator_ As String = ""
            Dim segmentOperator As String                                       'operator between segements  

            Dim result As New KNConditionSections

            result.Parameters = m_parameters

            Try
                ' The first section has no preceding logical operator, so its MajorOperator stays
                ' "".
                segmentOperator = ""

                'get the first segment
                segs = GetFirstSegament(pos)

                ' GetNextSegament returns Nothing once past the end, and Nothing = "" is True in
                ' VB, so the loop also ends there.
                Do While Not segs = ""
                    GetSegmentDetail(segs, operand1, operator_, operand2)

                    Dim CS As New KNConditionSection

                    CS.MinorOperator = operator_
                    CS.Operand1 = operand1
                    CS.Operand2 = operand2
                    CS.MajorOperator = segmentOperator
                    CS.ExistingSection = True

                    ' get to next segetment
                    segmentOperator = GetNextSegament(pos)

                    If segmentOperator IsNot Nothing AndAlso Not segmentOperator = "" Then
                        segs = GetNextSegament(pos)
                    Else
                        segs = ""
                    End If

                    result.Add(CS)
                Loop
            Catch ex As Exception
                ' Any failure while parsing, such as a segment with no comparison operator, gives
                ' an empty collection that still carries the parameters, rather than a partial
                ' one.
                result = New KNConditionSections
                result.Parameters = m_parameters
            End Try

            Return result
        End Get
        Set(ByVal value As KNConditionSections)
            Dim CS As KNConditionSection

            ' Rebuilds the text from scratch, so sections missing an operand or an operator are
            ' dropped entirely.
            m_condition = ""

            For Each CS In value
                ' The first kept section leaves m_condition empty, so Append writes it without its
                ' MajorOperator.
                If Not CS.Operand1 = "" And Not CS.Operand2 = "" And Not CS.MinorOperator = "" Then
                    Call Append(CS.MajorOperator, CS.GetOperandCode(CS.Operand1), _
                    CS.MinorOperator, CS.GetOperandCode(CS.Operand2))
                End If
            Next

            m_parameters = value.Parameters
        End Set
    End Property

    '------------------------------------------------------------------------------
    Private Sub Append(ByVal in_segOperator As String, ByVal in_firstOperand As String, ByVal in_op As String, ByVal in_secondOperand As String)
        ' Appends one "(first op second)" segment, preceded by " segOperator " unless the
        ' condition is still empty. Appending ">" with "$1" and "5" to "($2 = 3)" under "And"
        ' gives "($2 = 3) And ($1 > 5)".
        Dim segString As String
        Dim firstString As String = in_firstOperand
        Dim secondString As String = in_secondOperand

        If m_condition = "" Then
            segString = ""
        Else
            segString = " " & in_segOperator & " "
        End If

        ' Numeric operands are stored through ConvertToUSCultureString. GetSegmentDetail reverses
        ' this with ConvertFromUSCultureString when parsing.
        If IsNumeric(in_firstOperand) Then
            firstString = ConvertToUSCultureString(in_firstOperand)
        End If

        If IsNumeric(in_secondOperand) Then
            secondString = ConvertToUSCultureString(in_secondOperand)
        End If

        segString = segString & "(" & firstString & " " & in_op & " " & secondString & ")"
        m_condition = m_condition & segString
    End Sub

    '------------------------------------------------------------------------------
    'get the first segament of a condition
    Private Function GetFirstSegament(ByRef inout_pos As Integer) As String
        ' Parsing always restarts from the beginning of m_condition.
        inout_pos = 0

        Return GetNextSegament(inout_pos)
    End Function

    '------------------------------------------------------------------------------
    'get the next segement of a condition
    Private Function GetNextSegament(ByRef inout_pos As Integer) As String
        Dim eles() As String = {"and", "or"}
        Dim nextseg As String
        Dim pos As Integer

        If m_condition = "" Then
            GetNextSegament = ""
            inout_pos = 0
            Exit Function
        End If

        'skip space
        'Note: should not be any space
        While inout_pos < m_condition.Length
            If m_condition.Substring(inout_pos, 1) = " " Then
                inout_pos = inout_pos + 1
            Else
                Exit While
            End If
        End While

        If inout_pos >= m_condition.Length Then
            inout_pos = 0
            GetNextSegament = Nothing

            Exit Function
        End If

        ' Leading spaces were already skipped, so Trim removes only trailing ones. Offsets found
        ' in nextseg therefore map directly onto m_condition from inout_pos.
        nextseg = m_condition.Substring(inout_pos).Trim
        Dim op As String = ""

        pos = FindOperatorPosition(nextseg, eles, op)

        ' An operator at offset 0 means the remaining text starts with a logical operator. The
        ' position moves past it by its length, 3 or 2 characters.
        If pos = 0 Then
            If op = "and" Then
                'LOGICAL AND
                inout_pos = inout_pos + 3

                ' The capitalised form is stored as MajorOperator, and IsSatisfied places it
                ' directly into the VBScript expression.
                GetNextSegament = "And"
            Else
                'LOGICAL OR
                inout_pos = inout_pos + 2

                GetNextSegament = "Or"
            End If
        Else
            If pos < 0 Then
                ' No logical operator at depth zero means this segment runs to the end, so the
                ' next call returns Nothing.
                inout_pos = m_condition.Length
            Else
                inout_pos = inout_pos + pos
                nextseg = nextseg.Substring(0, pos)
            End If
            'remove possible leading "("
            If nextseg.IndexOf("(") >= 0 Then
                ' Everything up to and including the first "(" is dropped. This strips the
                ' segment's opening parenthesis, for example "($1 > 5) " becomes "$1 > 5) ".
                nextseg = nextseg.Substring(nextseg.IndexOf("(") + 1)
            End If
            'remove possible trailling  ")"
            If nextseg.LastIndexOf(")") > 0 Then
                ' Cutting at the last ")" also drops the trailing space left by the Trim above, so
                ' "$1 > 5) " becomes "$1 > 5".
                nextseg = nextseg.Substring(0, nextseg.LastIndexOf(")"))
            End If

            GetNextSegament = nextseg
        End If
    End Function

    '------------------------------------------------------------------------------
    Private Function FindOperatorPosition(ByVal in_expression As String, ByVal in_operators() As String, ByRef out_op As String) As Integer
        Dim len1, len2 As Integer
        Dim parenthesesLevel As Integer
        Dim result As Integer = -1

        len1 = 0
        parenthesesLevel = 0

        ' The last character is never examined, so an operator can only be found where at least
        ' one character follows it.
        While len1 < in_expression.Length - 1
            If in_expression.Chars(len1) = "(" Then
                parenthesesLevel = parenthesesLevel + 1
            ElseIf in_expression.Chars(len1) = ")" Then
                parenthesesLevel = parenthesesLevel - 1
            End If

            ' The depth already includes the current character. At an "(" the position counts as
            ' inside, and at a ")" that closes to depth zero the position counts as outside.
            If parenthesesLevel = 0 Then
                For len2 = 0 To in_operators.Length - 1
                    ' Matches when an operator starts at this depth-zero position.
                    ' Operators are tried in array order,
                    ' so earlier entries win at the same position. Returns -1 if nothing
                    ' matches.
                    If in_expression.ToLower.IndexOf(in_operators(len2), len1) = len1 Then
                        out_op = in_operators(len2)
                        result = len1
                        GoTo R01
                    End If
                Next
            End If
            len1 = len1 + 1
        End While
R01:
        Return result
    End Function

    '------------------------------------------------------------------------------
    Private Sub GetSegmentDetail(ByVal in_seg As String, _
                                    ByRef out_firstOperand As String, _
                                    ByRef out_op As String, _
                                    ByRef out_secondOperand As String)

        ' Holds the left operand, the operator and the right operand in elements 0 to 2.
        Dim result(3) As String
        Dim ops() As String
        Dim op As String
        Dim pos As Integer
        Dim para As KNParameter

        If Not in_seg = "" Then
            ' Two-character operators come before their one-character prefixes, so that "<>", "<="
            ' and ">=" are not split as "<" or ">".
            ops = {"and", "or", "<>", "<=", ">=", "<", ">", "="}
            op = ""
            pos = FindOperatorPosition(in_seg, ops, op)

            ' When no operator is found, result(2) stays Nothing and its Length check below
            ' throws. The ConditionSections getter catches this and returns an empty collection.
            If pos >= 0 Then
                result(0) = in_seg.Substring(0, pos)
                result(1) = op
                result(2) = in_seg.Substring(pos + op.Length)
            End If

            ' An operand containing "$" has each "$ID" rewritten to that parameter's
            ' FormatParameter text. Other operands are treated as literals and converted back from
            ' the US culture form.
            If Not (result(0) Is Nothing) AndAlso result(0).IndexOf("$") >= 0 Then
                out_firstOperand = result(0)

                For Each para In m_parameters
                    out_firstOperand = ReplaceParameterID(out_firstOperand, para.ID, para.FormatParameter()).Trim
                Next
            Else
                out_firstOperand = ConvertFromUSCultureString(result(0)).Trim
            End If

            out_op = result(1)

            If result(2).Length >= 1 AndAlso result(2).IndexOf("$") >= 0 Then
                out_secondOperand = result(2)

                For Each para In m_parameters
                    out_secondOperand = ReplaceParameterID(out_secondOperand, para.ID, para.FormatParameter()).Trim
                Next
            Else
                out_secondOperand = ConvertFromUSCultureString(result(2)).Trim
            End If
        End If
    End Sub

    '------------------------------------------------------------------------------
    Public Function IsSatisfied() As Boolean
        If m_script Is Nothing Then
            m_script = New MSScriptControl.ScriptControl
            m_script.Language = "vbscript"
        End If

        Dim expression As String
        Dim result As Boolean = False
        Dim sectionValue1 As String
        Dim sectionValue2 As String
        Dim sectionUnit1 As String = ""
        Dim sectionUnit2 As String = ""
        Dim hasUnit As Boolean = False
        Dim ReplValue As String

        'replace the parammeters with their values
        ReplValue = ReplaceValue(m_condition, hasUnit)

        If hasUnit Then
            'if any operand has an unit then the whole expression should be evaluated numerically
            Dim section As KNConditionSection
            Dim sections As KNConditionSections
            expression = ""
            sections = Me.ConditionSections

            For Each section In sections
                sectionUnit1 = ""
                sectionUnit2 = ""
                ' For the first section MajorOperator is "", so the expression starts with "(",
                ' and later sections add "And(" or "Or(".
                expression = expression & section.MajorOperator & "("
                sectionValue1 = BuildOperand(section.Operand1, sectionUnit1)
                sectionValue2 = BuildOperand(section.Operand2, sectionUnit2)

                ' Values are compared as they are when at most one side has a unit or both units
                ' match. Numbers and booleans go into the script unquoted. Anything else is
                ' quoted, with inner quotes doubled, so that it compares as a string.
                If sectionUnit1 = "" Or sectionUnit2 = "" Or sectionUnit1 = sectionUnit2 Then
                    If IsNumeric(sectionValue1) Or IsBool(sectionValue1) Then
                        expression = expression & sectionValue1 & section.MinorOperator & sectionValue2
                    Else
                        expression = expression & """" & Replace(sectionValue1, """", """""") & """" & section.MinorOperator & """" & Replace(sectionValue2, """", """""") & """"
                    End If
                Else
                    ' When the units differ, the second value is converted from its own unit into
                    ' the first operand's unit, with four decimal places, before the comparison.
                    expression = expression & sectionValue1 & section.MinorOperator & g_units.Convert(sectionValue2, sectionUnit2, sectionUnit1, "#.####")
                End If

                expression = expression & ")"
            Next

            Try
                result = m_script.Eval(expression)
            Catch ex As Exception

            End Try
        Else
            Try
                ' The script's Boolean result comes back as the text "True" or "False", which
                ' Boolean.Parse accepts. A Nothing or other text throws, and the result stays
                ' False.
                result = Boolean.Parse(EvalExpressionWithOutUnit(m_condition))
            Catch ex As Exception

            End Try
        End If

        Return result
    End Function

    '------------------------------------------------------------------------------
    'return the compsed operand
    Private Function BuildOperand(ByVal in_oprand As String, ByRef out_unit As String) As String
        Dim para As KNParameter

        If in_oprand Is Nothing OrElse in_oprand = "" Then
            BuildOperand = ""
        Else
            para = GetElementParameter(in_oprand.Trim)

            If Not para Is Nothing Then
                ' A referencing parameter is followed to the parameter it refers to, and that
                ' parameter's value is used.
                para = para.GetReferredParameter(Nothing)

                ' Numeric text is excluded, so that numbers stay numbers even where IsDate would
                ' accept them.
                If IsDate(para.Value) And Not IsNumeric(para.Value) Then
                    out_unit = ""

                    BuildOperand = NormalizeElement(para.Value)
                Else
                    ' Parameters whose value is not a date go on to the general evaluation below.
                    GoTo R01
                End If
            ElseIf IsDate(in_oprand) And Not IsNumeric(in_oprand) Then
                out_unit = ""

                BuildOperand = NormalizeElement(in_oprand)
            Else
R01:
                Dim hasUnit As Boolean = False
                Dim ReplValue As String

                'replace the parammeters with their values
                ReplValue = ReplaceValue(in_oprand, hasUnit)

                If hasUnit Then
                    'if any operand has an unit then the whole expression should be evaluated numerically
                    BuildOperand = EvalExpressionWithUnit(in_oprand, out_unit)
                Else
                    'otherwise, the expression value can be of any type, character, boolean, numeric, date, depending on the operator
                    out_unit = ""
                    BuildOperand = EvalExpressionWithOutUnit(in_oprand)
                End If
            End If
        End If
    End Function

    '------------------------------------------------------------------------------
    Private Function IsBool(ByVal in_string As String) As Boolean
        ' Matching is case-insensitive, so both "True" and "FALSE" count.
        If in_string Is Nothing Then
            IsBool = False
        Else
            IsBool = in_string.ToLower = "true" Or in_string.ToLower = "false"
        End If
    End Function

    '------------------------------------------------------------------------------
    Private Function EvalExpressionWithOutUnit(ByVal in_oprand As String) As String
        ' Clears the variables and code left in the shared engine by earlier evaluations.
        m_script.Reset()
        Dim res As Object
        Dim aliasCode As String = ""

        Dim para As KNParameter

        For Each para In m_parameters
            'only numeric field has value, those have equation also have value as 0
            If para.ReferenceID = "" Then
                'numeric, boolean 
                If IsNumeric(para.Value) Or IsBool(para.Value) Then
                    m_script.AddCode("V" & para.ID & "=" & ConvertToUSCultureString(para.Value))
                    'date
                ElseIf IsDate(para.Value) Then
                    ' Dates are wrapped in CDate and strings are quoted, with embedded quotes
                    ' doubled, so that the value stays a single script literal.
                    m_script.AddCode("V" & para.ID & "=CDate(""" & Replace(para.Value, """", """""") & """)")
                    'string
                Else
                    m_script.AddCode("V" & para.ID & "=""" & Replace(para.Value, """", """""") & """")
                End If
            Else
                Dim refPara As KNParameter = para.GetReferredParameter(New KNParameters)

                If Not refPara Is Nothing Then
                    ' A referencing parameter is aliased to the variable of the parameter it
                    ' refers to, once all variables are defined; without one it is 0.
                    aliasCode = aliasCode & "V" & para.ID & "=" & "V" & refPara.ID & vbCrLf
                Else
                    m_script.AddCode("V" & para.ID & "=0")
                End If
            End If
            ' Both the formatted text of a parameter and its "$ID" form are rewritten to the
            ' variable name.
            in_oprand = in_oprand.Replace(para.FormatParameter, "V" & para.ID)
            in_oprand = in_oprand.Replace("$" & para.ID, "V" & para.ID)

        Next
        ' Alias assignments run only after every direct variable has been defined, so the variable
        ' they copy already exists.
        If aliasCode <> "" Then m_script.AddCode(aliasCode)
        On Error Resume Next
        ' If Eval fails, res stays Nothing and the function returns Nothing.
        res = m_script.Eval(in_oprand)

        EvalExpressionWithOutUnit = res
    End Function

    '------------------------------------------------------------------------------
    Private Function EvalExpressionWithUnit(ByVal in_oprand As String, _
                                            ByRef out_unit As String) As String
        Dim para As KNParameter
        Dim ops() As String = {"+", "-", "*", "/"}         'operators
        Dim op As String
        Dim Result As String = ""
        Dim Unit As String = ""
        Dim Replacement As Boolean

        While Not in_oprand = ""
            Dim pos As Integer = -1
            Dim lastOP As String = ""
            Dim ele As String
            ' Operators are tried in the order +, -, *, /. The first one found outside a
            ' parameter's formatted text is used, even when another operator appears earlier in
            ' the text.
            For Each op In ops
                pos = in_oprand.IndexOf(op)
                While pos >= 0
                    If Not InParmaters(in_oprand, pos) Then
                        lastOP = op
                        GoTo R1
                    End If
                    pos = in_oprand.IndexOf(op, pos + 1)
                End While
            Next
R1:

            ' A match at index 0, such as a leading "-", does not split the text. In that case, or
            ' when nothing matched, the remaining text is taken as one element.
            If pos > 0 Then
                ele = in_oprand.Substring(0, pos)
                in_oprand = in_oprand.Substring(pos + 1)
            Else
                ele = in_oprand
                in_oprand = ""
            End If

            para = GetElementParameter(ele.Trim)

            If Not para Is Nothing Then
                para = para.GetReferredParameter(Nothing)
                If para Is Nothing Then

                Else
                    ' The first parameter with a resolved value sets the unit, and every later
                    ' parameter value is converted into that unit.
                    If Unit = "" Then
                        Unit = para.Unit
                        If para.Unit = "" Then
                            Result = Result & para.Value
                        Else
                            Result = Result & para.Value
                        End If
                    Else
                        Result = Result & g_units.Convert(para.Value, para.Unit, Unit, "#.####")
                    End If
                End If

            Else
                ' Elements that are not parameters have any embedded parameters replaced by their
                ' raw values.
                ele = ReplaceValue(ele, Replacement)
                Result = Result & ele

            End If

            If Not lastOP = "" And Not in_oprand = "" Then
                Result = Result & lastOP
            End If

        End While

        out_unit = Unit
        On Error Resume Next

        Result = ConvertToUSCultureString(Result)
        ' The sum goes through ConvertToUSCultureString before Eval, and the numeric result is
        ' turned back into text in the same form.
        EvalExpressionWithUnit = ConvertToUSCultureString(CDbl(m_script.Eval(Result)).ToString)
    End Function

    '------------------------------------------------------------------------------
    ' check if an operator is within a parameter
    Private Function InParmaters(ByVal in_op As String, ByVal in_index As Integer) As Boolean
        For Each para As KNParameter In m_parameters
            If in_op.IndexOf(para.FormatParameter) >= 0 AndAlso in_index > in_op.IndexOf(para.FormatParameter) _
                And in_index < in_op.IndexOf(para.FormatParameter) + para.FormatParameter.Length Then
                Return True
            End If
        Next

        Return False
    End Function

    '------------------------------------------------------------------------------
    Private Function ReplaceValue(ByVal in_element As String, ByRef out_hasUnit As Boolean) As String
        Dim para As KNParameter
        Dim resultString As String

        resultString = in_element

        For Each para In m_parameters
            'if an operand is a parameter then replace it with parameter value except the equation field 
            If (in_element.IndexOf(para.FormatParameter) >= 0) Or (in_element.IndexOf("$" & para.ID) >= 0) Then
                If (para.ReferenceID <> "") Then
                    'if the operand is an equation field then they are pass by reference, disregard the actual value
                    Dim tmp As KNParameter
                    tmp = para.GetReferredParameter(Nothing)
                    If tmp Is Nothing Then tmp = para

                    resultString = resultString.Replace(para.FormatParameter, tmp.Value)
                    resultString = ReplaceParameterID(resultString, para.ID, tmp.Value)
                    out_hasUnit = out_hasUnit Or (tmp.Unit <> "")
                Else
                    resultString = resultString.Replace(para.FormatParameter, para.Value)
                    resultString = ReplaceParameterID(resultString, para.ID, para.Value)
                    out_hasUnit = out_hasUnit Or (para.Unit <> "")
                End If
            End If
        Next

        Return resultString
    End Function

    '------------------------------------------------------------------------------
    Private Function NormalizeElement(ByVal in_str As String) As String
        Dim s As String = in_str

        If IsDate(in_str) Then
            s = CDate(in_str).Ticks.ToString
        End If

        Return s
    End Function

    '------------------------------------------------------------------------------
    Private Function GetElementParameter(ByVal in_element As String) As KNParameter
        'if an operand is a parameter
        Dim para As KNParameter
        Dim result As KNParameter = Nothing

        For Each para In m_parameters

            'must be strictly equal
            If in_element.Trim = para.FormatParameter.Trim Or in_element.Trim = "(" & para.FormatParameter.Trim & ")" Then
                result = para
                Exit For
            End If
        Next

        Return result
    End Function

    '------------------------------------------------------------------------------
    Public Function IsAtom() As Boolean
        Dim result As Boolean

        result = True
        Return result
    End Function

    '------------------------------------------------------------------------------
    Private Function GetParameterIDByDisplayName(ByVal in_name As String) As String
        Dim result As String = "KNDB0"

        If in_name.IndexOf(" (") >= 0 Then
            For Each para As KNParameter In m_parameters
                Dim namestring As String = in_name.Substring(0, in_name.IndexOf(" ("))

                If para.Name = namestring Then
                    result = para.ID
                    Exit For
                End If
            Next
        End If

        Return result
    End Function

    '------------------------------------------------------------------------------
    Public Sub New()
    End Sub

    ''' <summary>
    ''' SetupCondition stores the text and parameters. The parameterless constructor leaves
    ''' m_parameters Nothing, and the members that loop over it need it set first.
    ''' </summary>
    Public Sub New(ByVal in_condition As String, ByVal in_parameters As KNParameters)
        SetupCondition(in_condition, in_parameters)
    End Sub

End Class



'******************************************************************************
' KNCondition
'
' Overview:
'   Represents a condition. A condition can have different parameters
'
' Contents:
'   Property: definitions
'   Phase 1. The first release with rudimentary functionalities
'       Condition()
'       DisplayString()
'       ConditionSections()
'       SetupCondition(in_condition As String, in_parameters As KNParameters)
'       IsSatisfied() As Boolean
'       CloneCondition(in_idMap As arraylist) As String
'******************************************************************************
