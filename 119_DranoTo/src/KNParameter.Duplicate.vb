' Models one named parameter with a value, unit and direction, and converts it to and from a
' NorteVo.Parameter stub, rewriting numeric values between the current culture and en-US on the
' way. A parameter can instead point at a sibling: its Value then holds "KN_PARA_ID:<id>",
' ReferenceID decodes that, and the owning KNParameters stored in Parameters resolves it for
' display, comparison and NormalizedValue. The IEditableObject members snapshot Name, Value and
' Unit so a bound grid can roll back. They raise RemoveMe when a never-committed row is cancelled
' and AfterChange when a commit alters something, and IDataErrorInfo reports a missing name or
' value.
Imports System.ComponentModel

' <summary> 
' Encapsulates a parameter and its tranfer name
' </summary> 
<CLSCompliant(True)> Public Class KNParameter
    Implements IEditableObject, IDataErrorInfo

    ''' <summary>
    ''' Passes through the limit defined on ObbeRix.NodeParameterItem; the Name setter below applies
    ''' its own fixed cut at 50 characters.
    ''' </summary>
    Public ReadOnly Property NameMaxLength() As Integer
        Get
            Return ObbeRix.NodeParameterItem.NameMaxLength
        End Get
    End Property
    ''' <summary>
    ''' Falls back to Name while no explicit transfer name is stored; assigning Nothing brings that
    ''' fallback back.
    ''' </summary>
    Public Property TransferName() As String
        Get
            If m_transferName Is Nothing Then
                Return Name
            Else
                Return m_transferName
            End If
        End Get
        Set(ByVal Value As String)
            m_transferName = Value
        End Set
    End Property
    Private m_transferName As String = Nothing

    Public Property DefaultIDRef() As String
        Get
            Return m_defaultIDRef
        End Get
        Set(ByVal Value As String)
            m_defaultIDRef = Value
        End Set
    End Property
    Private m_defaultIDRef As String

    Public ReadOnly Property IsDefault() As Boolean
        Get
            ' True only for a DefaultIDRef other than Nothing, "" and "0": "12" gives True, "0"
            ' gives False. And does not short-circuit, but VB compares a Nothing string as "", so
            ' an unset value still evaluates without error.
            Return Not m_defaultIDRef Is Nothing _
                And Not "" = m_defaultIDRef _
                And Not "0" = m_defaultIDRef
        End Get
    End Property

    Public Property IsReadOnly() As Boolean
        Get
            Return m_isReadOnly
        End Get
        Set(ByVal Value As Boolean)
            m_isReadOnly = Value
        End Set
    End Property
    Private m_isReadOnly As Boolean = False
    Public Property Include() As Boolean
        Get
            ' Default parameters always report True, whatever was assigned: with m_include False
            ' and DefaultIDRef "5" the getter still returns True. Clone copies m_include itself,
            ' so the stored choice survives copying.
            If Not m_include AndAlso Not IsDefault Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            m_include = Value
        End Set
    End Property
    Private m_include As Boolean
    ''' <summary>
    ''' Cleared whenever a stub is loaded through the Stub setter.
    ''' </summary>
    Friend Property Status() As String
        Get
            Return m_status
        End Get
        Set(ByVal Value As String)
            m_status = Value
        End Set
    End Property
    Private m_status As String
    Public Property ID() As String
        Get
            Return m_ID
        End Get
        Set(ByVal Value As String)
            m_ID = Value

        End Set
    End Property
    Private m_ID As String
    ''' <summary>
    ''' The setter keeps only the first 50 characters of longer input, e.g. a 60-character name is
    ''' cut to its first 50; exactly 50 characters pass unchanged.
    ''' </summary>
    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            'enfroce max character length
            If Value.Length >= 50 Then
                Value = Value.Substring(0, 50)
            End If
            m_name = Value
        End Set
    End Property
    Private m_name As String
    Public Property Value() As String
        Get
            Return m_value
        End Get
        Set(ByVal Value As String)
            m_value = Value
        End Set
    End Property
    Private m_value As String
    ''' <summary>
    ''' The setter's check reads ReferenceID, which is parsed from Value, so Value must be assigned
    ''' before Unit. The constructor, the Stub setter, Clone and CancelEdit all follow that order,
    ''' and a reference parameter always ends with an empty unit.
    ''' </summary>
    Public Property Unit() As String
        Get
            Return m_unit
        End Get
        Set(ByVal Value As String)
            ' Only set the unit if the parameter isn't a reference.
            ' Since the reference doesn't have a unit.
            If Me.ReferenceID = "" Then
                m_unit = Value
            Else
                m_unit = ""
            End If
        End Set
    End Property
    Private m_unit As String
    Public Property Direction() As String
        Get
            Return m_direction
        End Get
        Set(ByVal Value As String)
            m_direction = Value
        End Set
    End Property
    Private m_direction As String = ""
    ''' <summary>
    ''' Free-text field that is stored and transferred on its own; it plays no part in ReferenceID,
    ''' which lives inside Value.
    ''' </summary>
    Public Property Reference() As String
        Get
            Return m_reference
        End Get
        Set(ByVal Value As String)
            m_reference = Value
        End Set
    End Property
    Private m_reference As String = ""
    ''' <summary>
    ''' The getter builds a fresh NorteVo.Parameter on every read, so edits to the returned object
    ''' do not flow back; assigning a stub to this property is how one is loaded.
    ''' </summary>
    Friend Property Stub() As NorteVo.Parameter
        Get
            Dim para As New NorteVo.Parameter
            With para
                .ID = ID
                .name = StripControlChar(Name)
                ' store numbers in the US format, so that the atom server
                ' doesn't have internationlisation problems. The US format
                ' is optimised for the atom server. 
                If IsNumeric(Value) Then
                    ' Value is parsed with the current culture and written with en-US, so under a
                    ' German culture "1,5" becomes "1.5". Text that IsNumeric accepts but
                    ' Double.Parse rejects is sent unchanged.
                    Dim culture As New Globalization.CultureInfo("en-US", False)
                    Try
                        Dim number As Double = Double.Parse(Value)
                        .value = number.ToString(culture)
                    Catch ex As Exception
                        ' ignore this error the Value will
                        ' be set as is.
                        .value = Value
                    End Try
                Else
                    ' check the Value if it is a multiline Value
                    .value = StripControlCharAllowNewLine(Value)
                End If
                ' Name and Unit pass through StripControlChar and non-numeric values through
                ' StripControlCharAllowNewLine; ID, direction, reference and defaultIdRef are
                ' copied as they are.
                .unit = StripControlChar(Unit)
                .direction = Direction
                .reference = Reference
                .defaultIdRef = DefaultIDRef
            End With
            Return para
        End Get
        Set(ByVal Value As NorteVo.Parameter)
            ' Reverses the getter: the incoming value is parsed as en-US and re-rendered in the
            ' current culture, so "1.5" becomes "1,5" under a German culture. Text that does not
            ' parse, such as a KN_PARA_ID reference, is kept verbatim, and Name still goes through
            ' the 50-character cut.
            With Value
                ID = .ID
                Name = .name
                Dim culture As New Globalization.CultureInfo("en-US", False)
                Try
                    Dim number As Double = Double.Parse(.value, culture)
                    Me.Value = number.ToString()
                Catch ex As Exception
                    Me.Value = .value
                End Try
                Unit = .unit
                Direction = .direction
                Reference = .reference
                DefaultIDRef = .defaultIdRef
            End With
            m_status = ""
        End Set
    End Property

    ''' <summary>
    ''' Setting True marks the object as already known, so a later CancelEdit will not raise
    ''' RemoveMe; setting False re-arms that removal.
    ''' </summary>
    Friend WriteOnly Property IsExistingPara() As Boolean
        Set(ByVal value As Boolean)
            mIsNew = Not value
        End Set
    End Property

    ''' <summary>
    ''' ID "KNDB0" is what KNParameters.Add treats as not yet registered: such parameters are passed
    ''' to g_client.AddParameter and the stored copy takes the ID returned.
    ''' </summary>
    Public Sub New()
        ID = "KNDB0"
        Name = ""
        Value = ""
        Status = ""
        Unit = ""
    End Sub

    ''' <summary>
    ''' Owning collection, set by KNParameters.Add, AddReference and AddNew; FormatParameter,
    ''' NormalizedValue and GetReferredParameter look sibling IDs up in it.
    ''' </summary>
    Public Property Parameters() As KNParameters
        Get
            Return m_parameters
        End Get
        Set(ByVal Value As KNParameters)
            m_parameters = Value
        End Set
    End Property
    Private m_parameters As KNParameters
    ''' <summary>
    ''' Same en-US rendering as the Stub getter, except that when Double.Parse fails on a value
    ''' IsNumeric accepted, the value falls through to StripControlCharAllowNewLine instead of being
    ''' returned unchanged.
    ''' </summary>
    Friend ReadOnly Property USValue() As String
        Get
            If IsNumeric(Value) Then
                Dim culture As New Globalization.CultureInfo("en-US", False)
                Try
                    Return Double.Parse(Value).ToString(culture)
                Catch ex As Exception
                End Try
            End If
            'check the Value if it is a multiline Value
            Return StripControlCharAllowNewLine(Value)
        End Get
    End Property
    ''' <summary>
    ''' Name "Length", Value "10", Unit "mm" gives "Length(= 10 mm)"; a reference to a sibling named
    ''' "Width" gives "Length(= Width)"; an ID not found in Parameters gives "Length(= ...)". If
    ''' Parameters is unset, the lookup error is skipped, parameter stays Nothing and the last form
    ''' is returned.
    ''' </summary>
    Public Function FormatParameter() As String
        ' ignore  errors. If the units or parameters cannot be 
        ' found then simply do not format them properly. Otherwise
        ' crashes would occur.
        On Error Resume Next
        If ReferenceID = "" Then
            Return Name & "(= " & Value & " " & Unit & ")"
        Else
            Dim parameter As KNParameter = m_parameters(ReferenceID)
            If Not parameter Is Nothing Then
                Return Name & "(= " & parameter.Name & ")"
            Else
                Return Name & "(= ...)"
            End If
        End If
    End Function

    ''' <summary>
    ''' Display text is the FormatParameter form, the same text the NormalizedValue setter matches
    ''' against.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return FormatParameter()
    End Function

    ''' <summary>
    ''' Equality is by ID alone, so two objects with the same ID but different Name or Value compare
    ''' equal, matching how KNParameters finds items by ID.
    ''' </summary>
    Public Function Equals(ByVal in_object As Object) As Boolean
        Return TypeOf in_object Is KNParameter AndAlso DirectCast(in_object, KNParameter).ID = ID
    End Function

    ''' <summary>
    ''' References are resolved first, each from a fresh visited list, and a circular or unresolved
    ''' chain falls back to the parameter itself. Branches are tried in order: two different
    ''' non-empty units convert this value into the other's unit (if g_units.Convert returns "1000"
    ''' and the other value is "500", the result is 1), then both dates, then both numeric,
    ''' otherwise a plain string CompareTo.
    ''' </summary>
    Public Function Compare(ByVal in_parameter As KNParameter) As Integer
        Dim thisParam As KNParameter = GetReferredParameter(New KNParameters)
        Dim otherParam As KNParameter = in_parameter.GetReferredParameter(New KNParameters)
        If thisParam Is Nothing Then thisParam = Me
        If otherParam Is Nothing Then otherParam = in_parameter

        ' Assumes that all custom unit names are unique.
        If thisParam.Unit <> "" And otherParam.Unit <> "" And _
        thisParam.Unit <> otherParam.Unit Then
            Dim convertedValue As String = g_units.Convert(thisParam.Value, thisParam.Unit, otherParam.Unit, "#.####")
            Return CDbl(convertedValue).CompareTo(CDbl(otherParam.Value))
        ElseIf IsDate(thisParam.Value) And IsDate(otherParam.Value) Then
            Return CDate(thisParam.Value).CompareTo(CDate(otherParam.Value))
        ElseIf IsNumeric(thisParam.Value) And IsNumeric(otherParam.Value) Then
            Return CDbl(thisParam.Value).CompareTo(CDbl(otherParam.Value))
        Else
            Return thisParam.Value.CompareTo(otherParam.Value)
        End If
    End Function

    ''' <summary>
    ''' The getter shows a reference as the referred parameter's FormatParameter text, or "..." when
    ''' it cannot be found, and a plain parameter as its raw value. The setter inverts this: text
    ''' equal to any sibling's FormatParameter makes this parameter reference that sibling
    ''' (ReferenceID also clears Unit), "..." is ignored, and anything else is stored as the plain
    ''' value.
    ''' </summary>
    Public Property NormalizedValue() As String
        Get
            ' If not a reference parameter then just return the Value.
            If ReferenceID <> "" Then
                Dim referredParameter As KNParameter = m_parameters(ReferenceID)
                If Not referredParameter Is Nothing Then
                    Return referredParameter.FormatParameter()
                Else
                    Return "..."
                End If
            Else
                Return m_value
            End If
        End Get
        Set(ByVal Value As String)
            If Value <> "..." Then
                Dim knpara As KNParameter
                For Each knpara In m_parameters
                    If knpara.FormatParameter = Value Then
                        ReferenceID = knpara.ID
                        Return
                    End If
                Next
                m_value = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Follows KN_PARA_ID links through Parameters and returns the last, non-reference parameter; a
    ''' plain parameter returns itself. The walk returns Nothing when the next ID is already in
    ''' in_visited: A→B→A ends at B's step, A→A ends at once. A link whose ID is missing from
    ''' Parameters makes the recursive call fail, and with errors resumed the function also ends
    ''' with Nothing.
    ''' </summary>
    Public Function GetReferredParameter(ByVal in_visited As KNParameters) As KNParameter

        ' Some parameters may not be found. So continue if this is the case. The default
        ' value will be returned. i.e. the Value of the parameter.
        On Error Resume Next


        If ReferenceID = "" Then
            ' No referred parameter.
            Return Me
        End If

        If in_visited Is Nothing Then in_visited = New KNParameters
        ' in_visited is a KNParameters, so Add stores a clone keyed by ID, and the cycle check
        ' below is therefore by ID.
        in_visited.Add(Me)
        If in_visited(ReferenceID) Is Nothing Then
            ' Getting referred parameter.
            Dim parameter As KNParameter = m_parameters(ReferenceID)
            Return parameter.GetReferredParameter(in_visited)
        Else
            ' Circular reference detected.
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns the text after the first colon when Value starts with "KN_PARA_ID": "KN_PARA_ID:42"
    ''' gives "42", "KN_PARA_ID:1:2" gives "1", and "10" or "a:b" give "". The setter writes that
    ''' form and clears Unit, while setting "" empties Value entirely.
    ''' </summary>
    Public Property ReferenceID() As String
        Get
            Dim Value As String = ""
            If Me.Value <> "" Then
                Dim Values() As String = Split(Me.Value, ":")
                If UBound(Values) >= 1 And Values(0) = "KN_PARA_ID" Then
                    Value = Values(1)
                End If
            End If
            Return Value
        End Get
        Set(ByVal Value As String)
            If Value = "" Then
                Me.Value = ""
            Else
                Me.Value = "KN_PARA_ID:" & Value
                Unit = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies data fields only: Parameters, event subscribers and the edit snapshot are not copied,
    ''' so the clone starts as a new item whose CancelEdit would raise RemoveMe. Value is set before
    ''' Unit so a cloned reference keeps an empty unit, and Include and TransferName copy the stored
    ''' fields rather than the derived getters.
    ''' </summary>
    Public Function Clone() As KNParameter
        Dim knpara As New KNParameter
        knpara.ID = ID
        knpara.Name = Name
        knpara.Value = Value
        knpara.Unit = Unit
        knpara.Direction = Direction
        knpara.Reference = Reference
        knpara.Status = Status
        knpara.Include = m_include
        knpara.IsReadOnly = m_isReadOnly
        knpara.DefaultIDRef = m_defaultIDRef
        knpara.TransferName = m_transferName
        Return knpara
    End Function

    ' this member is responsible for removing parameter if erro was
    ' first discovered. It happens when user presses esc first time 
    ' during editing.
    Friend Event RemoveMe(ByVal in_para As KNParameter)

    ''' <summary>
    ''' Raised by EndEdit when Name, Value or Unit differ from the BeginEdit snapshot; the owning
    ''' KNParameters re-raises it.
    ''' </summary>
    Friend Event AfterChange(ByVal in_para As KNParameter)
    Private mEditing As Boolean = False
    Private mIsNew As Boolean = True
    Private mOldName As String
    Private mOldValue As String
    Private mOldUnit As String
    ''' <summary>
    ''' Snapshots Name, Value and Unit for CancelEdit; calls made while an edit is already open
    ''' leave the first snapshot in place.
    ''' </summary>
    Friend Sub BeginEdit() Implements IEditableObject.BeginEdit
        ' There is a bug in VS .NET 2002 so this function
        ' gets called multiple times.
        If mEditing Then Exit Sub
        mEditing = True
        mOldName = Name
        mOldValue = Value
        mOldUnit = Unit
    End Sub
    ''' <summary>
    ''' Restores the snapshot only while an edit is open, in Name, Value, Unit order so Unit is
    ''' judged against the restored reference state. A parameter still flagged new, never committed
    ''' or marked existing, raises RemoveMe once, and the owning KNParameters removes it.
    ''' </summary>
    Friend Sub CancelEdit() Implements IEditableObject.CancelEdit
        If mEditing Then
            Name = mOldName
            Value = mOldValue
            Unit = mOldUnit
        End If
        mEditing = False
        ' is new parameter ?
        If mIsNew Then
            mIsNew = False
            ' This signals collection to remove the parameter item
            RaiseEvent RemoveMe(Me)
        End If
    End Sub
    ''' <summary>
    ''' Committing clears the new flag, so a later cancel no longer removes the item; AfterChange
    ''' fires only when one of the three snapshot fields differs.
    ''' </summary>
    Friend Sub EndEdit() Implements IEditableObject.EndEdit
        mEditing = False
        mIsNew = False
        If Not (mOldName = Name) _
        Or Not (mOldUnit = Unit) _
        Or Not (mOldValue = Value) Then
            RaiseEvent AfterChange(Me)
        End If
    End Sub
    ' column Value is ignored, if the row contains error
    ' all columns should contains same error information
    Friend ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            If Name.Length = 0 Then
                Return GetLocalizedString("strNameRequired")
            ElseIf Value.Length = 0 Then
                Return GetLocalizedString("strValueRequired")
            End If
            Return ""
        End Get
    End Property
    Friend ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return ""
        End Get
    End Property
End Class
