' Wraps the application's modal forms behind one gate: each public picker first checks
' g_currentUser. If a user is logged in, the method sets up a form, shows it with ShowDialog,
' reads the user's choice and then closes it. If no user is logged in, it shows the
' "NoUserLoggedIn" message, and a function then returns Nothing. The chosen project is kept in
' m_project and offered again as the current selection on the next GetProject call. DoLogin builds
' a new g_system and sets or clears g_currentUser depending on the repository login result.
Option Strict Off
Option Explicit On
Public Class KNDialogue
    '** Private attributes
    Private m_project As KNProject
    Private m_doc As KNDocument

    '** Events
    Public Event OpenProject(ByVal proj As KNProject)
    Public Event OpenDocument(ByVal doc As KNDocument)
    Public Event OpenDesignMap(ByVal dm As KNDesignMap)
    Public Event BeforeDesignMapCheckIn(ByVal doc As KNDocument, ByRef out_cancel As Boolean)
    Public Event AfterDesignMapCheckIn(ByVal doc As KNDocument)
    Public Event AfterDesignMapCheckOut(ByVal doc As KNDocument)
    Public Event AfterDesignMapRename(ByVal doc As KNDocument)
    Public Event BeforeDesignMapRename(ByVal doc As KNDocument, ByRef out_cancel As Boolean)
    Public Event BeforeDesignMapRemove(ByVal doc As KNDocument, ByRef out_cancel As Boolean)
    Public Event AfterProjectRename(ByVal proj As KNProject)
    Public Event ShutDown()

    '** Public methods
    Public Function GetProject(Optional ByVal in_canNew As Boolean = True) As KNProject
        If g_currentUser IsNot Nothing Then
            ' The previous choice is passed in so that the dialog can start from it, and whatever
            ' the dialog returns replaces it, including Nothing.
            m_project = g_repository.ShowSelectProjectDialog(in_canNew, m_project)
            GetProject = m_project
        Else
            KNMsgBox("NoUserLoggedIn")
        End If
    End Function

    Public Function GetRequirementNaming(ByVal in_scheme As String) As String
        If g_currentUser IsNot Nothing Then
            ' Several methods reuse the shared DefInstance form rather than creating one, so the
            ' scheme is set on that instance before it is shown and read back from it after
            ' ShowDialog returns.
            frmNaming.DefInstance.RequirementScheme = in_scheme
            frmNaming.DefInstance.ShowDialog()
            GetRequirementNaming = frmNaming.DefInstance.RequirementScheme

            frmNaming.DefInstance.Close()
        Else
            KNMsgBox("NoUserLoggedIn")
        End If
    End Function

    Public Function GetCPM(Optional ByVal in_openAfterAdd As Boolean = True) As KNCPM
        If g_currentUser IsNot Nothing Then
            Dim frm As frmCommonPractice
            Dim cmp As KNCPM

            ' Unlike the DefInstance pickers, a fresh form is built for each call, and its result
            ' is read before Close.
            frm = New frmCommonPractice() With {
                .OpenAfterAdd = in_openAfterAdd
            }
            frm.ShowDialog()
            cmp = frm.GetCPM()
            frm.Close()

            GetCPM = cmp
        Else
            KNMsgBox("NoUserLoggedIn")
        End If
    End Function

    Public Function CreateDesignMap(ByVal in_proj As KNProject, ByVal in_defaultName As String) As KNDesignMap
        If g_currentUser IsNot Nothing Then
            frmCreateNewDesignMap.DefInstance.SetupForm(in_proj, in_defaultName)
            frmCreateNewDesignMap.DefInstance.ShowDialog()
            CreateDesignMap = frmCreateNewDesignMap.DefInstance.GetDesignMap()
            frmCreateNewDesignMap.DefInstance.Close()
        Else
            KNMsgBox("NoUserLoggedIn")
        End If
    End Function

    Public Function SelectContainingMap(ByVal in_node As KNNode, ByVal in_excludedMap As KNDesignMap, Optional ByVal in_whereUsed As Boolean = False) As KNDesignMap
        If g_currentUser IsNot Nothing Then
            ' The excluded map and the where-used flag go to the form before it is shown, so they
            ' can shape what it offers.
            frmSelectView.DefInstance.SetDesignMapNode(in_node, in_excludedMap, in_whereUsed)
            frmSelectView.DefInstance.ShowDialog()
            SelectContainingMap = frmSelectView.DefInstance.GetDesignMap
            frmSelectView.DefInstance.Close()
        Else
            KNMsgBox("NoUserLoggedIn")
        End If
    End Function

    '** Private methods
    Private Sub DoLogin(ByVal in_logInfo As LoginInfo)
        Dim repos As Repository

        g_system = New KNSystem()
        ' An empty LocalAddress selects the plain client setup; otherwise the local, server and
        ' PDM addresses and the credentials are passed to the local-client setup.
        If in_logInfo.LocalAddress = "" Then
            g_system.InitializeClient()
        Else
            g_system.InitializeLocalClient(in_logInfo.LocalAddress, in_logInfo.ServerAddress, in_logInfo.PDMAddress, in_logInfo.Name, in_logInfo.Password)
        End If

        ' The line below to prevent multiple login sessions for the same user after an error.
        On Error Resume Next
        ' From here on, errors do not stop the sub, so a failed lookup or login still reaches the
        ' lines below that clear g_currentUser.
        repos = g_repositories().GetDefaultRepository()

        If repos Is Nothing Then
            g_currentUser = Nothing
            Return
        End If

        Dim l_Login As Integer
        l_Login = repos.Login(g_currentUser, in_logInfo.Password)
        ' Any nonzero login result counts as failure and leaves no user logged in, so every gated
        ' method afterwards shows "NoUserLoggedIn".
        If (l_Login <> 0) Then g_currentUser = Nothing
    End Sub

    Public Sub SelectContainerFolder(ByVal in_project As KNProject, ByRef out_Container As KNContainer, ByRef out_TreeNode As KNContainerTreeNode, ByRef out_Path As String)
        ' The out parameters are written only when a user is logged in; otherwise they keep
        ' whatever the caller passed in.
        If g_currentUser IsNot Nothing Then
            Dim sel As New frmSelectContainer
            sel.Project = in_project
            sel.ShowDialog()
            out_Container = sel.KNCContainer
            out_TreeNode = sel.ContainerTreeNode
            out_Path = sel.Path

            sel.Close()
        Else
            KNMsgBox("NoUserLoggedIn")
        End If
    End Sub

    ''' <summary>
    ''' Has no login check, and shows the form only when it reports that confirmation is needed;
    ''' otherwise the consolidated parameters are returned without user interaction.
    ''' </summary>
    Public Function ConfirmParameters(ByVal in_oldParameters As KNParameters, ByVal in_oldText As String, ByVal in_newText As String) As KNParameters
        Dim res As KNParameters
        Dim dialogue As New frmConfirmParameter

        dialogue.SetupForm(in_oldParameters, in_oldText, in_newText)

        If dialogue.NeedConfirm Then
            dialogue.ShowDialog()
        End If

        res = dialogue.GetConsolidatedParameters

        ConfirmParameters = res
    End Function

    Friend Sub Show()
    End Sub

    Private Sub Class_Initialize_Renamed()
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
    End Sub

    '** Properties
    Public Property Project() As KNProject
        Get
            Project = m_project
        End Get
        Set(ByVal Value As KNProject)
            ' Assigning Nothing clears the project; any other value is replaced by a new KNProject
            ' carrying only the Stub of the given one, so later changes to other fields of the
            ' caller's object are not seen here.
            If Value Is Nothing Then
                m_project = Value
            Else
                m_project = New KNProject()
                m_project.Stub = Value.Stub
            End If
        End Set
    End Property

End Class
