' Holds application-wide state and helpers. These include global object references, display DPI
' values, and a lazily created localized resource manager. Message-box wrappers look up text by
' numeric or named key and show it under the product title. Smaller helpers build thumbnails,
' create labelled duplicate links and hash IDs. ViewOnlyGroup is a group node that always reports
' itself as view-only, refuses new children and edits, and draws itself according to its display
' status: collapsed as a cyan box with a face bitmap, expanded as a shadowed frame, and ungrouped
' as hidden.
Imports Lassalle.Flow

''' <summary>
''' The g_ references start as Nothing, and nothing in this module assigns them, so they must be set
''' before use.
''' </summary>
Friend Module PublicShare
    Public g_system As DranoTo.KNSystem
    Public g_linkTypes As DranoTo.KNLinkTypes
    Public g_nodeTypes As DranoTo.KNNodeTypes
    Public g_statuses As DranoTo.KNStatuses
    Public g_nodeCache As DranoTo.KNNodeCache
    Public g_projects As DranoTo.KNProjects
    Public g_Users As DranoTo.KNUsers
    Public ID_DM_VIEWER As String = "ID_DM_VIEWER"

    Friend g_resourceManager As WelriLia.VTolerantResourceManager
    Public g_DpiX As Integer
    Public g_DpiY As Integer

    ''' <summary>
    ''' The manager is created on the first call and reused afterwards. The culture is applied only
    ''' at creation, so a later change to CultureCode has no effect unless g_resourceManager is
    ''' reset to Nothing.
    ''' </summary>
    Public Function LocalizedResourceManager() As WelriLia.VTolerantResourceManager
        ' If there in no resource manager loaded...
        If g_resourceManager Is Nothing Then
            ' Load resource
            g_resourceManager = New WelriLia.VTolerantResourceManager(
                "ObteNix.ProjectResources",
                "ObteNix.ProjectResources",
                System.Reflection.Assembly.GetExecutingAssembly)
            g_resourceManager.SetCulture(DranoTo.KNSystem.CultureCode)
        End If

        Return g_resourceManager
    End Function


    ''' <summary>
    ''' Going through LocalizedResourceManager means the first lookup also loads the resources.
    ''' </summary>
    Public Function GetLocalizedString(ByVal in_name As String) As String
        Return LocalizedResourceManager.GetLocalizedString(in_name)
    End Function

    ''' <summary>
    ''' A numeric id becomes a key with a "str" prefix, so 1203 looks up "str1203". The box shows
    ''' only the default OK button, with the product title as caption.
    ''' </summary>
    Public Function KNMsgBox(ByVal msgID As Long) As MsgBoxResult
        Return MsgBox(GetLocalizedString("str" & msgID), , DranoTo.KNSystem.ProductLongTitle)
    End Function
    ''' <summary>
    ''' The arguments fill the {0}, {1} placeholders of the localized text through String.Format. A
    ''' placeholder with no matching argument raises a FormatException.
    ''' </summary>
    Public Function KNMsgBox(ByVal msgID As Long, ByVal ParamArray argc() As Object) As MsgBoxResult
        Return MsgBox(String.Format(GetLocalizedString("str" & msgID), argc), , DranoTo.KNSystem.ProductLongTitle)
    End Function
    ''' <summary>
    ''' The returned MsgBoxResult reports which of the requested buttons was pressed.
    ''' </summary>
    Public Function KNMsgBox(ByVal msgID As Long, ByVal buttons As MsgBoxStyle) As MsgBoxResult
        Return MsgBox(GetLocalizedString("str" & msgID), buttons, DranoTo.KNSystem.ProductLongTitle)
    End Function
    Public Function KNMsgBox(ByVal msgID As Long, ByVal buttons As MsgBoxStyle, ByVal ParamArray argc() As Object) As MsgBoxResult
        Return MsgBox(String.Format(GetLocalizedString("str" & msgID), argc), buttons, DranoTo.KNSystem.ProductLongTitle)
    End Function
    ''' <summary>
    ''' String ids are used as the resource key as they are, with no prefix added.
    ''' </summary>
    Public Function KNMsgBox(ByVal msgID As String) As MsgBoxResult
        Return MsgBox(GetLocalizedString(msgID), , DranoTo.KNSystem.ProductLongTitle)
    End Function
    Public Function KNMsgBox(ByVal msgID As String, ByVal ParamArray argc() As Object) As MsgBoxResult
        Return MsgBox(String.Format(GetLocalizedString(msgID), argc), , DranoTo.KNSystem.ProductLongTitle)
    End Function
    Public Function KNMsgBox(ByVal msgID As String, ByVal buttons As MsgBoxStyle, ByVal ParamArray argc() As Object) As MsgBoxResult
        Return MsgBox(String.Format(GetLocalizedString(msgID), argc), buttons, DranoTo.KNSystem.ProductLongTitle)
    End Function

    ''' <summary>
    ''' The serial is String.GetHashCode widened to Long, so it stays within the Integer range and
    ''' distinct ids can share a serial. A Nothing id throws.
    ''' </summary>
    Public Function GetIDSerial(ByVal in_ID As String) As Long
        Return in_ID.GetHashCode
    End Function

    ''' <summary>
    ''' A new KNUsers instance is created on every call before the lookup.
    ''' </summary>
    Public Function GetUserbyId(ByVal in_UserId As String) As DranoTo.KNUser
        Return New DranoTo.KNUsers().GetUserByID(in_UserId)
    End Function

    ''' <summary>
    ''' l holds the tick count of the last reset, and m the tick count of the latest DebugTimer
    ''' call.
    ''' </summary>
    Private l, m As Long
    ''' <summary>
    ''' Link direction depends on in_org's group. Without a group the link runs in_org to in_dst;
    ''' otherwise it is reversed, so a grouped in_org becomes the destination. The link is drawn,
    ''' then labelled with the localized "strDuplicated" text.
    ''' </summary>
    Public Function AddDuplicateLink(ByVal in_org As KNGNode, ByVal in_dst As KNGNode) As KNGLink
        Dim ln As KNGLink

        If in_org.Group Is Nothing Then
            ln = New KNGLink(in_org, in_dst)
        Else
            ln = New KNGLink(in_dst, in_org)
        End If

        ln.Draw()
        ln.Text = GetLocalizedString("strDuplicated")

        Return ln
    End Function

    ''' <summary>
    ''' Only the origin's OutLinks list is changed.
    ''' </summary>
    Private Sub RemoveDuplicateLink(ByVal in_Link As KNGLink)
        in_Link.Org.OutLinks.Remove(in_Link)
    End Sub

    ''' <summary>
    ''' A reset sets both counters to now; every call, reset or not, moves m to now. in_msg is not
    ''' read.
    ''' </summary>
    Public Sub DebugTimer(ByVal in_msg As String, Optional ByVal in_Reset As Boolean = False)
        If in_Reset Then
            l = Now().Ticks
            m = l
        End If
        m = Now().Ticks
    End Sub

    ''' <summary>
    ''' Scales the image to fit the requested box, keeping its aspect ratio. A 200x100 image asked
    ''' for at 64x64 gives y = 64 * (100 / 200) = 32 and x = 64. The result is always the full
    ''' requested size, with the image drawn from the top-left corner. in_Image must be a Bitmap or
    ''' the cast throws.
    ''' </summary>
    Public Function GetThumbnail(ByVal in_Image As Image, ByVal in_Size As Size) As Bitmap
        Dim y As Integer = in_Size.Height
        Dim x As Integer = in_Size.Width

        Dim bmp As Bitmap
        Dim gp As Drawing.Graphics
        ' The top-left pixel's colour is taken as the background to make transparent.
        Dim clrTrans As Color = CType(in_Image, Bitmap).GetPixel(0, 0)

        If in_Image.Width > in_Image.Height Then
            y = y * (in_Image.Height / (in_Image.Width))
        Else
            x = x * (in_Image.Width / (in_Image.Height))
        End If

        bmp = New Bitmap(in_Size.Width, in_Size.Height)
        gp = Drawing.Graphics.FromImage(bmp)
        ' The image is scaled to fit the requested size, keeping its aspect ratio.
        gp.DrawImage(in_Image, 0, 0, x, y)
        gp.Dispose()
        ' Every pixel of the corner colour becomes transparent in the returned bitmap.
        bmp.MakeTransparent(clrTrans)
        Return bmp
    End Function

    ''' <summary>
    ''' Matches the Image.GetThumbnailImageAbort delegate shape, where returning False means the
    ''' thumbnail work is not aborted.
    ''' </summary>
    Public Function ThumbnailCallback() As Boolean
        Return False
    End Function

End Module

''' <summary>
''' Hidden from COM. The group is fixed as view-only, and its ID comes from m_GroupID rather than
''' from the base group.
''' </summary>
<Runtime.InteropServices.ComVisible(False)> _
 Public Class ViewOnlyGroup
    Inherits KNGGroup
    Private m_name As String
    Private m_GroupID As String
    Private m_ownerDesignMapId As String

    Public Property OwnerKDMId As String
        Get
            Return m_ownerDesignMapId
        End Get
        Set(ByVal value As String)
            m_ownerDesignMapId = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return m_name
        End Get
        Set(ByVal value As String)
            m_name = value
        End Set
    End Property

    ''' <summary>
    ''' Always True; the setter ignores the value.
    ''' </summary>
    Public Overrides Property OnlyForView As Boolean
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Allows expand, collapse and ungroup, but refuses new children, release and editing. It
    ''' starts expanded with a plain white block, black text and a 1-pixel solid border.
    ''' </summary>
    Public Sub New(ByVal in_graph As ObteNix)
        MyBase.New(in_graph)
        m_canAddChildren = False
        m_canExpand = True
        m_canUngroup = True
        m_canCollapse = True
        m_canRelease = False
        m_canEdit = False
        m_OnlyForView = True
        m_NodeDisplay = New DranoTo.KNNodeDisplayProperty(Nothing)
        m_NodeDisplay.BlockColor = Color.White
        m_NodeDisplay.BorderWidth = 1
        m_NodeDisplay.TextColor = Color.Black
        m_NodeDisplay.BorderDashStyle = Drawing2D.DashStyle.Solid
        m_displayStatus = EnumDisPlayStatus.ExpandedGroup
    End Sub
    ''' <summary>
    ''' Only redraws. Since nothing is assigned to the result, the function returns the enum's
    ''' default value.
    ''' </summary>
    Public Overrides Function SetDisPlayStatus() As EnumDisPlayStatus
        Draw()
    End Function

    ''' <summary>
    ''' Text and tooltip are set from m_name for every status. CollapsedGroup and UngroupedGroup
    ''' finish inside the Select, unknown statuses return False, and only ExpandedGroup reaches the
    ''' shared styling below.
    ''' </summary>
    Friend Overrides Function Draw() As Boolean
        Text = m_name
        Tooltip = m_name
        Alignment = Alignment.TopCenter
        ImagePosition = Lassalle.Flow.ImagePosition.TopCenter

        Select Case m_displayStatus
            Case EnumDisPlayStatus.CollapsedGroup
                hidden = False		' Lassalle.Flow.Item property
                Selectable = True	' Lassalle.Flow.Item property
                ' A collapsed group can be dragged only while the owning ObteNix is in manual
                ' edit.
                If m_ObteNix.ManualEdit Then
                    XMoveable = True	' Lassalle.Flow.Item property	
                    YMoveable = True	' Lassalle.Flow.Item property
                Else
                    XMoveable = False
                    YMoveable = False
                End If
                Shape.Style = ShapeStyle.Rounded	' Lassalle.Flow.Item property
                TextMargin = New Size(4, 32)      ' Lassalle.Flow.Item property
                Shadow.Style = ShadowStyle.None  ' Lassalle.Flow.Item property
                Alignment = Alignment.TopCenter	' Lassalle.Flow.Item property
                FillColor = Color.LightCyan
                DrawColor = Color.LightGray
                DisplayProperty.BorderColor = DrawColor
                DisplayProperty.BlockColor = FillColor

                Dim bmp As Bitmap = GetNodeFace()
                If Not bmp Is Nothing Then
                    ' An index of 0 or less counts as unassigned, so the face is added to the
                    ' AddFlow image list. Otherwise the existing slot is replaced, so repeated
                    ' draws don't grow the list.
                    If ImageIndex <= 0 Then
                        ImageIndex = AddFlow.Images.Add(bmp)
                    Else
                        Dim img As New Lassalle.Flow.FlowImage(bmp)
                        AddFlow.Images(ImageIndex) = img
                    End If
                Else
                    ImageIndex = -1
                End If

                Return True
            ' VB cases don't fall through, so this empty case skips the ungrouped branch and
            ' continues after the Select.
            Case EnumDisPlayStatus.ExpandedGroup
            Case EnumDisPlayStatus.UngroupedGroup
                hidden = True		' Lassalle.Flow.Item property
                Selectable = False	' Lassalle.Flow.Item property
                Return True
            Case Else
                Return False
        End Select

        ' Expanded groups get a movable, shadowed frame with top-left text and no image.
        hidden = False		' Lassalle.Flow.Item property
        Selectable = True	' Lassalle.Flow.Item property

        Shape.Style = ShapeStyle.Rounded	' Lassalle.Flow.Item property
        Gradient = False
        FillColor = Color.LightCyan
        DrawColor = Color.LightGray

        DisplayProperty.BorderColor = DrawColor
        DisplayProperty.BlockColor = FillColor
        XMoveable = True	' Lassalle.Flow.Item property	
        YMoveable = True	' Lassalle.Flow.Item property
        Alignment = Alignment.TopLeft	' Lassalle.Flow.Item property
        TextMargin = New Size(0, 0)      ' Lassalle.Flow.Item property
        Shadow.Style = ShadowStyle.Simple   ' Lassalle.Flow.Item property
        Shadow.Size = New Size(7, 7)        ' Lassalle.Flow.Item property
        Shadow.Color = Color.LightGray
        ImageIndex = -1
        Return True
    End Function

    ''' <summary>
    ''' Expanded groups use the base face as it is. Other statuses draw bmpDesignMap 4 pixels from
    ''' the left, with its bottom 2 pixels above the inner bottom edge, since p stays 0. For a
    ''' height of 60 and a 16-pixel icon, h = 56 and y = 56 - 16 - 0 - 2 = 38.
    ''' </summary>
    Protected Overrides Function GetNodeFace() As Bitmap
        Dim p As Integer
        If Me.DisplayStatus = EnumDisPlayStatus.ExpandedGroup Then
            Return MyBase.GetNodeFace()
        Else
            'Collapsed
            Dim W As Integer = Size.Width - 4
            Dim h As Integer = Size.Height - 4
            Dim bmp As Bitmap = MyBase.GetNodeFace()

            If bmp Is Nothing Then
                bmp = New Bitmap(W, h)
                If bmp Is Nothing Then
                    Return Nothing
                End If
            End If
            Dim g As Graphics = Graphics.FromImage(bmp)
            g.DrawImage(bmpDesignMap, 4, h - bmpDesignMap.Height - p - 2, bmpDesignMap.Width, bmpDesignMap.Height)
            g.Dispose()
            Return bmp
        End If

    End Function
    ''' <summary>
    ''' Returns the same field as GroupID, so setting GroupID also changes ID.
    ''' </summary>
    Public Overrides ReadOnly Property ID() As String
        Get
            Return m_GroupID
        End Get
    End Property
    Public Property GroupID() As String
        Get
            Return m_GroupID
        End Get
        Set(ByVal Value As String)
            m_GroupID = Value
        End Set
    End Property

End Class
