''' <summary>
''' Holds one named layout of a design map: its orientation, a manual-edit flag, an optional filter,
''' and lists of group, node and link placement records, and saves and loads all of it as XML. Save
''' writes a designMapView element whose children come in a fixed order, and Load reads them back in
''' that same order, delegating each record to its own Save and Load. ReplaceNode and ReplaceGroupID
''' rename an ID inside the stored records, so the layout follows entities whose IDs changed in the
''' map. The record classes below hold only plain fields, and KNViewGroupInfo keeps a reference back
''' to its owning view.
''' </summary>
<CLSCompliant(True)> Public Class KNDesignMapView
    Private m_orientation As enumOrientation
    Private m_name As String

    ''' <summary>
    ''' These lists hold KNViewGroupInfo, KNViewNodeInfo and KNViewLinkInfo entries respectively;
    ''' ReplaceNode, Save and Load cast every item to that type, so any other object added here
    ''' makes those loops throw.
    ''' </summary>
    Private m_groups As ArrayList
    Private m_nodes As ArrayList
    Private m_links As ArrayList
    ''' <summary>
    ''' Set once by the constructor; nothing in this class reads or changes it afterwards.
    ''' </summary>
    Private m_designMap As KNDesignMap


    ''' <summary>
    ''' Optional: when it is Nothing, Save writes no filter element. Load replaces it with a fresh
    ''' instance whenever a filter element is present.
    ''' </summary>
    Private m_filter As KNDesignMapFilter

    Private m_manualEdit As Boolean

    Public Property Filter() As KNDesignMapFilter
        Get
            Return m_filter
        End Get
        Set(ByVal value As KNDesignMapFilter)
            m_filter = value
        End Set
    End Property

    Public Property ManualEdit() As Boolean
        Get
            Return m_manualEdit
        End Get
        Set(ByVal value As Boolean)
            m_manualEdit = value
        End Set
    End Property


    Public ReadOnly Property DesignMap() As KNDesignMap
        Get
            Return m_designMap
        End Get
    End Property

    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal value As String)
            m_name = value
        End Set
    End Property

    ''' <summary>
    ''' Members start at 1, so a view whose Orientation was never set holds 0. Save writes that as
    ''' "0", and Enum.Parse turns the numeric string back into 0.
    ''' </summary>
    Public Enum enumOrientation
        Left = 1
        Right = 2
        Up = 3
        Down = 4
    End Enum

    Public Property Orientation() As enumOrientation
        Get
            Return m_orientation
        End Get
        Set(ByVal value As enumOrientation)
            m_orientation = value
        End Set
    End Property


    ''' <summary>
    ''' Each of these properties returns the live list and not a copy, so entries a caller adds or
    ''' removes are exactly what Save later writes.
    ''' </summary>
    Public ReadOnly Property Groups() As ArrayList
        Get
            Return m_groups
        End Get
    End Property
    Public ReadOnly Property Nodes() As ArrayList
        Get
            Return m_nodes
        End Get
    End Property

    Public ReadOnly Property Links() As ArrayList
        Get
            Return m_links
        End Get
    End Property

    ''' <summary>
    ''' Renames a node ID in every record that refers to it: node entries, both ends of every link,
    ''' and group roots. Comparison is exact and case-sensitive, and all matches are changed, so
    ''' renaming "A" to "B" where "B" already exists merges the two.
    ''' </summary>
    Friend Sub ReplaceNode(ByVal in_fromID As String, ByVal in_toID As String)
        For Each var As KNViewNodeInfo In m_nodes
            If var.ID = in_fromID Then
                var.ID = in_toID
            End If
        Next
        For Each var As KNViewLinkInfo In m_links
            If var.dstID = in_fromID Then
                var.dstID = in_toID
            End If
            If var.orgID = in_fromID Then
                var.orgID = in_toID
            End If
        Next
        For Each var As KNViewGroupInfo In m_groups
            If var.Root = in_fromID Then
                var.Root = in_toID
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only the GroupID of group entries is renamed; the orgGroupID and dstGroupID fields of links
    ''' are left as they are.
    ''' </summary>
    Friend Sub ReplaceGroupID(ByVal in_fromID As String, ByVal in_toID As String)
        For Each var As KNViewGroupInfo In m_groups
            If var.GroupID = in_fromID Then
                var.GroupID = in_toID
            End If
        Next
    End Sub


    ''' <summary>
    ''' Child order here (name, orientation, isManual, filter, viewGroups, viewNodes, viewLinks) is
    ''' the order Load expects, so both methods must change together. A Nothing string field
    ''' produces an empty element, which Load skips.
    ''' </summary>
    Friend Sub Save(ByVal writer As Xml.XmlTextWriter)
        writer.WriteStartElement("designMapView")

        writer.WriteStartElement("name")
        writer.WriteString(Name)
        writer.WriteEndElement()
        writer.WriteStartElement("orientation")
        writer.WriteString(Orientation.ToString)
        writer.WriteEndElement()
        writer.WriteStartElement("isManual")
        ' Writes literal "True" or "False", which Load compares case-insensitively.
        writer.WriteString(IIf(m_manualEdit, "True", "False"))
        writer.WriteEndElement()
        If Not m_filter Is Nothing Then
            m_filter.Save(writer)
        End If

        writer.WriteStartElement("viewGroups")
        For Each var As KNViewGroupInfo In m_groups
            var.Save(writer)
        Next
        writer.WriteEndElement()

        writer.WriteStartElement("viewNodes")
        For Each var As KNViewNodeInfo In m_nodes
            var.Save(writer)
        Next
        writer.WriteEndElement()

        writer.WriteStartElement("viewLinks")
        For Each var As KNViewLinkInfo In m_links
            var.Save(writer)
        Next
        writer.WriteEndElement()

        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' The reader must be positioned on the designMapView start tag. Each child is read only if it
    ''' is the current element, so a missing child is passed over. An out-of-order child is not
    ''' consumed, which leaves the final ReadEndElement away from the closing tag. Records are
    ''' appended to the existing lists, which start empty only on a freshly constructed view.
    ''' </summary>
    Friend Sub Load(ByVal reader As Xml.XmlTextReader)
        If reader.Name = "designMapView" Then
            ' An empty designMapView element is consumed whole and every property keeps its
            ' current value.
            If reader.IsEmptyElement Then
                reader.Skip()
                Return
            Else
                reader.ReadStartElement()
                If reader.Name = "name" Then
                    If reader.IsEmptyElement Then
                        reader.Skip()
                    Else
                        reader.ReadStartElement()
                        Name = reader.ReadString
                        reader.ReadEndElement()
                    End If
                End If
                If reader.Name = "orientation" Then
                    If reader.IsEmptyElement Then
                        reader.Skip()
                    Else
                        reader.ReadStartElement()
                        ' Parsing ignores case and also accepts numeric strings, so "left", "LEFT"
                        ' and "1" all give Left.
                        Orientation = [Enum].Parse(GetType(enumOrientation), reader.ReadString, True)
                        reader.ReadEndElement()
                    End If
                End If
                If reader.Name = "isManual" Then
                    If reader.IsEmptyElement Then
                        reader.Skip()
                    Else
                        reader.ReadStartElement()
                        ' Any text other than "true" in some casing, including "yes" or "1", gives
                        ' False.
                        Me.ManualEdit = reader.ReadString.ToLower = "true"
                        reader.ReadEndElement()
                    End If
                End If
                ' KNDesignMapFilter.Load is handed the reader positioned on the filter start tag
                ' and must leave it on the next sibling for the sections below to be found.
                If reader.Name = "filter" Then
                    m_filter = New KNDesignMapFilter
                    m_filter.Load(reader)
                End If


                If reader.Name = "viewGroups" Then
                    If reader.IsEmptyElement Then
                        reader.Skip()
                    Else
                        reader.ReadStartElement()
                        ' Reading stops at the first child not named viewGroup. Each record's Load
                        ' leaves the reader on the next sibling, so the loop sees the following
                        ' entry.
                        Do While Not reader.EOF And reader.Name = "viewGroup"
                            Dim var As KNViewGroupInfo
                            var = New KNViewGroupInfo(Me)
                            var.Load(reader)
                            m_groups.Add(var)
                        Loop
                        reader.ReadEndElement()
                    End If
                End If
                If reader.Name = "viewNodes" Then
                    If reader.IsEmptyElement Then
                        reader.Skip()
                    Else
                        reader.ReadStartElement()
                        Do While Not reader.EOF And reader.Name = "viewNode"
                            Dim var As KNViewNodeInfo
                            var = New KNViewNodeInfo
                            var.Load(reader)
                            m_nodes.Add(var)
                        Loop
                        reader.ReadEndElement()
                    End If
                End If
                If reader.Name = "viewLinks" Then
                    If reader.IsEmptyElement Then
                        reader.Skip()
                    Else
                        reader.ReadStartElement()
                        Do While Not reader.EOF And reader.Name = "viewLink"
                            Dim var As KNViewLinkInfo
                            var = New KNViewLinkInfo
                            var.Load(reader)
                            m_links.Add(var)
                        Loop
                        reader.ReadEndElement()
                    End If
                End If
                ' Consumes the designMapView closing tag, leaving the reader on whatever follows
                ' it for the caller.
                reader.ReadEndElement()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The three lists are created here, so they are never Nothing for Save, Load or the replace
    ''' methods.
    ''' </summary>
    Public Sub New(ByVal in_designMap As KNDesignMap)
        m_designMap = in_designMap
        m_groups = New ArrayList
        m_nodes = New ArrayList
        m_links = New ArrayList
    End Sub
End Class

''' <summary>
''' Placement record for one group in a view: its ID, root node, a status string and separate
''' positions for its expanded and collapsed states.
''' </summary>
Public Class KNViewGroupInfo
    ''' <summary>
    ''' Back-reference to the owning view, fixed at construction; Load in KNDesignMapView passes
    ''' itself here.
    ''' </summary>
    Private m_view As KNDesignMapView
    Public GroupID As String
    Public Status As String
    Public CollapsedLocation As Drawing.PointF
    Public ExpandedLocation As Drawing.PointF
    Public Root As String

    ReadOnly Property View() As KNDesignMapView
        Get
            Return m_view
        End Get
    End Property

    ''' <summary>
    ''' Coordinates go through XmlConvert, so the text does not depend on the current culture: an X
    ''' of 1.5 is always written as "1.5".
    ''' </summary>
    Friend Sub Save(ByVal writer As Xml.XmlTextWriter)
        writer.WriteStartElement("viewGroup")
        writer.WriteStartElement("groupID")
        writer.WriteString(GroupID)
        writer.WriteEndElement()
        writer.WriteStartElement("root")
        writer.WriteString(Root)
        writer.WriteEndElement()
        writer.WriteStartElement("status")
        writer.WriteString(Status)
        writer.WriteEndElement()
        writer.WriteStartElement("expandedLocation")
        writer.WriteAttributeString("x", Xml.XmlConvert.ToString(ExpandedLocation.X))
        writer.WriteAttributeString("y", Xml.XmlConvert.ToString(ExpandedLocation.Y))
        writer.WriteEndElement()
        writer.WriteStartElement("collapsedLocation")
        writer.WriteAttributeString("x", Xml.XmlConvert.ToString(CollapsedLocation.X))
        writer.WriteAttributeString("y", Xml.XmlConvert.ToString(CollapsedLocation.Y))
        writer.WriteEndElement()
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Expects the children in the order Save writes them. Missing text elements are skipped and
    ''' keep their prior values, and a missing location element leaves that PointF at its current
    ''' value.
    ''' </summary>
    Friend Sub Load(ByVal reader As Xml.XmlTextReader)
        If reader.Name = "viewGroup" Then
            If reader.IsEmptyElement Then
                reader.Skip()
                Return
            Else
                reader.ReadStartElement("viewGroup")
                If reader.Name = "groupID" Then
                    If reader.IsEmptyElement Then
                        reader.Skip()
                    Else
                        reader.ReadStartElement("groupID")
                        GroupID = reader.ReadString
                        reader.ReadEndElement()
                    End If
                End If
                If reader.Name = "root" Then
                    If reader.IsEmptyElement Then
                        reader.Skip()
                    Else
                        reader.ReadStartElement("root")
                        Root = reader.ReadString
                        reader.ReadEndElement()
                    End If
                End If
                If reader.Name = "status" Then
                    If reader.IsEmptyElement Then
                        reader.Skip()
                    Else
                        reader.ReadStartElement("status")
                        Status = reader.ReadString
                        reader.ReadEndElement()
                    End If
                End If
                If reader.Name = "expandedLocation" Then
                    Dim x, y As Single
                    ' Attributes are read by index, so x must be the first attribute and y the
                    ' second, as Save writes them. Skip then moves past the location element to
                    ' its next sibling.
                    x = Xml.XmlConvert.ToSingle(reader.GetAttribute(0))
                    y = Xml.XmlConvert.ToSingle(reader.GetAttribute(1))
                    ExpandedLocation = New System.Drawing.PointF(x, y)
                    reader.Skip()
                End If
                If reader.Name = "collapsedLocation" Then
                    Dim x, y As Single
                    x = Xml.XmlConvert.ToSingle(reader.GetAttribute(0))
                    y = Xml.XmlConvert.ToSingle(reader.GetAttribute(1))
                    CollapsedLocation = New System.Drawing.PointF(x, y)
                    reader.Skip()
                End If
                reader.ReadEndElement()
            End If
        End If
    End Sub

    Public Sub New(ByVal in_view As KNDesignMapView)
        m_view = in_view
    End Sub
End Class

''' <summary>
''' Placement record for one link: the node and group IDs at its origin and destination, a style
''' string, and the bend points of its drawn path.
''' </summary>
Public Class KNViewLinkInfo
    Public orgID As String
    Public orgGroupID As String
    Public dstID As String
    Public dstGroupID As String
    ''' <summary>
    ''' Save requires this to be non-null and to hold only PointF values. Load always assigns a new
    ''' list, empty when no points element is present.
    ''' </summary>
    Public Points As ArrayList
    Public Style As String

    Friend Sub Save(ByVal writer As Xml.XmlTextWriter)
        writer.WriteStartElement("viewLink")
        writer.WriteStartElement("fromNodeID")
        writer.WriteString(orgID)
        writer.WriteEndElement()
        writer.WriteStartElement("fromGroupID")
        writer.WriteString(orgGroupID)
        writer.WriteEndElement()

        writer.WriteStartElement("toNodeID")
        writer.WriteString(dstID)
        writer.WriteEndElement()
        writer.WriteStartElement("toGroupID")
        writer.WriteString(dstGroupID)
        writer.WriteEndElement()
        writer.WriteStartElement("style")
        writer.WriteString(Style)
        writer.WriteEndElement()

        writer.WriteStartElement("points")
        Dim i As Integer
        For i = 0 To Me.Points.Count - 1
            writer.WriteStartElement("point")
            Dim var As Drawing.PointF
            ' Each item is converted to PointF here, so an item of any other type stops Save with
            ' an exception.
            var = Me.Points.Item(i)
            writer.WriteAttributeString("x", Xml.XmlConvert.ToString(var.X))
            writer.WriteAttributeString("y", Xml.XmlConvert.ToString(var.Y))
            writer.WriteEndElement()
        Next
        writer.WriteEndElement()


        writer.WriteEndElement()
    End Sub

    Friend Sub Load(ByVal reader As Xml.XmlTextReader)
        If reader.Name = "viewLink" Then
            If reader.IsEmptyElement Then
                reader.Skip()
                Return
            Else
                reader.ReadStartElement("viewLink")
                If reader.Name = "fromNodeID" Then
                    If reader.IsEmptyElement Then
                        reader.Skip()
                    Else
                        reader.ReadStartElement("fromNodeID")
                        orgID = reader.ReadString
                        reader.ReadEndElement()
                    End If
                End If
                If reader.Name = "fromGroupID" Then
                    If reader.IsEmptyElement Then
                        reader.Skip()
                    Else
                        reader.ReadStartElement("fromGroupID")
                        orgGroupID = reader.ReadString
                        reader.ReadEndElement()
                    End If
                End If

                If reader.Name = "toNodeID" Then
                    If reader.IsEmptyElement Then
                        reader.Skip()
                    Else
                        reader.ReadStartElement("toNodeID")
                        dstID = reader.ReadString
                        reader.ReadEndElement()
                    End If
                End If
                If reader.Name = "toGroupID" Then
                    If reader.IsEmptyElement Then
                        reader.Skip()
                    Else
                        reader.ReadStartElement("toGroupID")
                        dstGroupID = reader.ReadString
                        reader.ReadEndElement()
                    End If
                End If

                If reader.Name = "style" Then
                    If reader.IsEmptyElement Then
                        reader.Skip()
                    Else
                        reader.ReadStartElement("style")
                        Style = reader.ReadString
                        reader.ReadEndElement()
                    End If
                End If

                ' Created before the points check so that a link loaded without points still has a
                ' usable, empty list for Save.
                Points = New ArrayList
                If reader.Name = "points" Then
                    If reader.IsEmptyElement Then
                        reader.Skip()
                    Else
                        reader.ReadStartElement("points")
                        ' Each point is an empty element carrying x then y attributes, read by
                        ' position. Skip advances to the next sibling, and the loop ends at the
                        ' first element not named point.
                        Do While Not reader.EOF AndAlso reader.Name = "point"
                            Dim x, y As Single
                            x = Xml.XmlConvert.ToSingle(reader.GetAttribute(0))
                            y = Xml.XmlConvert.ToSingle(reader.GetAttribute(1))
                            Points.Add(New System.Drawing.PointF(x, y))
                            reader.Skip()
                        Loop
                        reader.ReadEndElement()
                    End If
                End If

                reader.ReadEndElement()
            End If
        End If
    End Sub
End Class

''' <summary>
''' Placement record for one node: its ID and its location in the view.
''' </summary>
Public Class KNViewNodeInfo
    Public ID As String
    Public Location As Drawing.PointF

    Friend Sub Save(ByVal writer As Xml.XmlTextWriter)
        writer.WriteStartElement("viewNode")
        writer.WriteStartElement("nodeID")
        writer.WriteString(ID)
        writer.WriteEndElement()
        writer.WriteStartElement("location")
        writer.WriteAttributeString("x", Xml.XmlConvert.ToString(Location.X))
        writer.WriteAttributeString("y", Xml.XmlConvert.ToString(Location.Y))
        writer.WriteEndElement()
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' A viewNode without a nodeID element keeps ID unchanged, which is Nothing on a new instance,
    ''' as the loader in KNDesignMapView creates.
    ''' </summary>
    Friend Sub Load(ByVal reader As Xml.XmlTextReader)
        If reader.Name = "viewNode" Then
            If reader.IsEmptyElement Then
                reader.Skip()
                Return
            Else
                reader.ReadStartElement("viewNode")
                If reader.Name = "nodeID" Then
                    If reader.IsEmptyElement Then
                        reader.Skip()
                    Else
                        reader.ReadStartElement("nodeID")
                        ID = reader.ReadString
                        reader.ReadEndElement()
                    End If
                End If
                ' As with group locations, x and y are taken by attribute position, not by name.
                If reader.Name = "location" Then
                    Dim x, y As Single
                    x = Xml.XmlConvert.ToSingle(reader.GetAttribute(0))
                    y = Xml.XmlConvert.ToSingle(reader.GetAttribute(1))
                    Location = New System.Drawing.PointF(x, y)
                    reader.Skip()
                End If
                reader.ReadEndElement()
            End If
        End If
    End Sub
End Class
