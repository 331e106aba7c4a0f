' Runs a check-in dialog that collects a comment and either a minor revision or a user-chosen
' major revision. The caller fills the major list through MaxMajorRevison, shows the form, then
' reads Canceled, Revision and Comment once OK or Cancel hides it. Load resets the form to minor
' mode and sets the cancel flag, which only a validated OK clears.
Option Explicit On

Imports DevComponents.DotNetBar

Friend Class frmCheckinDocument
    Inherits System.Windows.Forms.Form
    Private m_cancel As Boolean

    Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.Label1.Text = Startup.GetLocalizedString("RevisionLabel")
        Me.radioMinor.Text = Startup.GetLocalizedString("strMinor")
        Me.radioMajor.Text = Startup.GetLocalizedString("strMajor")
        Me.Label2.Text = Startup.GetLocalizedString("strComment")
        Me.cmdOK.Text = Startup.GetLocalizedString("OKButton")
        Me.cmdCancel.Text = Startup.GetLocalizedString("CancelButton")
        Me.Text = Startup.GetLocalizedString("strCheckinDocument")

    End Sub

    Public ReadOnly Property Canceled() As Boolean
        Get
            Return m_cancel
        End Get
    End Property

    Public ReadOnly Property Revision() As String
        Get
            ' A minor check-in is reported as an empty string, and a major one as the trimmed
            ' combo text passed through StripControlChar.
            If Me.radioMajor.Checked = True Then
                Return Startup.StripControlChar(Me.cboMajor.Text.Trim)
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property Comment() As String
        Get
            Return Me.txtComment.Text.Trim
        End Get
    End Property

    Public WriteOnly Property MaxMajorRevison() As String
        Set(ByVal Value As String)
            Dim i As Integer
            Dim intStart As Integer
            Me.cboMajor.Items.Clear()
            ' Offers the next seven major numbers: a Value of "3" lists 4.1 through 10.1, and a
            ' non-numeric Value makes Parse throw.
            intStart = [Int32].Parse(Value) + 1
            For i = intStart To [Int32].Parse(Value) + 7
                Me.cboMajor.Items.Add(i.ToString & ".1")
            Next
        End Set
    End Property

    Private Sub radioMajor_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles radioMajor.Click
        ' Both click handlers keep the radios opposite each other and enable the combo only in
        ' major mode.
        Me.radioMinor.Checked = Not Me.radioMajor.Checked
        cboMajor.Enabled = Me.radioMajor.Checked
    End Sub

    Private Sub radioMinor_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles radioMinor.Click
        Me.radioMajor.Checked = Not Me.radioMinor.Checked
        cboMajor.Enabled = Me.radioMajor.Checked
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        If Me.radioMajor.Checked = True And Me.cboMajor.Text.Trim = "" Then
            Startup.KNMsgBox("NoMajorRevisionSet", vbOKOnly)
            Me.cboMajor.Focus()
            Exit Sub
        End If
        ' Hiding instead of closing keeps the form's properties readable by the caller.
        Visible = False
        m_cancel = False
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        m_cancel = True
        Visible = False

    End Sub

    Private Sub frmCheckinDocument_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.radioMinor.Checked = True
        Me.cboMajor.Enabled = False
        ' The flag starts true, so a form closed without a valid OK reads as canceled.
        m_cancel = True
        Me.txtComment.Focus()
    End Sub

    Private Sub cboMajor_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboMajor.TextChanged
        Dim strTemp As String = ""
        Dim i As Integer
        For i = 0 To Me.cboMajor.Text.Length - 1
            If Char.IsDigit(Me.cboMajor.Text.Chars(i)) = True Or Me.cboMajor.Text.Chars(i) = "." Then
                strTemp &= Me.cboMajor.Text.Chars(i)
            End If
        Next
        ' Only digits and dots survive, so "4a.1" becomes "4.1". Setting Text raises this handler
        ' again, but the filtered text then matches and stops it. The caret steps back one place
        ' to cover the removed character.
        If strTemp <> Me.cboMajor.Text Then
            i = Me.cboMajor.SelectionStart
            Me.cboMajor.Text = strTemp
            Me.cboMajor.SelectionStart = i - 1
        End If
    End Sub

End Class
