''' <summary>
''' Asks before blocks, links and groups are deleted: lists what the deletion affects (the
''' messages the items give) and answers Confirmed when the user chooses to delete.
''' </summary>
Public Class frmConfirmDelete
    Inherits System.Windows.Forms.Form

    Private m_question As New Label
    Private m_messages As New ListBox
    Private m_delete As New Button
    Private m_cancel As New Button
    Private m_confirmed As Boolean

    Public Sub New()
        MyBase.New()
        Text = DranoTo.KNSystem.ProductLongTitle
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(420, 260)
        m_question.SetBounds(12, 12, 396, 20)
        m_question.Text = GetLocalizedString("strConfirmDelete")
        m_messages.SetBounds(12, 36, 396, 180)
        m_messages.HorizontalScrollbar = True
        m_delete.SetBounds(252, 226, 75, 24)
        m_cancel.SetBounds(333, 226, 75, 24)
        m_delete.Text = GetLocalizedString("strDelete")
        m_cancel.Text = GetLocalizedString("strCancel")
        m_delete.DialogResult = System.Windows.Forms.DialogResult.OK
        m_cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        AcceptButton = m_delete
        CancelButton = m_cancel
        Controls.AddRange(New Control() {m_question, m_messages, m_delete, m_cancel})
    End Sub

    ''' <summary>The messages to show, one line each.</summary>
    Public WriteOnly Property DeleteMsg() As ArrayList
        Set(ByVal value As ArrayList)
            m_messages.Items.Clear()
            If value Is Nothing Then Return
            For Each msg As Object In value
                m_messages.Items.Add(msg)
            Next
        End Set
    End Property

    ''' <summary>True when the dialog was closed with the delete button.</summary>
    Public ReadOnly Property Confirmed() As Boolean
        Get
            Return m_confirmed
        End Get
    End Property

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        m_confirmed = (DialogResult = System.Windows.Forms.DialogResult.OK)
        MyBase.OnFormClosed(e)
    End Sub

End Class
