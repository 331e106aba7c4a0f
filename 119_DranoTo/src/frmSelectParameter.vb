''' <summary>
''' Wraps each parameter so that the checked list shows its FormatParameter text. A caller sets
''' Parameters first, because that setter clears the list, resets SingleSelection to False, and sets
''' DialogResult to Cancel. The caller can then set SingleSelection and show the dialog. After OK,
''' SelectedParameters returns new copies of the checked parameters.
''' </summary>
Friend Class ParamListItem
	Public Parameter As KNParameter = Nothing

	Public Overrides Function ToString() As String
		If (Parameter Is Nothing) Then
			' An empty wrapper shows with no text in the list.
			Return Nothing
		Else
			Return Parameter.FormatParameter()
		End If
	End Function

	Public Sub New(ByVal in_param As KNParameter)
		Parameter = in_param
	End Sub
End Class

Friend Class frmSelectParameter
	Inherits System.Windows.Forms.Form
	Private m_parameters As KNParameters

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()
		'Add any initialization after the InitializeComponent() call.
		cmdOK.Text = DranoTo.GetLocalizedString("OKButton")
		Label1.Text = DranoTo.GetLocalizedString("strSelectParamsToTransfer")
		Me.Text = DranoTo.GetLocalizedString("strSelectParams")
	End Sub

	Public WriteOnly Property Parameters() As KNParameters
		Set(ByVal Value As KNParameters)
			Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
			SingleSelection = False
			m_parameters = Value
			lstParameters.Items.Clear()
			For Each param As KNParameter In m_parameters
				' Parameters whose names are empty or only whitespace, such as "  ", are left out
				' of the list.
				If (Not String.IsNullOrEmpty(param.Name)) AndAlso (Not String.IsNullOrEmpty(param.Name.Trim)) Then
					lstParameters.Items.Add(New ParamListItem(param))
				End If
			Next param
		End Set

	End Property

	Public ReadOnly Property SelectedParameters() As KNParameters
		Get
			' Each read builds a fresh collection of copies with five fields each, so changing
			' them leaves the originals untouched.
			SelectedParameters = New KNParameters

			For idx As Integer = 0 To lstParameters.Items.Count - 1
				If lstParameters.GetItemChecked(idx) Then
					Dim listItem As ParamListItem = CType(lstParameters.Items(idx), ParamListItem)
					If (Not listItem.Parameter Is Nothing) Then
						Dim newParam As New KNParameter
						With newParam
							.Name = listItem.Parameter.Name
							.ID = listItem.Parameter.ID
							.Unit = listItem.Parameter.Unit
							.Value = listItem.Parameter.Value
							.TransferName = listItem.Parameter.TransferName
						End With
						SelectedParameters.Add(newParam)
					End If
				End If
			Next idx
		End Get
	End Property

	Public SingleSelection As Boolean

	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
		' In single-selection mode, two or more checked items block OK, but zero checked items are
		' accepted.
		If ((SingleSelection) And (Me.lstParameters.CheckedIndices.Count > 1)) Then
			KNMsgBox("SelectSingleParameter")
			Return
		End If
		Me.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.Visible = False
	End Sub
End Class
