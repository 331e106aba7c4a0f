Imports System.Windows
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing
''' <remarks>
''' This file is a class file inheits from an exist class named DataGridTextBoxColumn and it modifies the columnn style of Datagrid
''' Which disable the row which enable flag is false
''' </remarks>

''' <summary>
''' It handles the rendering of a DataGrid column. Derive from this class to build custom columns. 
''' Developers can inherit from this to get the same functionality of the data grid text boxexcolumn 
''' and handle the input the way they want.
''' </summary>
''' <remarks></remarks>

<System.Runtime.InteropServices.ComVisible(False)> Public Class DataGridEnabledTextColumn
    Inherits DataGridTextBoxColumn
    Public Sub New()
        MyBase.New()
    End Sub
    ''' 
    ''' <paraparam name="g"></paraparam>
    ''' <paraparam name="Bounds">paints a cell with colors based on the values of a cell's Marked, Enable, and Highlight Flags  </paraparam>
    ''' <paraparam name="Source"></paraparam>
    ''' <paraparam name="RowNum"></paraparam>
    ''' <paraparam name="BackBrush"></paraparam>
    ''' <paraparam name="ForeBrush"></paraparam>
    ''' <paraparam name="AlignToRight"></paraparam>
    ''' <remarks></remarks>
    Protected Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal Bounds As System.Drawing.Rectangle, ByVal Source As System.Windows.Forms.CurrencyManager, ByVal RowNum As Integer, ByVal BackBrush As System.Drawing.Brush, ByVal ForeBrush As System.Drawing.Brush, ByVal AlignToRight As Boolean)
        Dim enable As Boolean = True
        Dim e As DataGridEnableEventArgs
        ' The column number is always 0. A handler can identify the column only through the
        ' sender.
        e = New DataGridEnableEventArgs(RowNum, 0, enable)
        '
        'Raise Check Enable Status event, the user clicked on cell in column
        RaiseEvent CheckEnableStatus(Me, e)
        '
        ' If flag to highlight cell is true, then hightlight cell
        '
        If e.Highlight Then
            BackBrush = Brushes.Blue
            ForeBrush = Brushes.White
        ElseIf e.Enable Then
            If e.Marked Then        'Flag True is the attribute is Changed, user changed value in cell in column
                BackBrush = Brushes.Yellow
                ForeBrush = Brushes.Black
            Else
                BackBrush = Brushes.White 'Color of cell in column when not marked and enabled
                ForeBrush = Brushes.Black
            End If
        Else            'Flag False is the attribute is NotChanged
            If e.Marked Then    'The attribute is not enabled but Changed
                BackBrush = Brushes.Yellow
                ForeBrush = Brushes.Black
            Else
                ' Only CheckedOut has its own colours. Every other reason, including none set,
                ' paints light grey.
                If e.DisableReason = DataGridEnableEventArgs.Reason.CheckedOut Then
                    BackBrush = Brushes.Blue
                    ForeBrush = Brushes.LightYellow
                Else
                    BackBrush = Brushes.LightGray
                    ForeBrush = Brushes.Blue
                End If
            End If
        End If
        MyBase.Paint(g, Bounds, Source, RowNum, BackBrush, ForeBrush, AlignToRight)
    End Sub
    ''' 
    ''' <paraparam name="source"></paraparam>
    ''' <paraparam name="rowNum">Edit is called with the current cell bounds, information about whether the cell is read only, an default text to enter as the first character, and a flag to specify whether the cell is visible</paraparam>
    ''' <paraparam name="bounds"></paraparam>
    ''' <paraparam name="readOnly"></paraparam>
    ''' <paraparam name="instantText"></paraparam>
    ''' <paraparam name="cellIsVisible"></paraparam>
    ''' <remarks></remarks>
    Protected Overrides Sub Edit(ByVal source As System.Windows.Forms.CurrencyManager, ByVal rowNum As Integer, ByVal bounds As System.Drawing.Rectangle, ByVal [readOnly] As Boolean, ByVal instantText As String, ByVal cellIsVisible As Boolean)
        Dim enable As Boolean = True    'if enable value is True, user can edit the cell
        Dim e As DataGridEnableEventArgs
        e = New DataGridEnableEventArgs(rowNum, 0, enable)
        '
        'Raise Check Enable Status event, the user clicked on cell in column
        RaiseEvent CheckEnableStatus(Me, e)
        ' A disabled cell never gets an editing control. With no handler attached, the cell stays
        ' enabled.
        If e.Enable = True Then
            ' Exceptions from the base Edit are discarded, so the cell simply does not enter edit
            ' mode.
            Try     'unexpected errors on edit are ignored
                MyBase.Edit(source, rowNum, bounds, [readOnly], instantText, cellIsVisible) 'provides user interface for editing data in the cell
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Raised on every Paint and Edit of each row. Handlers should therefore be quick and should
    ''' not change the grid.
    ''' </summary>
    Public Event CheckEnableStatus As EnableCellEventHandler    'Event is raised when cell is edited by user, used to make cell read only if False is raised

End Class
''' <summary>
''' A check-box column that disables the cell of the row which enabled flag is "False"
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ComVisible(False)> Public Class DataGridEnabledCheckBoxColumn
    Inherits DataGridBoolColumn
#Region "Event Raiser for edit cell: back color depends on flag"
    ''' 
    ''' <paraparam name="source"></paraparam>
    ''' <paraparam name="rowNum">Edit is called with the current cell bounds, information about whether the cell is read only, an default text to enter as the first character, and a flag to specify whether the cell is visible</paraparam>
    ''' <paraparam name="bounds"></paraparam>
    ''' <paraparam name="readOnly"></paraparam>
    ''' <paraparam name="instantText"></paraparam>
    ''' <paraparam name="cellIsVisible"></paraparam>
    ''' <remarks></remarks>
    Protected Overrides Sub Edit(ByVal source As System.Windows.Forms.CurrencyManager, ByVal rowNum As Integer, ByVal bounds As System.Drawing.Rectangle, ByVal [readOnly] As Boolean, ByVal instantText As String, ByVal cellIsVisible As Boolean)
        Dim enable As Boolean = True
        Dim e As DataGridEnableEventArgs

        e = New DataGridEnableEventArgs(rowNum, 0, enable)
        RaiseEvent CheckEnableStatus(Me, e)

        ' Same rule as the text column: a disabled row's check box cannot be toggled.
        If e.Enable = True Then
            Try
                MyBase.Edit(source, rowNum, bounds, [readOnly], instantText, cellIsVisible)
            Catch ex As Exception
            End Try
        End If

    End Sub

    Protected Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal Bounds As System.Drawing.Rectangle, ByVal Source As System.Windows.Forms.CurrencyManager, ByVal RowNum As Integer, ByVal BackBrush As System.Drawing.Brush, ByVal ForeBrush As System.Drawing.Brush, ByVal AlignToRight As Boolean)
        Dim enable As Boolean = True
        Dim e As DataGridEnableEventArgs

        e = New DataGridEnableEventArgs(RowNum, 0, enable)
        RaiseEvent CheckEnableStatus(Me, e)

        ' Only the back colour changes here. Marked, Highlight and DisableReason are ignored by
        ' this column.
        If e.Enable = False Then
            BackBrush = Brushes.LightGray
        End If

        MyBase.Paint(g, Bounds, Source, RowNum, BackBrush, ForeBrush, AlignToRight)
    End Sub

    Public Event CheckEnableStatus As EnableCellEventHandler

#End Region

    Public Sub New()

    End Sub

End Class
