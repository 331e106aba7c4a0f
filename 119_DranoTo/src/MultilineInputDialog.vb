' A modal text-entry dialog with no title bar. The constructor sets the button captions and the
' text box, then removes the caption, system menu and min/max boxes through the Win32 window
' style. When shown, the whole text is selected. OK copies the text into Value; Cancel, Esc or
' losing activation close the dialog without writing Value. Dragging on the second panel of
' SplitContainer1 moves the window in place of the missing title bar.
Imports System.ComponentModel

Public Class MultilineInputDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Written only by the OK handler or by a caller. The constructor's value argument goes to the
    ''' text box, not here.
    ''' </summary>
    Private m_value As String

    Public Property Value() As String
        Get
            Return m_value
        End Get
        Set(ByVal value As String)
            m_value = value
        End Set
    End Property

    Public Sub New(ByVal okButtonText As String, ByVal cancelButtonText As String, ByVal value As String)
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.m_okButton.Text = okButtonText
        Me.m_cancelButton.Text = cancelButtonText
        Me.m_valueTextBox.Text = value
        'beacuse only in Win2000 the system menu is workin
        ShowTitleBar(False)
    End Sub

    ''' <summary>
    ''' Several names share a value: DRAWFRAME equals FRAMECHANGED, and NOREPOSITION equals
    ''' NOOWNERZORDER.
    ''' </summary>
    Private Enum ESetWindowPosStyles As Integer
        SWP_SHOWWINDOW = &H40
        SWP_HIDEWINDOW = &H80
        SWP_FRAMECHANGED = &H20
        SWP_NOACTIVATE = &H10
        SWP_NOCOPYBITS = &H100
        SWP_NOMOVE = &H2
        SWP_NOOWNERZORDER = &H200
        SWP_NOREDRAW = &H8
        SWP_NOREPOSITION = &H200
        SWP_NOSIZE = &H1
        SWP_NOZORDER = &H4
        SWP_DRAWFRAME = &H20
        HWND_NOTOPMOST = -2
    End Enum

    Private Sub MultilineInputDialog_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        'select complete text
        Me.m_valueTextBox.SelectAll()

        'activate valuevox (set focus)
        Me.m_valueTextBox.Focus()
    End Sub

    Private Sub TextBox1_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles m_valueTextBox.KeyUp
        'is ESC pressed
        If System.Windows.Forms.Keys.Escape = e.KeyCode Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
        End If
    End Sub

    Private Sub m_okButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_okButton.Click
        Me.Value = Me.m_valueTextBox.Text
        ' Setting DialogResult on a modal form closes it, so neither button handler calls Close.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub m_cancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_cancelButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Any switch to another window closes the dialog, discarding text that OK has not stored.
    ''' </summary>
    Private Sub MultilineInputDialog_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        Close()
    End Sub

    Private Const GWL_STYLE As Integer = (-16)
    Private Const WS_CAPTION As Integer = &HC00000
    Private Const WS_MAXIMIZEBOX = &H10000
    Private Const WS_MINIMIZEBOX = &H20000
    Private Const WS_SYSMENU = &H80000

    ''' <summary>
    ''' False saves the title in Tag, clears Text and clears the caption, system-menu and min/max
    ''' bits; True restores Text from Tag and sets back each bit its form property allows, the
    ''' caption only when the title is non-empty.
    ''' </summary>
    Private Function ShowTitleBar(ByVal bState As Boolean)

        Dim lngStyle As Int64
        lngStyle = NativeMethods.GetWindowLong(Me.Handle, GWL_STYLE)
        If (bState = True) Then
            'caption
            Me.Text = CStr(Me.Tag)
            'sys menu
            If (Me.ControlBox = True) Then lngStyle = lngStyle Or WS_SYSMENU
            'maximize
            If (Me.MaximizeBox = True) Then lngStyle = lngStyle Or WS_MAXIMIZEBOX
            'minimize
            If (Me.MinimizeBox = True) Then lngStyle = lngStyle Or WS_MINIMIZEBOX
            If (Me.Text <> "") Then lngStyle = lngStyle Or WS_CAPTION
        Else
            'remove caption
            Me.Tag = Me.Text
            Me.Text = ""
            lngStyle = lngStyle And Not WS_SYSMENU
            lngStyle = lngStyle And Not WS_MAXIMIZEBOX
            lngStyle = lngStyle And Not WS_MINIMIZEBOX
            lngStyle = lngStyle And Not WS_CAPTION
        End If
        NativeMethods.SetWindowLong(Me.Handle, GWL_STYLE, lngStyle)
        ' The new style is applied by SetWindowPos with the frame-changed flag (DRAWFRAME), at the
        ' current position and size, with the Z-order left alone.
        NativeMethods.SetWindowPos(Me.Handle, 0, Me.Location.X, Me.Location.Y, Me.Width, Me.Height, ESetWindowPosStyles.SWP_NOOWNERZORDER Or ESetWindowPosStyles.SWP_NOZORDER Or ESetWindowPosStyles.SWP_DRAWFRAME)
        Me.Refresh() ' redraw la form
    End Function

#Region " Moveable window "

    Private m_isWindowDragged As Boolean = False
    Private m_difX As Integer
    Private m_difY As Integer
    Private m_lastPosition As Point
    Private ReadOnly m_dragThreshold As Integer = 5

    Private Sub SplitContainer1_Panel2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles SplitContainer1.Panel2.MouseDown
        m_isWindowDragged = True
        m_lastPosition = Cursor.Position
        ' Offset of the cursor from the form's corner, both in screen coordinates: a cursor at
        ' (500,300) over a form at (450,280) gives 50 and 20.
        m_difX = m_lastPosition.X - Me.Location.X
        m_difY = m_lastPosition.Y - Me.Location.Y
        Cursor = Cursors.Cross
    End Sub

    Private Sub SplitContainer1_Panel2_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles SplitContainer1.Panel2.MouseUp
        m_isWindowDragged = False
        ' This final move applies any motion still under the threshold, so the form lands exactly
        ' at the cursor minus the offset.
        Me.MoveWindow(System.Windows.Forms.Cursor.Position)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub SplitContainer1_Panel2_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles SplitContainer1.Panel2.MouseMove
        If m_isWindowDragged Then
            Dim mousePos As Point = Cursor.Position
            ' The form moves only after the cursor has gone more than 5 pixels on either axis
            ' since the last move; a cursor at (506,300) puts the form at (456,280).
            If Math.Abs(m_lastPosition.X - mousePos.X) > m_dragThreshold Or _
               Math.Abs(m_lastPosition.Y - mousePos.Y) > m_dragThreshold Then
                MoveWindow(mousePos)
            End If
        End If
    End Sub

    Private Sub MoveWindow(ByVal newPos As Point)
        Me.Location = New Point(newPos.X - m_difX, newPos.Y - m_difY)
        m_lastPosition = newPos
    End Sub

#End Region


End Class
