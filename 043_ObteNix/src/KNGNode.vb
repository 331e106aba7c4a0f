' KNGNode is the diagram node that shows one DranoTo design-map node on an AddFlow canvas. It
' draws the node's face bitmap, wrapped caption and tooltip from that model node, and keeps its
' size, colours and movability in step with grouping, zoom and compact mode. Draw sizes the node,
' rebuilds the tooltip, updates the display status and passes a display property to
' SetDrawingStyle, which sets the caption and regenerates the face through setNodeImage and
' GetNodeFace. Copies made by Clone share one Brothers list, which DrawAll and HighLight walk so
' all copies change together. Text is measured with one shared Graphics object that callers create
' from the AddFlow control before wrapping. LoadFromApp links the node to a document selection
' through an ApplicationLinker.
Imports Lassalle.Flow

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class KNGNode
    Inherits Node

    ''' <summary>
    ''' Appends the origin of every incoming link to parents and the destination of every outgoing
    ''' link to children. Neither list is cleared first, so results accumulate across calls, and a
    ''' node reached by two links appears twice.
    ''' </summary>
    Public Sub GetParentChildren(ByVal parents As ArrayList, ByVal children As ArrayList)
        For Each l As KNGLink In InLinks
            parents.Add(l.Org)
        Next
        For Each l As KNGLink In OutLinks
            children.Add(l.Dst)
        Next
    End Sub

    ''' <summary>
    ''' Returns the node's group only while that group is in its grouped state; an ungrouped group
    ''' counts as no visible group, which is what IsInLayOut and HighLight test.
    ''' </summary>
    Friend ReadOnly Property VisibleGroup() As KNGGroup
        Get
            If m_Group Is Nothing Then Return Nothing
            If m_Group.IsGrouped Then Return m_Group
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The list of all nodes that display the same design-map node, this node included. The
    ''' constructor seeds it with the node itself and Clone hands the same list instance to each
    ''' copy, so adding or removing through any member is seen by all.
    ''' </summary>
    Friend Property Brothers() As ArrayList
        Get
            Return m_Brothers
        End Get
        Set(ByVal value As ArrayList)
            m_Brothers = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the hover text: a title from ShortText, a dashed divider sized to the widest measured
    ''' line, then display text, parameters, the impact reason and any tag info. Nothing happens
    ''' until the node is on a canvas and both model objects are set. Any exception raised while
    ''' building is shown in a message box rather than propagated.
    ''' </summary>
    Protected Sub SetToolTips()
        If Not AddFlow Is Nothing AndAlso Not m_designMapNode Is Nothing AndAlso Not m_KNNode Is Nothing Then
            Try
                Dim nodeType As DranoTo.KNNodeType
                Dim st As String
                Dim lines, width As Integer
                ' WordWrapExt and MeasureString below use the shared Graphics, so it is created
                ' from the AddFlow control on first use.
                If g Is Nothing Then
                    g = CType(AddFlow, Control).CreateGraphics
                End If
                Dim titleValue As String = ""
                Dim contValue As String = ""
                Dim titleWidth As Integer = 60 ' width in pixels
                If Not m_KNNode.ShortText Is Nothing Then
                    ' Wrapping at 280 pixels joins lines with CR LF. Splitting on LF leaves a
                    ' trailing CR on each piece but the last, which is trimmed from the first
                    ' piece so the title is one clean line, followed by "..." when more lines
                    ' exist.
                    st = WordWrapExt(m_KNNode.ShortText, 280, width, lines)
                    Dim works() As String = st.Split(Chr(10))
                    works(0) = works(0).TrimEnd(Chr(13)) 'fix stop

                    If UBound(works) > 0 Then
                        titleValue = works(0) & "..."
                    Else
                        titleValue = works(0)
                    End If
                Else
                    titleValue = ""
                End If
                ' The title width is at least 60. When the short text fits within 280 pixels,
                ' WordWrapExt reports the node's own width instead of a measured width, so
                ' titleWidth then starts from the node width.
                titleWidth = CInt(IIf(width < titleWidth, titleWidth, width))
                contValue = ""
                nodeType = m_KNNode.NodeType
                ' Without a node type only the title has been prepared; Exit Try skips the rest
                ' and Tooltip is left unchanged.
                If nodeType Is Nothing Then
                    Exit Try
                End If
                Dim mWidth As Integer
                If nodeType.UseText Or nodeType.IsGroup Then
                    If Not m_KNNode.DisplayText Is Nothing AndAlso m_KNNode.DisplayText.Length > 0 Then
                        Dim works() As String = m_KNNode.DisplayText.Split(Chr(10))
                        Dim i As Integer

                        ' Each display-text line is wrapped separately. The loop stops after line
                        ' index 21 or once the content passes 800 characters, and the last line of
                        ' a full run lands in the Else branch, so i ends below UBound only when
                        ' lines were cut. Example: 30 lines keep indices 0 to 21, exit with i = 21
                        ' < 29, and get the dotted marker.
                        For i = 0 To UBound(works)
                            st = WordWrapExt(works(i), 280, width, lines)
                            If titleWidth < width Then titleWidth = width
                            contValue = contValue & st
                            If i < UBound(works) AndAlso i <= 20 AndAlso contValue.Length <= 800 Then
                                contValue = contValue & vbLf
                            Else
                                Exit For
                            End If
                        Next
                        If i < UBound(works) Then contValue = contValue & vbCrLf & "........."
                    End If
                End If


                ' This line break is appended unconditionally, so contValue is not empty from here
                ' on; the later Trim test decides whether the content counts.
                contValue = contValue & vbCrLf
                ' CAD node types show only their first parameter, unnumbered; other types list
                ' parameters numbered from 1.
                If nodeType.IsCAD Then
                    Dim parameters As DranoTo.KNParameters = m_KNNode.Parameters
                    If Not parameters Is Nothing AndAlso parameters.Count > 0 Then
                        Dim para As DranoTo.KNParameter = DirectCast(parameters(0), DranoTo.KNParameter)
                        st = para.FormatParameter
                        If (contValue.Length > 0) Then
                            contValue = contValue & vbCrLf & st
                        Else
                            contValue = contValue & st
                        End If
                        mWidth = g.MeasureString(contValue, Me.Font).Width
                        If titleWidth < mWidth Then titleWidth = mWidth
                    End If
                Else
                    Dim parameters As DranoTo.KNParameters = m_KNNode.Parameters
                    Dim cnt As Integer = 0
                    Dim i As Integer
                    If Not parameters Is Nothing Then
                        For i = 0 To parameters.Count - 1 'fix crash
                            Dim para As DranoTo.KNParameter = DirectCast(parameters(i), DranoTo.KNParameter)
                            cnt = cnt + 1
                            ' After 15 parameters the dotted marker is added and the counter is
                            ' moved to the last index, so the loop finishes after this pass.
                            ' Example: with 20 parameters, entries numbered 1 to 15 are listed,
                            ' then the marker and one more entry numbered 20.
                            If cnt > 15 AndAlso i <> parameters.Count - 1 Then
                                contValue = contValue & vbCrLf & "......"
                                i = parameters.Count - 1 'fix crash
                            End If
                            st = Format(i + 1, "") & ": " & para.FormatParameter()
                            If (contValue.Length > 0) Then
                                contValue = contValue & vbCrLf & st
                            Else
                                contValue = contValue & st
                            End If
                            ' The whole accumulated content is measured each time; MeasureString
                            ' gives the width of the widest line of a multi-line string, so
                            ' titleWidth follows the longest line so far.
                            mWidth = g.MeasureString(contValue, Me.Font).Width
                            If titleWidth < mWidth Then titleWidth = mWidth
                        Next
                    End If
                End If
                ' An impacted design-map node appends its impact reason on its own line, widening
                ' the title if the reason is longer.
                If m_designMapNode.IsImpacted Then
                    st = m_designMapNode.ImpactedReason
                    mWidth = g.MeasureString(st, Me.Font).Width
                    If titleWidth < mWidth Then titleWidth = mWidth
                    contValue = contValue & vbCrLf & st
                End If

                ' Tag info is added only when the tag implements KNTagInterface and yields a
                ' non-empty string.
                If m_designMapNode.Tag Is Nothing = False AndAlso TypeOf (m_designMapNode.Tag) Is DranoTo.KNTagInterface Then
                    st = CType(m_designMapNode.Tag, DranoTo.KNTagInterface).TagInfo
                    If Len(st) > 0 Then
                        mWidth = g.MeasureString(st, Me.Font).Width
                        If titleWidth < mWidth Then titleWidth = mWidth
                        contValue = contValue & vbCrLf & st
                    End If
                End If


                ' Whitespace-only content leaves just the title as the tooltip; content without a
                ' title is used bare, and the divider is inserted only when both exist.
                If contValue.Trim.Length > 0 Then
                    If Len(titleValue) > 0 Then
                        If titleWidth = width Then
                            'Merge title to get only one final result from MeasureString() method. Using different strings sometimes produces different-length results.
                            Const TRIM_CHARS As String = " " & vbCrLf
                            Dim contValue2 As String = contValue
                            contValue2 = contValue2.TrimEnd(TRIM_CHARS.ToCharArray)
                            Dim titleValue2 As String = titleValue
                            titleValue2 = titleValue2.TrimEnd(TRIM_CHARS.ToCharArray)
                            Dim mWidth1 As Integer = g.MeasureString(contValue2, Me.Font).Width
                            Dim mWidth2 As Integer = g.MeasureString(titleValue2, Me.Font).Width
                            mWidth2 = CInt(IIf(mWidth1 > mWidth2, mWidth1, mWidth2))

                            titleWidth = mWidth2
                        End If

                        ' One dash's width is the width of twenty dashes divided by 20, which
                        ' spreads MeasureString's padding over many characters; the dash count is
                        ' titleWidth over that width. Example: twenty dashes measuring 100 pixels
                        ' give 5 per dash, so a title width of 150 yields 30 dashes. Both results
                        ' are rounded back to Integer on assignment.
                        mWidth = g.MeasureString("--------------------", Me.Font).Width / 20
                        Dim cntValue As Integer = titleWidth / mWidth
                        Tooltip = titleValue & vbCrLf & New String("-"c, cntValue) & vbCrLf & contValue
                    Else
                        Tooltip = contValue
                    End If
                Else
                    Tooltip = titleValue
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' True when the node belongs to any group, or when it has no group and is the only member of
    ''' its Brothers list; an ungrouped node with live copies is reported as not deletable.
    ''' </summary>
    Friend ReadOnly Property CanDelete() As Boolean
        Get
            Return (m_Group Is Nothing And (Not m_Brothers Is Nothing AndAlso m_Brothers.Count = 1)) Or (Not m_Group Is Nothing)
        End Get
    End Property

    Friend Sub Remove()
        RemoveMapedLinks()
        MyBase.Remove()
    End Sub

    ''' <summary>
    ''' Wraps text to desWidth pixels by growing a prefix one character at a time and measuring it
    ''' with the shared Graphics and the node font. When the prefix overflows, it breaks at the last
    ''' space after position 0, or, if there is none, cuts the prefix as it stands; lines are joined
    ''' with CR LF. retWidth receives the widest prefix that fitted and retLines the number of lines
    ''' produced.
    ''' </summary>
    Private Function WordWrapExt(ByVal text As String, ByVal desWidth As Integer, ByRef retWidth As Integer, ByRef retLines As Integer) As String
        Dim outp As String = text
        Dim hs As String = ""
        Dim len As Integer = 1
        Dim pos As Integer = 0
        Dim lines As Integer = 0
        Dim lWidth As Integer = 0
        Dim t As String = ""
        retWidth = 0
        ' Text that already fits is returned untouched with retLines 0 and retWidth set to the
        ' node's current width rather than the measured text width, so SetText never truncates
        ' such text.
        If g.MeasureString(text, Me.Font).Width > desWidth Then
            Do Until outp.Length <= 0
                ' Past the end of the remainder, hs still holds the whole remainder from the
                ' previous pass and becomes the final line.
                If len > outp.Length Then
                    lines = lines + 1
                    If t = "" Then
                        t = hs
                        Exit Do
                    Else
                        t = t & vbCrLf & hs
                        Exit Do
                    End If
                End If
                hs = outp.Substring(0, len)
                lWidth = g.MeasureString(hs, Me.Font).Width
                If lWidth > desWidth Then
                    ' Example: with "aaa bbbb" overflowing at "aaa bb", pos is 3, so "aaa" is
                    ' emitted and the remainder restarts at "bbbb". A space at position 0 does not
                    ' count and forces a hard cut instead. len is reset to 0 and then incremented
                    ' to 1 below, so the next pass measures the new remainder from its first
                    ' character.
                    pos = hs.LastIndexOf(" ")
                    If pos > 0 Then
                        If t = "" Then
                            t = outp.Substring(0, pos)
                        Else
                            t = t & vbCrLf & outp.Substring(0, pos)
                        End If
                        outp = outp.Substring(pos + 1, outp.Length - (pos + 1))
                        lines = lines + 1
                        len = 0
                    Else
                        If t = "" Then
                            t = outp.Substring(0, len)
                        Else
                            t = t & vbCrLf & outp.Substring(0, len)
                        End If
                        outp = outp.Substring(len, outp.Length - len)
                        lines = lines + 1
                        len = 0
                    End If
                Else
                    ' Only prefixes that fit feed retWidth, so it ends as the widest fitting
                    ' prefix across all lines.
                    retWidth = IIf(retWidth > lWidth, retWidth, lWidth)
                End If
                len = len + 1
            Loop
        Else
            t = text
            retWidth = Size.Width
        End If
        retLines = lines
        Return t
    End Function

    ''' <summary>
    ''' Sets up a node with the graph's default font, a rounded-rectangle shape and the default
    ''' block settings, and starts the Brothers list with the node itself. The status bitmaps are
    ''' Shared and load from embedded resources only while bmpOutofDate is still Nothing; if that
    ''' first bitmap fails to load, the whole set is loaded again by the next constructor.
    ''' </summary>
    Public Sub New(ByVal in_Graph As ObteNix)
        MyBase.New()
        Font = ObteNix.GetDefaultNodeFont()
        Shape.Style = ShapeStyle.RoundRectangle
        m_config = in_Graph.Settings.DefBlock
        Size = m_config.Normal.Size
        Trimming = StringTrimming.EllipsisCharacter
        m_Brothers = New ArrayList
        m_Brothers.Add(Me)
        m_ObteNix = in_Graph
        TextMargin = New Size(4, 20)
        On Error Resume Next
        If bmpOutofDate Is Nothing Then
            bmpOutofDate = GetMyImage("b.OutOfDate.png")
            bmpAutoRefresh = GetMyImage("b.AutoRefresh.png")
            bmpInValid = GetMyImage("b.voliate.png")
            bmpInsideVoliateOut = GetMyImage("b.insidevoliateOut.png")
            bmpInsideOutofdate = GetMyImage("b.insideoutofdate.png")
            bmpInsideVoliate = GetMyImage("b.insidevoliate.png")
            bmpImpacted = GetMyImage("b.Impacted.png")
            bmpDesignMap = GetMyImage("b.DesignMap.png")

            ' The small out-of-date overlay drawn over legacy icons in GetNodeFace is the same
            ' bitmap object as the inside-out-of-date picture.
            sBmpOutofDate = bmpInsideOutofdate
        End If
        OwnerDraw = in_Graph.OwnerDraw
        ' The base Tag is cleared; tag info for the tooltip is read from the design-map node
        ' instead.
        MyBase.Tag = Nothing
    End Sub

    ''' <summary>
    ''' Loads a bitmap embedded as a resource scoped to this type's namespace. If loading fails, On
    ''' Error Resume Next ends the function and it returns Nothing, which callers test before
    ''' drawing several of these images.
    ''' </summary>
    Protected Function GetMyImage(ByVal in_imageName As String) As Bitmap
        On Error Resume Next
        Return New Bitmap(Me.GetType(), in_imageName)
    End Function

    ''' <summary>
    ''' Runs the basic constructor, then assigns the design-map node through the property so that
    ''' the cached KNNode is filled.
    ''' </summary>
    Public Sub New(ByVal in_Graph As ObteNix, ByVal in_KNDesignMapNode As DranoTo.KNDesignMapNode)
        MyClass.New(in_Graph)
        DesignMapNode = in_KNDesignMapNode
    End Sub

    ''' <summary>
    ''' m_KNNode caches the design-map node's KNNode, so anything that swaps the model object must
    ''' call this, as the DesignMapNode setter and LoadFromApp do, before drawing reads the cache.
    ''' </summary>
    Friend Sub RefreshKNnode()
        If m_designMapNode Is Nothing Then
            m_KNNode = Nothing
        Else
            m_KNNode = m_designMapNode.KNNode
        End If
    End Sub

    Friend ReadOnly Property ObteNix() As ObteNix
        Get
            Return m_ObteNix
        End Get
    End Property

    ''' <summary>
    ''' Marks the design-map node as duplicated and creates another view of it on the same graph.
    ''' The copy shares this node's Brothers list and is appended to it. Location, size and zoom
    ''' state are not copied; the copy starts from the constructor defaults.
    ''' </summary>
    Public Function Clone() As KNGNode
        m_designMapNode.Duplicated = True
        Dim o As New KNGNode(m_ObteNix)
        o.DesignMapNode = m_designMapNode
        o.Brothers = m_Brothers
        m_Brothers.Add(o)
        Return o
    End Function

    Public Overridable Sub BringToFront()
        ' Moves the node to the highest z-order index the canvas item count allows.
        ZOrder = AddFlow.Items.Count - 1
    End Sub

    ''' <summary>
    ''' Colours every copy of this node: this copy and any selected copy get in_color, the rest
    ''' in_AffectColor. A copy hidden inside a collapsed visible group colours that group instead,
    ''' so the highlight stays visible. Links are then taken from the first brother only, and only
    ''' those whose far end has this node's ID are highlighted, in bold only when that far end is
    ''' selected.
    ''' </summary>
    Public Sub HighLight(ByVal in_color As Color, ByVal in_isBold As Boolean, ByVal in_AffectColor As Color)
        Dim node As KNGNode
        For Each node In m_Brothers
            If node Is Me Or node.Selected Then
                If Not node.VisibleGroup Is Nothing AndAlso node.VisibleGroup.IsCollapseed Then
                    node.VisibleGroup.DrawColor = in_color
                Else
                    node.DrawColor = in_color
                End If
            Else
                If Not node.VisibleGroup Is Nothing AndAlso node.VisibleGroup.IsCollapseed Then
                    node.VisibleGroup.DrawColor = in_AffectColor
                Else
                    node.DrawColor = in_AffectColor
                End If
            End If
        Next

        node = m_Brothers(0)
        Dim l As KNGLink
        For Each l In node.OutLinks
            If l.Dst.ID = ID Then
                If l.Dst.Selected Then
                    l.HighLight(in_color, in_isBold)
                Else
                    l.HighLight(in_AffectColor, False)
                End If
            End If
        Next
        For Each l In node.InLinks
            If l.Org.ID = ID Then
                If l.Org.Selected Then
                    l.HighLight(in_color, in_isBold)
                Else
                    l.HighLight(in_AffectColor, False)
                End If
            End If
        Next
        ' Bold only raises the border to 2; nothing here lowers it when in_isBold is False, so a
        ' previous bold width stays until Draw or SetDrawingStyle sets the border again.
        If in_isBold Then DrawWidth = 2
    End Sub

    ''' <summary>
    ''' Colours only this node, with no effect on its copies or links.
    ''' </summary>
    Public Sub HighLight(ByVal in_color As Color, ByVal in_isBold As Boolean)
        DrawColor = in_color
        If in_isBold Then DrawWidth = 2
    End Sub

    ''' <summary>
    ''' Auxiliary nodes never take part in layout; any other node is laid out on its own only when
    ''' no grouped group contains it and it is not itself an ungrouped group.
    ''' </summary>
    Friend Function IsInLayOut() As Boolean
        If m_IsAuxNode Then Return False
        Return VisibleGroup Is Nothing And DisplayStatus <> EnumDisPlayStatus.UngroupedGroup
    End Function

    ''' <summary>
    ''' Reference comparison: true only when this node's group is exactly in_Group, and false for a
    ''' node without a group.
    ''' </summary>
    Friend Function IsInLayOut(ByVal in_Group As KNGGroup) As Boolean
        If m_Group Is Nothing Then Return False
        Return m_Group Is in_Group
    End Function

    ''' <summary>
    ''' Redraws this node, then every copy still on a canvas: each copy gets this node's image index
    ''' and its group redrawn, and each other copy refreshes its cached KNNode before drawing.
    ''' Copies whose AddFlow is Nothing are collected and removed from the shared list only after
    ''' the loop, because changing an ArrayList while For Each walks it makes the enumerator throw.
    ''' </summary>
    Friend Function DrawAll() As Boolean
        Draw()
        Dim node As KNGNode
        Dim removed As ArrayList = Nothing
        For Each node In m_Brothers
            If Not node.AddFlow Is Nothing Then
                node.ImageIndex = ImageIndex
                If Not node.Group Is Nothing Then node.Group.Draw()
                If Not node Is Me Then
                    node.RefreshKNnode()
                    node.Draw()
                End If
            Else
                If removed Is Nothing Then
                    removed = New ArrayList
                End If
                removed.Add(node)
            End If
        Next
        If Not removed Is Nothing Then
            For Each node In removed
                m_Brothers.Remove(node)
            Next
        End If
    End Function

    ''' <summary>
    ''' Builds block text from the block display settings. The wrapping width is the configured
    ''' default width, or the current width once the user has resized the node. Display text is
    ''' limited to 12 lines or about 400 characters, and parameters appear only where
    ''' IsParameterVisibleSetting allows them for this node type. The value finally assigned to Text
    ''' is the wrapped short text st.
    ''' </summary>
    Private Sub SetCustomlizedBlock()
        Dim disInfo As KNCustomizedDisplaySetting = m_ObteNix.Settings.DefBlockDisplayInfo
        Dim maxWidth As Integer
        Dim width As Long = disInfo.DefaultSize.Width
        If m_UserResized Then
            width = Size.Width
        End If
        If Not AddFlow Is Nothing AndAlso Not m_designMapNode Is Nothing AndAlso Not m_KNNode Is Nothing Then
            ' WordWrapExt needs the shared Graphics, so it is created from the canvas control
            ' first.
            If g Is Nothing Then
                g = CType(AddFlow, Control).CreateGraphics
            End If
            Dim t As String = m_KNNode.ShortText
            Dim lines As Integer
            Dim mWidth As Integer
            Dim contValue As String = ""

            t = WordWrapExt(m_KNNode.ShortText, width, mWidth, lines)
            ' TrimEnd removes CR only from the end of the whole wrapped string; the inner CR LF
            ' breaks stay in st.
            Dim st As String = t.TrimEnd(Chr(13))

            Dim works() As String
            Dim i As Integer
            Dim nodeType As DranoTo.KNNodeType = m_KNNode.NodeType
            If nodeType Is Nothing Then
                Exit Sub
            End If
            ' The node type picture is added to the canvas image list the first time and replaced
            ' in place afterwards, so ImageIndex stays stable.
            If ImageIndex = -1 AndAlso Not nodeType.BlockPicture Is Nothing Then
                ImageIndex = AddFlow.Images.Add(nodeType.BlockPicture)

            ElseIf Not nodeType.BlockPicture Is Nothing Then
                AddFlow.Images(ImageIndex).Image = nodeType.BlockPicture
            End If

            If nodeType.UseText Or nodeType.IsGroup Then
                If Not m_KNNode.DisplayText Is Nothing AndAlso m_KNNode.DisplayText.Length > 0 AndAlso disInfo.ShowContent Then
                    works = m_KNNode.DisplayText.Split(Chr(10))


                    For i = 0 To UBound(works)
                        t = WordWrapExt(works(i), width, mWidth, lines)
                        If mWidth > maxWidth Then maxWidth = mWidth
                        contValue = contValue & t
                        If i < UBound(works) AndAlso i <= 10 AndAlso contValue.Length <= 400 Then
                            contValue = contValue & vbLf
                        Else
                            Exit For
                        End If
                    Next
                    If i < UBound(works) Then contValue = contValue & vbCrLf & "........."
                End If
            End If
            If nodeType.IsCAD Then
                Dim parameters As DranoTo.KNParameters = m_KNNode.Parameters
                If Not parameters Is Nothing AndAlso parameters.Count > 0 Then
                    Dim para As DranoTo.KNParameter = DirectCast(parameters(0), DranoTo.KNParameter)

                    If disInfo.IsParameterVisibleSetting(nodeType.DisplayName, para.Name) Then
                        t = para.FormatParameter
                        If (contValue.Length > 0) Then
                            contValue = contValue & vbCrLf & t
                        Else
                            contValue = contValue & t
                        End If
                        mWidth = g.MeasureString(contValue, Me.Font).Width
                        If maxWidth < mWidth Then maxWidth = mWidth
                    End If
                End If
            Else
                Dim parameters As DranoTo.KNParameters = m_KNNode.Parameters
                If Not parameters Is Nothing Then
                    For i = 0 To parameters.Count - 1
                        Dim para As DranoTo.KNParameter = DirectCast(parameters(i), DranoTo.KNParameter)
                        If disInfo.IsParameterVisibleSetting(nodeType.DisplayName, para.Name) Then
                            t = Format(i + 1, "") & ": " & para.FormatParameter()
                            If (contValue.Length > 0) Then
                                contValue = contValue & vbCrLf & t
                            Else
                                contValue = contValue & t
                            End If
                            mWidth = g.MeasureString(contValue, Me.Font).Width
                            If maxWidth < mWidth Then maxWidth = mWidth
                        End If
                    Next
                End If
            End If
            ' The divider length is the node's current width over the per-dash width, with a floor
            ' of 10 dashes. Example: a 130-pixel node with 5-pixel dashes gives 26.
            If contValue.Length > 0 Then
                mWidth = g.MeasureString("----------", Me.Font).Width / 10
                maxWidth = Size.Width
                Dim cnt As Integer = maxWidth / mWidth
                If cnt < 10 Then cnt = 10
                If Len(st) > 0 Then
                    contValue = st & vbCrLf & New String("-"c, cnt) & vbCrLf & contValue
                End If
            Else
                contValue = st
            End If

            If m_UserResized Then AutoSize = AutoSize.None
            Text = st
        End If
    End Sub

    ''' <summary>
    ''' Returns True without drawing when no design-map node is attached, and False when the node is
    ''' not on a canvas. Otherwise it sizes the node for zoom, rebuilds the tooltip, refreshes the
    ''' display status, picks the colours, applies them through SetDrawingStyle and refreshes the
    ''' item.
    ''' </summary>
    Friend Overridable Function Draw() As Boolean
        If m_designMapNode Is Nothing Then
            Return True
        End If
        If AddFlow Is Nothing Then
            Return False
        End If

        ' A positive ZoomRate shrinks the node by that factor from the configured normal size.
        ' Example: 86 by 86 at ZoomRate 2 becomes 43 by 43.
        If ZoomRate > 0 Then
            Size = New SizeF(m_config.Normal.Size.Width / ZoomRate, m_config.Normal.Size.Height / ZoomRate)
        End If

        SetToolTips()

        ' ZoomRate -1 is the unzoomed default, and only then is the display status recomputed. The
        ' normal size is restored unless the graph is free style or this is an expanded group,
        ' which keep their current size.
        If ZoomRate = -1 Then
            SetDisPlayStatus()
        End If
        If m_ObteNix.IsFreeStyle = True Then
        ElseIf DisplayStatus = EnumDisPlayStatus.ExpandedGroup Then
        ElseIf ZoomRate <> -1 Then
        Else
            Size = m_config.Normal.Size
        End If
        Dim knDisplayProp As DranoTo.KNNodeDisplayProperty = DisplayProperty
        Dim nodeType As DranoTo.KNNodeType = m_KNNode.NodeType
        ' Colours are changed on the copy returned by Clone rather than on the design-map node's
        ' own display property object.
        Dim ldisplay As DranoTo.KNNodeDisplayProperty = m_designMapNode.DisplayProperty.Clone(m_designMapNode)
        ' View-only nodes get a fixed light-gray fill with a dark-gray border and text. Other
        ' nodes whose KNNode owner differs from this design map get a light-gray fill. A node with
        ' a required parameter left empty then gets its own fill colour, overriding either of
        ' those.
        If m_OnlyForView Then
            ldisplay.BlockColor = Color.FromArgb(255, 240, 240, 240)
            ldisplay.BorderColor = Color.DarkGray
            ldisplay.TextColor = Color.DarkGray
            ldisplay.GradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
            ldisplay.GradientColor = ldisplay.BlockColor
            ldisplay.ShowGradient = True
        Else
            If Not BeenOwned Then
                ldisplay.BlockColor = Color.LightGray
                ldisplay.GradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
                ldisplay.GradientColor = ldisplay.BlockColor
                ldisplay.ShowGradient = True
            End If
        End If
        If NeedFillCPParameter() Then
            ldisplay.BlockColor = Color.FromArgb(255, 207, 253, 239)
        End If
        Shadow = Nothing

        SetDrawingStyle(ldisplay, m_ObteNix.IsFreeStyle)
        ' Zoomed nodes get a gray border that lightens and thins as ZoomRate grows: v = 256 - 256
        ' / ZoomRate and width 9 - ZoomRate. Example: ZoomRate 2 gives gray 128 and width 7, and
        ' ZoomRate 4 gives 192 and width 5.
        If ZoomRate > 0 Then
            Dim v As Long = 256 - 256 / ZoomRate
            DrawColor = Color.FromArgb(255, v, v, v)
            DrawWidth = 9 - ZoomRate
        End If

        Refresh()
        Return True
    End Function

    ''' <summary>
    ''' Applies the node's cached DisplayProperty.
    ''' </summary>
    Public Sub SetDrawingStyle(ByVal manualLayout As Boolean)
        SetDrawingStyle(DisplayProperty, manualLayout)
    End Sub

    ''' <summary>
    ''' Out-of-date nodes keep their current caption and alignment. Otherwise compact mode puts the
    ''' text low-left with the image centred, and normal mode wraps the short text to three lines
    ''' with the text top-right and the image on the left, leaving 33 pixels for a type picture or 4
    ''' without one. Colours, border, font and gradient are then copied from in_Display, and the
    ''' face image is regenerated.
    ''' </summary>
    Public Sub SetDrawingStyle(ByVal in_Display As DranoTo.KNNodeDisplayProperty, ByVal manualLayout As Boolean)
        If m_designMapNode Is Nothing Then Exit Sub
        If Not m_designMapNode.IsOutOfDate Then
            If m_ObteNix.CompactMode Then
                TextMargin = New System.Drawing.Size(2, 0)
                Alignment = Alignment.LeftLow
                ImagePosition = ImagePosition.Center
            Else
                If Not m_KNNode.NodeType.BlockPicture Is Nothing Then
                    SetText(3, CInt(Size.Width - 33))
                Else
                    SetText(3, CInt(Size.Width - 4))
                End If
                TextMargin = New System.Drawing.Size(2, 0)
                Alignment = Alignment.TopRight
                ImagePosition = ImagePosition.Left
            End If
        End If
        FillColor = in_Display.Color
        TextColor = in_Display.TextColor
        DrawColor = in_Display.BorderColor
        DashStyle = in_Display.BorderDashStyle
        DrawWidth = in_Display.BorderWidth
        Font = in_Display.Font

        Gradient = in_Display.ShowGradient
        GradientColor = in_Display.GradientColor
        GradientMode = in_Display.GradientMode
        DrawWidth = in_Display.BorderWidth
        DashStyle = in_Display.BorderDashStyle
        setNodeImage()
    End Sub

    ''' <summary>
    ''' The canvas image list is created on demand. The face is added once and replaced in place on
    ''' later calls, so ImageIndex stays valid for DrawAll to copy to the node's copies.
    ''' </summary>
    Private Sub setNodeImage()
        If AddFlow.Images Is Nothing Then AddFlow.Images = New Lassalle.Flow.ImagesCollection
        If ImageIndex < 0 Then
            ImageIndex = AddFlow.Images.Add(GetNodeFace())
        Else
            AddFlow.Images(ImageIndex).Image = GetNodeFace()
        End If
    End Sub

    ''' <summary>
    ''' Builds the compact-mode face: the type picture is widened to the right to make room for each
    ''' sub-status picture, and those pictures are placed bottom-aligned with 2-pixel gaps. The main
    ''' status picture, when marked PicStatusRight, is added at 10 by 10 in the bottom-right corner.
    ''' Example: a 16-pixel picture with two 8-pixel sub-statuses gives a 36-pixel-wide bitmap with
    ''' the statuses at x = 18 and x = 28.
    ''' </summary>
    Protected Function GetCompactNodeFace(ByVal In_Image As Image) As Bitmap
        If In_Image Is Nothing Then Return Nothing
        Dim back As Bitmap
        Dim xOffset As Integer = 0
        If Not m_KNNode.SubStatuses Is Nothing Then
            For Each st As DranoTo.KNStatus In m_KNNode.SubStatuses
                Dim status As Bitmap = st.BlockPicture
                If Not status Is Nothing Then
                    xOffset += status.Width + 2
                End If
            Next
            back = New Bitmap(In_Image.Size.Width + xOffset, In_Image.Size.Height)
            ' The shared Graphics is disposed and replaced by one bound to the new bitmap; later
            ' measurements through the shared field use this bitmap's Graphics until another
            ' caller replaces it.
            If Not g Is Nothing Then g.Dispose()
            g = Graphics.FromImage(back)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.DrawImage(In_Image, 0, 0, In_Image.Width, In_Image.Height)
            xOffset = In_Image.Width + 2
            For Each st As DranoTo.KNStatus In m_KNNode.SubStatuses
                Dim status As Bitmap = st.BlockPicture
                If Not status Is Nothing Then
                    g.DrawImage(status, xOffset, back.Height - status.Height)
                    xOffset += status.Width + 2
                End If
            Next
        Else
            back = CType(In_Image.Clone, Bitmap)
            If Not g Is Nothing Then g.Dispose()
            g = Graphics.FromImage(back)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        End If

        Dim status2 As DranoTo.KNStatus = PublicShare.g_statuses.GetStatus(m_KNNode.Status)
        If Not status2 Is Nothing Then
            Dim bmpStatus As Bitmap = status2.BlockPicture
            If Not bmpStatus Is Nothing AndAlso status2.PictureStatus = DranoTo.KNStatus.PictureStatusType.PicStatusRight Then
                g.DrawImage(bmpStatus, back.Width - 10, back.Height - 10, 10, 10)
                Return back
            End If
        End If
        Return back
    End Function

    ''' <summary>
    ''' Wraps ShortText to MaxWidth and, when that produces more than in_MaxLine lines, cuts at the
    ''' in_MaxLine-th CR and adds "...". Example: four wrapped lines with in_MaxLine 3 keep the text
    ''' up to two characters before the third CR. Text that fits reports 0 lines and is never cut.
    ''' On Error Resume Next skips a failing step and runs the remaining statements.
    ''' </summary>
    Protected Sub SetText(ByVal in_MaxLine As Integer, ByVal MaxWidth As Integer)
        On Error Resume Next
        Dim width, lines As Integer
        Dim S() As Char = vbCr.ToCharArray
        Dim t As String = WordWrapExt(KNNode.ShortText, MaxWidth, width, lines)
        If lines > in_MaxLine Then
            Dim k As Integer
            Dim idx As Integer = -1
            Dim idx2 As Integer
            For k = 1 To in_MaxLine
                idx2 = t.IndexOf(S, idx + 1)
                If idx2 <> -1 Then
                    idx = idx2
                Else
                    Exit For
                End If
            Next
            t = t.Substring(0, idx - 2)
            t = t & "..."
        End If
        Text = t
    End Sub

    ''' <summary>
    ''' Renders the bitmap the canvas shows as the node image. Compact mode hands off to
    ''' GetCompactNodeFace. Otherwise the drawing area shrinks for some shapes and layers are drawn
    ''' in order: type picture top-right, background near the bottom, legacy icon bottom-left, then
    ''' the out-of-date marker or the validity, status and impact badges, then revision texts and
    ''' the auto-refresh icon. The local g shadows the shared Graphics field, so drawing here does
    ''' not replace it.
    ''' </summary>
    Protected Overridable Function GetNodeFace() As Bitmap
        If m_designMapNode Is Nothing Then Return Nothing
        Dim g As Graphics
        Dim border As Integer
        Dim block As SizeF = Me.Size
        Dim displayProp As DranoTo.KNNodeDisplayProperty = m_designMapNode.DisplayProperty
        If m_ObteNix.CompactMode Then
            Shape.Style = ShapeStyle.RoundRectangle
            SetText(2, Size.Width - 24)
            Return GetCompactNodeFace(m_KNNode.NodeType.BlockPicture)
        Else
            Shape.Style = m_KNNode.NodeType.Shape
            ' Example: a 65 by 65 Report shape draws on 48.75 by 48.75, so w and h become 47 after
            ' subtracting 2 and rounding to Integer.
            Select Case m_KNNode.NodeType.Shape
                Case ShapeStyle.Chevron
                    block = New SizeF(Size.Width, Size.Height * (15 / 16))
                Case ShapeStyle.Report
                    block = New SizeF(Size.Width * (3 / 4), Size.Height * (3 / 4))
                Case ShapeStyle.Symbol4
                    block = New SizeF(Size.Width * (3 / 4), Size.Height)
            End Select
        End If

        Dim X As SizeF
        On Error Resume Next
        ' Chevron shapes raise the bottom-anchored icons and texts by 5 pixels.
        If Shape.Style = ShapeStyle.Chevron Then border = 5 Else border = 0
        Dim w As Integer = block.Width - 2
        Dim h As Integer = block.Height - 2
        Dim mImage As New Bitmap(w, h)
        ' Expanded groups get a blank bitmap of the right size.
        If m_displayStatus = EnumDisPlayStatus.ExpandedGroup Then Return mImage
        g = Graphics.FromImage(mImage)
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        Dim nodeIco As Bitmap = m_KNNode.NodeType.BlockPicture
        If Not nodeIco Is Nothing Then
            g.DrawImage(nodeIco, New RectangleF(w - nodeIco.Width, 0, nodeIco.Width, nodeIco.Height))
        End If
        Dim bmpBG As Bitmap = displayProp.Background
        If Not bmpBG Is Nothing AndAlso Not m_ObteNix.CompactMode Then
            g.DrawImage(bmpBG, New RectangleF((w - bmpBG.Width) / 2, (h - bmpBG.Height - 4), bmpBG.Width, bmpBG.Height))
        End If

        ' The legacy-object icon comes from the linker for that object's type and is drawn at the
        ' bottom-left, with the out-of-sync overlay offset up and to the right over it. Linker
        ' icons are released afterwards when the object's document is logical.
        If Not m_designMapNode.LegacyObject Is Nothing Then
            Dim bmp As Bitmap
            Dim oLnker As DranoTo.ApplicationLinker = PublicShare.g_system.GetApplicationLinkers.GetApplicationLinker(m_designMapNode.LegacyObject.LegacyObjectType)
            bmp = oLnker.GetIcon(m_designMapNode.LegacyObject, "Block")
            If Not bmp Is Nothing Then
                g.DrawImage(bmp, 4, (h - bmp.Height) - border - 2, bmp.Width, bmp.Height)
                If m_designMapNode.IsOutOfSync Then
                    If Not sBmpOutofDate Is Nothing Then g.DrawImage(sBmpOutofDate, 12, (h - bmp.Height) - border - 8, sBmpOutofDate.Width, sBmpOutofDate.Height)
                End If
            End If
            If Not m_designMapNode.LegacyObject.Document Is Nothing Then
                If m_designMapNode.LegacyObject.Document.IsLogical Then
                    oLnker.DestroyLinkerIcons()
                End If
            End If
        End If
        ' An out-of-date node shows only the out-of-date picture, centred at the top; the
        ' validity, status and impact badges are drawn only for up-to-date nodes. An unmet
        ' condition also clears the caption.
        If Not UptoDate Then
            If Not bmpOutofDate Is Nothing Then
                g.DrawImage(bmpOutofDate, New RectangleF((w - bmpOutofDate.Width) / 2, 0, bmpOutofDate.Width, bmpOutofDate.Height))
            End If
        Else
            If Not m_KNNode.IsConditionSatisfied Then
                g.DrawImage(bmpInValid, New RectangleF((w - bmpInValid.Width) / 2, (h - bmpInValid.Height) / 2, bmpInValid.Width, bmpInValid.Height))
                Text = ""
            End If
            Dim status As DranoTo.KNStatus = PublicShare.g_statuses.GetStatus(m_KNNode.Status)
            If Not status Is Nothing Then
                Dim bmpStatus As Bitmap = status.BlockPicture
                If Not bmpStatus Is Nothing Then
                    ' PicStatusBehind pictures go to the top-left corner. Other status pictures
                    ' are aligned with the bottom of the type picture's area and are skipped when
                    ' the type has no picture.
                    If status.PictureStatus = DranoTo.KNStatus.PictureStatusType.PicStatusBehind Then
                        g.DrawImage(bmpStatus, 0, 0, bmpStatus.Width, bmpStatus.Height)
                    Else
                        If Not nodeIco Is Nothing Then g.DrawImage(bmpStatus, New RectangleF(w - nodeIco.Width, nodeIco.Height - bmpStatus.Height, bmpStatus.Width, bmpStatus.Height))

                    End If
                End If
            End If

            If m_designMapNode.IsImpacted Then
                g.DrawImage(bmpImpacted, 5, 5, bmpImpacted.Width, bmpImpacted.Height)
            End If
        End If

        Dim txtAvoidance As New Size(0, 0)
        If displayProp.ShowRevsion Then
            ' The revision is divided by 100 and shown with two decimals at the bottom-right, for
            ' example CurrentRevision 150 becomes "R1.50". txtAvoidance keeps the size of the last
            ' text measured so the auto-refresh icon can sit just left of it; when both texts are
            ' shown, that is the linked-document revision drawn at the bottom-left.
            Dim r As String = "R" + Format(m_KNNode.CurrentRevision / 100, "0.00")
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
            X = g.MeasureString(r, RevisionFont)
            txtAvoidance = New Size(X.Width + 1, X.Height + 1)
            Dim revCol As Color = Color.Black
            If OnlyForView Then revCol = Color.DarkGray
            Dim revBrush As New SolidBrush(revCol)
            g.DrawString(r, RevisionFont, revBrush, w - txtAvoidance.Width, h - txtAvoidance.Height - border)
            revBrush.Dispose()
        End If

        If Len(m_designMapNode.KNNode.LinkedDocRevision) > 0 Then
            Dim r As String = m_designMapNode.KNNode.LinkedDocRevision
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
            X = g.MeasureString(r, RevisionFont)
            txtAvoidance = New Size(X.Width + 1, X.Height + 1)
            Dim revCol As Color = Color.Black
            If OnlyForView Then revCol = Color.DarkGray
            Dim revBrush As New SolidBrush(revCol)
            g.DrawString(r, RevisionFont, revBrush, 0, h - txtAvoidance.Height - border)
            revBrush.Dispose()
        End If
        If m_designMapNode.AutoUpdate And Not bmpAutoRefresh Is Nothing Then
            g.DrawImage(bmpAutoRefresh, w - txtAvoidance.Width - bmpAutoRefresh.Width, h - txtAvoidance.Height - border, bmpAutoRefresh.Width, bmpAutoRefresh.Height)
        End If
        g.Dispose()

        Return mImage
    End Function

    ''' <summary>
    ''' True when any parameter has an empty value and is not marked default, which Draw uses to
    ''' tint the block. False when the design-map node, its KNNode or the parameters are missing.
    ''' </summary>
    Friend Function NeedFillCPParameter() As Boolean
        If Not m_designMapNode Is Nothing AndAlso Not m_KNNode Is Nothing AndAlso Not m_KNNode.Parameters Is Nothing Then
            For Each para As DranoTo.KNParameter In m_KNNode.Parameters
                If para.Value = "" And Not para.IsDefault Then Return True
            Next
            Return False
        Else
            Return False
        End If
    End Function

    Friend Function CanAcceptLinker(ByVal in_appLinker As DranoTo.ApplicationLinker) As Boolean
        Return BeenOwned
    End Function

    ''' <summary>
    ''' MapLinks and RemoveMapedLinks walk the same Links collection, casting each entry to KNGLink;
    ''' Remove calls the latter before the base removal.
    ''' </summary>
    Friend Sub MapLinks()
        If Not Links Is Nothing Then
            For Each l As KNGLink In Links
                l.MapLink()
            Next
        End If
    End Sub

    Friend Sub RemoveMapedLinks()
        If Not Links Is Nothing Then
            For Each l As KNGLink In Links
                l.RemoveMapedLink()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only primitive node types open the update dialog and return its result. For other types no
    ''' dialog is shown and the function returns the default value of enumUpdateResult. The Using
    ''' block disposes the form on both paths.
    ''' </summary>
    Friend Overridable Function Update(ByVal in_CanApprove As Boolean, ByVal in_CanTest As Boolean) As frmUpdateBlock.enumUpdateResult
        Using frmUpdate As New frmUpdateBlock
            If m_KNNode.NodeType.IsPrimitive Then
                frmUpdate.SetNode(Me, in_CanApprove, in_CanTest)
                frmUpdate.ShowDialog()
                Return frmUpdate.Result
            End If
        End Using
    End Function

    ''' <summary>
    ''' Builds the localized warning that lists nodes already using the selected object. Each entry
    ''' is a tab plus one of three formats: the container format with parent folder names when the
    ''' owner design map is a container and folder names were found, the design-map format with the
    ''' owner's name otherwise, or the node-only format when no owner could be looked up. Entries
    ''' are separated by CR, and an empty or Nothing list gives an empty string.
    ''' </summary>
    Private Function formatObjectIsAlreadyUsedMessage(ByVal affectedNodes As ArrayList) As String

        Dim result As String = ""

        If affectedNodes IsNot Nothing AndAlso 0 < affectedNodes.Count Then
            Dim owners As New SortedList
            Dim containerFolders As New SortedList
            Dim sb As New System.Text.StringBuilder
            Dim needsFavoredPunctuation As Boolean = False
            Dim client As DranoTo.KNClient
            For Each affectedNode As DranoTo.KNNode In affectedNodes
                If needsFavoredPunctuation Then
                    sb.Append(vbCr)
                End If
                ' Owners are cached by OwnerID and folder names by node ID in SortedLists, so
                ' repeated nodes and owners reuse earlier client lookups. A Nothing owner is
                ' cached too, which sends later nodes of that owner straight to the node-only
                ' format, as does a missing client.
                If Not owners.ContainsKey(affectedNode.OwnerID) OrElse Not containerFolders.ContainsKey(affectedNode.ID) Then
                    client = PublicShare.g_system.GetClient
                    If client IsNot Nothing Then
                        Dim owner As DranoTo.KNDesignMap
                        If owners.ContainsKey(affectedNode.OwnerID) Then
                            owner = DirectCast(owners(affectedNode.OwnerID), DranoTo.KNDesignMap)
                        Else
                            owner = client.GetDesignMapByID(affectedNode.OwnerID)
                            owners.Add(affectedNode.OwnerID, owner)
                        End If
                        If owner IsNot Nothing AndAlso owner.IsContainer AndAlso Not containerFolders.ContainsKey(affectedNode.ID) Then
                            Dim containerNodes As DranoTo.KNContainerTreeNode() = client.GetContainerFoldersForNode(affectedNode.ID)
                            If containerNodes IsNot Nothing Then
                                Dim folderNames As New System.Text.StringBuilder
                                For Each containerNode As DranoTo.KNContainerTreeNode In containerNodes
                                    ' Each container tree node's folder is its parent, looked up
                                    ' by ParentID. Folder names are single-quoted and
                                    ' comma-separated, for example 'A', 'B'.
                                    Dim containerFolder As DranoTo.KNContainerTreeNode = client.GetContainerFolderByID(containerNode.ParentID)
                                    If containerFolder IsNot Nothing Then
                                        If 0 < folderNames.Length Then
                                            folderNames.Append(", ")
                                        End If
                                        folderNames.AppendFormat("'{0}'", containerFolder.Name)
                                    End If
                                Next
                                containerFolders.Add(affectedNode.ID, folderNames.ToString)
                            End If
                        End If
                    End If
                End If
                sb.Append(vbTab)
                Dim foundOwnerDM As Boolean = False
                If owners.ContainsKey(affectedNode.OwnerID) Then
                    Dim owner As DranoTo.KNDesignMap = DirectCast(owners(affectedNode.OwnerID), DranoTo.KNDesignMap)
                    If owner IsNot Nothing Then
                        If owner.IsContainer AndAlso containerFolders.ContainsKey(affectedNode.ID) Then
                            If containerFolders.ContainsKey(affectedNode.ID) Then
                                sb.AppendFormat(PublicShare.GetLocalizedString("warningFailedToLinkEntryContainer"), affectedNode.ShortText, containerFolders.Item(affectedNode.ID))
                                foundOwnerDM = True
                            End If
                        Else
                            sb.AppendFormat(PublicShare.GetLocalizedString("warningFailedToLinkEntryDM"), affectedNode.ShortText, owner.Name)
                            foundOwnerDM = True
                        End If
                    End If
                End If
                If Not foundOwnerDM Then
                    sb.AppendFormat(PublicShare.GetLocalizedString("warningFailedToLinkEntryNode"), affectedNode.ShortText)
                End If
                needsFavoredPunctuation = True
            Next
            result = String.Format(PublicShare.GetLocalizedString("warningFailedToLink"), sb.ToString)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Links this node to the object currently selected in the linker's document. The user is asked
    ''' to confirm in several cases, and a No answer returns False. Any existing link that would be
    ''' replaced is broken, this node's parameters and text are pushed to the linker, and the
    ''' linker's selection, text and parameters are then read back to create the new link. Returns
    ''' False when no object is selected.
    ''' </summary>
    Friend Function LoadFromApp(ByVal in_appLinker As DranoTo.ApplicationLinker) As Boolean
        Dim document As DranoTo.KNDocument
        Dim lptr As DranoTo.KNLegacyObject

        Dim oParams As New DranoTo.KNParameters
        LoadFromApp = False

        ' The document is read after it is activated; with no document nothing else runs.
        in_appLinker.SetActiveDocument()
        document = in_appLinker.GetDocument()
        If document Is Nothing Then
            Return False
        End If
        If Not m_designMapNode Is Nothing AndAlso Not m_designMapNode.KNNode Is Nothing Then
            ' Each prompt below appears only in its own case, and No cancels: WordLinker with a
            ' node type that does not parse text; ExcelLinker with a type that cannot take
            ' parameters; existing display text when the linker can extract content; and
            ' ExcelLinker on a text-parsing type that already has parameters.
            If in_appLinker.GetClassName = "ApplicationLinker.WordLinker" Then
                If Not m_designMapNode.KNNode.NodeType.ParseText Then
                    If PublicShare.KNMsgBox("LinkToBlock_NoParseText", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                        Return False
                    End If
                End If
            End If
            If in_appLinker.GetClassName = "ApplicationLinker.ExcelLinker" Then
                If Not m_designMapNode.KNNode.NodeType.CanInputParameter Then
                    If PublicShare.KNMsgBox("LinkToBlock_NoParameters", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                        Return False
                    End If
                End If
            End If
            If Not String.IsNullOrEmpty((m_designMapNode.KNNode.DisplayText & String.Empty).Trim) Then
                If in_appLinker.CanExtractContent Then
                    If PublicShare.KNMsgBox("LinkToBlock_ContentNotEmpty", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                        Return False
                    End If
                End If
                If in_appLinker.GetClassName = "ApplicationLinker.ExcelLinker" Then
                    If m_designMapNode.KNNode.NodeType.ParseText Then
                        If Not m_KNNode.Parameters Is Nothing AndAlso m_KNNode.Parameters.Count > 0 Then
                            If PublicShare.KNMsgBox("LinkToBlock_ParamsExist", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                Return False
                            End If
                        End If
                    End If
                End If
            End If
        End If

        If Not m_designMapNode Is Nothing AndAlso Not m_designMapNode.LegacyObject Is Nothing Then
            If Not DesignMapNode.LegacyObject.Document Is Nothing Then
                ' An existing link is replaced after a confirmation when its document differs from
                ' the linker's, and for WordLinker even with the same document. The old link is
                ' broken and the cached KNNode refreshed before the parameters are read.
                If m_designMapNode.LegacyObject.Document.ID <> in_appLinker.GetDocument.ID OrElse in_appLinker.GetClassName = "ApplicationLinker.WordLinker" Then
                    If PublicShare.KNMsgBox(60007L, MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                        Return False
                    End If
                    ' remove the relation between the node and the old document
                    m_designMapNode.LegacyObject.BreakLink(m_designMapNode.KNNode)
                    RefreshKNnode()
                End If
            End If
        End If

        Dim params As DranoTo.KNParameters = m_KNNode.Parameters
        LoadFromApp = False

        ' set legacy parameters for the object in in_appLinker
        Dim UnitsOfDocAreImutable As Boolean = False
        ' For WordLinker or ExcelLinker on a node with display text, the flag is set when the node
        ' has no linked object type or is linked through anything other than ExcelLinker; it
        ' changes how parameters are copied below.
        If in_appLinker.GetClassName = "ApplicationLinker.ExcelLinker" Or in_appLinker.GetClassName = "ApplicationLinker.WordLinker" Then
            If Not m_designMapNode Is Nothing AndAlso Not m_designMapNode.KNNode Is Nothing AndAlso Not String.IsNullOrEmpty(m_designMapNode.KNNode.DisplayText) Then
                If m_designMapNode.LegacyObject Is Nothing OrElse m_designMapNode.LegacyObject.LegacyObjectType Is Nothing Then
                    'This condition occurs when a block has been linked to content and is then unlinked when the user chooses to clear content after the unlink.
                    UnitsOfDocAreImutable = True
                ElseIf m_designMapNode.LegacyObject.LegacyObjectType.ClassName <> "ApplicationLinker.ExcelLinker" Then
                    UnitsOfDocAreImutable = True
                End If
            End If
        End If

        ' Parameters are copied into new KNParameter objects rather than passed directly. With the
        ' flag set, the direction is blanked and any reference containing "EUNIT=" in any letter
        ' case is blanked; other references are kept.
        If Not params Is Nothing Then
            For Each Param As DranoTo.KNParameter In params
                Dim newPara As New DranoTo.KNParameter
                If UnitsOfDocAreImutable Then
                    newPara.Direction = String.Empty
                    If Not String.IsNullOrEmpty(Param.Reference) AndAlso Param.Reference.ToUpper.IndexOf("EUNIT=") >= 0 Then
                        newPara.Reference = String.Empty
                    Else
                        newPara.Reference = Param.Reference
                    End If
                Else
                    newPara.Direction = Param.Direction
                    newPara.Reference = Param.Reference
                End If
                newPara.Name = Param.Name
                newPara.ID = Param.ID
                newPara.Unit = Param.Unit
                newPara.Value = Param.Value
                newPara.DefaultIDRef = Param.DefaultIDRef

                oParams.Add(newPara)
            Next
        End If
        in_appLinker.SetParameters(oParams)

        ' now display the text and the RTF in the legacy document node
        in_appLinker.SetDisplayText(m_KNNode.DisplayText, m_KNNode.Rtf)

        ' get the selected objects
        Dim affectedNodes As New ArrayList
        ' The linker returns the selected object and may fill affectedNodes. If no object is
        ' returned, the user sees the already-used message when any nodes were reported, and the
        ' function returns False.
        lptr = in_appLinker.GetSelectedObject(m_KNNode.NodeType.ParseText, affectedNodes)

        If lptr Is Nothing Then
            If affectedNodes.Count > 0 Then
                MsgBox(formatObjectIsAlreadyUsedMessage(affectedNodes), MsgBoxStyle.OkOnly, DranoTo.KNSystem.ProductLongTitle)
            End If
            Exit Function
        End If

        ' get the text again
        Dim rtf As String = ""
        ' Display text, RTF (through the ByRef argument) and short text are read back from the
        ' linker after the parameters and text were pushed, so the link stores the linker's
        ' version.
        Dim displayText As String = in_appLinker.GetDisplayText(rtf)
        Dim shortText As String = in_appLinker.GetShortText()

        ' now set the actual links
        m_designMapNode.LinkLegacyObject(lptr, shortText, displayText, rtf, in_appLinker.GetParameters, True)

        Return True
    End Function

    ''' <summary>
    ''' Non-group nodes take their status from their group: no group gives Normal, a grouped group
    ''' gives InsideExpandedGroup or InsideCollapseGroup depending on expansion, and an ungrouped
    ''' group gives InUngroupedGroup. Groups keep whatever status was assigned. The status then sets
    ''' visibility, selection and movement.
    ''' </summary>
    Public Overridable Function SetDisPlayStatus() As EnumDisPlayStatus
        If Not TypeOf Me Is KNGGroup Then
            If m_Group Is Nothing Then
                m_displayStatus = EnumDisPlayStatus.Normal
            Else
                If m_Group.IsGrouped Then
                    If m_Group.IsExpanded Then
                        m_displayStatus = EnumDisPlayStatus.InsideExpandedGroup
                    Else
                        m_displayStatus = EnumDisPlayStatus.InsideCollapseGroup
                    End If
                Else
                    m_displayStatus = EnumDisPlayStatus.InUngroupedGroup
                End If
            End If
        End If

        Select Case m_displayStatus
            ' Collapsed members are hidden and unselectable and the function returns -1; the other
            ' cases return the default value, Normal. ExpandedGroup, CollapsedGroup and
            ' UngroupedGroup match no Case, so nodes with those statuses keep their current flags.
            Case EnumDisPlayStatus.InsideCollapseGroup
                Hidden = True
                Selectable = False
                Return -1
            Case EnumDisPlayStatus.InsideExpandedGroup
                Hidden = False
                Selectable = True
                XMoveable = False
                YMoveable = False
            ' Members of an ungrouped group can move only in manual edit mode, while nodes with
            ' Normal status also move in free-style mode; members of an expanded group stay fixed.
            Case EnumDisPlayStatus.InUngroupedGroup
                Hidden = False
                Selectable = True
                If m_ObteNix.ManualEdit Then
                    XMoveable = True
                    YMoveable = True
                Else
                    XMoveable = False
                    YMoveable = False
                End If
            Case EnumDisPlayStatus.Normal
                Hidden = False
                Selectable = True
                If m_ObteNix.ManualEdit Or m_ObteNix.IsFreeStyle Then
                    XMoveable = True
                    YMoveable = True
                Else
                    XMoveable = False
                    YMoveable = False
                End If
        End Select
    End Function

    Friend Overridable Sub UpdateListPositionAndSize()
        setNodeImage()
    End Sub

    ''' <summary>
    ''' After this, Draw returns early because the design-map node is gone, and the layout lists are
    ''' released.
    ''' </summary>
    Public Overridable Sub Dispose()
        m_designMapNode = Nothing
        m_LytInfo.Dispose()
    End Sub

    ''' <summary>
    ''' The model object this node shows; many members return early or report defaults when it is
    ''' Nothing.
    ''' </summary>
    Friend m_designMapNode As DranoTo.KNDesignMapNode
    Private m_Group As KNGGroup
    ''' <summary>
    ''' Shared by all copies of one design-map node; see Brothers.
    ''' </summary>
    Private m_Brothers As ArrayList
    Private m_Order As Long
    Protected m_ObteNix As ObteNix
    Protected m_OnlyForView As Boolean = False
    Protected m_displayStatus As EnumDisPlayStatus
    Protected m_KNNode As DranoTo.KNNode
    Private m_config As Settings
    ''' <summary>
    ''' Layout scratch data owned by this node and released in Dispose.
    ''' </summary>
    Private m_LytInfo As New LayOutInformation(Me)
    ''' <summary>
    ''' Status pictures shared by all nodes and loaded by the first constructor that succeeds.
    ''' </summary>
    Protected Shared bmpOutofDate As Bitmap
    Protected Shared bmpAutoRefresh As Bitmap
    Protected Shared sBmpOutofDate As Bitmap
    Protected Shared bmpInValid As Bitmap
    Protected Shared bmpInsideVoliateOut As Bitmap
    Protected Shared bmpInsideOutofdate As Bitmap
    Protected Shared bmpInsideVoliate As Bitmap
    Protected Shared bmpImpacted As Bitmap
    Protected Shared bmpDesignMap As Bitmap
    Protected m_IsAuxNode As Boolean = False
    Private m_NeedReDraw As Boolean = True
    ''' <summary>
    ''' One Graphics for text measurement shared by all nodes; it is bound to a canvas control or,
    ''' after GetCompactNodeFace, to a bitmap.
    ''' </summary>
    Private Shared g As Graphics
    Private m_UserResized As Boolean = False
    ''' <summary>
    ''' -1 means unzoomed; a positive value divides the normal size in Draw.
    ''' </summary>
    Private m_ZoomRate As Integer = -1
    Private m_revisionFont As Font
    ''' <summary>
    ''' Filled from the design-map node on the first read of DisplayProperty.
    ''' </summary>
    Protected m_NodeDisplay As DranoTo.KNNodeDisplayProperty

    Friend Property NeedReDraw() As Boolean
        Get
            Return m_NeedReDraw
        End Get
        Set(ByVal value As Boolean)
            m_NeedReDraw = value
        End Set
    End Property

    ''' <summary>
    ''' Falls back to the graph's default node font the first time it is read without having been
    ''' set.
    ''' </summary>
    Friend Property RevisionFont() As Font
        Get
            If m_revisionFont Is Nothing Then
                m_revisionFont = ObteNix.GetDefaultNodeFont()
            End If
            Return m_revisionFont
        End Get
        Set(ByVal value As Font)
            m_revisionFont = value
        End Set
    End Property

    Friend ReadOnly Property IsAuxNode() As Boolean
        Get
            Return m_IsAuxNode
        End Get
    End Property

    Friend Property ZoomRate() As Integer
        Get
            Return m_ZoomRate
        End Get
        Set(ByVal value As Integer)
            m_ZoomRate = value
        End Set
    End Property

    ''' <summary>
    ''' When set, SetCustomlizedBlock wraps to the current width and turns AutoSize off.
    ''' </summary>
    Friend Property UserResized() As Boolean
        Get
            Return m_UserResized
        End Get
        Set(ByVal value As Boolean)
            m_UserResized = value
        End Set
    End Property

    Friend ReadOnly Property LytInfo() As LayOutInformation
        Get
            Return m_LytInfo
        End Get
    End Property

    ''' <summary>
    ''' Setting the status applies it at once through SetDisPlayStatus; for non-group nodes that
    ''' call recomputes the status from the group, so the assigned value is replaced.
    ''' </summary>
    Friend Property DisplayStatus() As EnumDisPlayStatus
        Get
            Return m_displayStatus
        End Get
        Set(ByVal Value As EnumDisPlayStatus)
            m_displayStatus = Value
            SetDisPlayStatus()
        End Set
    End Property

    Friend Property Config() As Settings
        Get
            Return m_config
        End Get
        Set(ByVal Value As Settings)
            m_config = Value
        End Set
    End Property

    ''' <summary>
    ''' True for visible nodes that are an expanded group or sit inside one.
    ''' </summary>
    Friend ReadOnly Property IsFloat() As Boolean
        Get
            Return Not Hidden And (DisplayStatus = EnumDisPlayStatus.ExpandedGroup Or DisplayStatus = EnumDisPlayStatus.InsideExpandedGroup)
        End Get
    End Property

    Public Overridable Property OnlyForView() As Boolean
        Get
            Return m_OnlyForView
        End Get
        Set(ByVal Value As Boolean)
            m_OnlyForView = Value
        End Set
    End Property

    ''' <summary>
    ''' A node counts as owned when its KNNode's OwnerID equals the ID of the design map that holds
    ''' the design-map node; false when either model object is missing.
    ''' </summary>
    Public ReadOnly Property BeenOwned() As Boolean
        Get
            If m_designMapNode Is Nothing OrElse m_KNNode Is Nothing Then Return False
            Return m_KNNode.OwnerID = m_designMapNode.DesignMap.ID
        End Get
    End Property

    Private Function IsBelong2CP() As Boolean
        If m_Group Is Nothing Then Return False
        Return TypeOf m_Group Is KNGCommonPractices
    End Function

    Private Function IsBelong2Component() As Boolean
        If m_Group Is Nothing Then Return False
        Return TypeOf m_Group Is KNGComponent
    End Function

    ''' <summary>
    ''' Transfer is refused for groups, nodes without a design-map node, and foreign or unowned
    ''' nodes. It is also refused for any incoming link that transfers parameters with
    ''' AffectAsDirection set, and any outgoing link that transfers parameters without it.
    ''' </summary>
    Friend Function CanTransferOwerShip() As Boolean
        If IsGroup Then Return False
        If m_designMapNode Is Nothing Then Return False
        If m_KNNode.IsOwnerForeign Then Return False
        If Not BeenOwned Then Return False
        Dim l As DranoTo.KNLink
        For Each l In m_designMapNode.InLinks
            If l.LinkType.TransferParameter AndAlso l.LinkType.AffectAsDirection Then
                Return False
            End If
        Next
        For Each l In m_designMapNode.OutLinks
            If l.LinkType.TransferParameter And Not l.LinkType.AffectAsDirection Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the localized confirmation lines to show before deleting. Members of a
    ''' common-practices group or component get messages naming that group, but only while the group
    ''' itself is not selected; otherwise their list is empty. Other items get one message naming
    ''' their kind, and view-only groups are worded as blocks.
    ''' </summary>
    Friend Function ConfrimDeleteMsg() As ArrayList
        Dim arr As Object = New ArrayList
        If IsBelong2CP() Then
            If Not CType(m_Group, Item).Selected Then
                arr.Add(String.Format(PublicShare.GetLocalizedString("strDeleteBlockFromCP"), Text, m_Group.Text))
                arr.Add(String.Format(PublicShare.GetLocalizedString("strDeleteBlockFromDM"), Text))
            End If
        ElseIf Me.IsBelong2Component Then
            If Not CType(m_Group, Item).Selected Then
                arr.Add(String.Format(PublicShare.GetLocalizedString("strDeleteBlockFromComponent"), Text, m_Group.Text))
            End If
        ElseIf TypeOf Me Is KNGCommonPractices Then
            arr.Add(String.Format(PublicShare.GetLocalizedString("strDeleteItemFromDM"), PublicShare.GetLocalizedString("strCommonPractices"), Text))
        ElseIf TypeOf Me Is KNGComponent Then
            arr.Add(String.Format(PublicShare.GetLocalizedString("strDeleteItemFromDM"), PublicShare.GetLocalizedString("strComponent"), Text))
        ElseIf TypeOf Me Is KNGGroup And Not TypeOf Me Is ViewOnlyGroup Then
            arr.Add(String.Format(PublicShare.GetLocalizedString("strDeleteItemFromDM"), PublicShare.GetLocalizedString("strGroup"), Text))
        Else
            arr.Add(String.Format(PublicShare.GetLocalizedString("strDeleteItemFromDM"), PublicShare.GetLocalizedString("strBlock"), Text))
        End If
        Return arr
    End Function

#Region "interface with DranoTo object"
    ''' <summary>
    ''' View-only nodes and nodes without a design-map node count as up to date, so GetNodeFace
    ''' draws their badges instead of the out-of-date marker.
    ''' </summary>
    Public ReadOnly Property UptoDate() As Boolean
        Get
            If m_OnlyForView Then Return True
            If m_designMapNode Is Nothing Then Return True
            Return Not m_designMapNode.IsOutOfDate
        End Get
    End Property

    Public ReadOnly Property IsLastChangeCommited() As Boolean
        Get
            If m_OnlyForView Then
                Return True
            ElseIf m_designMapNode Is Nothing Then
                Return True
            Else
                Return m_designMapNode.IsLastChangeCommited
            End If
        End Get
    End Property

    ''' <summary>
    ''' Empty without a design-map node. Copies of one node share the same ID, which HighLight
    ''' relies on to match links.
    ''' </summary>
    Public Overridable ReadOnly Property ID() As String
        Get
            If m_designMapNode Is Nothing Then
                Return ""
            Else
                Return m_designMapNode.ID
            End If
        End Get
    End Property

    ''' <summary>
    ''' Read lazily from the design-map node and cached; a later change of DesignMapNode does not
    ''' refresh it unless a new value is set here.
    ''' </summary>
    Public Property DisplayProperty() As DranoTo.KNNodeDisplayProperty
        Get
            If m_NodeDisplay Is Nothing AndAlso Not m_designMapNode Is Nothing Then
                m_NodeDisplay = m_designMapNode.DisplayProperty
            End If
            Return m_NodeDisplay
        End Get
        Set(ByVal Value As DranoTo.KNNodeDisplayProperty)
            m_NodeDisplay = Value
        End Set
    End Property

    Public ReadOnly Property IsGroup() As Boolean
        Get
            Return TypeOf Me Is KNGGroup
        End Get
    End Property

    Public ReadOnly Property Key() As String
        Get
            Return ID
        End Get
    End Property

    ''' <summary>
    ''' Setting the model object also refreshes the cached KNNode.
    ''' </summary>
    Public Property DesignMapNode() As DranoTo.KNDesignMapNode
        Get
            Return m_designMapNode
        End Get
        Set(ByVal Value As DranoTo.KNDesignMapNode)
            m_designMapNode = Value
            RefreshKNnode()
        End Set
    End Property

    Public ReadOnly Property KNNode() As DranoTo.KNNode
        Get
            Return m_KNNode
        End Get
    End Property

    Public Property Group() As KNGGroup
        Get
            Return m_Group
        End Get
        Set(ByVal Value As KNGGroup)
            m_Group = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Block appearance defaults: Normal carries the actual values, and CompactMode is forwarded to
    ''' it so that its size follows.
    ''' </summary>
    Public Class Settings
        Public Normal As BasicSettings
        Public Sub New()
            Normal = New BasicSettings
        End Sub
        ''' <summary>
        ''' Copies Normal through BasicSettings.Clone; this object's own CompactMode flag is not
        ''' copied.
        ''' </summary>
        Public Function Clone() As Settings
            Dim o As New Settings
            o.Normal = Normal.Clone
            Return o
        End Function
        Private m_CompactMode As Boolean = False
        Public Property CompactMode() As Boolean
            Get
                Return m_CompactMode
            End Get
            Set(ByVal value As Boolean)
                m_CompactMode = value
                Normal.CompactMode = value
            End Set
        End Property
        ''' <summary>
        ''' Base sizes are 65 by 65 for normal blocks and 65 by 20 for compact ones. Size stays
        ''' empty until CompactMode is assigned or Clone copies it.
        ''' </summary>
        Public Class BasicSettings
            Private Const m_normalBlockSizeX As Integer = 65
            Private Const m_normalBlockSizeY As Integer = 65
            Private Const m_compactBlockSizeX As Integer = 65
            Private Const m_compactBlockSizeY As Integer = 20
            Public Size As SizeF
            Public NormalSize As New Size(m_normalBlockSizeX, m_normalBlockSizeY)
            Public CompactSize As New Size(m_normalBlockSizeX, m_compactBlockSizeY)
            Public fillColor As Color = Color.White
            Public textColor As System.Drawing.Color = Color.Black
            Public drawColor As Color = Color.Transparent
            Public showGradient As Boolean = False
            Public gradientColor As Color
            Public gradientMode As System.Drawing.Drawing2D.LinearGradientMode
            Public BorderDashStyle As System.Drawing.Drawing2D.DashStyle = System.Drawing.Drawing2D.DashStyle.Solid
            Public BorderWidth As Integer = 1
            Public Textfont As Font = ObteNix.GetDefaultNodeFont()
            Private m_CompactMode As Boolean = False
            Public Property CompactMode() As Boolean
                Get
                    Return m_CompactMode
                End Get
                Set(ByVal value As Boolean)
                    m_CompactMode = value
                    ' Example: at 96 DPI the ratio is about 1.333, giving about 86.7 by 86.7
                    ' normally and 86.7 by 26.7 in compact mode.
                    Dim dpiRatio As Double = PublicShare.g_DpiX / 72
                    If m_CompactMode Then
                        Size = New SizeF(CompactSize.Width * dpiRatio, CompactSize.Height * dpiRatio)
                    Else
                        Size = New SizeF(NormalSize.Width * dpiRatio, NormalSize.Height * dpiRatio)
                    End If

                End Set
            End Property

            ''' <summary>
            ''' Copies the appearance fields and Size. The compact flag and the two base sizes come
            ''' from the new instance's defaults, so the clone reports CompactMode False while
            ''' keeping the copied Size. The font is the same object, not a copy.
            ''' </summary>
            Public Function Clone() As BasicSettings
                Dim o As New BasicSettings
                o.Size = Size
                o.fillColor = fillColor
                o.textColor = textColor
                o.drawColor = drawColor
                o.showGradient = showGradient
                o.gradientColor = gradientColor
                o.gradientMode = gradientMode
                o.BorderDashStyle = BorderDashStyle
                o.BorderWidth = BorderWidth
                o.Textfont = Textfont
                Return o
            End Function
        End Class

        Private Shared m_defaultsettings As Settings
        ''' <summary>
        ''' One lazily created default instance shared by all callers.
        ''' </summary>
        Public Shared ReadOnly Property DefaultSettings() As Settings
            Get
                If m_defaultsettings Is Nothing Then
                    m_defaultsettings = New KNGNode.Settings
                End If
                Return m_defaultsettings
            End Get
        End Property
    End Class

    ''' <summary>
    ''' SetDisPlayStatus derives Normal, InsideExpandedGroup, InsideCollapseGroup and
    ''' InUngroupedGroup for non-group nodes from their group; the other values are not derived
    ''' here.
    ''' </summary>
    Public Enum EnumDisPlayStatus
        Normal = 0
        ExpandedGroup = 1
        CollapsedGroup = 2
        InsideExpandedGroup = 3
        InsideCollapseGroup = 4
        InUngroupedGroup = 5
        UngroupedGroup = 6
    End Enum
    ''' <summary>
    ''' Every location change is also stored on the design-map node as its suggested location.
    ''' </summary>
    Public Overrides Property Location() As System.Drawing.PointF
        Get
            Return MyBase.Location
        End Get
        Set(ByVal Value As System.Drawing.PointF)
            MyBase.Location = Value
            If Not DesignMapNode Is Nothing Then
                DesignMapNode.SuggestedLocation = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Per-node scratch data for layout: level, position, leaf lists, links and a position map,
    ''' plus the owning node used for ID and Center.
    ''' </summary>
    Friend Class LayOutInformation
        Private m_GLinks As New ArrayList
        Private m_LytArray As New Collections.ArrayList
        Private m_LytDown As Boolean = False
        Private m_LinkedGroup As LinkedGroup
        Private m_inLeafs As New ArrayList
        Private m_OutLeafs As New ArrayList
        Private m_LayOuted As Boolean = False
        Private m_LytMap As KNGNode(,)
        Private m_Level As Integer
        Private m_Pos As Integer
        Private m_Parents As KNGNode
        Private m_isIn As Boolean
        Private m_ID As Long = -1
        Private m_Diff As Point
        Private m_Node As KNGNode
        Public Property ID() As Single
            Get

                ' m_ID of -1 means no explicit ID was set, so the ID is derived from the owning
                ' node's ID through GetIDSerial; the stored value is a Long exposed as Single.
                If m_ID = -1 Then
                    Return PublicShare.GetIDSerial(m_Node.ID)
                Else
                    Return m_ID
                End If
            End Get
            Set(ByVal Value As Single)
                m_ID = Value
            End Set
        End Property

        Friend Property IsIntoParents() As Boolean
            Get
                Return m_isIn
            End Get
            Set(ByVal Value As Boolean)
                m_isIn = Value
            End Set
        End Property

        Public Property Parents() As KNGNode
            Get
                Return m_Parents
            End Get
            Set(ByVal Value As KNGNode)
                m_Parents = Value
            End Set
        End Property

        Public Property Diff() As Point
            Get
                Return m_Diff
            End Get
            Set(ByVal Value As Point)
                m_Diff = Value
            End Set
        End Property
        Public Property LytDown() As Boolean
            Get
                Return m_LytDown
            End Get
            Set(ByVal Value As Boolean)
                m_LytDown = Value
            End Set
        End Property
        Public Property LytArray() As Collections.ArrayList
            Get
                Return m_LytArray
            End Get
            Set(ByVal Value As Collections.ArrayList)
                m_LytArray = Value
            End Set
        End Property
        Public Property LayOuted() As Boolean
            Get
                Return m_LayOuted
            End Get
            Set(ByVal Value As Boolean)
                m_LayOuted = Value
            End Set
        End Property

        Public Property Level() As Integer
            Get
                Return m_Level
            End Get
            Set(ByVal Value As Integer)
                m_Level = Value
            End Set
        End Property
        Public Property Pos() As Integer
            Get
                Return m_Pos
            End Get
            Set(ByVal Value As Integer)
                m_Pos = Value
            End Set
        End Property

        Public Property LytMap() As KNGNode(,)
            Get
                Return m_LytMap
            End Get
            Set(ByVal Value As KNGNode(,))
                m_LytMap = Value
            End Set
        End Property
        Friend ReadOnly Property inLeafs() As ArrayList
            Get
                Return m_inLeafs
            End Get
        End Property
        Friend ReadOnly Property outLeafs() As ArrayList
            Get
                Return m_OutLeafs
            End Get
        End Property

        Friend ReadOnly Property GLinks() As ArrayList
            Get
                Return m_GLinks
            End Get
        End Property

        Friend Property LinkedGroup() As LinkedGroup
            Get
                Return m_LinkedGroup
            End Get
            Set(ByVal value As LinkedGroup)
                m_LinkedGroup = value
            End Set
        End Property
        ''' <summary>
        ''' Centre of the owning node's rectangle. Example: location (10, 20) and size 65 by 65 give
        ''' (42.5, 52.5).
        ''' </summary>
        Public ReadOnly Property Center() As System.Drawing.PointF
            Get
                Return New Drawing.PointF((m_Node.Location.X + (m_Node.Size.Width / 2)), (m_Node.Location.Y + (m_Node.Size.Height / 2)))
            End Get
        End Property
        ''' <summary>
        ''' Empties and releases the lists and the map; afterwards the properties that return them
        ''' give Nothing.
        ''' </summary>
        Public Overridable Sub Dispose()
            m_GLinks.Clear()
            m_inLeafs.Clear()
            m_OutLeafs.Clear()
            m_GLinks = Nothing
            m_inLeafs = Nothing
            m_OutLeafs = Nothing
            m_LytMap = Nothing
        End Sub
        Public Sub New(ByVal in_node As KNGNode)
            m_Node = in_node
        End Sub
    End Class
End Class
