' Models one editable parameter (name, value, unit, direction, reference) that can point at
' another parameter of its owning KNParameters through a value of the form "KN_PARA_ID:<id>".
' ReferenceID is derived from Value on every read, and the Unit setter consults it, so Value must
' be assigned before Unit for a unit to stick. Stub converts to and from the
' DranoTo.NorteVo.Parameter transfer object, normalising numbers to en-US on the way out and back
' to the current culture on the way in. GetReferredParameter, Compare, FormatParameter and
' NormalizedValue resolve references through Parameters. The IEditableObject and IDataErrorInfo
' members let a grid edit, cancel and validate rows.
Imports System.ComponentModel
''' <summary>
''' KN parameter
''' </summary>
<CLSCompliant(True)>
Public Class KNParameter
    Implements IEditableObject
    Implements IDataErrorInfo

    Public ReadOnly Property NameMaxLength() As Integer
        Get
            Return ObbeRix.NodeParameterItem.NameMaxLength
        End Get
    End Property
    Private m_transferName As String = Nothing
    ''' <summary>
    ''' Created if this parameter is transfered to other tool
    ''' </summary>
    Public Property TransferName() As String
        Get
            ' Until a transfer name is set, the current Name is returned, so renaming also changes
            ' the transfer name. Assigning Nothing restores that fallback.
            If m_transferName Is Nothing Then
                Return Me.Name
            Else
                Return m_transferName
            End If
        End Get
        Set(ByVal Value As String)
            m_transferName = Value
        End Set
    End Property
    ''' <summary>
    ''' To identify the default parameters in the nodetype. If the parameteris not default parameter, it is "".
    ''' </summary>
    Private m_defaultIDRef As String
    Public Property DefaultIDRef() As String
        Get
            Return m_defaultIDRef
        End Get
        Set(ByVal Value As String)
            m_defaultIDRef = Value
        End Set
    End Property
    Public ReadOnly Property IsDefault() As Boolean
        Get
            ' True only for an ID that is non-empty and not "0", e.g. "12" gives True while
            ' Nothing, "" and "0" give False. Nothing compares equal to "" here, so the
            ' non-short-circuit And raises no error.
            Return Not m_defaultIDRef Is Nothing And "" <> m_defaultIDRef And "0" <> m_defaultIDRef
        End Get
    End Property
    Private m_isReadOnly As Boolean = False
    Public Property [IsReadOnly]() As Boolean
        Get
            Return m_isReadOnly
        End Get
        Set(ByVal Value As Boolean)
            m_isReadOnly = Value
        End Set
    End Property
	''' <summary>
	''' Indicate whether this parameter is to be transfered
	''' </summary>
    Private m_include As Boolean
    Public Property Include() As Boolean
        Get
            ' Default parameters are always included. Setting False on one is stored, but the
            ' getter still returns True.
            Return m_include OrElse IsDefault
        End Get
        Set(ByVal Value As Boolean)
            m_include = Value
        End Set
    End Property
    Private m_status As String
    Friend Property Status() As String
        Get
            Return m_status
        End Get
        Set(ByVal Value As String)
            m_status = Value
        End Set
    End Property
	''' <summary>
	''' ID
	''' </summary>
Private m_ID As String
    Property ID() As String
        Get
            Return m_ID
        End Get
        Set(ByVal Value As String)
            m_ID = Value
        End Set
    End Property
    Private m_name As String
    Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            ' Truncates to the first 50 characters, so a 60-character name keeps 50. The
            ' Value.Length call means a Nothing name throws here.
            If Value.Length >= 50 Then
                Value = Value.Substring(0, 50)
            End If
            m_name = Value
        End Set
    End Property
    Private m_value As String
    Property Value() As String
        Get
            Return m_value
        End Get
        Set(ByVal Value As String)
            m_value = Value
        End Set
    End Property
    Private m_unit As String
    Property Unit() As String
        Get
            Return m_unit
        End Get
        Set(ByVal Value As String)
            ' A reference parameter has no unit of its own: while Value holds "KN_PARA_ID:..." any
            ' unit assigned is replaced by "".
            If ReferenceID = "" Then
                m_unit = Value
            Else
                m_unit = ""
            End If
        End Set
    End Property
    Private m_direction As String = ""
    Property Direction() As String
        Get
            Return m_direction
        End Get
        Set(ByVal Value As String)
            m_direction = Value
        End Set
    End Property
    Private m_reference As String = ""
    Property Reference() As String
        Get
            Return m_reference
        End Get
        Set(ByVal Value As String)
            m_reference = Value
        End Set
    End Property
 
	Friend Property Stub() As DranoTo.NorteVo.Parameter
		Get
			' Numbers are parsed in the current culture and written in en-US. Example: "1,5" under
			' a comma-decimal culture is sent as "1.5". If parsing fails, the value is sent as it is.
			Dim para As New DranoTo.NorteVo.Parameter
			With para
				.ID = ID
				.name = StripControlChar(Name)

				If IsNumeric(Value) Then
					Dim myCIintl As New System.Globalization.CultureInfo("en-US", False)
					Dim d As Double
					Try
						d = Double.Parse(Value)
						.value = d.ToString(myCIintl)
					Catch ex As Exception
						'Invalid format in the value field, keep it as it is
						.value = Value
					End Try
				Else
					.value = StripControlCharAllowNewLine(Value)
				End If

				.unit = StripControlChar(Unit)
				.direction = Direction
				.reference = Reference
				.defaultIdRef = DefaultIDRef
			End With
			Return para
		End Get
		Set(ByVal Value As DranoTo.NorteVo.Parameter)
			' Reverses the getter: the value is parsed as en-US and written in the current
			' culture, e.g. "1.5" becomes "1,5" under a comma-decimal culture. Reference strings
			' such as "KN_PARA_ID:7" fail to parse and are kept as they are.
			With Value
				Me.ID = .ID
				Me.Name = .name
				Dim myCIintl As New System.Globalization.CultureInfo("en-US", False)
				Dim d As Double
				Try
					d = Double.Parse(.value, myCIintl)
					Me.Value = d.ToString
				Catch ex As Exception
					Me.Value = .value

				End Try

				' Unit is assigned after Value so that the Unit setter sees the reference state of
				' the incoming value.
				Me.Unit = .unit
				Me.Direction = .direction
				Me.Reference = .reference
				Me.DefaultIDRef = .defaultIdRef
			End With
			' Loading from the transfer object clears any pending status.
			m_status = ""
		End Set
	End Property
	Friend WriteOnly Property IsExistingPara() As Boolean
		Set(ByVal Value As Boolean)
			' Marking the parameter as existing stops CancelEdit from raising RemoveMe for it.
			mIsNew = Not Value
		End Set
	End Property
	Sub New()
		' Assigning through the properties means Name's truncation and Unit's reference check
		' apply to the defaults as well.
		ID = "KNDB0"
		Name = ""
		Value = ""
		Status = ""
        Unit = ""

    End Sub
    Private m_parameters As KNParameters

    Public Property Parameters() As KNParameters
        Get
            ' The owning collection used to resolve reference IDs. Clone does not copy it, and
            ' while it is Nothing, reference lookups cannot succeed.
            Return m_parameters
        End Get
        Set(ByVal Value As KNParameters)
            m_parameters = Value
        End Set
    End Property
    Friend ReadOnly Property USValue() As String
        Get
            ' Applies the same conversion as the Stub getter: a numeric value is re-emitted in
            ' en-US form, e.g. "2,25" under a comma-decimal culture becomes "2.25". Other values
            ' go through StripControlCharAllowNewLine.
            If IsNumeric(Value) Then
                Dim myCIintl As New System.Globalization.CultureInfo("en-US", False)
                Try
                    Return Double.Parse(Value).ToString(myCIintl)
                Catch ex As System.Exception

                End Try
            End If
            Return StripControlCharAllowNewLine(Value)


        End Get
    End Property
    Public Function FormatParameter() As String
        ' Because errors are resumed, a failing lookup in m_parameters leaves para as Nothing, and
        ' the text falls back to "(= ...)".
        On Error Resume Next
        If ReferenceID = "" Then
            ' For example, Name "Len", Value "5" and Unit "mm" give "Len(= 5 mm)". A parameter
            ' referring to one named "Width" gives "Len(= Width)".
            Return Me.Name & "(= " & Me.Value & " " & Me.Unit & ")"
        Else

            Dim para As KNParameter = m_parameters(ReferenceID)

            If Not para Is Nothing Then
                Return Name & "(= " & para.Name & ")"
            End If
            Return Name & "(= ...)"
        End If

    End Function

    Public Overrides Function ToString() As String
        Return FormatParameter()

    End Function
    Public Overloads Function Equals(ByVal in_object As Object) As Boolean

        If TypeOf (in_object) Is KNParameter Then
            ' Equality is by ID only, so two parameters with different names or values but the
            ' same ID are equal.
            Return CType(in_object, KNParameter).ID = ID
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Note: please put the parameter with the unit in the bound column and use this parameter as the bound parameter.
    ''' </summary>
    Public Function Compare(ByVal in_parameter As KNParameter) As Integer
        ' Each side is resolved to the end of its reference chain with a fresh visited list. A
        ' circular chain yields Nothing, and the parameter itself is then compared instead.
        Dim left_para As KNParameter = Me.GetReferredParameter(New KNParameters)
        Dim right_para As KNParameter = in_parameter.GetReferredParameter(New KNParameters)
        If left_para Is Nothing Then left_para = Me
        If right_para Is Nothing Then right_para = in_parameter
        ' Units are converted only when both sides have one and they differ. The left value is
        ' converted into the right unit, formatted with up to four decimals, and compared
        ' numerically. Otherwise the checks below follow in order: dates, then numbers, then plain
        ' string comparison.
        If left_para.Unit <> "" And right_para.Unit <> "" And left_para.Unit <> right_para.Unit Then
            Return CDbl(g_units.Convert(left_para.Value, left_para.Unit, right_para.Unit, "#.####")).CompareTo(CDbl(right_para.Value))
        End If

        If (IsDate(left_para.Value) And IsDate(right_para.Value)) Then

            Return CDate(left_para.Value).CompareTo(CDate(right_para.Value))
        End If
        If IsNumeric(left_para.Value) And _
            IsNumeric(right_para.Value) Then
            Return CDbl(left_para.Value).CompareTo(CDbl(right_para.Value))
        End If



        ' Reached when the values are neither both dates nor both numeric, e.g. "abc" against
        ' "12".
        Return left_para.Value.CompareTo(right_para.Value)

    End Function

    Property NormalizedValue() As String
        Get
            ' A reference parameter displays the referenced parameter's formatted text, or "..."
            ' when that parameter is not found in the collection.
            If ReferenceID <> "" Then
                Dim para As KNParameter = m_parameters(ReferenceID)
                If Not para Is Nothing Then

                    Return para.FormatParameter

                Else
                    Return "..."
                End If
            Else
                Return m_value
            End If

        End Get
        Set(ByVal Value As String)
            ' The placeholder "..." is ignored, so writing back the display text of an unresolved
            ' reference leaves the value untouched.
            If Value <> "..." Then
                Dim para As KNParameter

                For Each para In m_parameters
                    ' Text equal to another parameter's FormatParameter output turns this one into
                    ' a reference to it. Any other text is stored directly in m_value, bypassing
                    ' the Value property.
                    If para.FormatParameter = Value Then
                        ReferenceID = para.ID
                        Exit Property
                    End If

                Next
                m_value = Value
            End If

        End Set

    End Property

    Function GetReferredParameter(ByVal in_visited As KNParameters) As KNParameter
        On Error Resume Next
        ' A parameter with no reference resolves to itself, which ends the chain.
        If ReferenceID = "" Then
            Return Me
        Else
            If in_visited Is Nothing Then
                in_visited = New KNParameters
            End If

            'Detect circular reference --> Add current parameter to visited parameter list
            in_visited.Add(Me)

            'Detect circular reference --> Check if next parameter has been visited
            Dim check As KNParameter = in_visited(Me.ReferenceID)
            'If next parameter has not been visited yet --> proceed
            If check Is Nothing Then
                ' Example: A refers to B and B refers to A. A is recorded and B is not yet
                ' visited, so B is followed. B is then recorded, A is found in the visited list,
                ' and Nothing is returned.
                Dim para As KNParameter = m_parameters(ReferenceID)

                Return para.GetReferredParameter(in_visited)
            Else
                'circular refrence encountered
                Return Nothing
            End If
        End If
    End Function
    Public Property ReferenceID() As String
        Get
            Dim result As String = ""
            If Value <> "" Then
                ' For example, "KN_PARA_ID:P7" splits into "KN_PARA_ID" and "P7", giving "P7".
                ' Plain values and a bare "KN_PARA_ID" give "".
                Dim vals() As String = Split(Value, ":")

                If UBound(vals) >= 1 And vals(0) = "KN_PARA_ID" Then
                    result = vals(1)
                End If
            End If
            Return result
        End Get
        Set(ByVal Value As String)
            ' Setting "" clears the whole value. Setting an ID stores the prefixed form and clears
            ' the unit, since a reference carries none.
            If Value = "" Then

                Me.Value = ""
            Else
                Me.Value = "KN_PARA_ID:" & Value
                Me.Unit = ""
            End If
        End Set
    End Property
    Public Function Clone() As KNParameter
        ' The backing fields are copied for Include, DefaultIDRef and TransferName so the clone
        ' keeps the computed fallbacks rather than frozen results. Value is copied before Unit,
        ' following the same reference rule as Stub.
        Dim clonePara As New KNParameter
        clonePara.ID = Me.ID
        clonePara.Name = Me.Name
        clonePara.Value = Me.Value
        clonePara.Unit = Me.Unit
        clonePara.Direction = Me.Direction
        clonePara.Reference = Me.Reference
        clonePara.Status = Me.Status
        clonePara.Include = Me.m_include
        clonePara.IsReadOnly = Me.m_isReadOnly
        clonePara.DefaultIDRef = Me.m_defaultIDRef
        clonePara.TransferName = Me.m_transferName
        Return clonePara
    End Function

    Friend Event RemoveMe(ByVal obj As KNParameter)
    Friend Event AfterChange(ByVal obj As KNParameter)
    Private mEditing As Boolean = False
    Private mIsNew As Boolean = True
    Private mOldName, mOldValue, mOldUnit As String

    Friend Sub BeginEdit() Implements IEditableObject.BeginEdit
        ' Only the first BeginEdit takes a snapshot; repeated calls before EndEdit or CancelEdit
        ' keep the original values.
        If Not mEditing Then
            mEditing = True
            mOldName = Me.Name
            mOldValue = Me.Value
            mOldUnit = Me.Unit
        End If
    End Sub
    Friend Sub CancelEdit() Implements IEditableObject.CancelEdit
        If Not mEditing Then Return
        mEditing = False
        Me.Name = mOldName
        Me.Value = mOldValue
        Me.Unit = mOldUnit
        ' A row that was added and then cancelled before ever being committed raises RemoveMe so
        ' its owner can drop it.
        If mIsNew Then
            mIsNew = False
            RaiseEvent RemoveMe(Me)
        End If
    End Sub

    Friend Sub EndEdit() Implements IEditableObject.EndEdit
        mEditing = False
        mIsNew = False
        ' AfterChange is raised only when the name, unit or value differs from the BeginEdit
        ' snapshot.
        If mOldName <> Me.Name Or mOldUnit <> Me.Unit Or mOldValue <> Me.Value Then
            RaiseEvent AfterChange(Me)
        End If
    End Sub
    Friend ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            ' The name check comes first, so a row missing both a name and a value reports only
            ' the name message.
            If Name.Length = 0 Then Return GetLocalizedString("strNameRequired")
            If Value.Length = 0 Then Return GetLocalizedString("strValueRequired")
            Return ""
        End Get
    End Property

    Friend ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' No per-column errors are ever reported; validation happens only through Error.
            Return ""
        End Get
    End Property


End Class
