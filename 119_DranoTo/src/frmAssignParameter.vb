' Lets the user pair parameters from an available set with parameters whose Value is empty,
' producing ID-to-ID mappings. The caller fills both lists through the two write-only properties,
' shows the form, and after it hides itself reads Canceled and Matches. Each pair is kept in
' lstSelections only as a "name<->name" string. Matches and the remove button split that string
' and look both names up again in the stored collections, so they take the first parameter with
' that name.
Partial Friend Class frmAssignParameter
    Inherits System.Windows.Forms.Form
	''' <summary>
	''' Cleared and refilled on every read of Matches, so each read returns this same list instance
	''' with fresh contents.
	''' </summary>
	Dim m_matches As New ArrayList
	Private m_available As KNParameters
	Private m_empty As KNParameters
	
	''' <summary>
	''' Set only by the OK and Cancel handlers; if the form closes any other way it keeps its
	''' previous value, False on a new form.
	''' </summary>
	Public Canceled As Boolean

	Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
        ToolTip1.SetToolTip(cmdRemove, Startup.GetLocalizedString("strUndoParamAssign"))
        ToolTip1.SetToolTip(cmdAdd, Startup.GetLocalizedString("strAddParamPair"))
        cmdCancel.Text = Startup.GetLocalizedString("CancelButton")
        cmdOk.Text = Startup.GetLocalizedString("OKButton")
        Label3.Text = Startup.GetLocalizedString("strAssignedParamPairs")
        Label2.Text = Startup.GetLocalizedString("strParamToAssign")
        Label1.Text = Startup.GetLocalizedString("strAvailableParams")
        Me.Text = Startup.GetLocalizedString("strAssignParam")
	End Sub
	
	Public WriteOnly Property AvailableList() As KNParameters
		Set(ByVal Value As KNParameters)

            m_available = Value
            Dim param As KNParameter
            lstAvailable.Items.Clear()
            For Each param In Value
                lstAvailable.Items.Add(param)

            Next param
        End Set
    End Property

    Public WriteOnly Property EmptyParameterList() As KNParameters
        Set(ByVal Value As KNParameters)
            ' The whole collection is kept for name lookups, including parameters that have
            ' values, although only those with an empty Value are listed.
            m_empty = Value
            Dim param As KNParameter
            lstEmpty.Items.Clear()
            For Each param In Value
                If param.Value = "" Then
                    lstEmpty.Items.Add(param)
                End If
            Next param
        End Set
    End Property

    Public ReadOnly Property Matches() As Collections.ArrayList
        Get
            Dim i As Integer
            m_matches.Clear()
            Dim selectedItems As String()
            Dim selectedAvailable, selectedEmpty As KNParameter
            For i = 0 To lstSelections.Items.Count - 1
                ' The part before the separator is the available name and the part after is the
                ' empty one, e.g. "Width<->Size" gives {"Width", "Size"}.
                selectedItems = Split(CStr(lstSelections.Items.Item(i)), "<->")

                selectedAvailable = GetSelectedAvailable(selectedItems(0))
                selectedEmpty = GetEmptyParameter(selectedItems(1))
                ' ID is the available parameter's ID and MappedID is the empty parameter's ID.
                Dim match As New KNIDMap
                match.ID = selectedAvailable.ID
                match.MappedID = selectedEmpty.ID
                m_matches.Add(match)
            Next i
            Return m_matches
        End Get
    End Property

	Private Sub cmdAdd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAdd.Click
        'Check if both lists have something selected
        If lstAvailable.SelectedItems.Count > 0 And lstEmpty.SelectedItems.Count > 0 Then
            Dim aparam, eparam As KNParameter
            ' Uses SelectedIndex, so if several items are selected only the first of each list is
            ' paired.
            aparam = lstAvailable.Items(lstAvailable.SelectedIndex)
            eparam = lstEmpty.Items(lstEmpty.SelectedIndex)
            ' Check if the names are not the same
            If aparam.Name <> eparam.Name Then
                'Add to the list and remove the parameter from the list of available parameters
                lstSelections.Items.Add(aparam.Name & "<->" & eparam.Name)
                ' Removing the items from both lists stops either parameter from being paired
                ' twice.
                lstAvailable.Items.RemoveAt(lstAvailable.SelectedIndex)
                'Remove the parameter from the list of empty parameters
                lstEmpty.Items.RemoveAt(lstEmpty.SelectedIndex)
            Else
                ' Equal names show a message and leave all three lists unchanged.
                KNMsgBox("DuplicateParameterName", aparam.Name)
            End If
        Else
            KNMsgBox("SelectMatchParameter")
            Exit Sub
        End If
    End Sub

    Private Function GetSelectedAvailable(ByRef in_itemData As String) As KNParameter
        For Each p As KNParameter In m_available
            If p.Name = in_itemData Then
                Return p
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike GetSelectedAvailable, when no name matches, the loop variable is left on the last
    ''' element, so that element is returned; Nothing comes back only when m_empty is empty.
    ''' </summary>
    Private Function GetEmptyParameter(ByRef in_itemData As String) As KNParameter
        Dim param As KNParameter = Nothing
        For Each param In m_empty
            If param.Name = in_itemData Then
                Exit For
            End If
        Next
        Return param
    End Function


    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        ' Cancel linking/mapping
        Me.Visible = False
        Canceled = True
    End Sub

    ''' <summary>
    ''' Hides the form rather than closing it, so lstSelections is still there when the caller reads
    ''' Matches.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        Me.Visible = False
        Canceled = False
    End Sub

    Private Sub cmdRemove_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdRemove.Click
        'Remove the selected assigned parameter pair
        If lstSelections.SelectedItems.Count > 0 Then
            Dim selectedItem As String()
            selectedItem = Split(CStr(lstSelections.Items.Item(lstSelections.SelectedIndex)), "<->")
            Dim availableParam As KNParameter = GetSelectedAvailable(selectedItem(0))
            Dim emptyParam As KNParameter = GetEmptyParameter(selectedItem(1))

            ' The restored objects come from the stored collections and are appended at the end of
            ' each list, not put back at their old positions.
            lstAvailable.Items.Add(availableParam)
            lstEmpty.Items.Add(emptyParam)
            lstSelections.Items.RemoveAt(lstSelections.SelectedIndex)
        Else
            KNMsgBox("NothingSelected")
            Exit Sub
        End If
    End Sub

    Private Sub frmAssignParameter_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
