' Menu entry built on ToolStripMenuItem that carries an integer key, a set of feature flags and a
' menu item object. Its caption comes either from the localized string named "str" plus the key or
' from a caption passed in directly. The flags are read back through the three Is...Op properties.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
<ComVisibleAttribute(False)> _
Public NotInheritable Class KNGMenuItem
    Inherits ToolStripMenuItem
    ''' <summary>
    ''' Stays 0 unless the Friend constructor or Features sets it, in which case all three Is...Op
    ''' checks return False.
    ''' </summary>
    Private m_Features As Long
    Private m_Key As Integer
    Private m_MenuItemObject As EnumMenuItemObject
    ''' <summary>
    ''' Each member is a single bit, so values combine: Features = 6 makes IsGroupOp and IsEditOp
    ''' True and IsTestOp False.
    ''' </summary>
    Enum EnumFeatures As Integer
        Group = 2
        Edit = 4
        Test = 8
    End Enum
    ''' <summary>
    ''' Shortcut to the drop-down's item collection, where this entry's sub-items are held.
    ''' </summary>
    Public ReadOnly Property Items() As System.Windows.Forms.ToolStripItemCollection
        Get
            Return Me.DropDown.Items
        End Get
    End Property
    Public Property Features() As Object
        Get
            Return m_Features
        End Get
        Set(ByVal Value As Object)
            ' CLng accepts numbers and numeric strings; a value it cannot convert throws
            ' InvalidCastException.
            m_Features = CLng(Value)
        End Set
    End Property
    Public ReadOnly Property IsGroupOp() As Boolean
        Get
            Return (m_Features And EnumFeatures.Group) <> 0
        End Get
    End Property
    Public ReadOnly Property IsTestOp() As Boolean
        Get
            Return (m_Features And EnumFeatures.Test) <> 0
        End Get
    End Property
    Public ReadOnly Property IsEditOp() As Boolean
        Get
            Return (m_Features And EnumFeatures.Edit) <> 0
        End Get
    End Property
    Friend Sub New(ByVal in_Key As Integer, ByVal in_MenuItemObject As EnumMenuItemObject, ByVal in_Features As Long)
        MyBase.New()
        Me.MenuItemObject = in_MenuItemObject
        m_Key = in_Key
        ' The caption is looked up by key, so key 12 reads the string "str12".
        Me.Text = PublicShare.GetLocalizedString("str" & in_Key)
        m_Features = in_Features
    End Sub
    Public Sub New(ByVal in_Key As Integer)
        MyBase.New()
        m_Key = in_Key
        Me.Text = PublicShare.GetLocalizedString("str" & in_Key)
    End Sub
    ''' <summary>
    ''' Keeps the key but uses the given caption with no lookup.
    ''' </summary>
    Public Sub New(ByVal in_Key As Integer, ByVal in_Caption As String)
        MyBase.New()
        m_Key = in_Key
        Me.Text = in_Caption
    End Sub
    ''' <summary>
    ''' Key stays 0 with this constructor.
    ''' </summary>
    Public Sub New(ByVal in_Caption As String)
        MyBase.New()
        Me.Text = in_Caption
    End Sub
    Friend Property MenuItemObject() As EnumMenuItemObject
        Get
            Return m_MenuItemObject
        End Get
        Set(ByVal Value As EnumMenuItemObject)
            m_MenuItemObject = Value
        End Set
    End Property

    Public Property Key() As Integer
        Get
            Return m_Key
        End Get
        Set(ByVal Value As Integer)
            m_Key = Value
        End Set
    End Property
End Class
