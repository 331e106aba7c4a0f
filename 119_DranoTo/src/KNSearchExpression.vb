' Holds one search condition (a linker, an operator, a document attribute type and a value) and
' renders it as display text and as an XML term. It also supports the edit lifecycle of a bound
' list. BeginEdit snapshots the four fields and CancelEdit restores them. EndEdit compares the
' fields against that snapshot and raises AfterChange if any differ. A row cancelled before its
' first EndEdit raises RemoveMe instead. While no attribute type is set, ToString and XML both
' return an empty string.
Imports System.ComponentModel

Public Class KNSearchExpression
    Implements System.ComponentModel.IEditableObject
    Implements System.ComponentModel.IDataErrorInfo

    Dim m_Linker As String = "And"
    Property Linker() As String
        Get
            Return m_Linker
        End Get
        Set(ByVal Value As String)
            m_Linker = Value
        End Set
    End Property

    Dim m_OperatorString As String = ""
    Property OperatorString() As String
        Get
            Return m_OperatorString
        End Get
        Set(ByVal Value As String)
            m_OperatorString = Value
        End Set
    End Property

    Dim m_AttributeType As DranoTo.KNDocumentAttributeType
    Property AttributeName() As String
        Get
            If (m_AttributeType Is Nothing) Then Return ""
            Return m_AttributeType.Name
        End Get

        Set(ByVal Value As String)
            ' Keeps the looked-up type object rather than the name, and the getter reads the name
            ' back from that object.
            m_AttributeType = KNSystem.GetDocumentAttributeType(Value)
        End Set
    End Property

    Dim m_Value As String = ""
    Property Value() As String
        Get
            Return m_Value
        End Get
        Set(ByVal Value As String)
            m_Value = Value
        End Set
    End Property

    Public Overrides Function ToString() As String
        If (m_AttributeType Is Nothing) Then Return ""
        If (Len(OperatorString) = 0) Then Return ""
        ' For example, name Title, operator "=" and value Foo give "Title = Foo".
        Return m_AttributeType.Name & " " & OperatorString & " " & Me.Value
    End Function

    ReadOnly Property XML() As String
        Get
            If (m_AttributeType Is Nothing) Then Return ""
            ' Only the phrase is escaped, while the operator text becomes an element name and the
            ' type's ID fills the attributeid value.
            Return "<term> " &
                    "<phrase>" & System.Security.SecurityElement.Escape(Value) & "</phrase>" &
                    "<" & OperatorString & " attributeid=" & m_AttributeType.ID & "/>" &
                    "</term>"
        End Get
    End Property

    Friend Event RemoveMe(ByVal Sender As KNSearchExpression)
    Friend Event AfterChange(ByVal sender As KNSearchExpression)
    Dim mEditing As Boolean = False
    Dim mIsNew As Boolean = True
    Dim mOldLinker As String
    Dim mOldOp As String
    Dim mOldValue As String
    Dim mOldType As KNDocumentAttributeType
    Friend Sub BeginEdit() Implements IEditableObject.BeginEdit
        ' Repeated calls during an edit keep the first snapshot, so CancelEdit restores the values
        ' from before the first BeginEdit.
        If (Not mEditing) Then
            mEditing = True
            mOldLinker = Linker
            mOldValue = Value
            mOldOp = OperatorString
            mOldType = m_AttributeType
        End If
    End Sub
    Friend Sub CancelEdit() Implements IEditableObject.CancelEdit
        If (mEditing) Then
            Me.Linker = mOldLinker
            Me.Value = mOldValue
            Me.OperatorString = mOldOp
            m_AttributeType = mOldType
        End If
        mEditing = False
        ' mIsNew is cleared by the first EndEdit or CancelEdit, so only a cancel that comes before
        ' any EndEdit raises RemoveMe and lets the owner drop the row.
        If (mIsNew) Then
            mIsNew = False
            RaiseEvent RemoveMe(Me)
        End If
    End Sub
    Friend Sub EndEdit() Implements IEditableObject.EndEdit
        mEditing = False
        mIsNew = False
        ' The attribute type is compared by reference, not by name.
        If (mOldLinker <> Me.Linker) Or
            (mOldOp <> Me.OperatorString) Or
            (mOldValue <> Me.Value) Or
            mOldType IsNot Me.m_AttributeType Then
            RaiseEvent AfterChange(Me)
        End If
    End Sub
    Friend ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            ' The checks run in this order, and only the first failure is reported.
            If (OperatorString.Length = 0) Then Return GetLocalizedString("strNameRequired")
            If (Value.Length = 0) Then Return GetLocalizedString("strValueRequired")
            If (Linker.Length = 0) Then Return GetLocalizedString("strLinkerRequired")
            If (m_AttributeType Is Nothing) Then Return GetLocalizedString("strTypeRequired")
            Return ""
        End Get
    End Property

    Friend ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Reports no per-column errors, so all validation happens in Error.
            Return ""
        End Get
    End Property
End Class
