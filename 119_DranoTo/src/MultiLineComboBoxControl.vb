' Provides a combo box that holds text of several lines but shows only the first line, with the
' full text in a tooltip. When enabled, a button opens a multi-line input dialog placed just below
' the control. The Text setter and the combo's TextChanged handler feed each other, so the setter
' detaches the handler while it updates the combo. Font and colour changes are passed on to both
' child controls.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Partial Public Class MultiLineComboBoxControl
    Inherits System.Windows.Forms.UserControl

#Region "   Public Event    "

    Public Event SelectionChangeCommitted As EventHandler


#End Region


#Region "   Public Definitions  "

    ''' <summary>
    ''' Stores the full text in the base control and shows only the part before the first
    ''' Environment.NewLine.
    ''' </summary>
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            MyBase.Text = value

            m_valueComboBox.BeginUpdate()
            ' Detached so that setting the combo text does not call back into this setter and
            ' replace the full text with its first line.
            RemoveHandler m_valueComboBox.TextChanged, AddressOf ComboBox1_TextChanged
            Dim separator As String() = New String() {Environment.NewLine}
            ' Splitting a non-null string always gives at least one element, which is the first
            ' line or the whole text.
            Dim ss() As String = value.Split(separator, StringSplitOptions.None)

            If ss.Length > 0 Then
                Me.m_valueComboBox.Text = ss(0)
            End If
            Me.m_valueComboBox.EndUpdate()
            AddHandler m_valueComboBox.TextChanged, AddressOf ComboBox1_TextChanged
            Me.m_valueToolTip.SetToolTip(m_valueComboBox, Me.Text)
        End Set
    End Property

    Public ReadOnly Property Items() As ComboBox.ObjectCollection
        Get
            Return Me.m_valueComboBox.Items
        End Get
    End Property

    Private m_text As String

#End Region

#Region "   Public Constructors"


    ''' <summary>
    ''' Passing False removes the dialog button, which leaves a plain combo box.
    ''' </summary>
    Public Sub New(ByVal enableMultiline As Boolean)
        InitializeComponent()
        If Not enableMultiline Then
            Controls.Remove(Me.m_multilineButton)
        End If
        FixHeight()
    End Sub


#End Region

#Region "   Private Methods"

    ''' <summary>
    ''' Text is replaced only when the dialog returns OK; the dialog is disposed either way.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_multilineButton.Click
        Dim inputDialog As New MultilineInputDialog("OK", "Cancel", Me.Text)
        inputDialog.Size = New Size(250, 150)
        PlaceDialog(inputDialog, Me)
        Dim res As System.Windows.Forms.DialogResult = inputDialog.ShowDialog
        If DialogResult.OK = res Then
            Me.Text = inputDialog.Value
        End If
        inputDialog.Dispose()
    End Sub

    ''' <summary>
    ''' Centres the form under the control, then pulls it back inside the screen's working area. The
    ''' left and top corrections run last, so they win when the form is larger than the area.
    ''' Example: control at x 900, width 100, form width 250, area 0 to 1024: x = 825, its right
    ''' edge 1075 overflows by 51, so x ends at 774.
    ''' </summary>
    Private Sub PlaceDialog(ByRef form As Form, ByVal callingControl As Control)
        Dim scr As Screen = Screen.FromControl(callingControl)
        Dim absoluteLocation As Point = callingControl.PointToScreen(New Point(0, 0))
        Dim x As Integer = absoluteLocation.X + (callingControl.Width - form.Width) / 2
        Dim y As Integer = absoluteLocation.Y + (callingControl.Height)

        x -= Math.Max(0, x + form.Width - (scr.WorkingArea.X + scr.WorkingArea.Width))
        y -= Math.Max(0, y + form.Height - (scr.WorkingArea.Y + scr.WorkingArea.Height))

        x += Math.Max(0, scr.WorkingArea.X - x)
        y += Math.Max(0, scr.WorkingArea.Y - y)

        form.Location = New Point(x, y)
    End Sub

    ''' <summary>
    ''' Editing in the combo sets Text to just the combo text, which drops any lines after the
    ''' first.
    ''' </summary>
    Private Sub ComboBox1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_valueComboBox.TextChanged
        Me.Text = Me.m_valueComboBox.Text
    End Sub

    Private Sub OnSelectionChangeCommited(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_valueComboBox.SelectionChangeCommitted
        RaiseEvent SelectionChangeCommitted(Me, e)
    End Sub

    ''' <summary>
    ''' Item height is kept 2 pixels below the font height: a font height of 15 gives 13.
    ''' </summary>
    Private Sub FixHeight()
        If Not Me.m_valueComboBox Is Nothing Then
            Dim f As Font = Me.m_valueComboBox.Font
            Me.m_valueComboBox.ItemHeight = f.Height - 2
        End If
    End Sub

#End Region

#Region "   Public Properties"
    ''' <summary>
    ''' The Nothing checks let this setter, and the colour setters below, run before the child
    ''' controls exist.
    ''' </summary>
    Public Overrides Property Font() As System.Drawing.Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal value As System.Drawing.Font)
            MyBase.Font = value
            If Not Me.m_multilineButton Is Nothing Then
                Me.m_multilineButton.Font = value
            End If
            If Not Me.m_valueComboBox Is Nothing Then
                Me.m_valueComboBox.Font = value
                FixHeight()
            End If
        End Set
    End Property

    Public Overrides Property ForeColor() As System.Drawing.Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.ForeColor = value
            If Not Me.m_multilineButton Is Nothing Then
                Me.m_multilineButton.ForeColor = value
            End If
            If Not Me.m_valueComboBox Is Nothing Then
                Me.m_valueComboBox.ForeColor = value
            End If
        End Set
    End Property

    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.BackColor = value
            If Not Me.m_multilineButton Is Nothing Then
                Me.m_multilineButton.BackColor = value
            End If
            If Not Me.m_valueComboBox Is Nothing Then
                Me.m_valueComboBox.BackColor = value
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Focus on the user control is passed on to the combo box so keyboard input reaches it.
    ''' </summary>
    Private Sub MultiLineComboBoxControl_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles Me.GotFocus
        'set focus to first childcontrol
        Me.m_valueComboBox.Focus()
    End Sub

End Class
