' Gathers the event signatures of a block-filter user control, a text-based tree-node comparer, a
' TreeView subclass that changes how it paints and drops one window message, and an editable,
' bindable list of comparison conditions over a shared parameter set. Each KNConditionSection
' holds two operands and a comparison operator; it turns operands that name a parameter into "$id"
' codes and evaluates the resulting expression through KNCondition, caching the result until an
' operand or the operator changes. KNConditionSections hands its Parameters to every section added
' through Add or AddNew and forwards each section's AfterChange as its own. When a grid cancels a
' brand-new row, the section raises RemoveMe, which the collection wired up on insert, and the
' collection then removes it. The collection can also turn parameter-to-parameter conditions into
' links or into range conditions for one parameter.
Imports System.ComponentModel
Imports Microsoft.VisualBasic.CompilerServices

Partial Public Class BlockFilterMk2
    Inherits System.Windows.Forms.UserControl

    Public Delegate Sub DepthChangedEventHandler()
    Public Delegate Sub HideBlocksEventHandler(ByRef blockIds As ArrayList, ByVal needClearHidden As Boolean)
    Public Delegate Sub KDMFilterChangedEventHandler()
    Public Delegate Sub RelationFilterChangedEventHandler()
    ''' <summary>
    ''' Handlers receive the id list ByRef, so a handler can replace the list object the raiser
    ''' holds, not just change its contents.
    ''' </summary>
    Public Delegate Sub SelectBlocksEventHandler(ByRef blockIds As ArrayList, ByVal needClearSelection As Boolean, ByVal selectOnlyCircular As Boolean)
    Public Delegate Sub ShowBlocksEventHandler(ByRef blockIds As ArrayList)

    Public Event DepthChanged As DepthChangedEventHandler


    Public Event KDMFilterChanged As KDMFilterChangedEventHandler
End Class

Public Class WorkaroundTreeSortComparer
    Implements System.Collections.IComparer

    ''' <summary>
    ''' Orders tree nodes by their Text with String.CompareTo. If either argument can't be cast to
    ''' TreeNode, or the comparison throws, the exception is swallowed and the two nodes count as
    ''' equal (0).
    ''' </summary>
    Public Function Compare(ByVal x As [Object], ByVal y As [Object]) As Integer _
       Implements System.Collections.IComparer.Compare
        Dim nODE_X As TreeNode
        Dim nODE_Y As TreeNode

        Try
            nODE_X = CType(x, TreeNode)
            nODE_Y = CType(y, TreeNode)
            Return nODE_X.Text.CompareTo(nODE_Y.Text)
        Catch excp As Exception

        End Try
        Return 0
    End Function
End Class

Public Class WorkaroundTreeView
    Inherits TreeView

    ''' <summary>
    ''' Thin user32 imports. SB_HORZ and SB_VERT below pick the scroll bar for GetScrollPos and
    ''' SetScrollPos.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SendMessage", _
        CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
     Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="GetScrollPos", _
        CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
    Public Shared Function GetScrollPos(ByVal hWnd As IntPtr, ByVal nBar As Integer) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetScrollPos", _
        CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
    Public Shared Function SetScrollPos(ByVal hWnd As IntPtr, ByVal nBar As Integer, ByVal nPos As Integer, ByVal bRedraw As Boolean) As Integer
    End Function
    Private Const TV_FIRST As Integer = &H1100
    Private Const TVM_SETBKCOLOR As Integer = TV_FIRST + 29
    ''' <summary>
    ''' TVM_SETEXTENDEDSTYLE takes the mask of styles to change in wParam and their new values in
    ''' lParam.
    ''' </summary>
    Private Const TVM_SETEXTENDEDSTYLE As Integer = TV_FIRST + 44

    Private Const TVS_EX_DOUBLEBUFFER As Integer = &H4

    Private Const WM_PRINTCLIENT As Integer = 792
    Private Const PRF_CLIENT As Integer = 4


    Private Const SB_HORZ As Integer = 0
    Private Const SB_VERT As Integer = 1


    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Message 515 is answered with a zero result and never reaches the base TreeView, so the
        ' control's default handling of it doesn't run.
        If m.Msg = 515 Then
            m.Result = IntPtr.Zero
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    Private Function IsWinVista() As Boolean
        Dim platform As OperatingSystem = Environment.OSVersion
        ' Treats any NT-family system with major version 6 or higher as Vista or later. Non-NT
        ' platforms return False here and so get the UserPaint path.
        Return platform.Platform = PlatformID.Win32NT AndAlso platform.Version.Major >= 6
    End Function

    Private Function IsWinXP() As Boolean
        Dim platform As OperatingSystem = Environment.OSVersion
        ' True for NT 5.1 and for any NT major version above 5.
        Return platform.Platform = PlatformID.Win32NT AndAlso (platform.Version.Major > 5 Or (platform.Version.Major = 5 And platform.Version.Minor = 1))
    End Function

    ''' <summary>
    ''' Double buffering is requested on every system. Before Vista, UserPaint is also turned on, so
    ''' OnPaint renders the native tree itself into the buffered Graphics.
    ''' </summary>
    Public Sub New()
        SetStyle((ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint), _
        True)

        If Not IsWinVista() Then
            SetStyle(ControlStyles.UserPaint, True)
        End If
    End Sub

    Private Sub UpdateExtendedStyles()
        Dim exStyle As Integer = 0

        ' DoubleBuffered reflects the OptimizedDoubleBuffer style set in the constructor, so the
        ' extended double-buffer style is sent whenever that style is still on.
        If DoubleBuffered Then
            exStyle = exStyle Or TVS_EX_DOUBLEBUFFER
        End If

        If exStyle <> 0 Then
            ' Mask and value are both TVS_EX_DOUBLEBUFFER, so only that extended style is turned
            ' on and any others are left as they are.
            SendMessage(Handle, TVM_SETEXTENDEDSTYLE, _
            New IntPtr(TVS_EX_DOUBLEBUFFER), _
            New IntPtr(exStyle))
        End If
    End Sub

    ''' <summary>
    ''' The extended style and background color can only be sent once a native handle exists, so
    ''' they are applied here after the base creates it and again whenever the handle is recreated.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)

        UpdateExtendedStyles()

        ' Passes BackColor to the native control as a Win32 COLORREF, so the native painting uses
        ' the same background as the managed property.
        SendMessage(Handle, TVM_SETBKCOLOR, IntPtr.Zero, New IntPtr(ColorTranslator.ToWin32(BackColor)))
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' Only on the pre-Vista UserPaint path: WM_PRINTCLIENT with PRF_CLIENT has the native tree
        ' draw its client area into the device context of the buffered Graphics.
        If GetStyle(ControlStyles.UserPaint) Then
            ' Create a new message. 
            Dim m As New Message()
            m.HWnd = Handle
            m.Msg = WM_PRINTCLIENT
            m.WParam = e.Graphics.GetHdc()
            m.LParam = CType(PRF_CLIENT, IntPtr)

            ' DefWndProc sends the message straight to the native procedure, skipping this class's
            ' WndProc override.
            DefWndProc(m)

            ' The HDC has to be released before MyBase.OnPaint, because the Graphics can't be used
            ' by Paint handlers while its HDC is held.
            e.Graphics.ReleaseHdc(m.WParam)
        End If

        MyBase.OnPaint(e)
    End Sub

End Class

Public Enum BlockFilterMode
    DependencyView = 0
    DesignMap = 1
    DesignNavigator = 2
End Enum

Public Structure SelectionItem
    Public selected As Boolean
    Public textColor As Color
End Structure

Public Class KNConditionSection
    Implements IEditableObject, IDataErrorInfo

#Region " Members "
    ''' <summary>
    ''' Cache flag for IsSatisfied. Setting MinorOperator, Operand1 or Operand2 clears it so the
    ''' next call re-evaluates.
    ''' </summary>
    Private m_satSet As Boolean = False
    Private mEditing As Boolean = False
    Private mIsNew As Boolean = True
    ''' <summary>
    ''' Snapshot taken by BeginEdit, used by CancelEdit to restore fields and by EndEdit to detect
    ''' changes.
    ''' </summary>
    Private mOldMajor As String
    Private mOldMinor As String
    Private mOldOp1 As String
    Private mOldOp2 As String
    Private m_oprand1 As String
    Private m_oprand2 As String
    Private m_majorOperand As String
    Private m_minorOperand As String
    Private m_parameters As KNParameters
    Private m_satisfied As Boolean
#End Region

#Region " Constructor "
    ''' <summary>
    ''' Fields start as empty strings rather than Nothing, so the "" checks in IsSatisfied and Error
    ''' and the Trim calls in EndEdit work on a fresh section.
    ''' </summary>
    Public Sub New()
        MajorOperator = ""
        MinorOperator = ""
        Operand1 = ""
        Operand2 = ""
    End Sub
#End Region

#Region " Events "
    Friend Event AfterChange(ByVal in_section As KNConditionSection)
    Friend Event RemoveMe(ByVal in_child As KNConditionSection)
#End Region

#Region " Properties "
    Public Property Parameters() As KNParameters
        Get
            Return m_parameters
        End Get
        Set(ByVal Value As KNParameters)
            m_parameters = Value
        End Set
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Copies the operands, the operator and the Parameters reference. Edit state and the cached
    ''' result are not carried over, so the clone starts as a new, unevaluated section.
    ''' </summary>
    Public Function Clone() As KNConditionSection
        Dim _section As New KNConditionSection
        With _section
            .Parameters = m_parameters
            .MajorOperator = m_majorOperand
            .MinorOperator = m_minorOperand
            .Operand1 = m_oprand1
            .Operand2 = m_oprand2
        End With

        Return _section
    End Function

    ''' <summary>
    ''' MajorOperator plays no part in IsSatisfied, so setting it leaves the cached result in place.
    ''' </summary>
    Public Property MajorOperator() As String
        Get
            Return m_majorOperand
        End Get
        Set(ByVal Value As String)
            m_majorOperand = Value
        End Set
    End Property

    Public Property MinorOperator() As String
        Get
            Return m_minorOperand
        End Get
        Set(ByVal Value As String)
            m_minorOperand = Value
            m_satSet = False
        End Set
    End Property

    Public Property Operand1() As String
        Get
            Return m_oprand1
        End Get
        Set(ByVal Value As String)
            m_oprand1 = Value
            m_satSet = False
        End Set
    End Property

    Public Property Operand2() As String
        Get
            Return m_oprand2
        End Get
        Set(ByVal Value As String)
            m_oprand2 = Value
            m_satSet = False
        End Set
    End Property

    ''' <summary>
    ''' Matching ignores spaces and case: "max width" matches a parameter formatted as "Max Width"
    ''' and becomes "$" plus that parameter's ID. The first match wins, and text that matches no
    ''' parameter comes back unchanged. Parameters must be set before this is called.
    ''' </summary>
    Public Function GetOperandCode(ByVal in_operand As String) As String
        Dim _param As KNParameter
        For Each _param In m_parameters
            If UCase(_param.FormatParameter.Replace(" ", "")) = UCase(in_operand.Replace(" ", "")) Then
                Return "$" + _param.ID.ToString
            End If
        Next

        Return in_operand
    End Function

    ''' <summary>
    ''' Example: Operand1 "Width" matches parameter ID 3, MinorOperator "&gt;", Operand2 "10"
    ''' matches none, so KNCondition gets "($3 &gt; 10)". A section with any of the three parts
    ''' empty counts as satisfied, and because the cache flag isn't set in that case it is
    ''' re-checked on every call.
    ''' </summary>
    Public Function IsSatisfied() As Boolean
        If Not m_satSet Then
            If Operand1 <> "" And MinorOperator <> "" And Operand2 <> "" Then
                Dim _condition As New KNCondition("(" + GetOperandCode(Operand1) + " " + MinorOperator + " " + GetOperandCode(Operand2) + ")", m_parameters)
                m_satisfied = _condition.IsSatisfied()
                m_satSet = True
            Else
                m_satisfied = True
            End If
        End If
        Return m_satisfied
    End Function

#End Region

#Region " IEditableObject Members "

    ''' <summary>
    ''' Reverse of mIsNew. Set it True for sections loaded from existing data, so that a later
    ''' CancelEdit restores their values instead of removing them.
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
    ''' The guard keeps repeated BeginEdit calls from a binding grid from overwriting the first
    ''' snapshot.
    ''' </summary>
    Friend Sub BeginEdit() Implements System.ComponentModel.IEditableObject.BeginEdit
        If Not mEditing Then
            mEditing = True
            mOldMajor = MajorOperator
            mOldMinor = MinorOperator
            mOldOp1 = Operand1
            mOldOp2 = Operand2
        End If
    End Sub

    ''' <summary>
    ''' For a row that was never committed, RemoveMe asks the owning collection to drop it. mIsNew
    ''' is cleared first so a second cancel won't raise RemoveMe again.
    ''' </summary>
    Friend Sub CancelEdit() Implements System.ComponentModel.IEditableObject.CancelEdit
        If mEditing Then
            MajorOperator = mOldMajor
            MinorOperator = mOldMinor
            Operand1 = mOldOp1
            Operand2 = mOldOp2
        End If
        mEditing = False
        If mIsNew Then
            mIsNew = False
            RaiseEvent RemoveMe(Me)
        End If
    End Sub

    ''' <summary>
    ''' BeginEdit must have run first, since the snapshot fields are read here. An operand that
    ''' differs from its old value only in spaces or case is reset to the old text. For example, old
    ''' "Max Width" and new "maxwidth " keeps "Max Width", so such an edit raises no AfterChange.
    ''' </summary>
    Friend Sub EndEdit() Implements System.ComponentModel.IEditableObject.EndEdit
        mEditing = False
        mIsNew = False
        MajorOperator = MajorOperator.Trim
        MinorOperator = MinorOperator.Trim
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

        If (mOldMajor <> MajorOperator) Or (mOldMinor <> MinorOperator) Or (mOldOp1 <> Operand1) Or (mOldOp2 <> Operand2) Then
            RaiseEvent AfterChange(Me)
        End If
    End Sub

#End Region

#Region " IDataErrorInfo Members "

    ''' <summary>
    ''' Reports only the first empty field, checked in the order Operand1, MinorOperator, Operand2.
    ''' An empty string means the section is complete.
    ''' </summary>
    Friend ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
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
    ''' Every column reports no error, so only the row-level Error text signals a problem.
    ''' </summary>
    Friend ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return ""
        End Get
    End Property

#End Region

End Class

Public Class KNConditionSections
    Inherits CollectionBase
    Implements IBindingList

#Region " Events "
    Friend Event AfterChange(ByVal in_section As KNConditionSection)
#End Region

#Region " Members "
    Private m_parameters As KNParameters
#End Region

#Region " Properties "
    Public Property Parameters() As KNParameters
        Get
            Return m_parameters
        End Get
        Set(ByVal Value As KNParameters)
            m_parameters = Value
        End Set
    End Property

    ''' <summary>
    ''' An index outside the list, or an item of another type, gives Nothing instead of an
    ''' exception.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As KNConditionSection
        Get
            Try
                Return CType(List.Item(index), KNConditionSection)
            Catch exp As Exception
                Return Nothing
            End Try
        End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Wires AfterChange before inserting. OnInsertComplete then removes and re-adds the same
    ''' handler, so a section added here ends up with exactly one subscription.
    ''' </summary>
    Public Function Add(ByVal in_para As KNConditionSection) As Integer
        in_para.Parameters = m_parameters
        AddHandler in_para.AfterChange, New KNConditionSection.AfterChangeEventHandler(AddressOf SectionChanged)
        Return List.Add(in_para)
    End Function

    Private Sub SectionChanged(ByVal in_sec As KNConditionSection)
        RaiseEvent AfterChange(in_sec)
    End Sub

    Private Sub RemoveChild(ByVal Child As KNConditionSection)
        List.Remove(Child)
    End Sub

    ''' <summary>
    ''' Only conditions whose operands both resolve to parameter codes become links; the "$" is
    ''' stripped to give node IDs. "&gt;" and "&gt;=" are flipped so every link reads in the
    ''' smaller-to-larger direction. For example, "$3 &gt;= $5" gives From 5, To 3, Status "&lt;=".
    ''' Each link's Tag is this collection, not the condition.
    ''' </summary>
    Friend Function GetImpactList(ByVal inout_list As ArrayList) As ArrayList
        Dim _condition As KNConditionSection
        For Each _condition In List
            Dim _code1 As String = _condition.GetOperandCode(_condition.Operand1)
            Dim _code2 As String = _condition.GetOperandCode(_condition.Operand2)

            If _code1.IndexOf("$") = 0 And _code2.IndexOf("$") = 0 Then
                Dim _link As New KNLink
                If _condition.MinorOperator = ">=" Or _condition.MinorOperator = ">" Then
                    _link.FromNodeID = _code2.Substring(1)
                    _link.ToNodeID = _code1.Substring(1)
                    If _condition.MinorOperator = ">=" Then
                        _link.Status = "<="
                    Else
                        _link.Status = "<"
                    End If
                Else
                    _link.FromNodeID = _code1.Substring(1)
                    _link.ToNodeID = _code2.Substring(1)
                    _link.Status = _condition.MinorOperator
                End If
                _link.Tag = Me
                inout_list.Add(_link)
            End If
        Next

        Return inout_list
    End Function

    ''' <summary>
    ''' Builds range conditions for one parameter from conditions that link it to the affected
    ''' parameter. Example: "$2 &lt; $7" with parameter 2 and affected 7 gives "format of 2 &gt;=
    ''' value of 7" (operator negated), while "$7 &lt; $2" gives "format of 2 &lt; value of 7"
    ''' (operator kept). Both parameter IDs are looked up in Parameters.
    ''' </summary>
    Friend Function GetRanges(ByVal in_parameterID As String, ByVal in_affectedParameterID As String) As KNConditionSections
        Dim _newRanges As New KNConditionSections
        Dim _parameter As KNParameter = m_parameters.Item(in_parameterID)
        Dim _affected As KNParameter = m_parameters.Item(in_affectedParameterID)

        _newRanges.Parameters = m_parameters

        Dim _range As KNConditionSection
        Dim _condition As KNConditionSection
        For Each _condition In List
            Dim _code1 As String = _condition.GetOperandCode(_condition.Operand1)
            Dim _code2 As String = _condition.GetOperandCode(_condition.Operand2)

            If ("$" + in_parameterID) = _code1 And ("$" + in_affectedParameterID) = _code2 Then
                _range = New KNConditionSection
                _range.Operand1 = _parameter.FormatParameter
                _range.MinorOperator = GetOppositeOperator(_condition.MinorOperator)
                _range.Operand2 = _affected.Value

                ' Add gives each new range the shared Parameters and wires its events into the new
                ' collection.
                _newRanges.Add(_range)
            ElseIf ("$" + in_parameterID) = _code2 And ("$" + in_affectedParameterID) = _code1 Then
                _range = New KNConditionSection
                _range.Operand1 = _parameter.FormatParameter
                _range.MinorOperator = _condition.MinorOperator
                _range.Operand2 = _affected.Value

                _newRanges.Add(_range)
            End If
        Next

        Return _newRanges
    End Function

    ''' <summary>
    ''' Returns the logical negation of the four ordering comparisons. Any other operator, such as
    ''' "=", is returned unchanged.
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
#End Region

#Region " IBindingList Members "

    Friend Event ListChanged As ListChangedEventHandler Implements IBindingList.ListChanged

    Friend Sub AddIndex(ByVal [property] As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.AddIndex

    End Sub
    ''' <summary>
    ''' Inserts directly through List rather than Add, so the AfterChange and RemoveMe handlers are
    ''' wired only by OnInsertComplete.
    ''' </summary>
    Friend Function AddNew() As Object Implements System.ComponentModel.IBindingList.AddNew
        Dim _condition As New KNConditionSection
        _condition.Parameters = m_parameters
        List.Add(_condition)

        Return _condition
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

    Friend Sub ApplySort(ByVal [property] As System.ComponentModel.PropertyDescriptor, ByVal direction As System.ComponentModel.ListSortDirection) Implements System.ComponentModel.IBindingList.ApplySort

    End Sub

    Friend Function Find(ByVal [property] As System.ComponentModel.PropertyDescriptor, ByVal key As Object) As Integer Implements System.ComponentModel.IBindingList.Find

    End Function

    Friend ReadOnly Property IsSorted() As Boolean Implements System.ComponentModel.IBindingList.IsSorted
        Get
            Return False
        End Get
    End Property

    Friend Sub RemoveIndex(ByVal [property] As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.RemoveIndex

    End Sub

    Friend Sub RemoveSort() Implements System.ComponentModel.IBindingList.RemoveSort

    End Sub

    Friend ReadOnly Property SortDirection() As System.ComponentModel.ListSortDirection Implements System.ComponentModel.IBindingList.SortDirection
        Get
            Return ListSortDirection.Ascending
        End Get
    End Property

    Friend ReadOnly Property SortProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.IBindingList.SortProperty
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The notifications come from the On*Complete overrides below, which raise ListChanged for
    ''' clear, insert, remove and set.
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

#Region " IList overrides "
    Protected Overrides Sub OnClearComplete()
        ' A clear reports only a list reset and raises no AfterChange.
        RaiseEvent ListChanged(Me, New ListChangedEventArgs(ListChangedType.Reset, 0))
    End Sub

    Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
        ' RemoveMe is wired here so that cancelling a new row removes it from the list. Removing
        ' AfterChange before adding it keeps sections inserted through Add from being subscribed
        ' twice.
        AddHandler CType(value, KNConditionSection).RemoveMe, New KNConditionSection.RemoveMeEventHandler(AddressOf RemoveChild)
        RemoveHandler CType(value, KNConditionSection).AfterChange, New KNConditionSection.AfterChangeEventHandler(AddressOf SectionChanged)
        AddHandler CType(value, KNConditionSection).AfterChange, New KNConditionSection.AfterChangeEventHandler(AddressOf SectionChanged)
        RaiseEvent ListChanged(Me, New ListChangedEventArgs(ListChangedType.ItemAdded, index))
        ' The newly inserted section is also reported through AfterChange.
        RaiseEvent AfterChange(Me.Item(index))
    End Sub

    Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
        RaiseEvent ListChanged(Me, New ListChangedEventArgs(ListChangedType.ItemDeleted, index))
        ' The removed section is no longer in the list, so it is taken from value instead of by
        ' index.
        RaiseEvent AfterChange(CType(value, KNConditionSection))
    End Sub

    Protected Overrides Sub OnSetComplete(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
        ' Reports the section now at the index. No handlers are wired for the new value here.
        RaiseEvent ListChanged(Me, New ListChangedEventArgs(ListChangedType.ItemChanged, index))
        RaiseEvent AfterChange(Me.Item(index))
    End Sub

#End Region
End Class
