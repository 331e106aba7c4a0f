''' <summary>
''' Pairs a unit combo box with a button whose popup menu lists the unit categories of g_units(),
''' built once at construction. Picking a menu item sets UnitType, which refills the combo with that
''' category's unit names and restores the prior text; on popup, the item matching the current
''' category is checked. Setting Text writes the combo first, then looks up its category through
''' KNUnits so the list follows the unit. SetBounds narrows the given rectangle to the control's
''' width minus the button's before applying it to the combo. Clicking the combo raises
''' SelectionChange with its text.
''' </summary>
Friend Class UnitControl
	Inherits System.Windows.Forms.UserControl
	Dim m_height As Integer

	Event SelectionChange(ByVal newText As String)

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call

		m_units = g_units()
		SetupMenu()

	End Sub

	Dim m_units As KNUnits

	Private Sub SetupMenu()
		mnuUnitType.MenuItems.Clear()
		Dim dic As KNNameValue
		For Each dic In m_units.Catergories
			mnuUnitType.MenuItems.Add(dic.Name, AddressOf MenuItem_Click)
		Next
	End Sub

	Private Sub cboUnit_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

	End Sub

	Public Property PreferredHeight() As Integer
		Get
			Return cboUnit.Height
		End Get
		Set(ByVal Value As Integer)
			m_height = Value
		End Set
	End Property

	Public Sub SelectAll()

	End Sub

	Dim m_currentUnitType As String
	Public Property UnitType() As String
		Get
			Return m_currentUnitType
		End Get
		Set(ByVal Value As String)
			m_currentUnitType = Value
			Dim arList As ArrayList = m_units(m_currentUnitType)
			Dim oldText As String = cboUnit.Text
			cboUnit.Items.Clear()
			Dim item As KNNameValue
			For Each item In arList
				cboUnit.Items.Add(item.Name)
			Next
			cboUnit.Text = oldText
		End Set
	End Property

	Public Property Text() As String
		Get
			Return Me.cboUnit.Text
		End Get
		Set(ByVal Value As String)
			Me.cboUnit.Text = Value
			UnitType = m_units.GetUnitCatergory(Value)
		End Set
	End Property

	Public Sub [Select](ByVal in_end As Integer, ByVal in_start As Integer)

	End Sub

	Public Sub SetBounds(ByVal Value As Rectangle)
		Value.Width = Me.Width - btnUnitType.Width
		Me.cboUnit.Bounds = Value
	End Sub

	Private Sub btnUnitType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUnitType.Click
		Me.mnuUnitType.Show(Me, MousePosition)
	End Sub

	Private Sub btnUnitType_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnUnitType.MouseDown
		Me.mnuUnitType.Show(Me.btnUnitType, New Point(e.X, e.Y))
	End Sub

	Private Sub cboUnitType_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboUnit.Click
		RaiseEvent SelectionChange(cboUnit.Text)
	End Sub

	Private Sub mnuUnitType_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUnitType.Popup
		Dim men As MenuItem
		For Each men In mnuUnitType.MenuItems
			If men.Text = m_currentUnitType Then
				men.Checked = True
			Else
				men.Checked = False
			End If
		Next
	End Sub

	Private Sub MenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
		UnitType = sender.text
	End Sub

	Private Sub cboUnit_SelectedIndexChanged_1(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboUnit.SelectedIndexChanged

	End Sub
End Class
