' Lists the design maps that contain a node, so the user can pick one to open or, in where-used
' mode, view the containing maps. Callers get the form through the shared DefInstance and call
' SetDesignMapNode before showing it, because Load runs InitViews with m_node and m_currentMap.
' Once the form is hidden, GetDesignMap maps the selected name back to its KNDesignMap through
' m_containingDM, which is filled alongside the list items. OK, Cancel and double-click only hide
' the form. Cancel also clears the selection, so GetDesignMap then returns Nothing.
Option Strict Off
Option Explicit On

Friend Class frmSelectView
	Inherits System.Windows.Forms.Form
	Private m_node As KNNode
	Private m_containingDM As System.Collections.ArrayList
	Private m_currentMap As KNDesignMap
	Private m_whereUsed As Boolean
	
	Public Sub New()
		MyBase.New()
		' An instance becomes the default when the DefInstance getter is creating it (the flag is
		' set) or when this form type is the entry point's declaring type.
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
		
		'Localize Strings
        cmdCancel.Text = GetLocalizedString("CancelButton")
        cmdOK.Text = GetLocalizedString("OKButton")
        Me.Text = GetLocalizedString("strOpenDM")

    End Sub

    Public Shared Property DefInstance() As frmSelectView
        Get
            ' A new instance is built when none exists or the old one was disposed.
            If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New frmSelectView()
                m_InitializingDefInstance = False
            End If
            DefInstance = m_vb6FormDefInstance
        End Get
        Set(ByVal Value As frmSelectView)
            m_vb6FormDefInstance = Value
        End Set
    End Property
	
	Private Shared m_vb6FormDefInstance As frmSelectView
	Private Shared m_InitializingDefInstance As Boolean
	
	Public Sub SetDesignMapNode( ByRef in_node As KNNode,   _
								 ByRef in_currentMap As KNDesignMap,   _
								 Optional ByRef in_whereUsed As Boolean = False)
		m_node = in_node
		m_currentMap = in_currentMap
		m_whereUsed = in_whereUsed
		If m_whereUsed Then
            Me.Text = GetLocalizedString("strContainingDMs")
		Else
            Me.Text = GetLocalizedString("strOpenDM")
		End If
	End Sub
	
	Public Function GetDesignMap() As KNDesignMap
        Dim rtnDM As KNDesignMap
        rtnDM = Nothing

        If lstContainingView.SelectedIndex <> -1 Then
            If m_containingDM IsNot Nothing Then
                For Each tgtDM As KNDesignMap In m_containingDM
                    ' Matching is by name, so when two maps share a name the first one added is
                    ' returned.
                    If tgtDM.Name = lstContainingView.SelectedItem Then
                        rtnDM = tgtDM
                        Exit For
                    End If
                Next
            End If
        End If

            GetDesignMap = rtnDM
    End Function

	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		lstContainingView.SelectedIndex = -1
		Me.Visible = False
	End Sub
	
	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
		
		' In where-used mode, OK is allowed with no selection.
		If lstContainingView.SelectedIndex = -1 And Not m_whereUsed Then
			Call KNMsgBox("NoDesignMapSelected")
			Exit Sub
		End If
		
		Me.Visible = False
	End Sub
	
	Private Sub frmSelectView_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		m_containingDM = New System.Collections.ArrayList
		
		InitViews()
		
		' With exactly one candidate, it is preselected and the form is hidden.
		If lstContainingView.Items.Count = 1 Then
			lstContainingView.SelectedIndex = 0
			Me.Visible = False
		End If
	End Sub
	
	
	Private Sub InitViews()
        ' Any error, for example a Nothing m_node, jumps to EH and keeps the items added so far.
        On Error GoTo EH

        Dim DesignMaps() As KNDesignMap
        DesignMaps = m_node.GetContainingDesignMaps(True)

        lstContainingView.Items.Clear()

        Dim idx As Integer
        For idx = 0 To UBound(DesignMaps)

            If m_currentMap Is Nothing Then
                If DesignMaps(idx).IsComponent Then Continue For 'ignore

                lstContainingView.Items.Add(DesignMaps(idx).Name)
                m_containingDM.Add(DesignMaps(idx))
            Else

                ' Component maps and the project's system map are excluded. The current map is
                ' excluded unless it is in test mode. And and Or evaluate every operand, so
                ' m_currentMap.Project is always accessed.
                If Not DesignMaps(idx).IsComponent And _
                   DesignMaps(idx).ID <> m_currentMap.Project.GetSystemMapID() And _
                    (m_currentMap.ID <> DesignMaps(idx).ID Or m_currentMap.TestMode = True) Then

                    lstContainingView.Items.Add(DesignMaps(idx).Name)
                    m_containingDM.Add(DesignMaps(idx))

                End If

            End If

        Next

        Err.Clear()
        Exit Sub
EH: 

    End Sub
	
	Private Sub frmSelectView_Closed(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Closed
		' Drops the map list, which Load rebuilds the next time the form loads.
		m_containingDM = Nothing
	End Sub
	
	Private Sub lstContainingView_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstContainingView.DoubleClick
		Me.Visible = False
	End Sub
End Class
