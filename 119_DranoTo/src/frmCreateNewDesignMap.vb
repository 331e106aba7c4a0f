''' <summary>
''' Collects a name and a target project for a new design map, checks the name, and creates the map
''' through the project. A caller passes the project and a suggested name to SetupForm, shows the
''' form, and then reads GetDesignMap. GetDesignMap returns Nothing unless OK created a map, because
''' Load clears the field and Cancel only hides the form. DefInstance shares one default form: it
''' builds a new one when none exists or the old one is disposed, and the constructor records that
''' instance.
''' </summary>
Friend Class frmCreateNewDesignMap
    Inherits System.Windows.Forms.Form

	Private Shared m_vb6FormDefInstance As frmCreateNewDesignMap
	''' <summary>
	''' True only while the DefInstance getter builds a form, so the constructor knows to record
	''' itself as the default.
	''' </summary>
	Private Shared m_InitializingDefInstance As Boolean

	Private m_project As KNProject
	Private m_designMap As KNDesignMap

	Public Sub New()
		MyBase.New()
		' Only the first instance becomes the default, and later constructions leave it unchanged.
		If m_vb6FormDefInstance Is Nothing Then
			If m_InitializingDefInstance Then
				m_vb6FormDefInstance = Me
			Else
				Try
					'For the start-up form, the first instance created is the default instance.
					If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
						m_vb6FormDefInstance = Me
					End If
				Catch
				End Try
			End If
		End If
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		cmdCancel.Text = DranoTo.GetLocalizedString("CancelButton")
		cmdOK.Text = DranoTo.GetLocalizedString("OKButton")
		lblProjName.Text = DranoTo.GetLocalizedString("ProjectNameLabel")
		Label1.Text = DranoTo.GetLocalizedString("strDesignMapName")
		Me.Text = DranoTo.GetLocalizedString("strCreateNewDesignMap")
	End Sub

	Public Shared Property DefInstance() As frmCreateNewDesignMap
		Get
			' A default form that was closed and disposed is replaced rather than returned.
			If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
				m_InitializingDefInstance = True
				m_vb6FormDefInstance = New frmCreateNewDesignMap()
				m_InitializingDefInstance = False
			End If
			DefInstance = m_vb6FormDefInstance
		End Get
		Set(ByVal Value As frmCreateNewDesignMap)
			m_vb6FormDefInstance = Value
		End Set
	End Property
	
	''' <summary>
	''' Line breaks are removed and a trailing extension is cut off in any letter case, so
	''' "Plan.DMX" shows as "Plan".
	''' </summary>
	Public Function SetupForm(ByRef in_project As KNProject, ByRef in_designMapName As String) As Object
		
		m_project = in_project
		
		txtDesignMapName.Text = in_designMapName.Replace(vbCrLf, "")
		
		Dim rez_end As String
		
		rez_end = ".dmx"
		' The suffix is upper-cased so that the comparison below, which upper-cases the name's
		' tail, ignores case.
		rez_end = rez_end.ToUpper()
		
		If ((txtDesignMapName.Text.Length >= rez_end.Length) AndAlso (txtDesignMapName.Text.Substring(txtDesignMapName.Text.Length - rez_end.Length).ToUpper() = rez_end)) Then
			txtDesignMapName.Text = txtDesignMapName.Text.Substring(0, txtDesignMapName.Text.Length - rez_end.Length)
		End If

		txtProjectName.Text = in_project.DisplayName
	End Function
	
	Public Function GetDesignMap() As KNDesignMap
		GetDesignMap = m_designMap
	End Function
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		' Hiding keeps the form alive for DefInstance and leaves m_designMap as it was.
		Me.Visible = False
	End Sub
	
	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
		Dim designMapName As String
		' The length is checked before trimming, so 1 to 36 raw characters pass, and the bare text
		' "dmx" is rejected.
		If ((txtDesignMapName.Text.Length = 0) Or (txtDesignMapName.Text.Length > 36) Or (Trim(txtDesignMapName.Text) = "dmx")) Then
			KNMsgBox(("InvalidDMName"))
			txtDesignMapName.Focus()
			Exit Sub
		End If
		If IsStringValidName(Trim(txtDesignMapName.Text)) = False Then
			KNMsgBox("InvalidChars", "/:*?""<>|\")
			txtDesignMapName.Focus()
			Exit Sub
		End If
		' This comparison ignores case and the extension is written in lower case, so "Plan.DMX"
		' becomes "Plan.dmx"; a name of exactly four characters always gets the extension.
		If txtDesignMapName.Text.Length > 4 Then
			If txtDesignMapName.Text.Substring(txtDesignMapName.Text.Length - 4).ToUpper() = ".DMX" Then
				designMapName = Trim(txtDesignMapName.Text.Substring(0, txtDesignMapName.Text.Length - 4)) + ".dmx"
			Else
				designMapName = Trim(txtDesignMapName.Text) + ".dmx"
			End If
		Else
			designMapName = Trim(txtDesignMapName.Text) + ".dmx"
		End If
		
		' The duplicate check uses the display name with its extension, for example "Plan.dmx".
		If Not HasDocumentAlready(m_project, designMapName) Then
			Me.Cursor = System.Windows.Forms.Cursors.AppStarting
			' The map is stored under a relative path such as "designview\Plan.dmx", and the
			' cursor shows busy while this runs.
			m_designMap = m_project.AddDesignView(designMapName, "designview\" & designMapName, "")
			Me.Cursor = System.Windows.Forms.Cursors.Arrow
			Me.Visible = False
		Else
			KNMsgBox("AlreadyExist", designMapName)
		End If
	End Sub
	
	Private Function HasDocumentAlready(ByRef in_proj As KNProject, ByRef in_docName As String) As Boolean
		HasDocumentAlready = (Not (in_proj.GetDocByDisplayName(in_docName) Is Nothing))
	End Function

	Private Sub frmCreateNewDesignMap_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		' A map left over from an earlier use is cleared, so GetDesignMap reflects only this
		' showing.
		m_designMap = Nothing
	End Sub

	Private Sub cmdSelect_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdSelect.MouseDown
		' Only the left button opens the project picker, and it reacts on mouse down rather than
		' on click.
		If (e.Button = System.Windows.Forms.MouseButtons.Left) Then
			Dim dlg As New KNDialogue
			Dim proj As KNProject = dlg.GetProject(True)
			If (Not proj Is Nothing) Then
				Dim newProjRootID As String = g_repository.GetProjectRootID(proj)
				' A project from another root, or one with no root ID, is refused, and the current
				' project stays selected.
				If (newProjRootID Is Nothing) Or _
					(newProjRootID <> g_repository.GetProjectRootID(m_project)) Then
					KNMsgBox(("SameProject"))
				Else
					m_project = proj
					txtProjectName.Text = proj.DisplayName
					txtProjectName.Refresh()
				End If
			End If
		End If
	End Sub
End Class
