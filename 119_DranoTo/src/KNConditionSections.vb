' Holds a rule condition as a list of sections, each comparing two operands with a comparison
' operator (MinorOperator) and carrying a joining operator (MajorOperator). A section evaluates
' itself by turning operands that name a parameter into "$" plus the parameter ID, building a
' condition string for KNCondition, and caching the result until an operand or the comparison
' operator changes. The collection binds to grid-style editors through IBindingList, while each
' section snapshots, restores or commits its values through IEditableObject. A cancelled new
' section raises RemoveMe, which the collection handles by removing it, and committed changes
' bubble up through AfterChange. The collection also derives parameter-to-parameter links and
' per-parameter ranges from sections that compare two parameters.
Imports System.ComponentModel

''' <summary>
''' This class contains the parts of a rule condition
''' </summary>
Public Class KNConditionSection
    Implements IEditableObject, IDataErrorInfo

#Region "Public properties"

    ''' <summary>
    ''' Shared reference to the parameter list, which GetOperandCode and IsSatisfied walk, so it
    ''' must be set before either is called; Add and AddNew overwrite it with the collection's list.
    ''' </summary>
    Public m_parameters As KNParameters
    ''' <summary>
    '''  Set the parent parameters list
    ''' </summary>
    Public Property Parameters() As KNParameters
        Get
            Return m_parameters
        End Get
        Set(ByVal value As KNParameters)
            m_parameters = value
        End Set
    End Property

    ''' <summary>
    ''' The clone shares the same parameter list object instead of copying it, and starts with its
    ''' evaluation cache cleared and its new-section flag still set, as with any freshly constructed
    ''' section.
    ''' </summary>
    Public Function Clone() As KNConditionSection
        Dim sec As New KNConditionSection
        sec.Parameters = m_parameters
        sec.MajorOperator = Me.m_majorOperand
        sec.MinorOperator = Me.m_minorOperand
        sec.Operand1 = Me.m_oprand1
        sec.Operand2 = Me.m_oprand2
        Return sec
    End Function

    ''' <summary>
    ''' The joining operator takes no part in IsSatisfied, so its setter leaves the cached result
    ''' alone.
    ''' </summary>
    Public m_majorOperand As String
    ''' <summary>
    '''  set the major operator
    ''' </summary>
    Public Property MajorOperator() As String
        Get
            Return m_majorOperand
        End Get
        Set(ByVal value As String)
            m_majorOperand = value
        End Set
    End Property
    Public m_minorOperand As String
    ''' <summary>
    '''  set the minor operator
    ''' </summary>
    Public Property MinorOperator() As String
        Get
            Return m_minorOperand
        End Get
        Set(ByVal value As String)
            m_minorOperand = value
            ' Clearing the flag makes the next IsSatisfied call rebuild and re-evaluate the
            ' condition.
            m_satSet = False
        End Set
    End Property
    Public m_oprand1 As String
    ''' <summary>
    '''  Get or set the first operand
    ''' </summary>
    Public Property Operand1() As String
        Get
            Return m_oprand1
        End Get
        Set(ByVal value As String)
            m_oprand1 = value
            m_satSet = False
        End Set
    End Property
    Public m_oprand2 As String
    ''' <summary>
    '''  Get or set the second operand
    ''' </summary>
    Public Property Operand2() As String
        Get
            Return m_oprand2
        End Get
        Set(ByVal value As String)
            m_oprand2 = value
            m_satSet = False
        End Set
    End Property

    ''' <summary>
    ''' Get the code ($ followed by the parameter id) of an operand that names a parameter
    ''' </summary>
    Public Function GetOperandCode(ByVal in_operand As String) As String
        Dim param As KNParameter
        Dim code As String = in_operand
        ' The first parameter whose formatted text matches, ignoring spaces and case, wins; e.g.
        ' an operand "max speed" matches a parameter formatted as "Max Speed" with ID 7, giving
        ' "$7". An operand matching no parameter, such as "10", comes back unchanged.
        For Each param In m_parameters
            If UCase(param.FormatParameter().Replace(" ", "")) = UCase(in_operand.Replace(" ", "")) Then
                code = "$" & param.ID
                Exit For
            End If
        Next
        Return code
    End Function

    ''' <summary>
    ''' Indicates if this section results in the condition definitely being satisfied
    ''' </summary>
    Public Function IsSatisfied() As Boolean
        ' The cached result is reused until a setter clears m_satSet.
        If m_satSet = False Then
            ' With any of the three parts empty the section counts as satisfied, but that result
            ' is not cached, so it is recomputed on every call.
            If Me.Operand1 <> "" And Me.MinorOperator <> "" And Me.Operand2 <> "" Then
                ' E.g. Operand1 "Speed" resolving to $3, MinorOperator ">" and Operand2 "10"
                ' produce "($3 > 10)".
                Dim c As New KNCondition("(" & GetOperandCode(Operand1) & " " & MinorOperator & " " & GetOperandCode(Operand2) & ")" _
                , m_parameters)
                m_satisfied = c.IsSatisfied()
                m_satSet = True
            Else
                m_satisfied = True
            End If
        End If
        Return m_satisfied
    End Function

#End Region

#Region "Implementation of IEditableObject interface"

    ''' <summary>
    ''' Public cache of IsSatisfied: m_satSet tells whether m_satisfied is current.
    ''' </summary>
    Public m_satSet As Boolean = False
    Public m_satisfied As Boolean
    Dim mEditing As Boolean = False
    ''' <summary>
    ''' Every constructed section counts as new until EndEdit, CancelEdit or ExistingSection = True
    ''' clears the flag.
    ''' </summary>
    Dim mIsNew As Boolean = True
    Dim mOldMajor, mOldMinor, mOldOp1, mOldOp2 As String

    ''' <summary>
    '''  Was this one of the original condition sections or was it entered during an ongoing configuration?
    ''' </summary>
    Friend Property ExistingSection() As Boolean
        Get
            Return Not mIsNew
        End Get
        Set(ByVal Value As Boolean)
            mIsNew = Not Value
        End Set
    End Property
    ''' <summary>
    '''  Raised when editing of a new section is cancelled, so that it can be removed
    ''' </summary>
    Friend Event RemoveMe(ByVal sect As KNConditionSection)

    ''' <summary>
    ''' Raised by EndEdit only when a value differs from the BeginEdit snapshot; the owning
    ''' collection forwards it as its own AfterChange.
    ''' </summary>
    Friend Event AfterChange(ByVal sect As KNConditionSection)

    ''' <summary>
    '''  Start editing the parameter section
    ''' </summary>
    Friend Sub BeginEdit() Implements IEditableObject.BeginEdit
        ' A binding may call BeginEdit several times; only the first call takes the snapshot, so
        ' it keeps the values from the start of the edit.
        If mEditing = False Then
            mEditing = True
            mOldMajor = MajorOperator
            mOldMinor = MinorOperator
            mOldOp1 = Operand1
            mOldOp2 = Operand2
        End If
    End Sub
    ''' <summary>
    ''' Cancelled editing
    ''' </summary>
    Friend Sub CancelEdit() Implements IEditableObject.CancelEdit
        If mEditing Then
            ' Restoring through the setters also clears the evaluation cache.
            MajorOperator = mOldMajor
            MinorOperator = mOldMinor
            Operand1 = mOldOp1
            Operand2 = mOldOp2
        End If
        mEditing = False
        ' A new section whose edit is cancelled asks its owner to remove it; the flag is cleared
        ' first so a later CancelEdit does not raise RemoveMe again.
        If mIsNew = True Then
            mIsNew = False
            RaiseEvent RemoveMe(Me)
        End If
    End Sub
    ''' <summary>
    ''' Ended editing
    ''' </summary>
    Friend Sub EndEdit() Implements IEditableObject.EndEdit
        ' Expects BeginEdit to have run, since the comparisons below read the snapshot fields.
        mEditing = False
        mIsNew = False
        MajorOperator = MajorOperator.Trim
        MinorOperator = MinorOperator.Trim
        ' If an operand changed only in spaces or letter case, the old text is put back, so "Max
        ' Speed" edited to "max speed" counts as unchanged; a real change is kept, trimmed.
        If UCase(mOldOp1.Replace(" ", "")) <> UCase(Operand1.Replace(" ", "")) Then
            Operand1 = Operand1.Trim
        Else
            Operand1 = mOldOp1
        End If
        If UCase(mOldOp2.Replace(" ", "")) <> UCase(Operand2.Replace(" ", "")) Then
            Operand2 = Operand2.Trim
        Else
            Operand2 = mOldOp2
        End If
        ' Compares the normalised values, so an edit that only added surrounding spaces raises no
        ' AfterChange.
        If mOldMajor <> MajorOperator Or mOldMinor <> MinorOperator Or mOldOp1 <> Operand1 Or mOldOp2 <> Operand2 Then
            RaiseEvent AfterChange(Me)
        End If
    End Sub

#End Region

#Region "Implementation of IDataErrorInfo interface"

    ''' <summary>
    '''  Check multiple different error conditions
    ''' </summary>
    Friend ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            ' Fields are checked in a fixed order and the first empty one gives the message; the
            ' joining operator is never checked.
            If m_oprand1 = "" Then
                Return Startup.GetLocalizedString("strNameIsEmpty")
            ElseIf m_minorOperand = "" Then
                Return Startup.GetLocalizedString("strOpIsEmpty")
            ElseIf m_oprand2 = "" Then
                Return Startup.GetLocalizedString("strValueIsEmpty")
            Else
                Return ""
            End If

        End Get
    End Property

    ''' <summary>
    ''' Every column reports no error, so only the row-level Error text carries validation messages.
    ''' </summary>
    Friend ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return ""
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Starting every field at "" lets IsSatisfied and Error test for empty text rather than
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        MajorOperator = ""
        MinorOperator = ""
        Operand1 = ""
        Operand2 = ""
    End Sub
End Class

''' <summary>
''' This class contains a set of condition section 
''' </summary>
Public Class KNConditionSections
    Inherits CollectionBase
    Implements IBindingList

    ''' <summary>
    ''' Notification of changes beneath this level
    ''' </summary>
    Friend Event AfterChange(ByVal in_sec As KNConditionSection)

    ''' <summary>
    ''' Handed to each section added through Add or AddNew; replacing it later does not update
    ''' sections already in the list.
    ''' </summary>
    Private m_parameters As KNParameters

    ''' <summary>
    ''' Set the available parameters
    ''' </summary>
    Public Property Parameters() As KNParameters
        Get
            Return m_parameters
        End Get
        Set(ByVal value As KNParameters)
            m_parameters = value
        End Set
    End Property

    ''' <summary>
    ''' Provide direct access to the KNConditionSection object
    ''' </summary>
    Public Default ReadOnly Property Item(ByVal index As Integer) As KNConditionSection
        Get
            Try
                ' An out-of-range index yields Nothing instead of an exception, so callers must
                ' check the result.
                Return CType(Me.List(index), KNConditionSection)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    '''  Add a section
    ''' </summary>
    Public Function Add(ByVal in_para As KNConditionSection) As Integer
        in_para.Parameters = m_parameters
        ' Add hooks AfterChange here, then List.Add runs OnInsertComplete, which removes one
        ' handler and adds one back, leaving exactly one handler per section.
        AddHandler in_para.AfterChange, AddressOf SectionChanged
        Return Me.List.Add(in_para)

    End Function

    Private Sub SectionChanged(ByVal in_sec As KNConditionSection)
        RaiseEvent AfterChange(in_sec)
    End Sub

    ''' <summary>
    ''' Remove the child
    ''' </summary>
    Private Sub RemoveChild(ByVal Child As KNConditionSection)
        ' Handler for a section's RemoveMe; List.Remove triggers OnRemoveComplete, which sends the
        ' ItemDeleted and AfterChange notifications.
        List.Remove(Child)
    End Sub

    ''' <summary>
    ''' Get the impact list of the parameters 
    ''' </summary>
    Friend Function GetImpactList(ByVal inout_list As ArrayList) As ArrayList
        Dim kS As KNConditionSection
        For Each kS In Me.List
            Dim S1 As String = kS.GetOperandCode(kS.Operand1)
            Dim S2 As String = kS.GetOperandCode(kS.Operand2)
            ' Only sections whose operands both resolve to "$" codes produce a link; Substring(1)
            ' strips the "$" to leave the ID.
            If S1.IndexOf("$") = 0 And S2.IndexOf("$") = 0 Then
                Dim KL As New KNLink
                ' Greater-than forms are turned around so the link reads the other way: "$1 >= $2"
                ' gives From 2, To 1, Status "<="; any other operator, such as "<" or "=", keeps
                ' the operand order.
                If kS.MinorOperator = ">=" Or kS.MinorOperator = ">" Then
                    KL.FromNodeID = S2.Substring(1)
                    KL.ToNodeID = S1.Substring(1)
                    If kS.MinorOperator = ">=" Then
                        KL.Status = "<="
                    Else
                        KL.Status = "<"
                    End If
                Else
                    KL.FromNodeID = S1.Substring(1)
                    KL.ToNodeID = S2.Substring(1)
                    KL.Status = kS.MinorOperator
                End If
                ' The tag is the whole collection, not the section the link came from.
                KL.Tag = Me
                inout_list.Add(KL)
            End If
        Next
        Return inout_list
    End Function

    ''' <summary>
    '''  Get a collection of ranges
    ''' </summary>
    ''' <param name="in_parameterID">parameter id of calling paramter</param>
    ''' <param name="in_affectedParameterID">parameter id of affected parameter</param>
    Friend Function GetRanges(ByVal in_parameterID As String, ByVal in_affectedParameterID As String) As KNConditionSections
        ' Builds a separate collection sharing this parameter list, holding one section for each
        ' existing section that compares the two given parameters, in either order.
        Dim S As New KNConditionSections()
        Dim KN1 As KNParameter = m_parameters(in_parameterID)
        Dim KN2 As KNParameter = m_parameters(in_affectedParameterID)
        S.Parameters = m_parameters
        For Each sect As KNConditionSection In Me.List
            Dim oc1 As String = sect.GetOperandCode(sect.Operand1)
            Dim oc2 As String = sect.GetOperandCode(sect.Operand2)
            ' When the calling parameter is the first operand the operator is negated: for "$1 <
            ' $2" with IDs 1 and 2, the new section reads the formatted parameter 1, ">=", then
            ' the value of parameter 2.
            If "$" & in_parameterID = oc1 And "$" & in_affectedParameterID = oc2 Then
                Dim Ns As New KNConditionSection()
                Ns.Operand1 = KN1.FormatParameter
                Ns.MinorOperator = GetOppositeOperator(sect.MinorOperator)
                Ns.Operand2 = KN2.Value
                S.Add(Ns)
            ElseIf "$" & in_parameterID = oc2 And "$" & in_affectedParameterID = oc1 Then
                Dim ns As New KNConditionSection()
                ' 26/01/2005 - on a range on the outcome, there's no opposite.
                ns.Operand1 = KN1.FormatParameter()
                ns.MinorOperator = sect.MinorOperator
                ns.Operand2 = KN2.Value
                S.Add(ns)
            End If
        Next

        Return S
    End Function

    Private Function GetOppositeOperator(ByVal in_op As String) As String
        ' Returns the logical negation, not the mirrored operator: "<" becomes ">=" and "<="
        ' becomes ">"; any other operator, such as "=", is returned unchanged.
        Select Case in_op
            Case "<"
                Return ">="
            Case ">"
                Return "<="
            Case ">="
                Return "<"
            Case "<="
                Return ">"
            Case Else
                Return in_op
        End Select
    End Function
#Region "Implementation of IBindingList"

    ''' <summary>
    ''' Raised only from the On*Complete overrides below.
    ''' </summary>
    Friend Event ListChanged(ByVal obj As Object, ByVal p2 As System.ComponentModel.ListChangedEventArgs) Implements System.ComponentModel.IBindingList.ListChanged

    Friend Sub AddIndex(ByVal property1 As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.AddIndex

    End Sub

    ''' <summary>
    ''' Adds through List.Add directly rather than Add, yet OnInsertComplete still hooks RemoveMe
    ''' and AfterChange; the section stays new, so a cancelled grid row raises RemoveMe and is
    ''' removed.
    ''' </summary>
    Friend Function AddNew() As Object Implements System.ComponentModel.IBindingList.AddNew
        Dim KNE As New KNConditionSection
        KNE.Parameters = Me.m_parameters
        Me.List.Add(KNE)
        Return KNE
    End Function

    Friend ReadOnly Property AllowEdit() As Boolean Implements System.ComponentModel.IBindingList.AllowEdit
        Get
            Return True
        End Get
    End Property

    Friend ReadOnly Property AllowNew() As Boolean Implements System.ComponentModel.IBindingList.AllowNew
        Get
            Return True
        End Get
    End Property

    Friend ReadOnly Property AllowRemove() As Boolean Implements System.ComponentModel.IBindingList.AllowRemove
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Sorting, indexing and searching are no-ops, matching IsSorted, SupportsSorting and
    ''' SupportsSearching reporting False.
    ''' </summary>
    Friend Sub ApplySort(ByVal property1 As System.ComponentModel.PropertyDescriptor, ByVal direction As System.ComponentModel.ListSortDirection) Implements System.ComponentModel.IBindingList.ApplySort

    End Sub

    Friend Function Find(ByVal property1 As System.ComponentModel.PropertyDescriptor, ByVal key As Object) As Integer Implements System.ComponentModel.IBindingList.Find

    End Function

    Friend ReadOnly Property IsSorted() As Boolean Implements System.ComponentModel.IBindingList.IsSorted
        Get
            Return False
        End Get
    End Property

    Friend Sub RemoveIndex(ByVal property1 As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.RemoveIndex

    End Sub

    Friend Sub RemoveSort() Implements System.ComponentModel.IBindingList.RemoveSort

    End Sub

    Friend ReadOnly Property SortDirection() As System.ComponentModel.ListSortDirection Implements System.ComponentModel.IBindingList.SortDirection
        Get
            Return ComponentModel.ListSortDirection.Ascending
        End Get
    End Property

    Friend ReadOnly Property SortProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.IBindingList.SortProperty
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' True because the insert, remove, set and clear overrides raise ListChanged.
    ''' </summary>
    Friend ReadOnly Property SupportsChangeNotification() As Boolean Implements System.ComponentModel.IBindingList.SupportsChangeNotification
        Get
            Return True
        End Get
    End Property

    Friend ReadOnly Property SupportsSearching() As Boolean Implements System.ComponentModel.IBindingList.SupportsSearching
        Get
            Return False
        End Get
    End Property

    Friend ReadOnly Property SupportsSorting() As Boolean Implements System.ComponentModel.IBindingList.SupportsSorting
        Get
            Return False
        End Get
    End Property

#End Region

#Region "Overrides collection change method"
    ''' <summary>
    ''' Overrides collection change method
    ''' </summary>
    Protected Overrides Sub OnClearComplete()
        ' A clear is reported as a Reset with index 0.
        RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(ComponentModel.ListChangedType.Reset, 0))
    End Sub
    ''' <summary>
    ''' Overrides collection change method 
    ''' </summary>
    Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
        Dim S As KNConditionSection = CType(value, KNConditionSection)
        ' Each insert adds one RemoveMe handler; for AfterChange the remove-then-add keeps a
        ' single handler whether the section came through Add or AddNew.
        AddHandler S.RemoveMe, AddressOf RemoveChild
        RemoveHandler S.AfterChange, AddressOf SectionChanged
        AddHandler S.AfterChange, AddressOf SectionChanged

        RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(ComponentModel.ListChangedType.ItemAdded, index))

        ' Listeners get AfterChange for an inserted section, as they do for an edited one.
        RaiseEvent AfterChange(Me(index))
    End Sub
    ''' <summary>
    ''' Overrides collection change method
    ''' </summary>
    Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)

        RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(ComponentModel.ListChangedType.ItemDeleted, index))

        ' The removed object comes from value, since index no longer points at it.
        RaiseEvent AfterChange(CType(value, KNConditionSection))
    End Sub
    ''' <summary>
    ''' Overrides collection change method
    ''' </summary>
    Protected Overrides Sub OnSetComplete(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)

        RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(ComponentModel.ListChangedType.ItemChanged, index))

        ' After a replacement, Me(index) is the new section.
        RaiseEvent AfterChange(Me(index))
    End Sub
#End Region

End Class
