''' <summary>
''' Asks the user to confirm that a long action goes on: a message with an icon, Yes and No, and a
''' "do not ask again" check box whose state DoNotAskAgain gives afterwards.
''' </summary>
Public Class frmConfirmAction
    Inherits System.Windows.Forms.Form

    Private m_icon As New PictureBox
    Private m_message As New Label
    Private m_doNotAsk As New CheckBox
    Private m_yes As New Button
    Private m_no As New Button

    Public Sub New()
        MyBase.New()
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(380, 140)
        m_icon.SetBounds(12, 12, 32, 32)
        m_message.SetBounds(56, 12, 312, 64)
        m_doNotAsk.SetBounds(56, 80, 312, 20)
        m_yes.SetBounds(212, 106, 75, 24)
        m_no.SetBounds(293, 106, 75, 24)
        m_yes.Text = "&Yes"
        m_no.Text = "&No"
        m_yes.DialogResult = System.Windows.Forms.DialogResult.Yes
        m_no.DialogResult = System.Windows.Forms.DialogResult.No
        AcceptButton = m_yes
        CancelButton = m_no
        Controls.AddRange(New Control() {m_icon, m_message, m_doNotAsk, m_yes, m_no})
    End Sub

    ''' <summary>True when the user ticked "do not ask again" before answering.</summary>
    Public ReadOnly Property DoNotAskAgain() As Boolean
        Get
            Return m_doNotAsk.Checked
        End Get
    End Property

    ''' <summary>Shows the question modally and returns Yes or No (No also when the window is closed).</summary>
    Public Overloads Function Show(ByVal in_message As String, ByVal in_title As String, ByVal in_doNotAskText As String, ByVal in_icon As Icon) As DialogResult
        Text = in_title
        m_message.Text = in_message
        m_doNotAsk.Text = in_doNotAskText
        If in_icon IsNot Nothing Then m_icon.Image = in_icon.ToBitmap()
        If ShowDialog() = System.Windows.Forms.DialogResult.Yes Then Return System.Windows.Forms.DialogResult.Yes
        Return System.Windows.Forms.DialogResult.No
    End Function

End Class
