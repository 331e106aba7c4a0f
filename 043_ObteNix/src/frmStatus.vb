Imports DranoTo

Public Class frmStatus

    <CodeAnalysis.SuppressMessage("Microsoft.Security", "CA2122")> _
Public Sub New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        Me.Text = PublicShare.GetLocalizedString("str10000")

        Label1.Text = PublicShare.GetLocalizedString("strMayTakeMinutes")
    End Sub


    ''' <summary>
    ''' Setting Message replaces the localized wait text from the constructor; the label fills the
    ''' whole 338x48 window.
    ''' </summary>
    Public Property Message() As String
        Get
            Return Label1.Text
        End Get
        Set(ByVal value As String)
            Label1.Text = value
        End Set
    End Property


End Class
