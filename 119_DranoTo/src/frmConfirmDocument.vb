''' <summary>
''' Dialog shown when a document with the same name already exists. The caller passes the existing
''' document through Doc to display its name, owner and creation time, then reads the result and
''' NewName. OK returns Yes when the first choice is selected, or No once a valid new name has been
''' typed.
''' </summary>
Friend Class frmConfirmDocument
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Label1.Text = GetLocalizedString("strDocHasTheSameName")
        Label2.Text = GetLocalizedString("NameLabel")
        Label3.Text = GetLocalizedString("strAddedBy")
        Label4.Text = GetLocalizedString("strAddedAt")
        radioYes.Text = GetLocalizedString("strYes")
        radioNo.Text = GetLocalizedString("strNo")
        Label5.Text = GetLocalizedString("strSameFiles")
        cmdOK.Text = GetLocalizedString("OKButton")
        cmdCancel.Text = GetLocalizedString("CancelButton")
        Label7.Text = GetLocalizedString("strAddAs")
        Me.Text = GetLocalizedString("strConfirmDocument")
    End Sub

    Private Sub frmConfirmDocument_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    Public WriteOnly Property Doc() As KNDocument
        Set(ByVal Value As KNDocument)
            ' A null document leaves the labels as they are.
            If (Not Value Is Nothing) Then
                lblName.Text = Value.Name
                LblCreator.Text = Value.Owner
                lblTime.Text = FormatTime(Value.CreateTime)
            End If
        End Set
    End Property

    Public Property NewName() As String
        Get
            Return txtNewName.Text
        End Get
        Set(ByVal NewValue As String)
            txtNewName.Text = NewValue
        End Set
    End Property

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Setting DialogResult on a modally shown form closes it.
        DialogResult = Windows.Forms.DialogResult.Cancel
        Visible = False
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        If (radioYes.Checked) Then
            DialogResult = Windows.Forms.DialogResult.Yes
        Else
            ' A blank or whitespace-only name is rejected before IsStringValidName runs. The
            ' untrimmed text is what gets validated, and it is what NewName later returns.
            If (txtNewName.Text.Trim <> "") Then
                If (IsStringValidName(txtNewName.Text)) Then
                    DialogResult = Windows.Forms.DialogResult.No
                    Return
                End If
            End If
            ' DialogResult stays unset here, so the dialog remains open for another try.
            KNMsgBox("InvalidDocumentName", MsgBoxStyle.OkOnly)
            txtNewName.Focus()
            Return
        End If
    End Sub

    Private Sub radioNo_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles radioNo.CheckedChanged
        If (radioNo.Checked) Then
            ' Each handler clears the other radio button, keeping the choice exclusive. The name
            ' box is enabled only for the No choice.
            radioYes.Checked = False
            txtNewName.Enabled = True
        End If
    End Sub

    Private Sub radioYes_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles radioYes.CheckedChanged
        If (radioYes.Checked) Then
            radioNo.Checked = False
            txtNewName.Enabled = False
        End If
    End Sub

    Private Function FormatTime(ByRef in_time As String) As String
        ' "0" or an empty value means no time is known.
        If in_time = "0" Or in_time = "" Then
            Return GetLocalizedString("strNotAvailable")
        Else
            ' The value is seconds since 1/1/1970, multiplied by 10,000,000 to get ticks. For
            ' example, "86400" becomes 864,000,000,000 ticks, which is 1/2/1970 00:00:00 before
            ' local conversion.
            Return CStr(KNTime.GetLocalTime(CDate("1/1/1970 00:00:00").Add(New TimeSpan(CLng(in_time) * 10000000))))
        End If
    End Function

    Private Sub Label5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label5.Click

    End Sub
End Class
