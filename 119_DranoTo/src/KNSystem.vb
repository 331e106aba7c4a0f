Imports System.IO

''' <summary>
''' The DM client seen from outside DranoTo: the start-up registry of the Startup module (client,
''' projects, types, statuses, linkers, actions, repository, current user) and the product's
''' settings. Instances share the module's state.
''' </summary>
<CLSCompliant(True)> _
Public Class KNSystem

    Private Shared s_localRoot As String

    ''' <summary>The ID that objects carry until the database gives them one.</summary>
    Public Shared ReadOnly Property UnassignedDBID() As String
        Get
            Return UNASSIGNED_ID
        End Get
    End Property

    Public ReadOnly Property UnassignedId() As String
        Get
            Return UNASSIGNED_ID
        End Get
    End Property

    Public Shared ReadOnly Property ProductLongTitle() As String
        Get
            Return GetLocalizedString("ProductTitleLong")
        End Get
    End Property

    Public Shared ReadOnly Property ProductShortTitle() As String
        Get
            Return GetLocalizedString("ProductTitleShort")
        End Get
    End Property

    ''' <summary>The culture of the texts; set it before the first text is read.</summary>
    Public Shared Property CultureCode() As String
        Get
            If String.IsNullOrEmpty(g_cultureCode) Then Return Globalization.CultureInfo.CurrentUICulture.Name
            Return g_cultureCode
        End Get
        Set(ByVal value As String)
            g_cultureCode = value
        End Set
    End Property

    ''' <summary>
    ''' The product's installation folder, the one that holds DranoTo and its Linkers, Actions,
    ''' icons, Data, Filters, Containers and Displays folders.
    ''' </summary>
    Public Shared Function GetEvsatorPath() As String
        ' CodeBase, not Location: a shadow-copied assembly still names its installation folder.
        Return Path.GetDirectoryName(New Uri(GetType(KNSystem).Assembly.CodeBase).LocalPath)
    End Function

    Public Shared Property DefaultLegacyObjectType() As KNLegacyObjectType
        Get
            Return g_defaultKNLegacyObjectType
        End Get
        Set(ByVal value As KNLegacyObjectType)
            g_defaultKNLegacyObjectType = value
        End Set
    End Property

    ''' <summary>The document attribute types that the server knows (NorteVo.DocumentAttributeType).</summary>
    Public Shared Function GetDocumentAttributeTypes() As ArrayList
        Return g_documentAttrTypes
    End Function

    Public Shared Function GetDocumentAttributeType(ByVal in_name As String) As Object
        For Each attrType As Object In g_documentAttrTypes
            If attrType.name = in_name Then Return attrType
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Root of the local copies of the projects: the working directory of the DMS client
    ''' (DMS_WORKDIR, else dms_work in the user's home folder) unless it is set.
    ''' </summary>
    Public Property LocalRoot() As String
        Get
            If s_localRoot Is Nothing Then
                s_localRoot = Environment.GetEnvironmentVariable("DMS_WORKDIR")
                If String.IsNullOrEmpty(s_localRoot) Then
                    s_localRoot = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "dms_work")
                End If
            End If
            Return s_localRoot
        End Get
        Set(ByVal value As String)
            s_localRoot = value
        End Set
    End Property

    Public ReadOnly Property MachineName() As String
        Get
            Return Environment.MachineName
        End Get
    End Property

    ''' <summary>Address of the DM server of the login, written into exported design maps.</summary>
    Public ReadOnly Property ServerUrl() As String
        Get
            If g_logInfo Is Nothing Then Return ""
            Return g_logInfo.ServerAddress
        End Get
    End Property

    Public Property PollingInterval() As Integer
        Get
            Return g_pollingInterval
        End Get
        Set(ByVal value As Integer)
            g_pollingInterval = value
        End Set
    End Property

    ''' <summary>Minutes between automatic saves of an edited design map; 0 for none.</summary>
    Public Property AutoSaveInterval() As Integer
        Get
            Return g_autoSaveInterval
        End Get
        Set(ByVal value As Integer)
            g_autoSaveInterval = value
        End Set
    End Property

    Public Property Repository() As Repository
        Get
            Return g_repository
        End Get
        Set(ByVal value As Repository)
            g_repository = value
        End Set
    End Property

    Public Property CurrentUser() As KNUser
        Get
            Return g_currentUser
        End Get
        Set(ByVal value As KNUser)
            g_currentUser = value
        End Set
    End Property

    Public Function GetCurrentUser() As KNUser
        Return g_currentUser
    End Function

    ''' <summary>Connects the client to the DM database of the active datasource.</summary>
    Public Sub InitializeClient()
        g_client().Initilize()
    End Sub

    ''' <summary>
    ''' Connects a local client: it keeps the addresses and the user's credentials and connects to
    ''' the DM database like InitializeClient.
    ''' </summary>
    Public Sub InitializeLocalClient(ByVal in_localAddress As String, ByVal in_serverAddress As String, ByVal in_pdmAddress As String, ByVal in_userName As String, ByVal in_password As String)
        g_logInfo = New LoginInfo
        g_logInfo.LocalAddress = in_localAddress
        g_logInfo.ServerAddress = in_serverAddress
        g_logInfo.PDMAddress = in_pdmAddress
        g_logInfo.Name = in_userName
        g_logInfo.Password = in_password
        g_password = in_password
        g_localClient = g_client()
        g_localClient.Initilize()
    End Sub

    Public Function GetClient() As KNClient
        Return g_client()
    End Function

    Public Function GetProjects() As KNProjects
        Return g_projects()
    End Function

    Public Function GetLinkTypes() As KNLinkTypes
        Return g_linkTypes()
    End Function

    Public Function GetDefaultLinkTypes() As KNDefaultLinkTypes
        Return g_defaultLinkTypes()
    End Function

    Public Function GetNodeTypes() As KNNodeTypes
        Return g_nodeTypes()
    End Function

    Public Function GetStatuses() As KNStatuses
        Return g_statuses()
    End Function

    Public Function GetApplicationLinkers() As ApplicationLinkers
        Return g_applicationLinkers()
    End Function

    Public Function GetActions() As Actions
        Return g_actions()
    End Function

    Public Function GetNodeCache() As KNNodeCache
        Return g_nodeCache
    End Function

    Public Function GetCPMTree() As KNCPMTree
        Return g_cpmTree()
    End Function

    Public Function GetFilters() As KNFilters
        Return g_filters()
    End Function

    Friend Function GetLinkLogs() As KNLinkLogs
        Return g_linkLogs()
    End Function

End Class

''' <summary>Settings of the DM client kept for the session.</summary>
Public Class KNSystemSetting
End Class

''' <summary>What a login names: the user, the password and the addresses of the servers.</summary>
Public Class LoginInfo
    Public Name As String
    Public Password As String
    Public LocalAddress As String = ""
    Public ServerAddress As String
    Public PDMAddress As String
End Class

''' <summary>A user of the repository.</summary>
<CLSCompliant(True)> _
Public Class KNUser
    Public ID As String
    Public Name As String
    Public Email As String

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class

''' <summary>The users, looked up through the repository and kept once found.</summary>
<CLSCompliant(True)> _
Public Class KNUsers
    Inherits CollectionBase

    Public Shared Function GetCurrentUser() As KNUser
        Return g_currentUser
    End Function

    Public Function GetUserByID(ByVal in_id As String) As KNUser
        For Each user As KNUser In List
            If user.ID = in_id Then Return user
        Next
        If g_repository Is Nothing Then Return Nothing
        Dim found As KNUser = g_repository.GetUserById(in_id)
        If found IsNot Nothing Then List.Add(found)
        Return found
    End Function

    Public Function GetUser(ByVal in_name As String) As KNUser
        For Each user As KNUser In List
            If user.Name = in_name Then Return user
        Next
        If g_repository Is Nothing Then Return Nothing
        Dim found As KNUser = g_repository.GetUserByName(in_name)
        If found IsNot Nothing Then List.Add(found)
        Return found
    End Function
End Class

''' <summary>The repositories of the session; the default one is the repository set on KNSystem.</summary>
Public Class KNRepositories
    Public Function GetDefaultRepository() As Repository
        Return g_repository
    End Function
End Class

''' <summary>A block status, with its icons from the installation's icons\Status folder.</summary>
<CLSCompliant(True)> _
Public Class KNStatus
    Public ID As String = ""
    Public DisplayName As String
    Private m_pictureName As String
    Private m_picture As Image
    Private m_blockPicture As Image

    Friend Property Stub() As NorteVo.NodeStatus
        Get
            Dim st As New NorteVo.NodeStatus
            st.name = DisplayName
            st.pictureName = PictureName
            Return st
        End Get
        Set(ByVal value As NorteVo.NodeStatus)
            DisplayName = value.name
            PictureName = value.pictureName
        End Set
    End Property

    ''' <summary>The blank status: blocks without a status.</summary>
    Public ReadOnly Property IsNone() As Boolean
        Get
            Return String.IsNullOrEmpty(ID)
        End Get
    End Property

    ''' <summary>
    ''' Setting the name loads "&lt;name&gt;.png" as the picture and "b.&lt;name&gt;.png" as the
    ''' block picture from icons\Status; a missing file leaves that image Nothing.
    ''' </summary>
    Public Property PictureName() As String
        Get
            Return m_pictureName
        End Get
        Set(ByVal value As String)
            m_pictureName = value
            m_picture = Nothing
            m_blockPicture = Nothing
            If String.IsNullOrEmpty(value) Then Return
            Dim dir As String = KNSystem.GetEvsatorPath() & "\icons\Status\"
            If File.Exists(dir & value & ".png") Then m_picture = Image.FromFile(dir & value & ".png")
            If File.Exists(dir & "b." & value & ".png") Then m_blockPicture = Image.FromFile(dir & "b." & value & ".png")
        End Set
    End Property

    Public ReadOnly Property Picture() As Image
        Get
            Return m_picture
        End Get
    End Property

    ''' <summary>Where the status picture goes on a block: in place of the block's picture, right of it or behind it.</summary>
    Public Enum PictureStatusType
        Node
        PicStatusRight
        PicStatusBehind
    End Enum

    Public PictureStatus As PictureStatusType = PictureStatusType.PicStatusRight

    Public ReadOnly Property BlockPicture() As Image
        Get
            Return m_blockPicture
        End Get
    End Property

    ''' <summary>The actions set on this status for the event type.</summary>
    Public Function GetActions(ByVal in_eventType As String) As ArrayList
        Return g_system.GetActions().GetActionsForStatus(ID, in_eventType)
    End Function

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
End Class

''' <summary>The block statuses of the server, loaded when created.</summary>
<CLSCompliant(True)> _
Public Class KNStatuses
    Inherits CollectionBase

    Public Sub New()
        Reload()
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As KNStatus
        Get
            Return DirectCast(List(index), KNStatus)
        End Get
    End Property

    Public Sub Reload()
        List.Clear()
        Dim statuses() As KNStatus = g_client().GetNodeStatuses()
        If statuses Is Nothing Then Return
        For Each st As KNStatus In statuses
            List.Add(st)
        Next
    End Sub

    Public Function GetStatus(ByVal in_id As String) As KNStatus
        For Each st As KNStatus In List
            If st.ID = in_id Then Return st
        Next
        Return Nothing
    End Function

    Public Function GetStatusByName(ByVal in_name As String) As KNStatus
        For Each st As KNStatus In List
            If st.DisplayName = in_name Then Return st
        Next
        Return Nothing
    End Function

    ''' <summary>Adds the status on the server, then to the list; Nothing when the server refuses it.</summary>
    Public Function Add(ByVal in_status As KNStatus) As KNStatus
        Dim added As KNStatus = g_client().AddNodeStatus(in_status)
        If added IsNot Nothing Then List.Add(added)
        Return added
    End Function
End Class
