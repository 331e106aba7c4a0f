' Shows a data-grid column whose cells are edited through a hosted UnitControl instead of the
' usual text box. The column moves that control onto whichever grid it is attached to, places it
' over the cell in Edit, and writes its text back in Commit or restores it in Abort. InEdit and
' OldVal carry state between these calls: Edit saves the starting text and sets InEdit, and Commit
' only writes when InEdit is set. Edit and the brush-taking Paint both raise CheckEnableStatus per
' row, so handlers can block editing and pick the cell colours.
#Region " Imports "

Imports System.Windows.Forms
Imports System.Drawing

#End Region

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class DataGridUnit
    Inherits DataGridTextBoxColumn
#Region " Interop "

#End Region

#Region " Private "
    ''' <summary>
    ''' Pixels removed from each side of the cell when sizing the editor and added when measuring.
    ''' With the 100x20 cell in Edit, the editor gets 96x19.
    ''' </summary>
    Private xMargin As Integer = 2 'Horizontol margin reserved
    Private yMargin As Integer = 1 'Vertical margin reserved
    Private WithEvents Combo As New UnitControl()
    Private _DisplayMember As String
    Private _ValueMember As String
    ''' <summary>
    ''' Text shown when editing began; RollBack puts it back after Abort or a failed Commit.
    ''' </summary>
    Private OldVal As String = String.Empty
    ''' <summary>
    ''' Set at the end of Edit and cleared by EndEdit; Commit writes nothing while it is False.
    ''' </summary>
    Private InEdit As Boolean = False
#End Region


#Region " Public "
    ''' <summary>
    ''' Raised with the row number before editing and on every coloured paint; handlers clear Enable
    ''' to make the row read-only.
    ''' </summary>
    Public Shadows Event CheckEnableStatus As EnableUnitCellEventHandler 'Event to check validation
#End Region
#Region " DataGridTextBoxColumn Overrides "

    ''' <summary>
    ''' Restores the saved text before hiding the editor, then clears InEdit so a later Commit does
    ''' not write.
    ''' </summary>
    Protected Overloads Overrides Sub Abort(ByVal rowNum As Integer)
        RollBack()
        HideComboBox()


        EndEdit()
    End Sub

    ''' <summary>
    ''' Returns True without touching the data when no edit is active.
    ''' </summary>
    Protected Overloads Overrides Function Commit(ByVal dataSource As CurrencyManager, ByVal rowNum As Integer) As Boolean
        HideComboBox()
        If Not InEdit Then
            Return True
        End If

        'Try to get the new value into a simple DBNull...
        Try
            Dim obj As Object = Combo.Text()
            ' A value equal to NullText is stored as DBNull, the reverse of GetText.
            If Me.NullText.Equals(obj) Then
                obj = Convert.DBNull
            End If

            SetColumnValueAtRow(dataSource, rowNum, obj)

        Catch ex As Exception
            'Bad value. Stay in edit and report that the
            'data was not committed.
            RollBack()
            Return False
        End Try

        EndEdit()
        Return True
    End Function 'Commit

    ''' <summary>
    ''' Only hides the editor; InEdit is left as it is, so a following Commit still writes.
    ''' </summary>
    Protected Overloads Overrides Sub ConcedeFocus()
        Combo.Visible = False
    End Sub

    Protected Overloads Overrides Sub Edit( _
     ByVal source As CurrencyManager, _
     ByVal rowNum As Integer, _
     ByVal bounds As Rectangle, _
     ByVal [readOnly] As Boolean, _
     ByVal instantText As String, _
     ByVal cellIsVisible As Boolean)

        Dim Enable As Boolean = True
        ' The event runs first so handlers can veto editing before the editor is shown.
        Dim Args As New DataGridEnableEventArgs(rowNum, 0, Enable)
        RaiseEvent CheckEnableStatus(Me, Args)

        If Not Args.Enable OrElse [readOnly] Then
            Return ' Do not even enter in EDIT mode 
        End If

        Dim CellBounds As Rectangle = bounds

        If cellIsVisible Then
            ' Shrinks the cell by the margins: a cell at (10,10) sized 100x20 becomes (12,11)
            ' sized 96x19.
            bounds.Offset(xMargin, yMargin)
            bounds.Width -= xMargin * 2
            bounds.Height -= yMargin

            Combo.Bounds = bounds
            Combo.SetBounds(bounds)
            Combo.Visible = True
        Else
            ' For an off-screen cell the editor keeps the full bounds but stays hidden, and the
            ' grid is not repainted below.
            Combo.Bounds = CellBounds
            Combo.Visible = False
        End If

        ' A failure to read or convert the value is ignored and the editor keeps its previous
        ' text.
        Try
            Combo.Text() = GetText(GetColumnValueAtRow(source, rowNum))
        Catch ex As Exception
        End Try

        ' Saved before instantText is applied, so RollBack returns to the stored value, not to
        ' typed characters.
        OldVal = Combo.Text

        ' Use the text in the instantText parameter, if not null.
        ' If instantText is null, set the value through the grid.
        ' This is important for masked edit boxes, as setting 
        '  the value to the underlying value of the dataset
        '  might result in a different text value than the
        '  one originally entered in the masked edit box (for
        '  example, ".5 -> 0.5").
        If Not instantText Is Nothing Then
            Combo.Text = instantText
        End If

        Combo.RightToLeft = DataGridTableStyle.DataGrid.RightToLeft

        Combo.Focus()

        ' Whole text is selected when editing starts without typing; after a typed key the caret
        ' goes to the end so typing goes on.
        If instantText Is Nothing Then
            Combo.SelectAll()
        Else
            Dim l As Integer = Combo.Text.Length
            Combo.Select(l, 0)
        End If


        If Combo.Visible Then
            DataGridTableStyle.DataGrid.Invalidate(CellBounds)
        End If

        ' Set last, so a return earlier in Edit leaves Commit with nothing to write.
        Me.InEdit = True

    End Sub

    Protected Overloads Overrides Function GetMinimumHeight() As Integer
        Return 12
    End Function
    Protected Overloads Overrides Function GetPreferredHeight( _
        ByVal g As Graphics, _
        ByVal Value As Object) As Integer
        ' Counts line feeds plus one: "a" + vbLf + "b" finds index 1, then -1, giving 2 lines and
        ' Font.Height * 2 + 1.
        Dim LinesInString As Integer = 0
        Dim instring As Integer = -1
        Dim s As String = GetText(Value)
        Do
            instring = s.IndexOf(vbLf, instring + 1)
            LinesInString += 1
        Loop While Not instring = -1
        Return (DataGridTableStyle.DataGrid.Font.Height * LinesInString) + yMargin
    End Function
    Protected Overloads Overrides Function GetPreferredSize( _
     ByVal g As Graphics, _
     ByVal value As Object) As Size

        Dim s As String = GetText(value)
        Dim Result As Size = Size.Ceiling(g.MeasureString(s, DataGridTableStyle.DataGrid.Font))

        ' Adds both side margins plus 1 for a solid grid line, so the width grows by 5 (4
        ' otherwise); the height grows by yMargin.
        Result.Width += ((xMargin * 2) + (DataGridTableGridLineWidth))
        Result.Height += (yMargin)     ' One row is line width. The other is the margin.
        Return Result

    End Function

    Protected Overloads Overrides Sub Paint( _
     ByVal g As Graphics, _
     ByVal bounds As Rectangle, _
     ByVal source As CurrencyManager, _
     ByVal rowNum As Integer)
        Paint(g, bounds, source, rowNum, False)
    End Sub

    ''' <summary>
    ''' Uses the table style colours through the four-argument PaintText.
    ''' </summary>
    Protected Overloads Overrides Sub Paint( _
     ByVal g As Graphics, _
     ByVal bounds As Rectangle, _
     ByVal source As CurrencyManager, _
     ByVal rowNum As Integer, _
     ByVal alignToRight As Boolean)
        Dim s As String = GetText(GetColumnValueAtRow(source, rowNum))
        PaintText(g, bounds, s, alignToRight)
    End Sub

    Protected Overloads Overrides Sub Paint( _
     ByVal g As Graphics, _
     ByVal Bounds As Rectangle, _
     ByVal Source As CurrencyManager, _
     ByVal RowNum As Integer, _
     ByVal BackBrush As Brush, _
     ByVal ForeBrush As Brush, _
     ByVal AlignToRight As Boolean)
        Dim Enable As Boolean = True
        Dim Args As New DataGridEnableEventArgs(RowNum, 0, Enable)
        RaiseEvent CheckEnableStatus(Me, Args)

        ' Enabled rows are always white on black, whatever brushes the grid passed in; disabled
        ' rows are blue-on-light-yellow for the CheckedOut reason, otherwise blue on light gray.
        If Args.Enable Then
            BackBrush = Brushes.White
            ForeBrush = Brushes.Black
        Else
            If Args.DisableReason = DataGridEnableEventArgs.Reason.CheckedOut Then
                BackBrush = Brushes.Blue
                ForeBrush = Brushes.LightYellow
            Else
                BackBrush = Brushes.LightGray
                ForeBrush = Brushes.Blue
            End If
        End If

        ' The base draw is painted over at once by PaintText with the same brushes and the
        ' margin-offset text.
        MyBase.Paint(g, Bounds, Source, RowNum, BackBrush, ForeBrush, AlignToRight)
        Dim s As String = GetText(GetColumnValueAtRow(Source, RowNum))
        PaintText(g, Bounds, s, BackBrush, ForeBrush, AlignToRight)
    End Sub 'Paint

#End Region

#Region " PRIVATES "
    Private Sub EndEdit()
        Me.InEdit = False
        Me.Invalidate()
    End Sub
    Private ReadOnly Property DataGridTableGridLineWidth() As Integer
        Get
            Return _
             If((DataGridTableStyle.GridLineStyle = DataGridLineStyle.Solid), 1, 0)
        End Get
    End Property

    ''' <summary>
    ''' DBNull maps to NullText, Nothing to an empty string, anything else to its ToString.
    ''' </summary>
    Private Function GetText(ByVal Value As Object) As String
        If Value Is Convert.DBNull Then
            Return Me.NullText
        ElseIf Not Value Is Nothing Then
            Return Value.ToString()
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' This is very important. Without this the grid data is not shown
    ''' </summary>
    Protected Overloads Overrides Sub SetDataGridInColumn(ByVal Value As DataGrid)
        MyBase.SetDataGridInColumn(Value)

        ' Moves the shared editor: it leaves its old parent only when that is a different,
        ' non-null control, then joins the new grid.
        If Not (Combo.Parent Is Value) AndAlso Not (Combo.Parent Is Nothing) Then
            Combo.Parent.Controls.Remove(Combo)
        End If

        If Not (Value Is Nothing) Then
            Value.Controls.Add(Combo)
        End If

    End Sub

    ''' <summary>
    ''' Loads the stored value and then lets instantText, when given, override it.
    ''' </summary>
    Protected Overloads Overrides Sub UpdateUI( _
     ByVal Source As CurrencyManager, _
     ByVal RowNum As Integer, _
     ByVal InstantText As String)

        Combo.Text() = GetText(Me.GetColumnValueAtRow(Source, RowNum))

        If Not (InstantText Is Nothing) Then
            Combo.Text() = InstantText
        End If

    End Sub 'UpdateUI 

    Private Sub HideComboBox()

        ' Focus goes back to the grid before hiding so it is not left on an invisible control.
        If (Combo.Focused = True) Then
            DataGridTableStyle.DataGrid.Focus()
        End If

        Combo.Visible() = False

    End Sub

    Private Sub RollBack()
        Combo.Text() = OldVal
    End Sub  'RollBack

    Private Sub PaintText( _
     ByVal g As Graphics, _
     ByVal Bounds As Rectangle, _
     ByVal Text As String, _
     ByVal AlignToRight As Boolean)

        ' Both brushes are made here and disposed after drawing; brushes passed in by callers are
        ' not disposed.
        Dim BackBrush As Brush = New SolidBrush(DataGridTableStyle.BackColor)
        Dim ForeBrush As Brush = New SolidBrush(DataGridTableStyle.ForeColor)

        PaintText(g, Bounds, Text, BackBrush, ForeBrush, AlignToRight)
        BackBrush.Dispose()
        ForeBrush.Dispose()

    End Sub 'PaintText 

    Private Sub PaintText( _
        ByVal g As Graphics, _
        ByVal TextBounds As Rectangle, _
        ByVal Text As String, _
        ByVal BackBrush As Brush, _
        ByVal ForeBrush As Brush, _
        ByVal AlignToRight As Boolean)

        ' Fills the whole cell, then draws without wrapping in a rectangle moved down and
        ' shortened by yMargin. AlignToRight sets right-to-left direction, and Alignment maps
        ' Left, Right and Center to Near, Far and Center.
        Dim r As RectangleF = TextBounds
        Dim sf As New StringFormat
        If AlignToRight Then
            sf.FormatFlags = StringFormatFlags.DirectionRightToLeft
        End If
        Select Case Me.Alignment
            Case HorizontalAlignment.Left
                sf.Alignment = StringAlignment.Near
            Case HorizontalAlignment.Right
                sf.Alignment = StringAlignment.Far
            Case HorizontalAlignment.Center
                sf.Alignment = StringAlignment.Center
        End Select
        sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.NoWrap
        g.FillRectangle(BackBrush, TextBounds)
        r.Offset(0, yMargin)
        r.Height -= yMargin
        g.DrawString( _
         Text, _
         DataGridTableStyle.DataGrid.Font, _
         ForeBrush, _
         r, _
         sf)
        sf.Dispose()

    End Sub 'PaintText
#End Region


#Region " CONSTRUCTOR "
    Public Sub New()
        MyBase.New()
        Combo.Visible = False
    End Sub

    ''' <summary>
    ''' Writes the chosen text straight into the Unit member of the current item of the grid's bound
    ''' list, resolved late-bound at run time. This happens on every selection change, not through
    ''' Commit.
    ''' </summary>
    Private Sub Combo_SelectionChange(ByVal newText As String) Handles Combo.SelectionChange
        Dim cm As CurrencyManager = CType( _
        DataGridTableStyle.DataGrid.BindingContext( _
         DataGridTableStyle.DataGrid.DataSource, _
         DataGridTableStyle.DataGrid.DataMember), CurrencyManager)

        If Not (cm Is Nothing) Then
            cm.Current.Unit = newText
        End If
    End Sub

#End Region

End Class 
