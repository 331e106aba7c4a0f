' Lets the user choose which custom statuses a link carries, using a checked list. The constructor
' stores the link and then fills the list. Statuses defined by the link's type come first, checked
' if the link already has them. Statuses the link has that its type does not define are appended
' in the Indeterminate state. OK rebuilds the link's status collection from the list and calls
' AttributesUpdated, while Cancel leaves the link untouched.
Option Strict Off
Option Explicit On

Public Class frmSelectLinkCustStatuses
	Inherits System.Windows.Forms.Form
	
	Private m_knLink As KNLink
	
	Public Sub New(ByRef knLink As KNLink)
        MyBase.New()
        m_knLink = knLink

        InitializeComponent()
        ' This must come after InitializeComponent, which creates lstParameters, and after
        ' m_knLink is set.
        InitalizeStatusList()
		
		'Localize Strings
        cmdOK.Text = GetLocalizedString("OKButton")
        Label1.Text = GetLocalizedString("SelectLinkAttributesLabel")
        cmdCancel.Text = GetLocalizedString("CancelButton")
        Me.Text = GetLocalizedString("SelectAttributesTitle")
        ' Defaults to Cancel, so closing the dialog any other way than OK reports a cancel.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
	End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        ' With no link, OK does nothing and the dialog stays open.
        If m_knLink Is Nothing Then Return
        ' The collection is cleared and refilled. CheckedItems also includes Indeterminate items,
        ' so statuses the type does not define are kept unless the user clears them.
        m_knLink.CustomStatuses.Clear()

        If 0 < lstParameters.CheckedItems.Count Then
            Dim idx As Integer = 0
            Do While (idx <= lstParameters.CheckedItems.Count - 1)
                m_knLink.CustomStatuses.Add(lstParameters.CheckedItems.Item(idx))
                idx = idx + 1
            Loop 
        End If

        m_knLink.AttributesUpdated()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub onCancelBtn( sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
	
	Private Sub InitalizeStatusList()
		
        lstParameters.Items.Clear()
		Dim curItem As String
        If m_knLink IsNot Nothing Then

            Dim itemList As New ArrayList
            If (Not m_knLink.LinkType Is Nothing) Then
                For Each curItem In m_knLink.LinkType.CustomStatuses
                    Dim attChk As Boolean = False
                    If m_knLink.CustomStatuses.Contains(curItem) Then attChk = True

                    lstParameters.Items.Add(curItem, attChk)
                    itemList.Add(curItem)
                Next
            End If

            For Each curItem In m_knLink.CustomStatuses
                If Not itemList.Contains(curItem) Then
                    ' Indeterminate marks statuses that the link's type does not define.
                    lstParameters.Items.Add(curItem, CheckState.Indeterminate)
                    itemList.Add(curItem)
                End If
            Next

        End If
	End Sub
	
	Public ReadOnly Property HasAttributes() As Boolean
		Get
            ' True when at least one status is listed, whether it comes from the type or from the
            ' link.
            Return (0 < lstParameters.Items.Count)
		End Get
	End Property
End Class
