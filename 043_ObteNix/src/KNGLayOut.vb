''' <summary>
''' Lays out a list of nodes on a grid, routes polyline links between them, optionally sizes an
''' enclosing group around them, and rotates the result to the chosen orientation. LayOut asks
''' KNGLytNodes for a grid of cells indexed by column (Level) and row (Pos). CoutNodesLinksLocation
''' then reserves lanes for each link in the channels beside rows and columns and sizes the grid.
''' DrawView places nodes, computes link points by reserving lanes again in the same order, and
''' rotates everything. Lane occupancy (m_LinksRows, m_LinksCols) and row tops and column lefts
''' (m_rows, m_cols) are shared by these steps, so lanes must be reserved before the grid is spaced
''' and cleared before they are reserved again.
''' </summary>
Public Class KNGLayOut
    ''' <summary>
    ''' Used two ways: as the number of seconds between cancel prompts in DrawView, and as the base
    ''' value, before DPI scaling, of the vertical block distance and the default origin in
    ''' Settings.
    ''' </summary>
    Private Const DRAW_TIME_SPAN = 30
    ''' <summary>
    ''' Callers share this one instance through Config; Margin, Origin, Orientation and Group all
    ''' read and write it.
    ''' </summary>
    Private m_Config As Settings = New Settings
    ''' <summary>
    ''' One entry per horizontal channel: index 2r-1 lies above grid row r and 2r below it, so n
    ''' rows give 2n-1 channels. LinkLines(columnChannel, lane) marks a cell taken by a link. Column
    ''' channels follow the same odd/even rule, and lane 0 is never handed out, so UBound of the
    ''' second dimension equals the number of lanes created.
    ''' </summary>
    Private m_LinksRows() As DefLinkLine
    ''' <summary>
    ''' Vertical channels with the same layout: index 2c-1 is left of grid column c and 2c right of
    ''' it, and LinkLines is indexed by (row channel, lane).
    ''' </summary>
    Private m_LinksCols() As DefLinkLine
    '数组代表行列，列数组m_cols 内与Group.Nodes 内的node一一对应，MaxHeight 表示这一行或这一列上node的最大高度
    Private m_cols() As DefColum
    ''' <summary>
    ''' top is the row's y before Margin and title are added; MaxHeight stays 0 for an empty row.
    ''' </summary>
    Private m_rows() As DefRow
    ''' <summary>
    ''' Nodes to lay out, supplied through Nodes. It must be set before LayOut, and its first item
    ''' is the default root.
    ''' </summary>
    Private m_LytNodes As ArrayList
    Private m_Root As KNGNode
    ''' <summary>
    ''' Grid returned by KNGLytNodes.LayOut, indexed (Level, Pos). A cell holding Nothing is free,
    ''' which IsDirectLink relies on.
    ''' </summary>
    Private m_Lyt(,) As KNGNode
    ''' <summary>
    ''' Links in the order they received lanes. DrawView goes through them in this order so each
    ''' link asks for its lanes in the same sequence again.
    ''' </summary>
    Private m_SortedLinks As ArrayList = New ArrayList
    Private m_Groups As ArrayList = New ArrayList
    ''' <summary>
    ''' Gives callers the live Settings object, so changes made through it affect the next LayOut.
    ''' </summary>
    Friend ReadOnly Property Config As Settings
        Get
            Config = m_Config
        End Get
    End Property

    ''' <summary>
    ''' Returns the y of a row's middle, e.g. top 100 and MaxHeight 40 give 120. Past the last row
    ''' it extrapolates in steps of one default block height plus the block distance: one row past
    ''' gives the last row's bottom plus half a step, two rows past one and a half steps.
    ''' </summary>
    Private Function RowCenter(ByVal in_Row As Integer) As Single
        '标明超出布局范围
        If in_Row <= UBound(m_rows) Then
            RowCenter = m_rows(in_Row).top + m_rows(in_Row).MaxHeight / 2
        Else
            RowCenter = m_rows(UBound(m_rows)).top + m_rows(UBound(m_rows)).MaxHeight + ((in_Row - UBound(m_rows)) * 2 - 1) * (m_Config.CurrentSetting.BlocksDistance.Height + m_Config.DefBlock.Normal.Size.Height) / 2
        End If
    End Function

    ''' <summary>
    ''' Stored in Config. LayOut reads it through CurrentSetting for spacing and DrawView for
    ''' rotation, so it must be set before LayOut.
    ''' </summary>
    Public Property Orientation() As DranoTo.KNDesignMapView.enumOrientation
        Get
            Return m_Config.Orientation
        End Get
        Set(ByVal value As DranoTo.KNDesignMapView.enumOrientation)
            If value <> m_Config.Orientation Then
                m_Config.Orientation = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Space between the group's edges and the grid. DrawView and OutPointIn add it to every node
    ''' and lane point, and the group's expanded size includes it on both sides.
    ''' </summary>
    Public Property Margin() As PointF
        Get
            Margin = m_Config.Margin
        End Get
        Set(ByVal n_Margin As PointF)
            m_Config.Margin = n_Margin
        End Set
    End Property

    ''' <summary>
    ''' Top-left of grid column 0 and row 0 before Margin is added. Setting Group overwrites it, so
    ''' a custom origin must be set after Group.
    ''' </summary>
    Public Property Origin() As PointF
        Get
            Return m_Config.Origin
        End Get
        Set(ByVal n_Origin As PointF)
            m_Config.Origin = n_Origin
        End Set
    End Property

    ''' <summary>
    ''' Setting a group makes this layout size that group: Origin moves to the group's location, and
    ''' DrawView adds TitleHeight and grows ExpandSize around the nodes.
    ''' </summary>
    Public Property Group As KNGGroup
        Get
            Return m_Config.Group
        End Get
        Set(ByVal value As KNGGroup)
            m_Config.Group = value
            m_Config.Origin = New PointF(value.Location.X, value.Location.Y)
        End Set
    End Property

    Public WriteOnly Property Nodes As ArrayList
        Set(ByVal Value As ArrayList)
            m_LytNodes = Value
        End Set
    End Property

    ''' <summary>
    ''' Always returns True. With no nodes it only gives the group a minimal size. Otherwise three
    ''' steps run in order: KNGLytNodes builds the grid, CoutNodesLinksLocation reserves lanes and
    ''' sizes the grid, and DrawView moves nodes and links. A cancel in DrawView reaches the caller
    ''' as an exception from here.
    ''' </summary>
    Public Function LayOut(Optional ByVal in_Expand As Boolean = False) As Boolean
        Dim n_lytNodes As KNGLytNodes = New KNGLytNodes

        If m_LytNodes.Count = 0 Then
            ' 75 plus margins and title, e.g. Margin (10, 10) and TitleHeight 7 give 95 wide and
            ' 102 high.
            If Me.Group IsNot Nothing Then Group.ExpandSize = New SizeF(75 + m_Config.Margin.X * 2, 75 + m_Config.Margin.Y * 2 + m_Config.TitleHeight)
        Else
            n_lytNodes.Orientation = m_Config.Orientation
            ' Uses the first node when no Root was given; a Root once set is kept for later calls.
            If m_Root Is Nothing Then
                n_lytNodes.Root = m_LytNodes.Item(0)
            Else
                n_lytNodes.Root = m_Root
            End If
            n_lytNodes.Nodes = m_LytNodes
            m_Lyt = n_lytNodes.LayOut(in_Expand)
            CoutNodesLinksLocation(m_Lyt)
            DrawView(m_Lyt)
        End If
        LayOut = True
    End Function

    Public WriteOnly Property Root As KNGNode
        Set(ByVal value As KNGNode)
            m_Root = value
        End Set
    End Property


    ''' <summary>
    ''' Spacing and placement options. Distances are multiplied by g_DpiX/72 or g_DpiY/72, so at 96
    ''' a value of 50 becomes about 67.
    ''' </summary>
    Public Class Settings
        Public Vertical As BasicSettings
        Public Horizon As BasicSettings
        Public Orientation As DranoTo.KNDesignMapView.enumOrientation
        Public Origin As PointF
        Public Group As KNGGroup
        Public Margin As PointF
        Public TitleHeight As Single
        Public DefBlock As KNGNode.Settings

        Public Sub New()
            Horizon = New BasicSettings
            ' Used for Up and Down: 50 between columns and 20 between rows before scaling, with
            ' lanes 8 apart across columns and 5 across rows.
            Horizon.BlocksDistance = New Size(50 * g_DpiX / 72, 20 * g_DpiY / 72)
            Horizon.Lines2Block = New Size(8 * g_DpiX / 72, 5 * g_DpiY / 72)
            Horizon.LinesDistance = New Size(8 * g_DpiX / 72, 5 * g_DpiY / 72)
            ' Extra height at the top inside a group, added to every node and lane y when Group is
            ' set.
            TitleHeight = 7 * g_DpiY / 72

            Vertical = New BasicSettings
            ' Used for Left and Right, where grid rows become screen columns, so the width and
            ' height values of the lane spacing are swapped.
            Vertical.BlocksDistance = New Size(DRAW_TIME_SPAN * g_DpiX / 72, DRAW_TIME_SPAN * g_DpiY / 72)
            Vertical.Lines2Block = New Size(5 * g_DpiX / 72, 8 * g_DpiY / 72)
            Vertical.LinesDistance = New Size(5 * g_DpiX / 72, 8 * g_DpiY / 72)

            ' Up is the unrotated layout; DrawView skips every rotation step for it.
            Orientation = DranoTo.KNDesignMapView.enumOrientation.Up
            Origin = New PointF(DRAW_TIME_SPAN * g_DpiX / 72, DRAW_TIME_SPAN * g_DpiY / 72)
            DefBlock = New KNGNode.Settings

        End Sub

        Public Function CurrentSetting() As BasicSettings


            ' Up and Down rotate by 0° or 180° and keep the grid's axes on screen, so they
            ' use Horizon. Left and Right turn the grid by 90° or 270°, so grid rows become screen
            ' columns and the other spacing set applies.
            If Orientation = DranoTo.KNDesignMapView.enumOrientation.Down Or Orientation = DranoTo.KNDesignMapView.enumOrientation.Up Then
                Return Horizon
            Else
                Return Vertical
            End If

        End Function
    End Class
    ''' <summary>
    ''' Width values act between grid columns and Height values between grid rows.
    ''' SetLineColSizeView and OutPointIn read them through CurrentSetting.
    ''' </summary>
    Public Class BasicSettings
        Public BlocksDistance As Size '列距离，行距离
        Public LinesDistance As Size '连接线间距离
        Public Lines2Block As Size  'A,B两个块之间至少需要有多少条不交叉的连接线
    End Class

    Private Structure DefColum
        Public MaxWide As Long  '该列最大宽度
        ''' <summary>
        ''' Stored as Long, so a fractional x is rounded when assigned.
        ''' </summary>
        Public left As Long
    End Structure

    Private Structure DefRow
        Public MaxHeight As Long  '该行最大高度
        Public top As Long
    End Structure

    ''' <summary>
    ''' Occupancy table for one channel; see m_LinksRows.
    ''' </summary>
    Private Structure DefLinkLine
        Public LinkLines(,) As Boolean
    End Structure

    ''' <summary>
    ''' Must run before DrawView, which reads every array built here. ReDim without Preserve zeroes
    ''' MaxWide, MaxHeight and all lane flags, which matters because SetLineColSizeView only ever
    ''' raises the maxima. Example: 3 columns and 2 rows give m_cols(0..2) and m_rows(0..1), three
    ''' row channels each with column cells 0..4, and five column channels each with row cells 0..2,
    ''' all holding only lane 0.
    ''' </summary>
    Public Sub CoutNodesLinksLocation(ByVal in_lytmap(,) As KNGNode)
        Dim X As Long, Y As Long

        ReDim m_rows(UBound(in_lytmap, 2))
        ReDim m_cols(UBound(in_lytmap, 1))

        '行数最大数(UBound(m_Rows)+1) * 2+1  block,linkline,block,...,block. 列数最大数(UBound(m_cols)+1) * 2+1  block,linkline,block,...,block.
        ReDim m_LinksRows(UBound(m_rows) * 2)
        ReDim m_LinksCols(UBound(m_cols) * 2)


        For Y = 0 To UBound(m_LinksRows)
            ReDim m_LinksRows(Y).LinkLines(UBound(m_cols) * 2, 0)
        Next

        For X = 0 To UBound(m_LinksCols)
            ReDim m_LinksCols(X).LinkLines(UBound(m_rows) * 2, 0)
        Next
        ' Lanes are reserved first so the next call can widen each gap between columns and rows by
        ' the lanes that gap needs.
        SetUpLinksLinesArrange(in_lytmap)
        SetLineColSizeView()
    End Sub

    ''' <summary>
    ''' Called before each node and each link in DrawView. Once checkTime has passed it asks whether
    ''' to continue. No throws, which abandons the layout part way. Yes moves the deadline 30
    ''' seconds on, or to Date.MaxValue when the user chose not to be asked again, so the prompt
    ''' does not return for the rest of that DrawView. ByRef lets the new deadline carry over to the
    ''' caller's later checks.
    ''' </summary>
    Private Sub CheckCancelDraw(ByRef checkTime As Date)
        If Date.Now > checkTime Then
            Using frm As DranoTo.frmConfirmAction = New DranoTo.frmConfirmAction
                If DialogResult.No = frm.Show(GetLocalizedString("MSG_ContinueLayoutDraw"), GetLocalizedString("MSG_Title_Continue"), GetLocalizedString("MSG_DoNotAskAgain"), SystemIcons.Question) Then
                    Throw New Exception("Drawing Canceled")
                Else
                    If frm.DoNotAskAgain Then checkTime = Date.MaxValue Else checkTime = Date.Now.AddSeconds(DRAW_TIME_SPAN)
                End If
            End Using

        End If
    End Sub

    ''' <summary>
    ''' Places nodes from m_rows and m_cols, fits the group around them, and computes link points.
    ''' For any orientation other than Up it then rotates nodes and link points about the centre of
    ''' the content. Lanes are cleared first and reserved again in m_SortedLinks order, the order
    ''' SetUpLinksLinesArrange used, so links land on the lanes their gaps were sized for.
    ''' </summary>
    Private Sub DrawView(ByVal in_lytMap(,) As KNGNode)
        '------------set the node Location------------
        Dim i, j As Long
        Dim cur_node As KNGNode
        Dim cur_Location As PointF
        Dim top, bottom As Long
        Dim Rights, Left As Long
        ' True until the first node is handled, so the group's expanded size restarts from 75 by
        ' 75 on each layout instead of growing from the previous one.
        Dim hasAddedInfo As Boolean = True
        ' The first cancel prompt can come 30 seconds after drawing starts.
        Dim checkPointTime As Date = Date.Now.AddSeconds(DRAW_TIME_SPAN)
        ' Shifts applied after a 90° or 270° turn; they stay 0 for Up and Down.
        Dim bias_H As Integer, bias_W As Integer

        ' Keeps the lane counts found by SetUpLinksLinesArrange but frees every cell, so
        ' PointsLink can reserve lanes afresh.
        ResetLinksSetInfo()
        For i = 0 To m_LytNodes.Count - 1
            CheckCancelDraw(checkPointTime)
            cur_node = m_LytNodes.Item(i)
            With cur_node
                cur_Location = New PointF
                ' Pos selects the row and Level the column, e.g. row top 40, margin 10 and title 7
                ' inside a group give y 57.
                cur_Location.Y = m_rows(.LytInfo.Pos).top + m_Config.Margin.Y
                If Me.Group IsNot Nothing Then cur_Location.Y += m_Config.TitleHeight
                cur_Location.X = m_cols(.LytInfo.Level).left + m_Config.Margin.X
                '根据新布局图内地排列确定节点的新坐标
                If .IsGroup Then
                    Dim cur_Group As KNGGroup = cur_node
                    cur_Group.CollapseLocation = cur_Location
                    ' An ExpandedLocation of (0, 0) marks a group never placed before, so its
                    ' expanded and current locations both take the grid position. After that an
                    ' expanded group keeps its location and only gets its expanded size back,
                    ' while a collapsed one moves.
                    If cur_Group.ExpandedLocation.X = 0 And cur_Group.ExpandedLocation.Y = 0 Then
                        cur_Group.ExpandedLocation = cur_Location
                        cur_Group.Location = cur_Location
                    Else
                        If cur_Group.IsCollapseed Then
                            cur_Group.Location = cur_Location
                        Else
                            cur_Group.Size = cur_Group.ExpandSize
                        End If
                    End If
                Else
                    cur_node.Location = cur_Location
                End If

                '确定Group的大小
                If Not Me.Group Is Nothing Then
                    If hasAddedInfo Then
                        m_Config.Group.ExpandSize = New SizeF(75, 75)
                        hasAddedInfo = False
                    End If
                    ' Grows ExpandSize to the larger of its current right and bottom edges and
                    ' this node's right and bottom plus margin; top and Left here hold the node's
                    ' bottom and right. Example: a group at y 50 with height 75 has bottom 125; a
                    ' node at y 80, 40 high, with margin 10 reaches 130, so the height becomes 80.
                    bottom = m_Config.Group.Location.Y + m_Config.Group.ExpandSize.Height
                    Rights = m_Config.Group.Location.X + m_Config.Group.ExpandSize.Width

                    top = cur_node.Location.Y + cur_node.Size.Height + m_Config.Margin.Y
                    Left = cur_node.Location.X + cur_node.Size.Width + m_Config.Margin.X
                    m_Config.Group.ExpandSize = New SizeF(IIf(Rights > Left, Rights, Left) - m_Config.Group.Location.X, IIf(bottom > top, bottom, top) - m_Config.Group.Location.Y)
                End If
            End With
        Next

        '-----------draw the links-----------
        For i = 0 To m_SortedLinks.Count - 1
            CheckCancelDraw(checkPointTime)
            ' PointsLink fills LytPoints in grid space and drawlink copies them to Points, which
            ' is the final path when the orientation stays Up.
            PointsLink(m_SortedLinks.Item(i), in_lytMap)
            drawlink(m_SortedLinks.Item(i))
        Next
        Dim cur_Matrix As System.Drawing.Drawing2D.Matrix = Nothing
        ' From here every node and link point is turned about the centre of the content; the
        ' Points set above are rebuilt later from LytPoints.
        If Orientation <> DranoTo.KNDesignMapView.enumOrientation.Up Then

            Dim AnglRote As Integer
            Dim change_Ract, change_Root As Integer

            '判断方向-------------
            Select Case Orientation
                Case DranoTo.KNDesignMapView.enumOrientation.Left
                    ' At 90° a node's old top-left ends up as its top-right, so only X is
                    ' corrected; at 180° it becomes the bottom-right and at 270° the bottom-left.
                    AnglRote = 90
                    change_Ract = 1
                    change_Root = 0
                Case DranoTo.KNDesignMapView.enumOrientation.Down
                    AnglRote = 180
                    change_Ract = 1
                    change_Root = 1
                Case DranoTo.KNDesignMapView.enumOrientation.Right
                    AnglRote = 270
                    change_Ract = 0
                    change_Root = 1
                Case Else
                    AnglRote = 0
            End Select

            ' Inside a group the pivot is the centre of the content area, which is the expanded
            ' size minus margins and title, so the content turns in place within the group's
            ' frame.
            If Not Me.Group Is Nothing Then
                Dim Group_height, Group_With As Single
                Dim rotateCenterPoint As PointF

                Group_With = m_Config.Group.ExpandSize.Width - m_Config.Margin.X * 2
                Group_height = m_Config.Group.ExpandSize.Height - m_Config.Margin.Y * 2 - m_Config.TitleHeight

                If m_Config.Orientation = DranoTo.KNDesignMapView.enumOrientation.Right Or m_Config.Orientation = DranoTo.KNDesignMapView.enumOrientation.Left Then
                    ' A quarter turn makes a W by H content box H by W around the same centre;
                    ' subtracting these halves of the difference puts its top-left back where it
                    ' was. Example: W 200 and H 100 give bias_H 50 and bias_W -50.
                    bias_H = (Group_With - Group_height) / 2
                    bias_W = (Group_height - Group_With) / 2
                End If
                rotateCenterPoint = New PointF(m_Config.Group.Location.X + m_Config.Margin.X + Group_With / 2, m_Config.Group.Location.Y + m_Config.TitleHeight + m_Config.Margin.Y + Group_height / 2)
                cur_Matrix = New System.Drawing.Drawing2D.Matrix
                cur_Matrix.RotateAt(AnglRote, New PointF(rotateCenterPoint.X, rotateCenterPoint.Y))

                For Each cur_node In m_LytNodes
                    Dim cur_Point() As PointF = {New PointF(cur_node.Location.X, cur_node.Location.Y)}
                    If Not cur_Matrix Is Nothing Then cur_Matrix.TransformPoints(cur_Point)

                    ' Rotation moves the node's top-left corner to another corner of its box.
                    ' change_Ract and change_Root choose whether the node's height is subtracted
                    ' on X and its width on Y, so the point is a top-left again. At 180° the width
                    ' is subtracted on X and the height on Y.
                    cur_node.Location = New PointF(cur_Point(0).X - IIf(AnglRote = 180, cur_node.Size.Width, cur_node.Size.Height) * change_Ract - bias_H, cur_Point(0).Y - IIf(AnglRote = 180, cur_node.Size.Height, cur_node.Size.Width) * change_Root - bias_W)
                Next

                If Orientation = DranoTo.KNDesignMapView.enumOrientation.Right Or Orientation = DranoTo.KNDesignMapView.enumOrientation.Left Then
                    ' Swaps the content's width and height but keeps the frame: content 200 by 100
                    ' with margins 10 and title 7 goes from 220 by 127 to 120 by 227.
                    m_Config.Group.ExpandSize = New SizeF(m_Config.Group.ExpandSize.Height - 2 * m_Config.Margin.Y - m_Config.TitleHeight + 2 * m_Config.Margin.X, m_Config.Group.ExpandSize.Width - 2 * m_Config.Margin.X + 2 * m_Config.Margin.Y + m_Config.TitleHeight)
                End If
            Else
                ' Without a group the pivot is the centre of the nodes' bounding box. Child groups
                ' count with their collapsed position and size, and positions are gathered into
                ' node_Location so all of them turn in one TransformPoints call.
                Dim site_Left, site_Right, site_top, site_bottom As Single
                site_Left = Single.MaxValue
                site_Right = Single.MinValue
                site_top = Single.MaxValue
                site_bottom = Single.MinValue

                Dim node_Location() As PointF = New PointF((m_LytNodes.Count - 1)) {}

                For i = 0 To m_LytNodes.Count - 1
                    Dim cur_SiteLocation As PointF
                    Dim cur_Size As SizeF

                    cur_node = m_LytNodes.Item(i)
                    If cur_node.IsGroup Then
                        Dim cur_Group As KNGGroup = cur_node
                        cur_SiteLocation = cur_Group.CollapseLocation
                        cur_Size = cur_Group.CollapseSize
                    Else
                        cur_SiteLocation = cur_node.Location
                        cur_Size = cur_node.Size
                    End If
                    site_Left = Math.Min(site_Left, cur_SiteLocation.X)
                    site_Right = Math.Max(site_Right, cur_SiteLocation.X + cur_Size.Width)
                    site_top = Math.Min(site_top, cur_SiteLocation.Y)
                    site_bottom = Math.Max(site_bottom, cur_SiteLocation.Y + cur_Size.Height)
                    node_Location(i) = New PointF(cur_SiteLocation.X, cur_SiteLocation.Y)
                Next

                Dim Group_height, Group_With As Single
                Dim rotateCenterPoint As PointF

                Group_With = site_Right - site_Left
                Group_height = site_bottom - site_top

                If m_Config.Orientation = DranoTo.KNDesignMapView.enumOrientation.Right Or m_Config.Orientation = DranoTo.KNDesignMapView.enumOrientation.Left Then
                    bias_H = (Group_With - Group_height) / 2
                    bias_W = (Group_height - Group_With) / 2
                End If

                rotateCenterPoint = New PointF(site_Left + Group_With / 2, site_top + Group_height / 2)
                cur_Matrix = New System.Drawing.Drawing2D.Matrix
                cur_Matrix.RotateAt(AnglRote, New PointF(rotateCenterPoint.X, rotateCenterPoint.Y))

                cur_Matrix.TransformPoints(node_Location)

                For i = 0 To m_LytNodes.Count - 1
                    cur_node = m_LytNodes.Item(i)
                    If cur_node.IsGroup Then
                        Dim cur_Group As KNGGroup = cur_node
                        ' Uses the collapsed size because CollapseLocation is the point being
                        ' moved; the choice between expanded and collapsed then follows the first
                        ' placement loop.
                        Dim new_poin As PointF = New PointF(node_Location(i).X - IIf(AnglRote = 180, cur_Group.CollapseSize.Width, cur_Group.CollapseSize.Height) * change_Ract - bias_H, node_Location(i).Y - IIf(AnglRote = 180, cur_Group.CollapseSize.Height, cur_Group.CollapseSize.Width) * change_Root - bias_W)
                        cur_Group.CollapseLocation = new_poin
                        If cur_Group.ExpandedLocation.X = 0 And cur_Group.ExpandedLocation.Y = 0 Then
                            cur_Group.ExpandedLocation = new_poin
                            cur_Group.Location = new_poin
                        Else
                            If cur_Group.IsCollapseed Then
                                cur_Group.Location = new_poin
                            Else
                                cur_Group.Size = cur_Group.ExpandSize
                            End If
                        End If
                    Else
                        Dim new_poin As PointF = New PointF(node_Location(i).X - IIf(AnglRote = 180, cur_node.Size.Width, cur_node.Size.Height) * change_Ract - bias_H, node_Location(i).Y - IIf(AnglRote = 180, cur_node.Size.Height, cur_node.Size.Width) * change_Root - bias_W)
                        cur_node.Location = new_poin
                    End If
                Next
            End If
        End If

        If Orientation <> DranoTo.KNDesignMapView.enumOrientation.Up Then
            '---------set the Link Location after the layout is rotated
            For i = 0 To m_SortedLinks.Count - 1
                Dim cur_Link As KNGLink = m_SortedLinks.Item(i)
                ' Rebuilt from the unrotated LytPoints, not from the copy drawlink made, and
                ' shifted by the same bias as the nodes so links stay attached to them.
                cur_Link.Points.Clear()
                For j = 0 To cur_Link.LytPoints.Count - 1
                    Dim cur_Point() As PointF = {cur_Link.LytPoints.Item(j)}
                    If cur_Matrix IsNot Nothing Then cur_Matrix.TransformPoints(cur_Point)
                    cur_Link.Points.Add(New PointF(cur_Point(0).X - bias_H, cur_Point(0).Y - bias_W))
                Next
            Next
        End If

        ' A collapsed group keeps its current size; only an expanded one takes the size just
        ' computed.
        If Me.Group IsNot Nothing AndAlso Me.Group.IsExpanded Then
            Me.Group.Size = Me.Group.ExpandSize
        End If
    End Sub

    ''' <summary>
    ''' Copies the grid-space points into Points unchanged. For Up this is the final path; for other
    ''' orientations DrawView replaces it with rotated points.
    ''' </summary>
    Private Sub drawlink(ByVal in_link As KNGLink)
        Dim i As Integer
        in_link.Points.Clear()
        For i = 0 To in_link.LytPoints.Count - 1
            in_link.Points.Add(in_link.LytPoints.Item(i))
        Next

    End Sub

    ''' <summary>
    ''' Sets each link's length to the grid distance |ΔLevel| + |ΔPos|, then reserves lanes in two
    ''' passes: links that are not IsRevTriple from shortest to longest, then IsRevTriple links from
    ''' longest to shortest. Each link is visited only from its Org node. Links of length 0, or
    ''' whose Dst is not in the layout, get no lane and stay out of m_SortedLinks. Short links claim
    ''' the low lanes, nearest the blocks, first.
    ''' </summary>
    Private Sub SetUpLinksLinesArrange(ByVal in_lytmap(,) As KNGNode)
        Dim nd_org, nd_Dst As KNGNode
        Dim co_Link As KNGLink
        Dim linklength, iv_length As Long
        Dim i, j As Long, group_index As Long = 0
        m_SortedLinks.Clear()

        For i = 0 To m_LytNodes.Count - 1
            nd_org = m_LytNodes.Item(i)
            For j = 0 To nd_org.LytInfo.GLinks.Count - 1
                co_Link = nd_org.LytInfo.GLinks.Item(j)
                If co_Link.Org Is nd_org Then
                    nd_Dst = co_Link.Dst
                    linklength = CountLinkLength(nd_org, nd_Dst)
                    ' group_index ends as the longest length and bounds both passes.
                    If linklength > group_index Then group_index = linklength
                    co_Link.LytLength = linklength
                End If
            Next
        Next

        '----------- links arrange from Short to Long-------------
        For iv_length = 1 To group_index
            For i = 0 To m_LytNodes.Count - 1
                nd_org = m_LytNodes.Item(i)
                For j = 0 To nd_org.LytInfo.GLinks.Count - 1
                    co_Link = nd_org.LytInfo.GLinks.Item(j)
                    If co_Link.Org Is nd_org Then
                        nd_Dst = co_Link.Dst
                        ' A target outside this layout has no grid cell, so its link is not
                        ' routed.
                        If m_LytNodes.Contains(nd_Dst) Then
                            If Not IsRevTriple(nd_org, nd_Dst) AndAlso co_Link.LytLength = iv_length Then
                                ArrangeLink(nd_org, nd_Dst, in_lytmap)
                                m_SortedLinks.Add(co_Link)
                            End If
                        End If
                    End If
                Next
            Next
        Next

        '--------------reverse triple links arrange from Long to Short--------------
        For iv_length = group_index To 1 Step -1
            For i = 0 To m_LytNodes.Count - 1
                nd_org = m_LytNodes.Item(i)
                For j = 0 To nd_org.LytInfo.GLinks.Count - 1
                    co_Link = nd_org.LytInfo.GLinks.Item(j)
                    If co_Link.Org Is nd_org Then
                        nd_Dst = co_Link.Dst
                        If m_LytNodes.Contains(nd_Dst) Then
                            If IsRevTriple(nd_org, nd_Dst) AndAlso co_Link.LytLength = iv_length Then
                                ArrangeLink(nd_org, nd_Dst, in_lytmap)
                                m_SortedLinks.Add(co_Link)
                            End If
                        End If
                    End If
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Sets each column's width and each row's height to its largest node, then stacks them from
    ''' Origin. Each next column starts after the previous column's width, the block distance, and
    ''' the lanes in the two channels between them. Example: previous left 30, width 100, block
    ''' distance 67, with 2 and 1 lanes at spacing 11, gives 30 + 100 + 67 + 33 = 230.
    ''' </summary>
    Private Sub SetLineColSizeView()
        Dim cur_node As KNGNode
        Dim nrow As Long, ncol As Long
        Dim i As Long
        Dim lytcount As Long

        For i = 0 To m_LytNodes.Count - 1
            cur_node = m_LytNodes.Item(i)
            nrow = cur_node.LytInfo.Pos
            ncol = cur_node.LytInfo.Level

            '-----------set the maximum width and height of rows and Cols-----
            '-----------the Size in node is the Collapse Node size if the node is a Group,while
            '           The ExpandSize in KNGGroup is the ExpandSize  size
            If cur_node.IsGroup Then
                ' A group always counts as one default block here, so the grid has the same
                ' spacing whether the group is expanded or collapsed.
                If m_Config.DefBlock.Normal.Size.Width > m_cols(ncol).MaxWide Then m_cols(ncol).MaxWide = m_Config.DefBlock.Normal.Size.Width
                If m_Config.DefBlock.Normal.Size.Height > m_rows(nrow).MaxHeight Then m_rows(nrow).MaxHeight = m_Config.DefBlock.Normal.Size.Height
            Else
                If cur_node.Size.Width > m_cols(ncol).MaxWide Then m_cols(ncol).MaxWide = cur_node.Size.Width
                If cur_node.Size.Height > m_rows(nrow).MaxHeight Then m_rows(nrow).MaxHeight = cur_node.Size.Height
            End If

        Next

        '-----------set the outPoint of the rowline and  colline
        m_cols(0).left = m_Config.Origin.X
        For i = 1 To UBound(m_cols)
            ' Lanes between columns i-1 and i: channel 2i-2 on the right of column i-1 plus
            ' channel 2i-1 on the left of column i.
            lytcount = ((UBound(m_LinksCols(i * 2 - 1).LinkLines, 2) + UBound(m_LinksCols(i * 2 - 2).LinkLines, 2))) * (m_Config.CurrentSetting.LinesDistance.Width)
            ' Column 1 starts only the lane space after column 0's left, without column 0's width
            ' or the block distance.
            If i = 1 Then
                m_cols(i).left = m_cols(0).left + lytcount
            Else
                ' An empty previous column takes no space, not even the block gap or lanes.
                If m_cols(i - 1).MaxWide = 0 Then
                    m_cols(i).left = m_cols(i - 1).left
                Else
                    m_cols(i).left = m_cols(i - 1).left + m_cols(i - 1).MaxWide + (m_Config.CurrentSetting.BlocksDistance.Width) + lytcount
                End If
            End If
        Next

        m_rows(0).top = m_Config.Origin.Y
        For i = 1 To UBound(m_rows)
            '-----------set the outPoint of the rowlineX,X(I) =  X(I-1) + WI + Bet/2 + L*(n_linksin row + m_linksin row -1) 
            '-----------set the outPoint of the Colsline,X(I) =  X(I-1) + WI + Bet/2 + L*(n_linksin Col + m_linksin Col -1) 
            lytcount = ((UBound(m_LinksRows(i * 2 - 1).LinkLines, 2) + UBound(m_LinksRows(i * 2 - 2).LinkLines, 2))) * (m_Config.CurrentSetting.LinesDistance.Height)
            If i = 1 Then
                m_rows(i).top = m_rows(0).top + lytcount
            Else
                If m_rows(i - 1).MaxHeight = 0 Then
                    m_rows(i).top = m_rows(i - 1).top
                Else
                    m_rows(i).top = m_rows(i - 1).top + m_rows(i - 1).MaxHeight + (m_Config.CurrentSetting.BlocksDistance.Height) + lytcount
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears every lane flag without shrinking the arrays. This keeps UBound of each lane
    ''' dimension, which SetLineColSizeView and OutPointIn use, while PointsLink reserves lanes
    ''' afresh.
    ''' </summary>
    Private Sub ResetLinksSetInfo()
        Dim i As Long, j As Long, K As Long

        '----------reset the linklines information-----------------
        For i = 0 To UBound(m_LinksRows)
            For j = 0 To UBound(m_LinksRows(i).LinkLines, 1)
                For K = 0 To UBound(m_LinksRows(i).LinkLines, 2)
                    m_LinksRows(i).LinkLines(j, K) = False
                Next
            Next
        Next

        For i = 0 To UBound(m_LinksCols)
            For j = 0 To UBound(m_LinksCols(i).LinkLines, 1)
                For K = 0 To UBound(m_LinksCols(i).LinkLines, 2)
                    m_LinksCols(i).LinkLines(j, K) = False
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Picks the route kind with the same tests, in the same order, as PointsLink and reserves the
    ''' lanes that route will need; a direct link needs none.
    ''' </summary>
    Private Sub ArrangeLink(ByVal org As KNGNode, ByVal dst As KNGNode, ByVal in_lytmap(,) As KNGNode)
        If IsDirectLink(org, dst, in_lytmap) Then
            ArrangeDirectLink(org, dst)
            Exit Sub
        End If

        If IsTripleSegLink(org, dst, in_lytmap) Then
            ArrangeTripSegLink(org, dst)
            Exit Sub
        End If

        ArrangePentiSegLink(org, dst)

    End Sub

    ''' <summary>
    ''' Grid distance, e.g. Level 3 Pos 1 to Level 1 Pos 2 gives 2 + 1 = 3; it is 0 when Level and
    ''' Pos both match.
    ''' </summary>
    Private Function CountLinkLength(ByVal org As KNGNode, ByVal dst As KNGNode) As Long
        Dim long_x, long_y As Long
        long_x = org.LytInfo.Level - dst.LytInfo.Level
        long_y = org.LytInfo.Pos - dst.LytInfo.Pos
        CountLinkLength = Math.Abs(long_x) + Math.Abs(long_y)
    End Function

    ''' <summary>
    ''' True when one of |ΔLevel| and |ΔPos| is exactly 1 and the other is at least 1: ΔLevel 1 with
    ''' ΔPos 3 qualifies, while ΔLevel 0 with ΔPos 1 and ΔLevel 2 with ΔPos 2 do not. Ogrow and
    ''' Dsrow hold Level, Ogcol and DSCol hold Pos.
    ''' </summary>
    Private Function IsRevTriple(ByVal org As KNGNode, ByVal dst As KNGNode) As Boolean
        Dim Ogrow As Long, Ogcol As Long, Dsrow As Long, DSCol As Long, va0, va1 As Long
        Ogrow = org.LytInfo.Level
        Ogcol = org.LytInfo.Pos
        Dsrow = dst.LytInfo.Level
        DSCol = dst.LytInfo.Pos

        IsRevTriple = False
        va0 = Ogrow - Dsrow
        va1 = Ogcol - DSCol
        If (Math.Abs(va0) = 1 And Math.Abs(va1) >= 1) Then
            IsRevTriple = True
        End If

        If (Math.Abs(va1) = 1 And Math.Abs(va0) >= 1) Then
            IsRevTriple = True
        End If
    End Function

    ''' <summary>
    ''' Clears LytPoints and refills them by route kind, testing direct first, then three-segment,
    ''' then PointsPentiLink, the order ArrangeLink used, so lanes are requested in the same
    ''' sequence. Non-direct links get OrientedText set. A length-0 link returns before anything is
    ''' cleared or changed.
    ''' </summary>
    Private Sub PointsLink(ByVal in_Link As KNGLink, ByVal in_lytmap(,) As KNGNode)
        Dim nd_Org As KNGNode = in_Link.Org
        Dim nd_dsr As KNGNode = in_Link.Dst

        If CountLinkLength(nd_Org, nd_dsr) = 0 Then Exit Sub '两个Groupmember 的长度为0

        in_Link.Line.Style = Lassalle.Flow.LineStyle.Polyline
        in_Link.LytPoints.Clear()
        If IsDirectLink(nd_Org, nd_dsr, in_lytmap) Then
            PointsDirectLink(in_Link)
            Exit Sub
        End If

        If IsTripleSegLink(nd_Org, nd_dsr, in_lytmap) Then
            If Not in_Link.OrientedText Then in_Link.OrientedText = True
            PointsTripleSegLink(in_Link)
            Exit Sub
        End If
        If Not in_Link.OrientedText Then in_Link.OrientedText = True
        PointsPentiLink(in_Link)
    End Sub

    ''' <summary>
    ''' Finds the first lane, from 1 up, in horizontal channel in_Row whose cells from the smaller
    ''' to the larger column channel are all free, adds a lane when none is, marks those cells and
    ''' returns the lane number. Example: with lane 1 taken at cells 3 to 5, a request for 4 to 6
    ''' gets lane 2 and a request for 6 to 7 gets lane 1.
    ''' </summary>
    Private Function GetAvaiableRowLine(ByVal in_Row As Long, ByVal startX As Long, ByVal endX As Long) As Long
        Dim i, x1 As Long
        Dim startp As Long, endp As Long
        Dim avaiable As Boolean

        startp = IIf(startX > endX, endX, startX)
        endp = IIf(startX > endX, startX, endX)

        For x1 = 1 To UBound(m_LinksRows(in_Row).LinkLines, 2)
            avaiable = True
            For i = startp To endp
                If m_LinksRows(in_Row).LinkLines(i, x1) Then
                    avaiable = False
                    Exit For
                End If
            Next
            ' When no lane fits, the For loop leaves x1 one past the last lane, which becomes the
            ' new lane's number.
            If avaiable = True Then Exit For
        Next

        '------------- add new link line ----------------------------
        If x1 > UBound(m_LinksRows(in_Row).LinkLines, 2) Then

            ' Preserve can only resize the last dimension, which is why lanes are the second
            ' index; existing flags are kept.
            ReDim Preserve m_LinksRows(in_Row).LinkLines(UBound(m_LinksRows(in_Row).LinkLines, 1), x1)

        End If

        For i = startp To endp
            m_LinksRows(in_Row).LinkLines(i, x1) = True
        Next

        GetAvaiableRowLine = x1

    End Function

    ''' <summary>
    ''' Same search and reservation for vertical channel in_Col over row channels startY to endY.
    ''' </summary>
    Private Function GetAvaiableColLine(ByVal in_Col As Long, ByVal startY As Long, ByVal endY As Long) As Long
        Dim i, x1 As Long
        Dim startp As Long, endp As Long
        Dim avaiable As Boolean

        startp = IIf(startY > endY, endY, startY)
        endp = IIf(startY > endY, startY, endY)

        For x1 = 1 To UBound(m_LinksCols(in_Col).LinkLines, 2)
            avaiable = True
            For i = startp To endp
                If m_LinksCols(in_Col).LinkLines(i, x1) Then
                    avaiable = False
                    Exit For
                End If
            Next
            If avaiable = True Then Exit For
        Next

        '------------- add new link line ----------------------------

        If x1 > UBound(m_LinksCols(in_Col).LinkLines, 2) Then

            ReDim Preserve m_LinksCols(in_Col).LinkLines(UBound(m_LinksCols(in_Col).LinkLines, 1), x1)

        End If

        For i = startp To endp
            m_LinksCols(in_Col).LinkLines(i, x1) = True
        Next

        GetAvaiableColLine = x1

    End Function

    ''' <summary>
    ''' Returns a three-element array where items 1 and 2 hold the channel beside the source and the
    ''' channel beside the target, X a column channel and Y a row channel. Channels face each other:
    ''' a source right of its target leaves by its left channel (2c-1) and the target is entered by
    ''' its right (2c). Equal columns both use the left channel, and rows follow the same rule with
    ''' top and bottom. Example: Level 3 Pos 1 to Level 1 Pos 2 gives (5, 2) and (2, 3).
    ''' </summary>
    Private Function GetOutPoint(ByVal org As KNGNode, ByVal dst As KNGNode) As PointF()
        Dim linkpoint() As PointF
        Dim src_col, src_row, dst_col, Dst_row As Long
        linkpoint = New PointF(2) {}
        src_col = org.LytInfo.Level
        src_row = org.LytInfo.Pos
        dst_col = dst.LytInfo.Level
        Dst_row = dst.LytInfo.Pos

        '------------set X point of outPoint-------------------------
        If src_col = dst_col Then
            linkpoint(1).X = src_col * 2 - 1
            linkpoint(2).X = dst_col * 2 - 1
        ElseIf src_col > dst_col Then
            linkpoint(1).X = src_col * 2 - 1
            linkpoint(2).X = dst_col * 2
        Else
            linkpoint(1).X = src_col * 2
            linkpoint(2).X = dst_col * 2 - 1
        End If

        '------------set Y point of outPoint-------------------------
        If src_row = Dst_row Then
            linkpoint(1).Y = src_row * 2 - 1
            linkpoint(2).Y = Dst_row * 2 - 1
        ElseIf src_row > Dst_row Then
            linkpoint(1).Y = src_row * 2 - 1
            linkpoint(2).Y = Dst_row * 2
        Else
            linkpoint(1).Y = src_row * 2
            linkpoint(2).Y = Dst_row * 2 - 1
        End If
        GetOutPoint = linkpoint
    End Function

    ''' <summary>
    ''' A straight link needs a shared column or row with every cell strictly between the nodes
    ''' empty. Only one loop of each pair runs, depending on which node comes first. Diagonal
    ''' neighbours and all other offsets return False.
    ''' </summary>
    Private Function IsDirectLink(ByVal org As KNGNode, ByVal dst As KNGNode, ByVal in_lytmap(,) As KNGNode) As Boolean
        Dim src_col, src_row, dst_col, Dst_row As Long
        Dim i As Long
        src_col = org.LytInfo.Level
        src_row = org.LytInfo.Pos
        dst_col = dst.LytInfo.Level
        Dst_row = dst.LytInfo.Pos
        '------------check whether dir Link is availabel----------
        IsDirectLink = False
        If (Math.Abs(src_col - dst_col) = 1 And Math.Abs(src_row - Dst_row) = 1) Then
            IsDirectLink = False
        ElseIf src_col = dst_col Then
            For i = Dst_row + 1 To src_row - 1
                If Not in_lytmap(src_col, i) Is Nothing Then Exit Function
            Next
            For i = src_row + 1 To Dst_row - 1
                If Not in_lytmap(src_col, i) Is Nothing Then Exit Function
            Next
            IsDirectLink = True
        ElseIf src_row = Dst_row Then
            For i = dst_col + 1 To src_col - 1
                If Not in_lytmap(i, src_row) Is Nothing Then Exit Function
            Next
            For i = src_col + 1 To dst_col - 1
                If Not in_lytmap(i, src_row) Is Nothing Then Exit Function
            Next
            IsDirectLink = True
        End If
    End Function

    ''' <summary>
    ''' Not direct, and at most one column apart or at most one row apart; links further off in both
    ''' directions use the Penti route. E.g. ΔLevel 1 with ΔPos 3 qualifies, ΔLevel 2 with ΔPos 2
    ''' does not.
    ''' </summary>
    Private Function IsTripleSegLink(ByVal org As KNGNode, ByVal dst As KNGNode, ByVal in_lytmap(,) As KNGNode) As Boolean
        Dim src_col, src_row, dst_col, Dst_row As Long
        src_col = org.LytInfo.Level
        src_row = org.LytInfo.Pos
        dst_col = dst.LytInfo.Level
        Dst_row = dst.LytInfo.Pos


        IsTripleSegLink = False
        If IsDirectLink(org, dst, in_lytmap) Then Exit Function

        If Math.Abs(src_col - dst_col) <= 1 Then IsTripleSegLink = True
        If Math.Abs(src_row - Dst_row) <= 1 Then IsTripleSegLink = True
    End Function

    ''' <summary>
    ''' Leaves LytPoints empty and only sets text orientation, flat when the nodes share a row or
    ''' column.
    ''' </summary>
    Private Sub PointsDirectLink(ByVal in_Link As KNGLink)
        Dim src_col, src_row, dst_col, Dst_row As Long
        Dim nd_org, nd_Dst As KNGNode
        nd_org = in_Link.Org
        src_col = nd_org.LytInfo.Level
        src_row = nd_org.LytInfo.Pos
        nd_Dst = in_Link.Dst
        dst_col = nd_Dst.LytInfo.Level
        Dst_row = nd_Dst.LytInfo.Pos

        '----------设置文字布局方式------
        If src_row = Dst_row Or src_col = dst_col Then
            in_Link.OrientedText = False
        Else
            in_Link.OrientedText = True
        End If

    End Sub

    ''' <summary>
    ''' Chooses between one shared lane and two short lanes. When both ends sit in the same channel
    ''' more than one cell apart, one lane covering both is reserved there with a point at each end.
    ''' When the channels are neighbours, each end reserves a one-cell lane in its own channel. A
    ''' link matching none of the four cases gets no points.
    ''' </summary>
    Private Sub PointsTripleSegLink(ByVal in_Link As KNGLink)
        Dim nd_org, nd_Dst As KNGNode
        Dim linepoint() As PointF
        Dim tripline As Long
        Dim AvaiPoint1, AvaiPoint2 As PointF
        nd_org = in_Link.Org
        nd_Dst = in_Link.Dst

        linepoint = GetOutPoint(nd_org, nd_Dst)
        ' Same vertical channel, e.g. row channels 3 and 6: one lane in that channel covers cells
        ' 3 to 6.
        If linepoint(1).X = linepoint(2).X And Math.Abs(linepoint(1).Y - linepoint(2).Y) > 1 Then
            tripline = GetAvaiableColLine(linepoint(1).X, linepoint(1).Y, linepoint(2).Y)

            in_Link.LytPoints.Add(OutPoint(linepoint(1).X, linepoint(1).Y, tripline, False))
            in_Link.LytPoints.Add(OutPoint(linepoint(2).X, linepoint(2).Y, tripline, False))

            Exit Sub
        End If

        ' Same horizontal channel more than one cell apart: one lane covers the column channels
        ' between, and points use the row-lane placement.
        If linepoint(1).Y = linepoint(2).Y And Math.Abs(linepoint(1).X - linepoint(2).X) > 1 Then
            tripline = GetAvaiableRowLine(linepoint(1).Y, linepoint(1).X, linepoint(2).X)

            AvaiPoint1 = OutPoint(linepoint(1).X, linepoint(1).Y, tripline, True)
            in_Link.LytPoints.Add(AvaiPoint1)

            AvaiPoint2 = OutPoint(linepoint(2).X, linepoint(2).Y, tripline, True)
            in_Link.LytPoints.Add(AvaiPoint2)
            Exit Sub
        End If

        ' Neighbouring column channels, e.g. 4 and 5 on either side of the gap between columns 2
        ' and 3: each end reserves one cell in its own channel, so the two points sit on separate
        ' lanes.
        If Math.Abs(linepoint(1).X - linepoint(2).X) = 1 And Math.Abs(linepoint(1).Y - linepoint(2).Y) >= 1 Then
            tripline = GetAvaiableColLine(linepoint(1).X, linepoint(1).Y, linepoint(1).Y)

            in_Link.LytPoints.Add(OutPoint(linepoint(1).X, linepoint(1).Y, tripline, False))

            tripline = GetAvaiableColLine(linepoint(2).X, linepoint(2).Y, linepoint(2).Y)

            in_Link.LytPoints.Add(OutPoint(linepoint(2).X, linepoint(2).Y, tripline, False))
            Exit Sub
        End If

        If Math.Abs(linepoint(1).Y - linepoint(2).Y) = 1 And Math.Abs(linepoint(1).X - linepoint(2).X) >= 1 Then
            tripline = GetAvaiableRowLine(linepoint(1).Y, linepoint(1).X, linepoint(1).X)
            AvaiPoint1 = OutPoint(linepoint(1).X, linepoint(1).Y, tripline, True)

            in_Link.LytPoints.Add(AvaiPoint1)
            tripline = GetAvaiableRowLine(linepoint(2).Y, linepoint(2).X, linepoint(2).X)
            AvaiPoint2 = OutPoint(linepoint(2).X, linepoint(2).Y, tripline, True)

            in_Link.LytPoints.Add(AvaiPoint2)
            Exit Sub
        End If

    End Sub


    ''' <summary>
    ''' Direct links use no lane, so nothing is reserved.
    ''' </summary>
    Private Sub ArrangeDirectLink(ByVal org As KNGNode, ByVal dst As KNGNode)
    End Sub

    ''' <summary>
    ''' Reserves the lanes PointsTripleSegLink will take, case by case, without building points. The
    ''' last case, ends one channel apart both ways, reserves one-cell lanes in the two column
    ''' channels.
    ''' </summary>
    Private Sub ArrangeTripSegLink(ByVal org As KNGNode, ByVal dst As KNGNode)
        Dim linepoint() As PointF
        Dim tripline As Long
        linepoint = GetOutPoint(org, dst)
        If linepoint(1).X = linepoint(2).X And Math.Abs(linepoint(1).Y - linepoint(2).Y) > 1 Then
            tripline = GetAvaiableColLine(linepoint(1).X, linepoint(1).Y, linepoint(2).Y)
            Exit Sub
        End If

        If linepoint(1).Y = linepoint(2).Y And Math.Abs(linepoint(1).X - linepoint(2).X) > 1 Then
            tripline = GetAvaiableRowLine(linepoint(1).Y, linepoint(1).X, linepoint(2).X)
            Exit Sub
        End If

        If Math.Abs(linepoint(1).X - linepoint(2).X) = 1 And Math.Abs(linepoint(1).Y - linepoint(2).Y) > 1 Then
            tripline = GetAvaiableColLine(linepoint(1).X, linepoint(1).Y, linepoint(1).Y)

            tripline = GetAvaiableColLine(linepoint(2).X, linepoint(2).Y, linepoint(2).Y)
            Exit Sub
        End If

        If Math.Abs(linepoint(1).Y - linepoint(2).Y) = 1 And Math.Abs(linepoint(1).X - linepoint(2).X) > 1 Then
            tripline = GetAvaiableRowLine(linepoint(1).Y, linepoint(1).X, linepoint(1).X)

            tripline = GetAvaiableRowLine(linepoint(2).Y, linepoint(2).X, linepoint(2).X)
            Exit Sub
        End If
        '-------Both in left or right side side-----
        If Math.Abs(linepoint(1).Y - linepoint(2).Y) = 1 And Math.Abs(linepoint(1).X - linepoint(2).X) = 1 Then
            tripline = GetAvaiableColLine(linepoint(1).X, linepoint(1).Y, linepoint(1).Y)
            tripline = GetAvaiableColLine(linepoint(2).X, linepoint(2).Y, linepoint(2).Y)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Reserves a vertical lane in the source's column channel from its row channel to the
    ''' target's, then a horizontal lane in the target's row channel from the source's column
    ''' channel to the target's, in the order PointsPentiLink repeats.
    ''' </summary>
    Private Sub ArrangePentiSegLink(ByVal org As KNGNode, ByVal dst As KNGNode)
        Dim linepoint() As PointF
        Dim tripline As Long

        linepoint = GetOutPoint(org, dst)
        tripline = GetAvaiableColLine(linepoint(1).X, linepoint(1).Y, linepoint(2).Y)
        tripline = GetAvaiableRowLine(linepoint(2).Y, linepoint(1).X, linepoint(2).X)

    End Sub

    ''' <summary>
    ''' Builds an L-shaped path of three points: one on the vertical lane beside the source, the
    ''' corner where that lane meets the horizontal lane beside the target, and one on the
    ''' horizontal lane near the target. The column lane is reserved before the row lane, as in
    ''' ArrangePentiSegLink.
    ''' </summary>
    Private Sub PointsPentiLink(ByVal in_Link As KNGLink)
        Dim linepoint() As PointF = New PointF(2) {}
        Dim nd_org, nd_Dst As KNGNode
        Dim tempPoint() As PointF

        nd_org = in_Link.Org
        nd_Dst = in_Link.Dst

        tempPoint = GetOutPoint(nd_org, nd_Dst)

        Dim RLine As Long, CLine As Long
        CLine = GetAvaiableColLine(tempPoint(1).X, tempPoint(1).Y, tempPoint(2).Y)
        RLine = GetAvaiableRowLine(tempPoint(2).Y, tempPoint(1).X, tempPoint(2).X)

        linepoint(1) = OutPoint(tempPoint(1).X, tempPoint(1).Y, CLine, False)
        linepoint(2) = OutPoint(tempPoint(2).X, tempPoint(2).Y, RLine, True)

        in_Link.LytPoints.Add(linepoint(1))
        ' The corner takes X from the vertical lane point and Y from the horizontal one.
        in_Link.LytPoints.Add(New PointF(linepoint(1).X, linepoint(2).Y))
        in_Link.LytPoints.Add(linepoint(2))

    End Sub

    ''' <summary>
    ''' Gives every array one element with a single lane slot, so UBound-based code such as
    ''' ResetLinksSetInfo and ReleaseAll can run before any layout.
    ''' </summary>
    Public Sub New()
        ReDim m_LinksRows(0)
        ReDim m_LinksCols(0)
        ReDim m_LinksCols(0).LinkLines(0, 0)
        ReDim m_LinksRows(0).LinkLines(0, 0)
        ReDim m_rows(0)
        ReDim m_cols(0)
    End Sub

    ''' <summary>
    ''' Always passes isInborder False, so points get the 15-unit bias away from the block edge.
    ''' </summary>
    Private Function OutPoint(ByVal in_Cols As Long, ByVal in_Rows As Long, ByVal LinePos As Long, ByVal isInRow As Boolean) As PointF
        OutPoint = OutPointIn(in_Cols, in_Rows, LinePos, isInRow, False)

    End Function

    ''' <summary>
    ''' Turns a channel pair and lane into a point. The odd/even channel picks the block and its
    ''' side, e.g. column channel 3 means the left of column 2. Across the lane the point moves away
    ''' from the block side by LinePos times half the lane spacing plus the bias. Along it, the
    ''' point sits near the block's corner, shifted by up to a sixth of the block's size as LinePos
    ''' grows. Example: column lane 2 in channel 3 with spacing 8 gives x = left of column 2 - 8 -
    ''' 15 + 1.
    ''' </summary>
    Private Function OutPointIn(ByVal in_Cols As Long, ByVal in_Rows As Long, ByVal LinePos As Long, ByVal isInRow As Boolean, ByVal isInborder As Boolean) As PointF
        Dim bias As Long
        Dim leftcol As Long, rightcol As Long, topRow As Long, bottomRow As Long
        Dim eachLeft As Long, eachTop As Long
        Dim centerCol As Long, centerRow As Long
        Dim tempOutPoint As PointF

        bias = IIf(isInborder, 0, 15)
        ' Maps a channel to its grid cell: odd 2c-1 and even 2c both give c.
        centerCol = IIf((in_Cols Mod 2) = 1, (in_Cols + 1) / 2, in_Cols / 2)
        centerRow = IIf((in_Rows Mod 2) = 1, (in_Rows + 1) / 2, in_Rows / 2)

        topRow = m_rows(centerRow).top
        leftcol = m_cols(centerCol).left
        bottomRow = m_rows(centerRow).top + m_rows(centerRow).MaxHeight
        rightcol = m_cols(centerCol).left + m_cols(centerCol).MaxWide
        ' A third of the column width, halved again below and scaled by LinePos over the lane
        ' count, so the shift stays within a sixth of the width.
        eachLeft = m_cols(centerCol).MaxWide / 3
        eachTop = m_rows(centerRow).MaxHeight / 3

        Dim arraySize, tempIndex As Long
        tempIndex = 1
        If isInRow Then
            arraySize = UBound(m_LinksRows(in_Rows).LinkLines, 2)
            '---------set X Position of OutPointt
            If (in_Cols Mod 2) = 1 Then
                tempOutPoint.X = leftcol + eachLeft * LinePos / arraySize / 2 - tempIndex - bias
            Else
                tempOutPoint.X = rightcol - eachLeft * LinePos / arraySize / 2 + tempIndex + bias
            End If

            '--------set Y Position of OutPoint
            If (in_Rows Mod 2) = 1 Then
                tempOutPoint.Y = topRow - (LinePos * m_Config.CurrentSetting.LinesDistance.Height) / 2 - bias + tempIndex
            Else
                tempOutPoint.Y = bottomRow + (LinePos * m_Config.CurrentSetting.LinesDistance.Height) / 2 + bias - tempIndex
            End If
        Else
            '------------ set the OutPoint on the column line.--------
            arraySize = UBound(m_LinksCols(in_Cols).LinkLines, 2)

            '---------set X Position of OutPointt
            If (in_Cols Mod 2) = 1 Then
                tempOutPoint.X = leftcol - (LinePos * m_Config.CurrentSetting.LinesDistance.Width) / 2 - bias + tempIndex
            Else
                tempOutPoint.X = rightcol + (LinePos * m_Config.CurrentSetting.LinesDistance.Width) / 2 + bias - tempIndex
            End If

            '--------set Y Position of OutPoint
            If (in_Rows Mod 2) = 1 Then
                tempOutPoint.Y = topRow + eachTop * LinePos / arraySize / 2 - tempIndex - bias
            Else
                tempOutPoint.Y = bottomRow - eachTop * LinePos / arraySize / 2 + tempIndex + bias
            End If

        End If

        ' Rows are measured from the group's origin without its margins and title, so lane points
        ' get the same margin and title offsets that DrawView gives nodes.
        tempOutPoint.X += m_Config.Margin.X
        tempOutPoint.Y += m_Config.Margin.Y
        If Me.Group IsNot Nothing Then tempOutPoint.Y += m_Config.TitleHeight

        OutPointIn = tempOutPoint
    End Function

    ''' <summary>
    ''' Drops the references to every row, column and lane array. On Error Resume Next lets the
    ''' loops be skipped on a repeated call, when the arrays are already Nothing. A later DrawView
    ''' needs CoutNodesLinksLocation to run first, which LayOut does.
    ''' </summary>
    Public Sub ReleaseAll()
        Dim i As Long

        '------------------------------------------------------------------------------
        ' Description : This release all memory allocated for this instance objects
        '------------------------------------------------------------------------------
        On Error Resume Next
        For i = 0 To UBound(m_LinksRows)
            m_LinksRows(i).LinkLines = Nothing
        Next

        For i = 0 To UBound(m_LinksCols)
            m_LinksCols(i).LinkLines = Nothing

        Next

        m_rows = Nothing
        m_cols = Nothing
        m_LinksRows = Nothing
        m_LinksCols = Nothing

    End Sub

End Class 'KNGLayOut
