' Holds shared application state and helpers: global settings, lazily created service objects,
' localized message and input dialogs, name validation, link de-duplication, control-character
' stripping and conversion of numeric strings to and from US formatting. Most service objects sit
' in private fields reached through g_ functions that build the object on the first call and
' return that same object afterwards. The dialog helpers go through GetLocalizedString, which goes
' through LocalizedResourceManager, so the resource manager and its culture are fixed the first
' time any localized text is fetched.
Option Strict Off
Option Explicit On

Module Startup

    ''' <summary>
    ''' Several members share a value (ManageProject and SelectProject are 1120,
    ''' AssociateNewDesignMap and SelectDesignMap are 3100, and the two access-control entries are
    ''' 1480), so converting one of these numbers back to a name cannot tell which member was meant.
    ''' </summary>
    Public Enum KNHelpID
        AssignParameter = 2110
        ConfirmParameter = 2400
        ManageCommonPractice = 9000
        AssociateNewDesignMap = 3100
        Login = 1100
        NamingScheme = 70
        ManageProject = 1120
        SelectContainer = 90
        SelectParameter = 100
        SelectProject = 1120
        SelectDesignMap = 3100
        DesignMapAccessControl = 1480
        ProjectAccessControl = 1480
    End Enum


    Public Const MAX_CONTAINER_NAME As Integer = 30
    Public Const MAX_PROJECT_NAME As Integer = 50
    Public Const MAX_DM_NAME As Integer = 36
    ''' <summary>
    ''' SWP_NOMOVE and SWP_NOSIZE are the Win32 SetWindowPos flags that keep the current position
    ''' and size. HWND_TOPMOST and HWND_NOTOPMOST are the insert-after values used by
    ''' SetTopMostWindow.
    ''' </summary>
    Public Const SWP_NOMOVE As Integer = &H2
    Public Const SWP_NOSIZE As Integer = &H1
    Public Const FLAGS As Boolean = True
    Public Const HWND_TOPMOST As Integer = -1
    Public Const HWND_NOTOPMOST As Integer = -2
    Public Const DIRECTION_IN As Integer = 1
    Public Const DIRECTION_OUT As Integer = 2
    Public Const DIRECTION_BOTH As Integer = 3

    Public g_system As New KNSystem
    Public g_currentUser As New KNUser
    Private m_client As KNClient
    Private m_projects As KNProjects

    Public g_localClient As KNClient

    Public g_nodeCache As New KNNodeCache
    Public g_documentAttrTypes As New ArrayList
    Public g_systemSetting As New KNSystemSetting
    Public g_defaultKNLegacyObjectType As KNLegacyObjectType = Nothing
    ''' <summary>
    ''' Both intervals stay at -1 until something assigns them.
    ''' </summary>
    Public g_pollingInterval As Integer = -1
    Public g_cultureCode As String
    Public g_autoSaveInterval As Integer = -1

    Private m_resMan As WelriLia.VTolerantResourceManager
    Public g_status As KNStatusReport = New KNStatusReport()

    Private m_cpmTree As KNCPMTree
    Private m_applicationLinkers As ApplicationLinkers
    Private m_actions As Actions
    Private m_users As KNUsers
    Private m_repositories As KNRepositories
    Private m_linkTypes As KNLinkTypes
    Private m_defaultLinkTypes As KNDefaultLinkTypes
    Private m_nodeTypes As KNNodeTypes
    Private m_statuses As KNStatuses
    Private m_filters As KNFilters
    Public m_units As KNUnits
    Private m_linkLogs As KNLinkLogs

    Public g_propertyBag As Hashtable
    Public g_repository As Repository
    Public g_password As String
    Public g_lists As ArrayList
    Friend g_logInfo As LoginInfo
    Friend g_loginInfo As String = "KNLoginInfo"
    Friend g_tcpChannel As System.Runtime.Remoting.Channels.Tcp.TcpChannel

    ''' <summary>
    ''' Created on the first call and cached in m_client, so every caller shares one instance. The
    ''' other g_ functions below follow the same pattern, each with its own field.
    ''' </summary>
    Public Function g_client() As KNClient
        If m_client Is Nothing Then
            m_client = New KNClient
        End If
        g_client = m_client
    End Function


    Public Function g_projects() As KNProjects
        If m_projects Is Nothing Then
            m_projects = New KNProjects
        End If
        g_projects = m_projects
    End Function

    ''' <summary>
    ''' The culture is read from KNSystem.CultureCode only once, when the manager is first built.
    ''' Because the instance is cached, a later change to the culture code does not reach it.
    ''' </summary>
    Public Function LocalizedResourceManager() As WelriLia.VTolerantResourceManager
        If m_resMan Is Nothing Then
            m_resMan = New WelriLia.VTolerantResourceManager("DranoTo.LocalizedStrings", _
                                                           "DranoTo.LocalizedStrings", _
                                                           System.Reflection.Assembly.GetExecutingAssembly)
            m_resMan.SetCulture(KNSystem.CultureCode)
        End If
        LocalizedResourceManager = m_resMan
    End Function


    Public Function g_cpmTree() As KNCPMTree
        If m_cpmTree Is Nothing Then
            m_cpmTree = New KNCPMTree
        End If
        g_cpmTree = m_cpmTree
    End Function

    Public Function g_applicationLinkers() As ApplicationLinkers
        If m_applicationLinkers Is Nothing Then
            m_applicationLinkers = New ApplicationLinkers
        End If
        g_applicationLinkers = m_applicationLinkers
    End Function

    Public Function g_actions() As Actions
        If m_actions Is Nothing Then
            m_actions = New Actions
        End If
        g_actions = m_actions
    End Function

    Public Function g_users() As KNUsers
        If m_users Is Nothing Then
            m_users = New KNUsers
        End If
        g_users = m_users
    End Function

    Public Function g_repositories() As KNRepositories
        If m_repositories Is Nothing Then
            m_repositories = New KNRepositories
        End If
        g_repositories = m_repositories
    End Function

    Public Function g_linkTypes() As KNLinkTypes
        If m_linkTypes Is Nothing Then
            m_linkTypes = New KNLinkTypes
        End If
        g_linkTypes = m_linkTypes
    End Function

    Public Function g_defaultLinkTypes() As KNDefaultLinkTypes
        If m_defaultLinkTypes Is Nothing Then
            m_defaultLinkTypes = New KNDefaultLinkTypes
        End If
        g_defaultLinkTypes = m_defaultLinkTypes
    End Function

    Public Function g_nodeTypes() As KNNodeTypes
        If m_nodeTypes Is Nothing Then
            m_nodeTypes = New KNNodeTypes
        End If
        g_nodeTypes = m_nodeTypes
    End Function

    Public Function g_statuses() As KNStatuses
        If m_statuses Is Nothing Then
            m_statuses = New KNStatuses
        End If
        g_statuses = m_statuses
    End Function

    Public Function g_filters() As KNFilters
        If m_filters Is Nothing Then
            m_filters = New KNFilters
        End If
        g_filters = m_filters
    End Function

    Public Function g_linkLogs() As KNLinkLogs
        If m_linkLogs Is Nothing Then
            m_linkLogs = New KNLinkLogs
        End If
        g_linkLogs = m_linkLogs
    End Function

    Public Function g_units() As KNUnits
        If m_units Is Nothing Then
            m_units = New KNUnits
        End If
        g_units = m_units
    End Function

    ''' <summary>
    ''' Because SWP_NOMOVE Or SWP_NOSIZE is passed, the zero position and size arguments are ignored
    ''' and only the Z-order changes. The result is whatever SetWindowPos returns.
    ''' </summary>
    Public Function SetTopMostWindow(ByRef in_hwnd As Integer, ByRef in_topMost As Boolean) As Integer
        If in_topMost = True Then
            'set window always on top
            SetTopMostWindow = NativeMethods.SetWindowPos(in_hwnd, HWND_TOPMOST, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE)
        Else
            SetTopMostWindow = NativeMethods.SetWindowPos(in_hwnd, HWND_NOTOPMOST, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE)
        End If
    End Function

    Public Const UNASSIGNED_ID As String = "KNDB0"
    Public Const ROOT_STORE_ID As String = "INI0"
    Public Const FILTER_ALL As String = "SYS0"
    Public Const SYSTEM_MAP As String = "SYS1"
    Public Const EMPTY_STORE_ID As String = ""
    Public Const DESIGNMAP_EXT As String = "dmx"
    Public Const INVALID_NAME_CHAR As String = "/:*?" & Chr(34) & "<>|\"

    ''' <summary>
    ''' Rejects a name that contains any character from INVALID_NAME_CHAR, stopping at the first one
    ''' found. It also rejects a name that ends in a period, so "Plan A" passes while "Plan." and
    ''' "A/B" fail.
    ''' </summary>
    Public Function IsStringValidName(ByRef in_str As String) As Boolean
        IsStringValidName = True
        For iIdx As Integer = 0 To INVALID_NAME_CHAR.Length - 1
            If in_str.IndexOf(INVALID_NAME_CHAR.Substring(iIdx, 1)) >= 0 Then
                IsStringValidName = False
                Exit Function
            End If
        Next
        If in_str <> EMPTY_STORE_ID AndAlso in_str.Substring(in_str.Length - 1) = "." Then
            IsStringValidName = False
        End If
    End Function


    Public Enum RuleType
        KNProject = 1
        KNDesigMap = 2
        KNBlock = 3
        KNFolder = 4
        KNLink = 5
    End Enum

    ''' <summary>
    ''' A code of zero means success; any other value shows the repository's last error text in a
    ''' critical message box.
    ''' </summary>
    Public Sub ShowRepositoryErrorIfExist(ByRef in_res As Repository, ByRef in_code As Integer)
        If in_code <> 0 Then
            MsgBox(in_res.GetLastError, MsgBoxStyle.Critical, KNSystem.ProductLongTitle)
        End If
    End Sub

    Public Function GetLocalizedString(ByVal in_name As String) As String
        GetLocalizedString = LocalizedResourceManager.GetLocalizedString(in_name)
    End Function

    Public Function KNMsgBox(ByVal msgID As String) As MsgBoxResult
        KNMsgBox = MsgBox(GetLocalizedString(msgID), MsgBoxStyle.OkOnly, KNSystem.ProductLongTitle)
    End Function

    ''' <summary>
    ''' A call with only an ID and a MsgBoxStyle binds to this overload rather than the ParamArray
    ''' one. The style therefore sets the buttons instead of being formatted into the text.
    ''' </summary>
    Public Function KNMsgBox(ByVal msgID As String, ByVal buttons As MsgBoxStyle) As MsgBoxResult
        KNMsgBox = MsgBox(GetLocalizedString(msgID), buttons, KNSystem.ProductLongTitle)
    End Function

    ''' <summary>
    ''' The localized text is used as a format string whose {0}, {1} placeholders are filled from
    ''' argc. A placeholder beyond the arguments given makes String.Format throw a FormatException.
    ''' </summary>
    Public Function KNMsgBox(ByVal msgID As String, ByVal ParamArray argc() As Object) As MsgBoxResult
        Dim messageString As String

        messageString = GetLocalizedString(msgID)
        messageString = String.Format(messageString, argc)
        KNMsgBox = MsgBox(messageString, MsgBoxStyle.OkOnly, KNSystem.ProductLongTitle)
    End Function

    Public Function KNMsgBox(ByVal msgID As String, ByVal buttons As MsgBoxStyle, ByVal ParamArray argc() As Object) As MsgBoxResult
        Dim messageString As String

        messageString = GetLocalizedString(msgID)
        messageString = String.Format(messageString, argc)

        KNMsgBox = MsgBox(messageString, buttons, KNSystem.ProductLongTitle)
    End Function

    Public Function KNInputBox(ByVal msgID As String) As String
        KNInputBox = InputBox(GetLocalizedString(msgID), KNSystem.ProductLongTitle)
    End Function

    Public Function KNInputBox(ByVal msgID As String, ByRef defValue As String) As String
        KNInputBox = InputBox(GetLocalizedString(msgID), KNSystem.ProductLongTitle, defValue)
    End Function

    ''' <summary>
    ''' Matches on the key fromNodeID &amp; "." &amp; toNodeID and returns the first match, or
    ''' Nothing if none matches. A link from "N1" to "N2" has the key "N1.N2".
    ''' </summary>
    Private Function FindLinkByKey(ByVal in_col As ArrayList, ByVal in_key As String) As KNLink
        For Each existing As KNLink In in_col
            If existing.Stub.fromNodeID & "." & existing.Stub.toNodeID = in_key Then
                Return existing
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds KNLink wrappers while dropping repeats: a link is skipped if a link with the same
    ''' endpoints in either direction is already in the list. Of N1 to N2, N2 to N1 and N1 to N2
    ''' again, only the first is kept. An empty array gives an empty list because UBound is -1, and
    ''' a Nothing array makes UBound throw, which the outer Try catches, also leaving an empty list.
    ''' </summary>
    Public Function MakeLinksCollection(ByVal in_links() As NorteVo.DesignMapLink) As ArrayList
        Dim col As ArrayList

        col = New ArrayList

        Dim i As Integer
        Dim link As KNLink
        Try
            For i = 0 To UBound(in_links)
                Try
                    ' An exception during the lookup is swallowed and leaves link as Nothing, so
                    ' the entry is then treated as new.
                    link = FindLinkByKey(col, in_links(i).fromNodeID & "." & in_links(i).toNodeID)
                Catch ex As Exception

                End Try

                If link Is Nothing Then
                    Try
                        link = FindLinkByKey(col, in_links(i).toNodeID & "." & in_links(i).fromNodeID)
                    Catch ex As Exception

                    End Try
                    If link Is Nothing Then
                        Dim newLink As KNLink = New KNLink
                        newLink.Stub = in_links(i)
                        col.Add(newLink)
                    End If
                End If
                ' Reset so that a value found in this iteration cannot carry into the next
                ' iteration's lookups.
                link = Nothing
            Next

        Catch ex As Exception
        End Try
        MakeLinksCollection = col
    End Function


    Public Sub CreatLocalDirectory(ByRef in_proj As KNProject)
    End Sub

    Public Sub CleanLocalDirectory(ByRef in_project As KNProject)
    End Sub

    ''' <summary>
    ''' Clears attributes such as read-only before deleting each file, since File.Delete refuses
    ''' read-only files. It then recurses into each subdirectory before deleting it, so the folder
    ''' passed in is emptied but kept.
    ''' </summary>
    Private Sub ChangeFileAttributes(ByVal in_path As String)
        For Each file As String In System.IO.Directory.GetFiles(in_path)
            System.IO.File.SetAttributes(file, System.IO.FileAttributes.Normal)
            System.IO.File.Delete(file)
        Next

        For Each subdir As String In System.IO.Directory.GetDirectories(in_path)
            ChangeFileAttributes(subdir)
            System.IO.Directory.Delete(subdir, True)
        Next
    End Sub

    ''' <summary>
    ''' Nothing gives an empty string. Otherwise every character for which Char.IsControl is true is
    ''' dropped, so "a&lt;Tab&gt;b&lt;CR&gt;&lt;LF&gt;" becomes "ab".
    ''' </summary>
    Public Function StripControlChar(ByVal in_str As String) As String
        Dim determinedChar As String = ""
        If in_str Is Nothing Then
            StripControlChar = ""
            Exit Function
        End If
        For i As Integer = 0 To (in_str.Length - 1)
            If (Not Char.IsControl(in_str.Chars(i))) Then
                determinedChar &= in_str.Chars(i)
            End If
        Next
        StripControlChar = determinedChar
    End Function

    Public Function StripControlCharAllowNewLine(ByVal in_str As String) As String
        Dim determinedChar As String = ""
        If in_str Is Nothing Then
            StripControlCharAllowNewLine = ""
            Exit Function
        End If
        For i As Integer = 0 To (in_str.Length - 1)
            ' Keeps any non-control character, plus CR and LF as exceptions, so "a<Tab>b<CR><LF>"
            ' becomes "ab<CR><LF>".
            If (Not (Char.IsControl(in_str.Chars(i))) Or ((ControlChars.Cr = in_str.Chars(i)) Or (ControlChars.Lf = in_str.Chars(i)))) Then
                determinedChar &= in_str.Chars(i)
            End If
        Next
        StripControlCharAllowNewLine = determinedChar
    End Function

    ''' <summary>
    ''' Compares each item's id member through late binding, which Option Strict Off allows, and
    ''' returns the first match. When nothing matches, the function falls through and returns
    ''' Nothing. An item without an id member makes the late-bound call throw.
    ''' </summary>
    Public Function FindObject(ByVal in_colleaction As ArrayList, ByVal in_ID As String) As Object
        For Each anObject As Object In in_colleaction
            If anObject.id = in_ID Then
                FindObject = anObject
                Exit Function
            End If
        Next
    End Function

    ''' <summary>
    ''' IsNumeric and Double.Parse read the value in the current culture, and ToString writes it
    ''' with en-US rules. Under a culture that uses a comma as decimal separator, "1,5" becomes
    ''' "1.5". Non-numeric input, or input that fails to parse, is returned unchanged. Passing False
    ''' to CultureInfo ignores user overrides of the en-US settings.
    ''' </summary>
    Public Function ConvertToUSCultureString(ByVal in_value As String) As String
        Dim usCulture As System.Globalization.CultureInfo
        Dim retString As String

        usCulture = New System.Globalization.CultureInfo("en-US", False)
        retString = in_value
        If IsNumeric(in_value) Then
            'we should covert this number to US
            Try
                retString = Double.Parse(in_value).ToString(usCulture)
            Catch ex As Exception
            End Try
        End If
        ConvertToUSCultureString = retString
    End Function

    ''' <summary>
    ''' Works in the reverse direction: parses with en-US rules and formats in the current culture,
    ''' so "1.5" becomes "1,5" under a comma-decimal culture. Anything that fails to parse comes
    ''' back unchanged.
    ''' </summary>
    Public Function ConvertFromUSCultureString(ByVal in_value As String) As String
        Dim usCulture As System.Globalization.CultureInfo
        Dim retString As String

        usCulture = New System.Globalization.CultureInfo("en-US", False)
        retString = in_value
        Try
            retString = Double.Parse(in_value, usCulture).ToString
        Catch ex As Exception

        End Try
        ConvertFromUSCultureString = retString
    End Function


End Module
