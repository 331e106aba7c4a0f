' Models one comparison of a condition and a bindable list of such comparisons. A comparison has a
' left operand, an operator and a right operand, plus a major operator. A section turns operand
' text into parameter codes through GetOperandCode, builds a KNCondition from them, and caches the
' outcome until an operand or the operator changes. Editing follows IEditableObject: BeginEdit
' snapshots the fields, EndEdit normalizes them and raises AfterChange only on a real change, and
' CancelEdit restores them and raises RemoveMe for a section never committed. KNConditionSections
' gives each section its parameter set, relays their AfterChange, drops sections that raise
' RemoveMe, and turns pairs of parameter operands into links or derived range sections.
#Region "Imports"

Imports System.ComponentModel

#End Region

Public Class KNConditionSection
    Implements IEditableObject, IDataErrorInfo

#Region "Member Variables"

    ''' <summary>
    ''' Parameter set used to turn operand text into "$"-prefixed IDs; the owning
    ''' KNConditionSections assigns it in Add and AddNew.
    ''' </summary>
    Private m_parameters As KNParameters

    Private m_majorOperand As String
    Private m_minorOperand As String
    Private m_oprand1 As String
    Private m_oprand2 As String
    ''' <summary>
    ''' m_satisfied holds the cached result of IsSatisfied, and m_satSet says whether that result is
    ''' valid; the MinorOperator, Operand1 and Operand2 setters clear m_satSet.
    ''' </summary>
    Private m_satisfied As Boolean
    Private m_satSet As Boolean = False

#End Region

#Region "Properties"

    Public Property Parameters() As KNParameters
        Get
            Return Me.m_parameters
        End Get
        Set(ByVal Value As KNParameters)
            Me.m_parameters = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies the parameter set, both operators and both operands. The cached result and the edit
    ''' snapshot are not copied, so the copy evaluates afresh and counts as a new, uncommitted
    ''' section.
    ''' </summary>
    Public Function Clone() As KNConditionSection
        Dim newconditionSection As New KNConditionSection
        newconditionSection.Parameters = Me.m_parameters
        newconditionSection.MajorOperator = Me.m_majorOperand
        newconditionSection.MinorOperator = Me.m_minorOperand
        newconditionSection.Operand1 = Me.m_oprand1
        newconditionSection.Operand2 = Me.m_oprand2
        Return newconditionSection
    End Function

    ''' <summary>
    ''' IsSatisfied never reads this value, so unlike the other setters this one leaves the cached
    ''' result in place.
    ''' </summary>
    Public Property MajorOperator() As String
        Get
            Return Me.m_majorOperand
        End Get
        Set(ByVal Value As String)
            Me.m_majorOperand = Value
        End Set
    End Property

    Public Property MinorOperator() As String
        Get
            Return Me.m_minorOperand
        End Get
        Set(ByVal Value As String)
            Me.m_minorOperand = Value
            Me.m_satSet = False
        End Set
    End Property

    Public Property Operand1() As String
        Get
            Return Me.m_oprand1
        End Get
        Set(ByVal Value As String)
            Me.m_oprand1 = Value
            Me.m_satSet = False
        End Set
    End Property

    Public Property Operand2() As String
        Get
            Return Me.m_oprand2
        End Get
        Set(ByVal Value As String)
            Me.m_oprand2 = Value
            Me.m_satSet = False
        End Set
    End Property

    ''' <summary>
    ''' Returns "$" followed by the ID of the first parameter whose FormatParameter equals the
    ''' operand once spaces are removed and case is ignored; with no match the operand comes back
    ''' unchanged. For example, "max load" matches a FormatParameter of "Max Load" with ID 7 and
    ''' yields "$7", while "10" stays "10".
    ''' </summary>
    Public Function GetOperandCode(ByVal in_operand As String) As String
        Dim l_para As KNParameter
        GetOperandCode = in_operand
        For Each l_para In m_parameters
            If UCase(l_para.FormatParameter.Replace(" ", "")) = UCase(in_operand.Replace(" ", "")) Then
                GetOperandCode = "$" & l_para.ID
                Exit Function
            End If
        Next
    End Function

    ''' <summary>
    ''' Once a complete comparison has been evaluated, the result is cached in m_satisfied and
    ''' returned until an operand or the operator changes. A section missing either operand or
    ''' the operator counts as satisfied and is not cached.
    ''' </summary>
    Public Function IsSatisfied() As Boolean
        Dim condition As KNCondition
        If Not m_satSet Then
            ' Example: Operand1 "Max Load" (ID 7), operator ">" and Operand2 "10" build the
            ' expression "($7 > 10)" for KNCondition. An empty field skips evaluation and leaves
            ' m_satSet False, so the check runs again on the next call.
            If Operand1 <> "" And MinorOperator <> "" And Operand2 <> "" Then
                condition = New KNCondition("(" & GetOperandCode(Operand1) & " " & MinorOperator & " " & GetOperandCode(Operand2) & ")", Me.m_parameters)
                m_satisfied = condition.IsSatisfied
                m_satSet = True
            Else
                m_satisfied = True
            End If
        End If
        Return m_satisfied
    End Function

#End Region

#Region "Events"
    ''' <summary>
    ''' RemoveMe asks the owning collection to drop this section and is raised by CancelEdit on an
    ''' uncommitted section; AfterChange reports a committed edit that altered a field.
    ''' </summary>
    Friend Event RemoveMe(ByVal sender As KNConditionSection)
    Friend Event AfterChange(ByVal sender As KNConditionSection)
#End Region

#Region "EditableObject"

    ''' <summary>
    ''' mIsNew stays True from construction until the first EndEdit or CancelEdit; the mOld fields
    ''' hold the snapshot taken by BeginEdit.
    ''' </summary>
    Private mIsNew As Boolean = True
    Private mOldData As Object
    Private mEditing As Boolean = False
    Private mOldMajor As String
    Private mOldMinor As String
    Private mOldOp1 As String
    Private mOldOp2 As String

    Friend Property ExistingSection() As Boolean
        Get
            Return Not mIsNew
        End Get
        Set(ByVal Value As Boolean)
            mIsNew = Not Value
        End Set
    End Property

    ''' <summary>
    ''' Only the first call of an edit takes the snapshot, so repeated BeginEdit calls keep the
    ''' values from before the edit started.
    ''' </summary>
    Friend Sub BeginEdit() Implements IEditableObject.BeginEdit
        If Not mEditing Then
            mEditing = True
            mOldMajor = MajorOperator
            mOldMinor = MinorOperator
            mOldOp1 = Operand1
            mOldOp2 = Operand2
        End If
    End Sub

    ''' <summary>
    ''' Restores the snapshot through the setters, which also clears the cached result. A section
    ''' that was never committed, such as one just made by AddNew, raises RemoveMe so the collection
    ''' discards it. mIsNew is cleared first, so a second cancel does not raise RemoveMe again.
    ''' </summary>
    Friend Sub CancelEdit() Implements IEditableObject.CancelEdit
        If mEditing Then
            Me.MajorOperator = mOldMajor
            Me.MinorOperator = mOldMinor
            Me.Operand1 = mOldOp1
            Me.Operand2 = mOldOp2
        End If
        Me.mEditing = False
        If mIsNew Then
            mIsNew = False
            RaiseEvent RemoveMe(Me)
        End If
    End Sub

    ''' <summary>
    ''' Needs BeginEdit to have filled the snapshot, because the old operands are read here.
    ''' Operators are trimmed. An operand that differs from the snapshot only in spaces or case is
    ''' put back to the snapshot value; otherwise the new text is trimmed. Example: old "Max Load"
    ''' and new "max load " both compare as "MAXLOAD", so Operand1 returns to "Max Load", and if
    ''' nothing else changed no AfterChange is raised.
    ''' </summary>
    Friend Sub EndEdit() Implements IEditableObject.EndEdit
        mEditing = False
        mIsNew = False
        Me.MajorOperator = Me.MajorOperator.Trim
        Me.MinorOperator = Me.MinorOperator.Trim
        If UCase(mOldOp1.Replace(" ", "")) <> UCase(Me.Operand1.Replace(" ", "")) Then
            Me.Operand1 = Me.Operand1.Trim
        Else
            Me.Operand1 = mOldOp1
        End If
        If UCase(mOldOp2.Replace(" ", "")) <> UCase(Me.Operand2.Replace(" ", "")) Then
            Me.Operand2 = Me.Operand2.Trim
        Else
            Me.Operand2 = mOldOp2
        End If

        If mOldMajor <> Me.MajorOperator Or _
           mOldMinor <> Me.MinorOperator Or _
           mOldOp1 <> Me.Operand1 Or _
           mOldOp2 <> Me.Operand2 Then
            RaiseEvent AfterChange(Me)
        End If
    End Sub

#End Region

#Region "IDataErrorInfo"

    ''' <summary>
    ''' Reports the first empty field in the order Operand1, MinorOperator, Operand2, using
    ''' GetLocalizedString with the matching key, or "" when all three are set; MajorOperator is not
    ''' checked.
    ''' </summary>
    Friend ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            If m_oprand1 = "" Then
                Return GetLocalizedString("strNameIsEmpty")
            ElseIf m_minorOperand = "" Then
                Return GetLocalizedString("strOpIsEmpty")
            ElseIf m_oprand2 = "" Then
                Return GetLocalizedString("strValueIsEmpty")
            End If
            Return ""

        End Get
    End Property

    ''' <summary>
    ''' Returns "" for every column, so errors are reported only for the whole row, through Error.
    ''' </summary>
    Friend ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return ""

        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Starts all four fields as "", so comparisons with "" and the Trim and Replace calls in
    ''' EndEdit work on a fresh section.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me.MajorOperator = ""
        Me.MinorOperator = ""
        Me.Operand1 = ""
        Me.Operand2 = ""
    End Sub

#End Region

End Class

Public Class KNConditionSections
    Inherits CollectionBase
    Implements IBindingList

#Region "Member Varibles"

    Private m_parameters As KNParameters

#End Region

#Region "Properties"

    Public Property Parameters() As KNParameters
        Get
            Return m_parameters
        End Get
        Set(ByVal Value As KNParameters)
            m_parameters = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing instead of throwing when the index is out of range or the item cannot be
    ''' read.
    ''' </summary>
    Public Shadows Default ReadOnly Property Item(ByVal index As Integer) As KNConditionSection
        Get
            Try
                Return CType(Me.List.Item(index), KNConditionSection)
            Catch e As Exception
                'index is out of range, do nothing
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gives the section this collection's parameter set and subscribes to its AfterChange.
    ''' OnInsertComplete then removes and re-adds that subscription, so the section ends up with
    ''' exactly one handler.
    ''' </summary>
    Public Overloads Function Add(ByVal in_para As KNConditionSection) As Integer
        in_para.Parameters = m_parameters
        AddHandler in_para.AfterChange, AddressOf Me.SectionChanged
        Return MyBase.List.Add(in_para)
    End Function
#End Region

#Region "Events"
    Friend Event AfterChange(ByVal in_sec As KNConditionSection)

    Private Sub SectionChanged(ByVal in_sec As KNConditionSection)
        RaiseEvent AfterChange(in_sec)
    End Sub
#End Region

    ''' <summary>
    ''' Handler for a section's RemoveMe, wired in OnInsertComplete; the removal runs
    ''' OnRemoveComplete and its notifications.
    ''' </summary>
    Private Sub RemoveChild(ByVal Child As KNConditionSection)
        MyBase.List.Remove(Child)
    End Sub


    ''' <summary>
    ''' Appends one KNLink to inout_list for each section whose operands both resolve to parameter
    ''' codes, and returns that same list; sections with a literal operand add nothing. For "&gt;"
    ''' and "&gt;=" the ends are swapped and the operator mirrored, so every link reads From Status
    ''' To: "$3 &gt; $5" becomes From 5, To 3, Status "&lt;". Other operators keep their order and
    ''' text. Tag holds this collection, not the section.
    ''' </summary>
    Friend Function GetImpactList(ByVal inout_list As ArrayList) As ArrayList
        Dim l_section As KNConditionSection
        Dim l_op1 As String
        Dim l_op2 As String
        Dim l_link As KNLink
        For Each l_section In List
            l_op1 = l_section.GetOperandCode(l_section.Operand1)
            l_op2 = l_section.GetOperandCode(l_section.Operand2)
            If l_op1.IndexOf("$") = 0 And l_op2.IndexOf("$") = 0 Then
                l_link = New KNLink
                If l_section.MinorOperator = ">=" Or l_section.MinorOperator = ">" Then
                    l_link.FromNodeID = l_op2.Substring(1)
                    l_link.ToNodeID = l_op1.Substring(1)
                    If l_section.MinorOperator = ">=" Then
                        l_link.Status = "<="
                    Else
                        l_link.Status = "<"
                    End If
                Else
                    l_link.FromNodeID = l_op1.Substring(1)
                    l_link.ToNodeID = l_op2.Substring(1)
                    l_link.Status = l_section.MinorOperator
                End If
                l_link.Tag = Me
                inout_list.Add(l_link)
            End If
        Next
        Return inout_list
    End Function

    ''' <summary>
    ''' Builds a new list of sections comparing one parameter with the current Value of another.
    ''' Each comes from a section that compares the two parameters, in either order. When
    ''' in_parameterID is the left operand, the operator is replaced by its complement: "$P &lt; $A"
    ''' yields FormatParameter of P, "&gt;=", A.Value. When it is the right operand, the operator is
    ''' kept: "$A &lt; $P" yields FormatParameter of P, "&lt;", A.Value. Sections naming any other
    ''' parameter are skipped.
    ''' </summary>
    Friend Function GetRanges(ByVal in_parameterID As String, ByVal in_affectedParameterID As String) As KNConditionSections
        Dim l_para As KNParameter
        Dim l_paraAff As KNParameter
        Dim l_newSection As KNConditionSection
        Dim l_newSections As New KNConditionSections
        Dim l_section As KNConditionSection
        Dim l_op1 As String
        Dim l_op2 As String

        l_para = m_parameters.Item(in_parameterID)
        l_paraAff = m_parameters.Item(in_affectedParameterID)
        l_newSections.Parameters = m_parameters

        For Each l_section In Me.List
            l_op1 = l_section.GetOperandCode(l_section.Operand1)
            l_op2 = l_section.GetOperandCode(l_section.Operand2)
            If "$" & in_parameterID = l_op1 And "$" & in_affectedParameterID = l_op2 Then
                l_newSection = New KNConditionSection
                l_newSection.Operand1 = l_para.FormatParameter
                l_newSection.MinorOperator = GetOppositeOperator(l_section.MinorOperator)
                l_newSection.Operand2 = l_paraAff.Value
                l_newSections.Add(l_newSection)
            ElseIf "$" & in_parameterID = l_op2 And "$" & in_affectedParameterID = l_op1 Then
                l_newSection = New KNConditionSection
                l_newSection.Operand1 = l_para.FormatParameter
                l_newSection.MinorOperator = l_section.MinorOperator
                l_newSection.Operand2 = l_paraAff.Value
                l_newSections.Add(l_newSection)
            End If
        Next
        Return l_newSections
    End Function

    ''' <summary>
    ''' Maps each of the four ordering operators to its complement (&lt; with &gt;=, and &gt; with
    ''' &lt;=); any other text, such as "=", is returned as is.
    ''' </summary>
    Private Function GetOppositeOperator(ByVal in_op As String) As String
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

#Region "IBindingList"

    Friend Event ListChanged As ListChangedEventHandler Implements IBindingList.ListChanged

    Friend Sub AddIndex(ByVal [property] As PropertyDescriptor) Implements IBindingList.AddIndex

    End Sub

    ''' <summary>
    ''' Sections created here get their AfterChange and RemoveMe handlers in OnInsertComplete.
    ''' Because they start as new, they are removed again if the grid cancels the edit.
    ''' </summary>
    Friend Function AddNew() As Object Implements IBindingList.AddNew
        Dim section As New KNConditionSection
        section.Parameters = Me.m_parameters

        MyBase.List.Add(section)

        Return section
    End Function

    Friend ReadOnly Property AllowEdit() As Boolean Implements IBindingList.AllowEdit
        Get
            Return True
        End Get
    End Property

    Friend ReadOnly Property AllowNew() As Boolean Implements IBindingList.AllowNew
        Get
            Return True
        End Get
    End Property

    Friend ReadOnly Property AllowRemove() As Boolean Implements IBindingList.AllowRemove
        Get
            Return True
        End Get
    End Property

    Friend Sub ApplySort(ByVal [property] As PropertyDescriptor, ByVal direction As ListSortDirection) Implements IBindingList.ApplySort

    End Sub

    Friend Function Find(ByVal [property] As PropertyDescriptor, ByVal key As Object) As Integer Implements IBindingList.Find

    End Function

    Friend ReadOnly Property IsSorted() As Boolean Implements IBindingList.IsSorted
        Get
            Return False
        End Get
    End Property

    Friend Sub RemoveIndex(ByVal [property] As PropertyDescriptor) Implements IBindingList.RemoveIndex

    End Sub

    Friend Sub RemoveSort() Implements IBindingList.RemoveSort

    End Sub

    Friend ReadOnly Property SortDirection() As ListSortDirection Implements IBindingList.SortDirection
        Get
            Return ListSortDirection.Ascending
        End Get
    End Property

    Friend ReadOnly Property SortProperty() As PropertyDescriptor Implements IBindingList.SortProperty
        Get
            Return Nothing
        End Get
    End Property

    Friend ReadOnly Property SupportsChangeNotification() As Boolean Implements IBindingList.SupportsChangeNotification
        Get
            Return True
        End Get
    End Property

    Friend ReadOnly Property SupportsSearching() As Boolean Implements IBindingList.SupportsSearching
        Get
            Return False
        End Get
    End Property

    Friend ReadOnly Property SupportsSorting() As Boolean Implements IBindingList.SupportsSorting
        Get
            Return False
        End Get
    End Property

#End Region


#Region "CollectionBase Custom Events"

    ''' <summary>
    ''' Clearing raises only a Reset notification, with no AfterChange.
    ''' </summary>
    Protected Overrides Sub OnClearComplete()
        RaiseEvent ListChanged(Me, _
               New ListChangedEventArgs(ListChangedType.Reset, 0))

    End Sub

    ''' <summary>
    ''' Runs for every insert, whether through Add, AddNew or direct List access. RemoveHandler
    ''' before AddHandler keeps a single AfterChange subscription even when Add already attached
    ''' one. Binding clients then get ItemAdded, and AfterChange listeners get the new section.
    ''' </summary>
    Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
        AddHandler DirectCast(value, KNConditionSection).RemoveMe, AddressOf Me.RemoveChild
        RemoveHandler DirectCast(value, KNConditionSection).AfterChange, AddressOf Me.SectionChanged
        AddHandler DirectCast(value, KNConditionSection).AfterChange, AddressOf Me.SectionChanged

        RaiseEvent ListChanged(Me, _
               New ListChangedEventArgs(ListChangedType.ItemAdded, index))

        RaiseEvent AfterChange(Me.Item(index))
    End Sub

    ''' <summary>
    ''' Reports the deletion to binding clients and raises AfterChange with the removed section.
    ''' </summary>
    Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
        RaiseEvent ListChanged(Me, _
             New ListChangedEventArgs(ListChangedType.ItemDeleted, index))

        RaiseEvent AfterChange(DirectCast(value, KNConditionSection))
    End Sub

    ''' <summary>
    ''' A replaced item is reported as ItemChanged, and AfterChange receives the new item at that
    ''' index.
    ''' </summary>
    Protected Overrides Sub OnSetComplete(ByVal index As Integer, _
             ByVal oldValue As Object, ByVal newValue As Object)
        RaiseEvent ListChanged(Me, _
               New ListChangedEventArgs(ListChangedType.ItemChanged, index))

        RaiseEvent AfterChange(Me.Item(index))
    End Sub

#End Region

End Class
