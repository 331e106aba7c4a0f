' Turns a text-box grid column into one that edits through a combo box laid over the cell, and
' lets each row be disabled or recolored. Before every edit and paint it raises CheckEnableStatus
' so that a handler can set Enable, DisableReason and Highlight on the event args. During an edit
' the combo takes the text box's place. Changes in the combo flow into the hidden text box and
' mark the column as editing. Leaving the combo writes its text back to the row through Commit.
' The fields _source, _rowNum and _isEditing carry that state from Edit through the combo events
' to Commit.
Imports System.Windows
Imports System.Windows.Forms
Imports System.Drawing


''' <summary>
''' An enhanced combo-box column, will disable the cell of the row which enabled flag is "False"
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ComVisible(False)> Public NotInheritable Class DataGridComboBoxColumn
    Inherits DataGridTextBoxColumn

    Friend WithEvents ColumnComboBox As MultiLineComboBoxControl

    Public Sub New()
        Me.New(False)
    End Sub

    ''' <summary>
    ''' Both a committed selection and typed text start editing, so the grid learns of a change
    ''' either way, and leaving the combo always tries to commit.
    ''' </summary>
    Public Sub New(ByVal enableMultiline As Boolean)
        ColumnComboBox = New MultiLineComboBoxControl(enableMultiline)
        AddHandler ColumnComboBox.Leave, AddressOf Me.LeaveComboBox
        AddHandler ColumnComboBox.SelectionChangeCommitted, AddressOf Me.ComboStartEditing
        AddHandler ColumnComboBox.TextChanged, AddressOf Me.ComboStartEditing
    End Sub

    Protected Overrides Function GetMinimumHeight() As Integer
        GetMinimumHeight = 12
    End Function

    ''' <summary>
    ''' _source and _rowNum keep the row from the last Edit so that LeaveComboBox can commit to it
    ''' later. _isEditing is set by the first combo change and cleared by Commit.
    ''' </summary>
    Private WithEvents _source As CurrencyManager = Nothing
    Private _rowNum As Integer
    Private _isEditing As Boolean = False

    Protected Overrides Sub Edit(ByVal source As CurrencyManager, _
                                 ByVal rowNum As Integer, _
                                 ByVal bounds As Rectangle, _
                                 ByVal readOnly1 As Boolean, _
                                 ByVal instantText As String, _
                                 ByVal cellIsVisible As Boolean)
        Dim enable As Boolean = True
        ' Enable starts True and the column number is always 0, so if no handler acts, the cell
        ' stays editable.
        Dim e As DataGridEnableEventArgs = New DataGridEnableEventArgs(rowNum, 0, enable)
        'Raise event handler
        RaiseEvent CheckEnableStatus(Me, e)
        enable = e.Enable
        ' A read-only cell is treated like a disabled one: no editor is shown and the combo is
        ' hidden.
        If enable = True AndAlso Not readOnly1 Then
            MyBase.Edit(source, rowNum, bounds, readOnly1, instantText, cellIsVisible)
            _rowNum = rowNum
            _source = source
            ColumnComboBox.Parent = Me.TextBox.Parent
            ColumnComboBox.Location = New Point(bounds.X, bounds.Y)
            ColumnComboBox.Font = Me.TextBox.Font
            ColumnComboBox.Size = New Size(bounds.Width - 1, bounds.Height - 1)
            ' The handler is detached while the combo is seeded with the cell text, so that
            ' copying the current value does not count as a user edit.
            RemoveHandler ColumnComboBox.TextChanged, AddressOf Me.ComboStartEditing
            ColumnComboBox.Text = Me.TextBox.Text
            AddHandler ColumnComboBox.TextChanged, AddressOf Me.ComboStartEditing
            Me.TextBox.Visible = False
            ColumnComboBox.Visible = True
            ColumnComboBox.BringToFront()
            ColumnComboBox.Focus()
        Else
            ColumnComboBox.Visible = False
        End If
    End Sub

    Protected Overrides Sub ConcedeFocus()
        ColumnComboBox.Visible = False
    End Sub

    Protected Overrides Function Commit(ByVal dataSource As CurrencyManager, ByVal rowNum As Integer) As Boolean
        ' If the combo has not changed since Edit, nothing is written but True is still returned,
        ' so the row keeps its value.
        If _isEditing Then
            _isEditing = False
            Me.SetColumnValueAtRow(dataSource, rowNum, ColumnComboBox.Text)
        End If
        Return True
    End Function

    Private Sub ComboStartEditing(ByVal sender As Object, ByVal e As EventArgs)
        If Not _isEditing Then
            _isEditing = True
            Me.ColumnStartedEditing(sender)
        End If
        ' The hidden text box follows every combo change, not just the first one.
        Me.TextBox.Text = ColumnComboBox.Text
    End Sub

    Private Sub LeaveComboBox(ByVal sender As Object, ByVal e As EventArgs)
        ColumnComboBox.Hide()
        ' The commit goes to the row saved by Edit, not to whatever row is current when focus
        ' leaves.
        Me.Commit(_source, Me._rowNum)
        Me.Invalidate()
    End Sub

    Protected Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, _
                                  ByVal source As CurrencyManager, _
                                  ByVal rowNum As Integer, _
                                  ByVal backBrush As Brush, _
                                  ByVal foreBrush As Brush, _
                                  ByVal alignToRight As Boolean)
        Dim enable As Boolean = True
        Dim e As DataGridEnableEventArgs = New DataGridEnableEventArgs(rowNum, 0, enable)
        'Raise event handler
        RaiseEvent CheckEnableStatus(Me, e)
        enable = e.Enable
        If enable = True Then
            backBrush = Brushes.White
            foreBrush = Brushes.Black
        Else
            If e.DisableReason = DataGridEnableEventArgs.Reason.CheckedOut Then
                backBrush = Brushes.Blue
                foreBrush = Brushes.LightYellow
            Else
                backBrush = Brushes.LightGray
                foreBrush = Brushes.Blue
            End If
        End If
        ' Highlight overrides every other rule; for example, a disabled CheckedOut row that is
        ' also highlighted paints red on light yellow instead of blue.
        If e.Highlight = True Then
            backBrush = Brushes.Red
            foreBrush = Brushes.LightYellow
        End If
        MyBase.Paint(g, bounds, source, rowNum, backBrush, foreBrush, alignToRight)
    End Sub

    ' Raised to ask whether the cell of a row is enabled.
    Public Event CheckEnableStatus As EnableCellEventHandler
End Class
