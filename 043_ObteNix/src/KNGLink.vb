' Wraps a KNLink in a Lassalle.Flow link and decides how it is shown when its end nodes sit inside
' groups. When an end's visible group is collapsed, MapLink finds or creates a substitute link to
' the group and adds this link to the substitute's merged list through AddGLink. RemoveMapedLink
' undoes this and drops the substitute from its origin's OutLinks once its list is empty. Draw is
' the refresh entry point: it recomputes the display status when ZoomRate is -1, rebuilds the
' tooltip, redraws the substitute and greys the line by zoom. SetDisPlayStatus and SetLinkStyle
' derive visibility, arrows, text and dash style from node states, the merged list, KNLink group
' data and ObteNix view options.
Option Explicit On

Imports DranoTo


''' <summary>
''' Not visible to COM. Each instance adds itself to its origin node's OutLinks in the constructor,
''' so creating one places it in the diagram.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class KNGLink
    Inherits Lassalle.Flow.Link
    Private m_KNLink As KNLink
    ''' <summary>
    ''' When this link is a substitute, holds the links merged into it. A non-empty list marks a
    ''' multilink: it blocks deletion and switches styling and tooltips to a summary of the merged
    ''' links.
    ''' </summary>
    Private m_MultiLinks As ArrayList = New ArrayList 'store original KNLinks merged in this multilink
    Private m_Key As String
    Private m_Group As KNGGroup
    Private m_LytLength As Integer
    Private m_LayOuted As Boolean = False
    Private m_DisplayStatus As EnumDisPlayStatus = EnumDisPlayStatus.Normal
    Private m_config As Settings 'used to save the items when clone
    ''' <summary>
    ''' The substitute this link is merged into. MapLink sets it and RemoveMapedLink clears it.
    ''' </summary>
    Private m_mapLink As KNGLink
    Private m_OnlyForView As Boolean = False
    Private m_lytPoints As ArrayList = New ArrayList
    Private m_ObteNix As ObteNix
    ''' <summary>
    ''' -1 makes Draw recompute the display status. A positive value makes Draw repaint the line in
    ''' a grey that depends on the rate. 0 does neither.
    ''' </summary>
    Private m_ZoomRate As Integer = -1
    Private m_TipStay As Boolean = False 'identify this link is tipstay link
    Private m_NeedMap As Boolean = True
    Private m_NoDirection As Boolean = False
    Private m_NeedReDraw As Boolean = True
    Friend Property NeedReDraw As Boolean
        Get
            Return m_NeedReDraw
        End Get
        Set(value As Boolean)
            m_NeedReDraw = value
        End Set
    End Property
    Public Property NoDirection As Boolean
        Get
            Return m_NoDirection
        End Get
        Set(value As Boolean)
            m_NoDirection = value
        End Set
    End Property
    Friend Property NeedMap As Boolean
        Get
            Return m_NeedMap
        End Get
        Set(value As Boolean)
            m_NeedMap = value
        End Set
    End Property
    Public Property TipStay As Boolean
        Get
            Return m_TipStay
        End Get
        Set(value As Boolean)
            m_TipStay = value
        End Set
    End Property
    Public Property ZoomRate As Integer
        Get
            Return m_ZoomRate
        End Get
        Set(value As Integer)
            m_ZoomRate = value
        End Set
    End Property
    Public ReadOnly Property MapLinkSet As ArrayList
        Get
            Return m_MultiLinks
        End Get
    End Property
    Friend ReadOnly Property LytPoints As ArrayList
        Get
            Return m_lytPoints
        End Get
    End Property

    ''' <summary>
    ''' Rigid links never count as duplicates. A multilink is a duplicate only when every merged
    ''' link joins a node to itself by ID: merged links A-&gt;A and B-&gt;B give True, while A-&gt;A
    ''' and A-&gt;B give False. A plain link is a duplicate when its own ends share an ID.
    ''' </summary>
    Public ReadOnly Property IsDuplicateLink As Boolean
        Get
            If Me.Rigid = True Then
                Return False
            End If
            If m_MultiLinks Is Nothing Then
                Return False
            ElseIf m_MultiLinks.Count > 0 Then
                For Each GLink As KNGLink In m_MultiLinks
                    If GLink.Org.ID <> GLink.Dst.ID Then
                        Return False
                    End If
                Next
                Return True
            Else
                Return Me.Org.ID = Me.Dst.ID
            End If
        End Get
    End Property
    ''' <summary>
    ''' Sets both lists to Nothing, so CanDelete, SetTooltip, SetLinkStyle and RemoveGLink, which
    ''' read m_MultiLinks.Count without a check, must not run on this link afterwards.
    ''' </summary>
    Public Overridable Sub Dispose()
        If Not m_MultiLinks Is Nothing Then
            m_MultiLinks.Clear()
            m_MultiLinks = Nothing
        End If
        If Not m_lytPoints Is Nothing Then
            m_lytPoints.Clear()
            m_lytPoints = Nothing
        End If
        m_KNLink = Nothing
    End Sub

    ''' <summary>
    ''' Holds four style presets. The constructor turns highlight into red width 2, extend-in into
    ''' blue width 2 and extend-out into light green width 2, and leaves normal at the BasicSettings
    ''' defaults of gray width 1.
    ''' </summary>
    Public Class Settings
        Public Normal As New BasicSettings
        Public HighLight As New BasicSettings
        Public ExtendIn As New BasicSettings
        Public ExtendOut As New BasicSettings
        Public Sub New()
            HighLight.drawColor = Color.FromArgb(255, 255, 0, 0)
            HighLight.BorderWidth = 2
            ExtendIn.drawColor = Color.FromArgb(255, 0, 0, 255)
            ExtendIn.BorderWidth = 2
            ExtendOut.drawColor = Color.LightGreen
            ExtendOut.BorderWidth = 2
        End Sub
        ''' <summary>
        ''' Created once and shared by every caller that reads it, so changes to its members are
        ''' seen everywhere. Use Clone to get an independent copy.
        ''' </summary>
        Public Shared DefaultSettings As New Settings
        ''' <summary>
        ''' Clones each preset separately, so editing the copy's colors or widths leaves the source
        ''' unchanged.
        ''' </summary>
        Public Function Clone() As Settings
            Dim res As New Settings
            res.Normal = Normal.Clone()
            res.HighLight = HighLight.Clone()
            res.ExtendIn = ExtendIn.Clone()
            res.ExtendOut = ExtendOut.Clone()
            Return res
        End Function
        Public Class BasicSettings
            Public textColor As Color = Color.Gray
            Public drawColor As Color = Color.Gray
            Public BorderWidth As Integer = 1
            Public Textfont As Font = Global.ObteNix.ObteNix.GetDefaultLinkFont()
            Public Link As KNGLink
            ''' <summary>
            ''' Copies the colors, the width and the font reference. Link is not copied, so a clone
            ''' starts with Link set to Nothing.
            ''' </summary>
            Public Function Clone() As BasicSettings
                Dim res As New BasicSettings
                res.textColor = textColor
                res.drawColor = drawColor
                res.BorderWidth = BorderWidth
                res.Textfont = Textfont
                Return res
            End Function
        End Class

    End Class

    ''' <summary>
    ''' SetDisPlayStatus assigns every value except NeverShow. NeverShow comes only through the
    ''' DisplayStatus setter, and once set it makes Draw return False and SetDisPlayStatus keep it.
    ''' </summary>
    Public Enum EnumDisPlayStatus
        Normal = 0                      '正常状态，一个连接在一个Flow上（条件是该连接的两个节点都可视）
        Float = 1                       '浮动状态，一个连接位于多个Flow上
        Hidden = 2                      '不可视 一个连接的两个节点都不可视
        RigidLink = 3                   '关系不是连接
        NeverShow = 4                   '不显示（用于拖连接时），显示连接时使用了MODELINK
    End Enum
    ''' <summary>
    ''' Output of MidPoint. InRow is a horizontal segment and InColum a vertical one. GoDown means x
    ''' and y grow together, and GoUp means they change in opposite directions.
    ''' </summary>
    Public Enum linkDirection
        InRow = 0
        InColum = 1
        GoUp = 2
        GoDown = 3
    End Enum
    Public Property Config As Settings
        Get
            Return m_config
        End Get
        Set(value As Settings)
            m_config = value
        End Set
    End Property
    ''' <summary>
    ''' View-only links, substitutes carrying merged links and rigid links can't be deleted. Only a
    ''' plain, editable, non-rigid link returns True.
    ''' </summary>
    Public ReadOnly Property CanDelete As Boolean
        Get
            If OnlyForView Then
                Return False
            ElseIf m_MultiLinks.Count > 0 Then
                Return False
            ElseIf Me.Rigid Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    Public Property OnlyForView As Boolean
        Get
            Return m_OnlyForView
        End Get
        Set(value As Boolean)
            m_OnlyForView = value
        End Set
    End Property
    ''' <summary>
    ''' Shadows the base Org with a KNGNode cast. Code that holds the link as a Lassalle.Flow.Link
    ''' gets the base property instead.
    ''' </summary>
    Public Shadows Property Org As KNGNode
        Get
            Return DirectCast(MyBase.Org, KNGNode)
        End Get
        Set(value As KNGNode)
            MyBase.Org = value
        End Set
    End Property
    Public Shadows Property Dst As KNGNode
        Get
            Return DirectCast(MyBase.Dst, KNGNode)
        End Get
        Set(value As KNGNode)
            MyBase.Dst = value
        End Set
    End Property

    ''' <summary>
    ''' Choosing NeverShow hides the link and makes it unselectable at once. Other values are only
    ''' stored and don't restore visibility. The next SetDisPlayStatus run replaces them unless
    ''' NeverShow is set.
    ''' </summary>
    Public Property DisplayStatus As EnumDisPlayStatus
        Get
            Return m_DisplayStatus
        End Get
        Set(value As EnumDisPlayStatus)
            m_DisplayStatus = value
            If m_DisplayStatus = EnumDisPlayStatus.NeverShow Then
                Me.Hidden = True
                Me.Selectable = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds the substitute for this link: it drops any previous mapping, then chooses
    ''' group-to-node or group-to-group ends from each end's visible group and whether that group is
    ''' expanded or collapsed.
    ''' </summary>
    Public Sub MapLink()
        Dim n1 As KNGNode = Me.Org
        Dim n2 As KNGNode = Me.Dst
        Dim mappedLink As KNGLink = Nothing
        ' Refreshes status and tooltip before mapping. A link that comes out as RigidLink stops
        ' here and keeps any substitute it already had.
        Draw()
        If Me.DisplayStatus = EnumDisPlayStatus.RigidLink Then
            Return
        End If
        ' Reconstruct part.
        RemoveMapedLink()
        'Add the new part.
        If n1.IsGroup Or n2.IsGroup Then Return
        ' By this point the old mapping is gone. Links that touch a group node directly, or whose
        ' ends share one Group, get no substitute.
        If n1.Group Is n2.Group Then Return
        ' Neither end is inside a visible group, so the link can be drawn directly.
        If n1.VisibleGroup Is Nothing And n2.VisibleGroup Is Nothing Then Return
        ' Only the destination is grouped. Any existing link between the group and n1 is reused,
        ' and a new one from n1 to the group is made only while the group is collapsed. An
        ' expanded group with no such link leaves the link unmapped.
        If n1.VisibleGroup Is Nothing And Not (n2.VisibleGroup Is Nothing) Then 'Only dst is grouped
            mappedLink = n2.VisibleGroup.GetInLink(n1)
            If mappedLink Is Nothing And n2.VisibleGroup.IsCollapseed Then
                mappedLink = New KNGLink(n1, n2.VisibleGroup)
            End If
        ElseIf Not (n1.VisibleGroup Is Nothing) And n2.VisibleGroup Is Nothing Then 'Only org is grouped
            ' Only the origin is grouped. The created substitute runs from n2 to the group, the
            ' reverse of this link, and SetLinkStyle later counts each merged link's direction to
            ' choose arrows.
            mappedLink = n1.VisibleGroup.GetInLink(n2)
            If mappedLink Is Nothing And n1.VisibleGroup.IsCollapseed Then
                mappedLink = New KNGLink(n2, n1.VisibleGroup)
            End If
        Else
            ' Both ends sit in different visible groups. The expanded one keeps its node and the
            ' collapsed one is replaced by its group. For example, with n1's group expanded and
            ' n2's collapsed, the link between n1 and n2's group is looked up. When both groups
            ' are expanded, no lookup is made.
            If n1.VisibleGroup.IsExpanded And Not n2.VisibleGroup.IsExpanded Then
                mappedLink = n2.VisibleGroup.GetInLink(n1)
            ElseIf n2.VisibleGroup.IsExpanded And Not n1.VisibleGroup.IsExpanded Then
                mappedLink = n1.VisibleGroup.GetInLink(n2)
            ElseIf Not n2.VisibleGroup.IsExpanded And Not n1.VisibleGroup.IsExpanded Then
                mappedLink = n1.VisibleGroup.GetInLink(n2.VisibleGroup)
            End If
            ' Creates a substitute when no lookup matched. With both groups expanded the first
            ' branch applies, giving a link from n2's group to n1. With both collapsed, the link
            ' runs from n2's group to n1's group.
            If mappedLink Is Nothing Then
                If n1.VisibleGroup.IsExpanded Then
                    mappedLink = New KNGLink(n2.VisibleGroup, n1)
                ElseIf n2.VisibleGroup.IsExpanded Then
                    mappedLink = New KNGLink(n2, n1.VisibleGroup)
                Else
                    mappedLink = New KNGLink(n2.VisibleGroup, n1.VisibleGroup)
                End If
            End If
        End If
        ' AddGLink already redraws the substitute when it adds this link. The final two Draw calls
        ' make both links reflect the new mapping even when the link was already in the list.
        If Not mappedLink Is Nothing Then
            mappedLink.AddGLink(Me)
            m_mapLink = mappedLink   'remember MapLink
            Call Draw()
            Call mappedLink.Draw()
        End If
    End Sub

    ''' <summary>
    ''' Clears the tooltip first, so switching ShowToolTip off and redrawing empties it. Multilinks
    ''' get a list of their merged links. Plain links get the type name, custom statuses and shared
    ''' parameters, and Tag is set to the "Org-&gt;Dst" text that SetMultiLinkoolTips reads from
    ''' merged links.
    ''' </summary>
    Private Sub SetTooltip()
        Dim tips As String
        '外部将 ObteNix.ShowToolTip 改变后，刷新一次ObteNix，可以改变所有的提示文字
        Me.Tooltip = ""
        If Me.ObteNix.ShowToolTip = True Then
            If m_MultiLinks.Count > 0 Then
                Call SetMultiLinkoolTips()
            Else
                ' With no KNLink or link type, the tooltip stays empty, Tag keeps its old value
                ' and the tag-info line is skipped.
                If m_KNLink Is Nothing OrElse m_KNLink.LinkType Is Nothing Then Exit Sub
                tips = ""
                ' Custom statuses form a block under a 30-dash separator and are appended after
                ' the parameter list.
                If m_KNLink.CustomStatuses.Count > 0 Then
                    tips = New String("-"c, 30) & vbCrLf
                    For Each status As String In m_KNLink.CustomStatuses
                        tips = tips & status & vbCrLf
                    Next
                End If
                Me.Tooltip = m_KNLink.LinkType.Name
                ' A link whose two ends carry the same text gets that text alone as its Tag.
                If Me.Org.Text = Me.Dst.Text Then
                    Me.Tag = Me.Org.Text
                Else
                    Me.Tag = Me.Org.Text & "->" & Me.Dst.Text
                End If
                If m_KNLink.LinkType.TransferParameter = True Then
                    Dim varPara As KNParameter
                    Dim strTemp As String = ""
                    Dim strTemp1 As String = ""
                    Dim fromNode, toNode As KNGNode
                    Dim fromPs, toPS As KNParameters
                    ' AffectAsDirection decides which end supplies the parameters. When it is
                    ' False, Dst is the source and Org the target.
                    If m_KNLink.LinkType.AffectAsDirection = True Then
                        fromNode = Org
                        toNode = Dst
                    Else
                        fromNode = Dst
                        toNode = Org
                    End If
                    ' If either end lacks a design-map node, a KNNode or parameters, the tooltip
                    ' stays as the bare type name set above and the tag-info line is skipped.
                    If fromNode.DesignMapNode Is Nothing OrElse fromNode.KNNode Is Nothing OrElse fromNode.KNNode.Parameters Is Nothing Then Exit Sub
                    If toNode.DesignMapNode Is Nothing OrElse toNode.KNNode Is Nothing OrElse toNode.KNNode.Parameters Is Nothing Then Exit Sub
                    fromPs = fromNode.KNNode.Parameters
                    toPS = toNode.KNNode.Parameters
                    Dim count As Integer = 0
                    Dim counter As Integer = 0
                    ' Lists the source parameters whose ID the target also has, numbered from 1,
                    ' with each one's referred parameter shown as "1: name=value [unit]", or
                    ' without the brackets when there is no unit. The 21st match adds "......" and
                    ' stops, so at most 20 lines appear.
                    For Each varPara In fromPs
                        If toPS.Has(varPara.ID) = True Then
                            Dim p As KNParameter = varPara.GetReferredParameter(Nothing)
                            count += 1
                            counter += 1
                            If counter > 20 Then
                                strTemp &= vbCrLf & "......"
                                Exit For
                            End If
                            If p.Unit.Length > 0 Then
                                strTemp1 = Format(count) & ": " & p.Name & "=" & p.Value & " [" & p.Unit & "]"
                            Else
                                strTemp1 = Format(count) & ": " & p.Name & "=" & p.Value
                            End If

                            If strTemp.Length > 0 Then
                                strTemp = strTemp & vbCrLf & strTemp1
                            Else
                                strTemp &= strTemp1
                            End If
                        End If
                    Next

                    If strTemp.Length > 0 Then
                        Me.Tooltip = m_KNLink.LinkType.Name & vbCrLf & New String("-"c, 30) & vbCrLf & strTemp & vbCrLf & tips
                    Else
                        Me.Tooltip = m_KNLink.LinkType.Name & vbCrLf & tips
                    End If
                Else
                    Me.Tooltip = m_KNLink.LinkType.Name & vbCrLf & tips
                End If
            End If
            ' Appends TagInfo from the KNLink's Tag when that Tag implements KNTagInterface. This
            ' also applies to a multilink that has adopted a KNLink.
            If Not KNLink Is Nothing AndAlso Not KNLink.Tag Is Nothing AndAlso TypeOf KNLink.Tag Is KNTagInterface Then
                Dim tagInterface As KNTagInterface = DirectCast(KNLink.Tag, KNTagInterface)
                Me.Tooltip = Me.Tooltip & vbCrLf & tagInterface.TagInfo()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Detaches this link from its substitute. If the substitute is no longer in a diagram (AddFlow
    ''' is Nothing), the reference is simply dropped. Otherwise the substitute is removed from its
    ''' origin's OutLinks when this was its last merged link, or redrawn when others remain. Always
    ''' returns True.
    ''' </summary>
    Public Function RemoveMapedLink() As Boolean
        If m_mapLink Is Nothing Then Return True
        If m_mapLink.AddFlow Is Nothing Then Return True 'The maplink has been deleted.
        If m_mapLink.RemoveGLink(Me) = 0 Then
            m_mapLink.Org.OutLinks.Remove(m_mapLink)
        Else
            m_mapLink.Draw()
        End If
        m_mapLink = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Colors the substitute as well as this link, so the highlight shows while the link is drawn
    ''' through its group. A non-bold call leaves both widths unchanged.
    ''' </summary>
    Public Sub HighLight(in_color As Color, in_isBold As Boolean)
        If m_mapLink IsNot Nothing Then
            m_mapLink.TextColor = in_color
            m_mapLink.DrawColor = in_color
            If in_isBold Then m_mapLink.DrawWidth = 2
        End If
        Me.TextColor = in_color
        Me.DrawColor = in_color
        If in_isBold Then Me.DrawWidth = 2
    End Sub
    ''' <summary>
    ''' Returns False only for NeverShow links and changes nothing on them.
    ''' </summary>
    Public Function Draw() As Boolean
        If m_DisplayStatus = EnumDisPlayStatus.NeverShow Then Return False
        If Me.ZoomRate = -1 Then SetDisPlayStatus()
        Call SetTooltip()
        If Not m_mapLink Is Nothing Then
            m_mapLink.Draw()
        End If
        ' The grey applies after SetLinkStyle's colors and replaces them. tc = 256 - 256 /
        ' ZoomRate: a rate of 1 gives 0 (black), 2 gives 128 and 4 gives 192, so higher rates are
        ' paler.
        If Me.ZoomRate > 0 Then
            Dim tc As Long = 256 - 256 / ZoomRate
            Me.DrawColor = Color.FromArgb(255, tc, tc, tc)
            Me.DrawWidth = 1
        End If
        Return True
    End Function

    ''' <summary>
    ''' Checks run in order and the first match wins: rigid, self-loop on the same node object, a
    ''' hidden end, then combinations of group and float state. For example, a non-float plain node
    ''' linked to a float group gives Float only when a KNLink backs the link, and Hidden otherwise.
    ''' RigidLink returns before styling.
    ''' </summary>
    Private Function SetDisPlayStatus() As EnumDisPlayStatus
        If m_DisplayStatus = EnumDisPlayStatus.NeverShow Then Return EnumDisPlayStatus.NeverShow
        Dim n1 As KNGNode = Me.Org
        Dim n2 As KNGNode = Me.Dst
        If Me.Rigid Then
            m_DisplayStatus = EnumDisPlayStatus.RigidLink
        ElseIf n1 Is n2 Then
            m_DisplayStatus = EnumDisPlayStatus.Hidden
        ElseIf n1.Hidden Or n2.Hidden Then
            m_DisplayStatus = EnumDisPlayStatus.Hidden
        ElseIf n1.IsGroup And n2.IsGroup Then
            ' A link between two float groups is shown only when a KNLink backs it.
            If n1.IsFloat And n2.IsFloat Then
                If Me.KNLink Is Nothing Then
                    m_DisplayStatus = EnumDisPlayStatus.Hidden
                Else
                    m_DisplayStatus = EnumDisPlayStatus.Float
                End If
            ElseIf n1.IsFloat Or n2.IsFloat Then
                m_DisplayStatus = EnumDisPlayStatus.Float
            ElseIf Not n1.IsFloat And Not n2.IsFloat Then
                m_DisplayStatus = EnumDisPlayStatus.Normal
            End If
        ElseIf n1.IsGroup And Not n2.IsGroup Then
            ' Origin is a group and destination a plain node. If both are non-float the link is
            ' Normal. If only the group floats, the link needs a KNLink to be Float.
            If Not n2.IsFloat Then
                If Not n1.IsFloat Then
                    m_DisplayStatus = EnumDisPlayStatus.Normal
                Else
                    If Me.m_KNLink Is Nothing Then
                        m_DisplayStatus = EnumDisPlayStatus.Hidden
                    Else
                        m_DisplayStatus = EnumDisPlayStatus.Float
                    End If
                End If
            Else
                ' Destination node floats. The result is Float only when the origin group doesn't
                ' float, and Hidden when both float.
                If n2.IsFloat And n1.IsFloat Then
                    m_DisplayStatus = EnumDisPlayStatus.Hidden
                ElseIf n2.IsFloat And Not n1.IsFloat Then
                    m_DisplayStatus = EnumDisPlayStatus.Float
                Else
                    m_DisplayStatus = EnumDisPlayStatus.Hidden
                End If
            End If
        ElseIf Not n1.IsGroup And n2.IsGroup Then
            If Not n1.IsFloat Then
                If Not n2.IsFloat Then
                    m_DisplayStatus = EnumDisPlayStatus.Normal
                Else
                    If Me.m_KNLink Is Nothing Then
                        m_DisplayStatus = EnumDisPlayStatus.Hidden
                    Else
                        m_DisplayStatus = EnumDisPlayStatus.Float
                    End If
                End If
            Else
                ' The mirror case: origin node floats, giving Float against a non-float group and
                ' Hidden when both float.
                If n1.IsFloat And Not n2.IsFloat Then
                    m_DisplayStatus = EnumDisPlayStatus.Float
                ElseIf n1.IsFloat And n2.IsFloat Then
                    m_DisplayStatus = EnumDisPlayStatus.Hidden
                Else
                    m_DisplayStatus = EnumDisPlayStatus.Hidden
                End If
            End If
        Else ' Both are not group
            ' Two plain nodes are Float when their visible groups differ, including one grouped
            ' and one not, and Normal when they match.
            If Not n2.VisibleGroup Is n1.VisibleGroup Then
                m_DisplayStatus = EnumDisPlayStatus.Float
            Else
                m_DisplayStatus = EnumDisPlayStatus.Normal
            End If
        End If
        ' Perform the display.
        Select Case m_DisplayStatus
            ' Once this case runs, On Error Resume Next stays in force for the rest of the
            ' function, including the style and rounded-corner steps.
            Case EnumDisPlayStatus.Float
                On Error Resume Next     '含有一个多段线的连接，特别是对于从组内节点到组节点的连接可能会出现在选中状态下容易出错。
                Me.Points.Clear()    '重新布局连接时，清除原有的连接节点
                Me.Hidden = False
                Me.Selectable = True
            Case EnumDisPlayStatus.Hidden
                Me.Hidden = True
                Me.Selectable = False
            Case EnumDisPlayStatus.Normal
                Me.Hidden = False
                Me.Selectable = True
            ' Rigid links return here, so the duplicate check and styling never run for them.
            Case EnumDisPlayStatus.RigidLink
                Me.Hidden = True
                Me.Selectable = False
                Return m_DisplayStatus
        End Select
        ' Duplicate links stay visible but can't be selected.
        If IsDuplicateLink Then
            Me.Selectable = False
        End If

        Call SetLinkStyle()
        On Error Resume Next   '设置Round 角
        Me.Line.RoundedCorner = True
        Return Me.DisplayStatus
    End Function

    ''' <summary>
    ''' Copies only the interior points (indices 1 to Count-2), shifted by in_diff, then replaces
    ''' the point list with them. With 4 points, the two middle ones move and the list then holds
    ''' those two. Links with 2 or fewer points are left unchanged.
    ''' </summary>
    Friend Sub Move(in_diff As PointF)
        Dim i As Integer
        If Me.Points.Count > 2 Then
            Dim temp As New ArrayList
            For i = 1 To Me.Points.Count - 2
                temp.Add(New PointF(Me.Points(i).X + in_diff.X, Me.Points(i).Y + in_diff.Y))
            Next
            Me.Points.Clear()
            Dim pp As PointF
            For Each p As PointF In temp
                pp = p
                Me.Points.Add(pp)
            Next
        End If
    End Sub
    ''' <summary>
    ''' True only when the KNLink's Tag is a KNGroupLink whose status is Broken.
    ''' </summary>
    Friend ReadOnly Property IsBroken As Boolean '(broken GroupLink)
        Get
            If Not m_KNLink Is Nothing AndAlso TypeOf (m_KNLink.Tag) Is KNGroupLink Then
                If DirectCast(m_KNLink.Tag, KNGroupLink).Status = KNGroupLink.LinkItemStatus.Broken Then Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Follows one of three paths: duplicate, multilink summary, or a plain or group KNLink. Broken
    ''' styling, stretchability, text hiding and out-of-date dotting then apply on top. Any
    ''' exception ends the method silently, keeping whatever was already set.
    ''' </summary>
    Private Sub SetLinkStyle()
        Try
            Dim gInCount As Integer = 0, gOutCount As Integer = 0
            If Me.IsDuplicateLink Then
                Me.ArrowDst.Style = Lassalle.Flow.ArrowStyle.None
                Me.ArrowOrg.Style = Lassalle.Flow.ArrowStyle.None
                Me.Text = PublicShare.GetLocalizedString("Duplicated")
            ElseIf m_MultiLinks.Count > 0 Then
                For i As Integer = 0 To m_MultiLinks.Count - 1
                    ' A merged link whose origin, or origin's group, is this link's origin counts
                    ' as outgoing. One that matches on its destination side counts as incoming. A
                    ' link matching neither side counts as neither. For example, 2 outgoing and 1
                    ' incoming show arrows at both ends and strMultiLinks1 text with in 1 and out
                    ' 2.
                    If Me.Org Is m_MultiLinks(i).org Or Me.Org Is m_MultiLinks(i).org.Group Then
                        gOutCount += 1
                    ElseIf Me.Org Is m_MultiLinks(i).dst Or Me.Org Is m_MultiLinks(i).dst.Group Then
                        gInCount += 1
                    End If
                Next
                Me.Tooltip = String.Format(PublicShare.GetLocalizedString("strTotalLinksBetween"), m_ObteNix.MultiLinkText, m_MultiLinks.Count)
                If gOutCount > 0 Then
                    Me.ArrowDst.Style = Lassalle.Flow.ArrowStyle.DoubleTriangle
                Else
                    Me.ArrowDst.Style = Lassalle.Flow.ArrowStyle.None
                End If
                If gInCount > 0 Then
                    Me.ArrowOrg.Style = Lassalle.Flow.ArrowStyle.DoubleTriangle
                Else
                    Me.ArrowOrg.Style = Lassalle.Flow.ArrowStyle.None
                End If
                ' A single merged link lends its KNLink and text, so the substitute looks like
                ' that link itself.
                If m_MultiLinks.Count = 1 Then
                    Me.KNLink = m_MultiLinks(0).knlink
                    Me.Text = m_MultiLinks(0).text
                ElseIf gInCount > 0 And gOutCount > 0 Then
                    Me.Text = String.Format(PublicShare.GetLocalizedString("strMultiLinks1"), m_ObteNix.MultiLinkText, gInCount, gOutCount)
                Else
                    Me.Text = String.Format(PublicShare.GetLocalizedString("strMultiLinks2"), m_ObteNix.MultiLinkText, m_MultiLinks.Count)
                End If
                Me.DrawColor = Color.Gray
                Me.DrawWidth = 1
                Me.TextColor = Color.Gray
            Else
                ' Without a KNLink, styling stops here and the broken, manual-edit,
                ' text-visibility and out-of-date steps are skipped.
                If m_KNLink Is Nothing Then Exit Sub
                ' Links without a direction get arrows at both ends.
                If NoDirection Then
                    Me.ArrowDst.Style = Lassalle.Flow.ArrowStyle.DoubleTriangle
                    Me.ArrowOrg.Style = Lassalle.Flow.ArrowStyle.DoubleTriangle
                    If Not m_KNLink.LinkType Is Nothing Then
                        Me.Text = m_KNLink.LinkType.Name
                    End If
                ElseIf m_KNLink.IsGroupLink Then
                    Dim kng As KNGroupLink = DirectCast(m_KNLink.Tag, KNGroupLink)
                    gInCount = kng.FromToLinks.Count
                    gOutCount = kng.ToFromLinks.Count
                    Select Case m_KNLink.GroupLinkDirection
                        Case KNLink.GROUP_LINK_DIRECTION.BiDirection
                            ArrowDst.Style = Lassalle.Flow.ArrowStyle.DoubleTriangle
                            ArrowOrg.Style = Lassalle.Flow.ArrowStyle.DoubleTriangle
                        Case KNLink.GROUP_LINK_DIRECTION.SameDirection
                            ArrowDst.Style = Lassalle.Flow.ArrowStyle.None
                            ArrowOrg.Style = Lassalle.Flow.ArrowStyle.DoubleTriangle
                        Case KNLink.GROUP_LINK_DIRECTION.ReverseDirection
                            ArrowDst.Style = Lassalle.Flow.ArrowStyle.DoubleTriangle
                            ArrowOrg.Style = Lassalle.Flow.ArrowStyle.None
                    End Select
                    If gInCount + gOutCount <> 0 Then
                        If gInCount + gOutCount = 1 Then
                            If gInCount = 1 Then
                                Me.Text = DirectCast(kng.FromToLinks(0), KNGroupLink.KNGroupLinkItem).LinkType.Name
                            Else
                                Me.Text = DirectCast(kng.ToFromLinks(0), KNGroupLink.KNGroupLinkItem).LinkType.Name
                            End If
                        Else
                            Me.Tooltip = String.Format(PublicShare.GetLocalizedString("strTotalLinksBetween"), m_ObteNix.MultiLinkText, (gInCount + gOutCount))
                            If gInCount > 0 And gOutCount > 0 Then
                                Me.Text = String.Format(PublicShare.GetLocalizedString("strMultiLinks1"), m_ObteNix.MultiLinkText, gInCount, gOutCount)
                            Else
                                Me.Text = String.Format(PublicShare.GetLocalizedString("strMultiLinks2"), m_ObteNix.MultiLinkText, (gInCount + gOutCount))
                            End If
                        End If
                    End If
                    Me.DrawColor = Color.Gray
                    Me.DrawWidth = 1
                    Me.TextColor = Color.Gray
                Else
                    If Not m_KNLink.LinkType Is Nothing Then
                        Me.Text = m_KNLink.LinkType.Name
                    End If
                    If m_OnlyForView Then
                        Me.DrawColor = Color.LightGray
                        Me.TextColor = Color.LightGray
                    Else
                        Me.DrawColor = Color.Gray
                        Me.TextColor = Color.Gray
                    End If
                End If
            End If
            ' Broken group links override everything above: black, dashed, width 2.
            If Me.IsBroken Then ' BrokenGroupLink
                Me.DashStyle = Drawing.Drawing2D.DashStyle.Dash
                Me.DrawColor = Color.Black
                Me.DrawWidth = 2
                Me.TextColor = Color.Black
            Else
                Me.DashStyle = Drawing.Drawing2D.DashStyle.Solid
            End If
            '=========================================================================================
            'New link style management
            If m_ObteNix.ManualEdit = True Then
                ' Links can be stretched by hand only while ObteNix is in manual edit mode.
                Me.Stretchable = True
            Else
                Me.Stretchable = False
            End If
            ' Runs after every text assignment, so hiding link text always wins.
            If Not m_ObteNix.ShowLinkText Then
                Me.Text = ""
            End If
            ' Out-of-date attributes turn a solid line dotted. A dashed broken link keeps its
            ' dashes.
            If Not m_KNLink Is Nothing AndAlso m_KNLink.IsAttrsOutOfDate = True Then
                If Me.DashStyle = Drawing.Drawing2D.DashStyle.Solid Then
                    Me.DashStyle = Drawing.Drawing2D.DashStyle.Dot
                End If
            End If

        Catch ex As Exception
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Appends to the tooltip that SetTooltip has just cleared. Merged links are split into
    ''' outgoing and incoming using the same test as SetLinkStyle, and each one adds its own Tag
    ''' text. Both directions present produce two sections headed with the origin and destination
    ''' text.
    ''' </summary>
    Private Sub SetMultiLinkoolTips()
        If Me.IsDuplicateLink Then
            Me.Tooltip = PublicShare.GetLocalizedString("strDuplicated")
            Return
        End If
        If m_MultiLinks.Count > 0 Then
            Dim lIn As New ArrayList
            Dim lOut As New ArrayList
            For i As Integer = 0 To m_MultiLinks.Count - 1
                If Me.Org Is m_MultiLinks(i).org Or Me.Org Is m_MultiLinks(i).org.Group Then
                    lOut.Add(m_MultiLinks(i))
                ElseIf Me.Org Is m_MultiLinks(i).dst Or Me.Org Is m_MultiLinks(i).dst.Group Then
                    lIn.Add(m_MultiLinks(i))
                End If
            Next
            If lOut.Count > 0 And lIn.Count > 0 Then
                Me.Tooltip = Me.Tooltip & String.Format(PublicShare.GetLocalizedString("strFrom"), Me.Org.Text)
                For Each Glink As KNGLink In lOut
                    Me.Tooltip = Me.Tooltip & (Glink.Tag & vbCrLf)
                Next
                Me.Tooltip = Me.Tooltip & vbCrLf
                Me.Tooltip = Me.Tooltip & String.Format(PublicShare.GetLocalizedString("strFrom"), Me.Dst.Text)
                For Each Glink As KNGLink In lIn
                    Me.Tooltip = Me.Tooltip & (Glink.Tag & vbCrLf)
                Next
            ElseIf lOut.Count > 0 Then
                For Each Glink As KNGLink In lOut
                    Me.Tooltip = Me.Tooltip & (Glink.Tag & vbCrLf)
                Next
            Else
                For Each Glink As KNGLink In lIn
                    Me.Tooltip = Me.Tooltip & (Glink.Tag & vbCrLf)
                Next
            End If
        End If
    End Sub

    Public Property KNLink As KNLink
        Get
            Return m_KNLink
        End Get
        Set(value As KNLink)
            m_KNLink = value
        End Set
    End Property

    ''' <summary>
    ''' Detaches from the substitute before leaving the diagram, so the substitute's merged list
    ''' doesn't keep a removed link. Being Shadows, this runs only when called through a KNGLink
    ''' reference.
    ''' </summary>
    Public Shadows Sub Remove()

        RemoveMapedLink()
        MyBase.Remove()
    End Sub


    ''' <summary>
    ''' Returns how many merged links remain, and RemoveMapedLink removes the substitute at 0. When
    ''' exactly one remains, the substitute takes its KNLink and shows its type name, or the
    ''' duplicated label if it has no KNLink and the removed link was a duplicate.
    ''' </summary>
    Public Function RemoveGLink(in_GLink As KNGLink) As Integer
        m_MultiLinks.Remove(in_GLink)
        If m_MultiLinks.Count = 1 Then
            KNLink = m_MultiLinks(0).knlink
            If KNLink Is Nothing Then
                If in_GLink.IsDuplicateLink Then
                    Text = PublicShare.GetLocalizedString("strDuplicated")
                Else
                    Text = ""
                End If
            ElseIf Not KNLink.LinkType Is Nothing Then
                Text = KNLink.LinkType.Name
            Else
                Text = ""
            End If
        End If
        Return m_MultiLinks.Count
    End Function
    ''' <summary>
    ''' Moves the link to the top of the diagram's z-order by giving it the last index.
    ''' </summary>
    Public Overridable Sub BringToFront()
        ZOrder = AddFlow.Items.Count - 1
    End Sub
    ''' <summary>
    ''' Ignores a link already in the list, so repeated MapLink calls don't double-count it. It
    ''' redraws only on an actual add.
    ''' </summary>
    Public Sub AddGLink(in_GLink As KNGLink)
        If (Not m_MultiLinks.Contains(in_GLink)) Then
            m_MultiLinks.Add(in_GLink)
            Draw()
        End If
    End Sub
    ''' <summary>
    ''' A parameter-transferring type needs its receiving end owned: Dst when AffectAsDirection is
    ''' set, otherwise Org. Nothing and non-transferring types are always allowed.
    ''' </summary>
    Public Function CanChangeLinkTypeTo(ByVal in_type As DranoTo.KNLinkType) As Boolean
        If Not in_type Is Nothing AndAlso in_type.TransferParameter Then
            If in_type.AffectAsDirection Then
                If Not Me.Dst.BeenOwned Then
                    Return False
                End If
            Else
                If Not Me.Org.BeenOwned Then
                    Return False
                End If
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Swapping ends turns the current source into the receiver, so the end checked is Org when
    ''' AffectAsDirection is set and Dst otherwise. A failure shows message 20017 and returns False.
    ''' Requires a KNLink.
    ''' </summary>
    Public Function CanSwithcDirection() As Boolean
        If Not m_KNLink.LinkType Is Nothing AndAlso m_KNLink.LinkType.TransferParameter Then
            If m_KNLink.LinkType.AffectAsDirection Then
                If Not Me.Org.BeenOwned Then
                    Call PublicShare.KNMsgBox(20017)
                    Return False
                End If
            Else
                If Not Me.Dst.BeenOwned Then
                    Call PublicShare.KNMsgBox(20017)
                    Return False
                End If
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' A hidden link is never in the layout. Otherwise both end nodes must be.
    ''' </summary>
    Public Function IsInLayOut() As Boolean
        If Me.Hidden Then Return False
        Return Me.Org.IsInLayOut And Me.Dst.IsInLayOut
    End Function
    ''' <summary>
    ''' Compares group identity only. A link without a group returns False even when in_Group is
    ''' Nothing.
    ''' </summary>
    Public Function IsInLayOut(in_Group As KNGGroup) As Boolean
        If m_Group Is Nothing Then
            Return False
        Else
            Return m_Group Is in_Group
        End If
    End Function
    Public Property LayOuted As Boolean
        Get
            Return m_LayOuted
        End Get
        Set(value As Boolean)
            m_LayOuted = value
        End Set
    End Property
    Public Property LytLength As Integer
        Get
            Return m_LytLength
        End Get
        Set(value As Integer)
            m_LytLength = value
        End Set
    End Property
    Public Property Group As KNGGroup
        Get
            Return m_Group
        End Get
        Set(value As KNGGroup)
            m_Group = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the group only while it is grouped, and Nothing otherwise.
    ''' </summary>
    Public ReadOnly Property VisibleGroup As KNGGroup
        Get
            If m_Group Is Nothing Then
                Return Nothing
            ElseIf m_Group.IsGrouped Then
                Return m_Group
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Registers the link in the origin's OutLinks toward in_toNode and takes ObteNix from the
    ''' origin node. MapLink relies on this registration when it creates substitutes.
    ''' </summary>
    Public Sub New(ByVal in_fromNode As KNGNode, ByVal in_toNode As KNGNode)
        Me.Font = Global.ObteNix.ObteNix.GetDefaultLinkFont()
        in_fromNode.OutLinks.Add(CType(Me, Lassalle.Flow.Link), in_toNode)
        m_ObteNix = in_fromNode.ObteNix
    End Sub
    Friend ReadOnly Property ObteNix As ObteNix
        Get
            Return m_ObteNix
        End Get
    End Property

    ''' <summary>
    ''' Passes through to the KNLink. Without one, the getter returns Nothing and the setter does
    ''' nothing.
    ''' </summary>
    Public Property LinkType As KNLinkType
        Get
            If Not m_KNLink Is Nothing Then
                Return m_KNLink.LinkType
            End If
            Return Nothing
        End Get
        Set(value As KNLinkType)
            If Not m_KNLink Is Nothing Then
                m_KNLink.LinkType = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Asks the user only when moving from a parameter-transferring type to no type or to a
    ''' non-transferring one. Answering No returns False. With no KNLink it returns True without
    ''' asking.
    ''' </summary>
    Public Function ConfirmChangeType(in_LinkType As DranoTo.KNLinkType) As Boolean
        Dim tf As Boolean = False
        If m_KNLink Is Nothing Then Return True
        If Not m_KNLink.LinkType Is Nothing AndAlso m_KNLink.LinkType.TransferParameter Then
            If in_LinkType Is Nothing Then
                tf = True
            ElseIf in_LinkType.TransferParameter = False Then
                tf = True
            End If
        End If
        If tf Then
            Dim result As MsgBoxResult = PublicShare.KNMsgBox(20306, MsgBoxStyle.YesNo)
            If result = MsgBoxResult.No Then Return False Else Return True
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' The delete-link line is always present. The parameter warning is added only for
    ''' parameter-transferring types and only when the two ends aren't both selected. Requires a
    ''' KNLink.
    ''' </summary>
    Public Function ConfrimDeleteMsg() As ArrayList
        Dim msgArray As New ArrayList
        Dim orgstatus As EnumDisPlayStatus = Me.m_DisplayStatus
        msgArray.Add(String.Format(PublicShare.GetLocalizedString("strDeleteLink"), Me.Org.Text, Me.Dst.Text))
        If Not m_KNLink.LinkType Is Nothing AndAlso m_KNLink.LinkType.TransferParameter Then
            If Me.Dst.Selected And Me.Org.Selected Then Return msgArray
            msgArray.Add(String.Format(PublicShare.GetLocalizedString("strDeleteParameters"), Me.Org.Text, Me.Dst.Text))
        End If
        Return msgArray
    End Function
    ''' <summary>
    ''' Uses the first segment for 2 or 3 points and the second for 4 to 6. Any other count leaves
    ''' the coordinates at 0, giving (0,0) and InColum. For points (0,0) and (10,20), the midpoint
    ''' is (5,10) and 10*20 &gt; 0 gives GoDown. For (10,0) and (0,20), the product is -200, which
    ''' gives GoUp.
    ''' </summary>
    Public Sub MidPoint(ByRef out_x As Single, ByRef out_y As Single, ByRef out_direction As linkDirection)
        Dim x1, x2, y1, y2 As Single
        If Not Me Is Nothing Then
            Select Case Me.Points.Count
                Case 2, 3
                    x1 = Me.Points(0).X
                    x2 = Me.Points(1).X
                    y1 = Me.Points(0).Y
                    y2 = Me.Points(1).Y
                Case 4, 5, 6
                    x1 = Me.Points(1).X
                    x2 = Me.Points(2).X
                    y1 = Me.Points(1).Y
                    y2 = Me.Points(2).Y
            End Select
            out_x = (x1 + x2) / 2
            out_y = (y1 + y2) / 2
            If x1 = x2 Then out_direction = linkDirection.InColum : Return
            If y1 = y2 Then out_direction = linkDirection.InRow : Return
            If (x2 - x1) * (y2 - y1) > 0 Then out_direction = linkDirection.GoDown : Return
            out_direction = linkDirection.GoUp
        End If
    End Sub
End Class
