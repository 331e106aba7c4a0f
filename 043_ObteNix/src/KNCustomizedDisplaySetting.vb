'''<summary>
'''Class to store customized settings
'''</summary>
Public Class KNCustomizedDisplaySetting
    Private _name As String = ""
    ''' <summary>
    ''' Reading Name never returns an empty string. When _name is empty, the getter stores the
    ''' localized "DefaultViewName" text into it. So assigning "" and then reading gives that
    ''' default, and Clone and Save both copy the resolved value.
    ''' </summary>
    Public Property Name As String
        Get
            If String.IsNullOrEmpty(_name) Then
                _name = PublicShare.GetLocalizedString("DefaultViewName")
            End If
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public ShowContent As Boolean
    ''' <summary>
    ''' Sets how IsParameterVisibleSetting answers and whether Save and Load include the
    ''' NodeTypeParameterFilters block; only Customized consults the filters.
    ''' </summary>
    Public ShowParameters As EnumParametersDisplay
    Public Alignment As Lassalle.Flow.Alignment = CType(0, Lassalle.Flow.Alignment)
    Public AutoSize As Boolean = True
    ''' <summary>
    ''' This is the visibility returned in Customized mode when no filter entry exists for the node
    ''' type and parameter pair.
    ''' </summary>
    Public DefaultShowParameters As Boolean = False
    Public DefaultSize As SizeF = New SizeF(150, 200)
    Public MinBlockSize As SizeF = New SizeF(100, 100)
    Public MaxBlockSize As SizeF = New SizeF(150, 135)
    ''' <summary>
    ''' This untyped list is expected to hold only NodeTypeParameterFilter objects. Clone, Save and
    ''' the lookups cast each item in For Each, so an item of any other type throws
    ''' InvalidCastException there.
    ''' </summary>
    Public NodeTypeParameterFilters As New ArrayList
    Public Enum EnumParametersDisplay
        AllParameters = 0
        NoneParameters = 1
        Customized = 2
    End Enum
    ''' <summary>
    ''' Returns an independent copy. Value fields are assigned directly, while each filter and each
    ''' of its parameter settings is rebuilt as a new object, so editing the copy's lists or entries
    ''' leaves this instance untouched. Filters are copied whatever ShowParameters is, unlike in
    ''' Save.
    ''' </summary>
    Public Function Clone() As KNCustomizedDisplaySetting
        Dim _Setting As New KNCustomizedDisplaySetting
        With _Setting
            .Name = Me.Name
            .ShowContent = Me.ShowContent
            .ShowParameters = Me.ShowParameters
            .Alignment = Me.Alignment
            .AutoSize = Me.AutoSize
            .DefaultShowParameters = Me.DefaultShowParameters
            .DefaultSize = Me.DefaultSize
            .MinBlockSize = Me.MinBlockSize
            .MaxBlockSize = Me.MaxBlockSize
            For Each ParameterFilter As KNCustomizedDisplaySetting.NodeTypeParameterFilter In Me.NodeTypeParameterFilters
                Dim newParameterFilter As New KNCustomizedDisplaySetting.NodeTypeParameterFilter
                newParameterFilter.NodeType = ParameterFilter.NodeType
                For Each ParameterSetting As KNCustomizedDisplaySetting.ParameterVisibleSetting In ParameterFilter.ParameterSettings
                    Dim new_ParameterSetting As New KNCustomizedDisplaySetting.ParameterVisibleSetting
                    new_ParameterSetting.Name = ParameterSetting.Name
                    new_ParameterSetting.Visible = ParameterSetting.Visible
                    newParameterFilter.ParameterSettings.Add(new_ParameterSetting)
                Next
                .NodeTypeParameterFilters.Add(newParameterFilter)
            Next
        End With
        Return _Setting
    End Function
    ''' <summary>
    ''' Holds the visibility overrides for one node type; ParameterSettings contains
    ''' ParameterVisibleSetting entries that are matched by Name.
    ''' </summary>
    Public Class NodeTypeParameterFilter
        Public NodeType As String
        Public ParameterSettings As New ArrayList
        ''' <summary>
        ''' Scans the list in order and returns the first setting whose Name equals in_name, so
        ''' later entries with a duplicate name are never reached. Returns Nothing when nothing
        ''' matches or the list is empty.
        ''' </summary>
        Public Function GetParametersSetting(ByVal in_name As String) As KNCustomizedDisplaySetting.ParameterVisibleSetting
            For Each _newSetting As KNCustomizedDisplaySetting.ParameterVisibleSetting In Me.ParameterSettings
                If _newSetting.Name = in_name Then
                    Return _newSetting
                End If
            Next
            Return Nothing
        End Function
    End Class
    Public Class ParameterVisibleSetting
        Public Name As String
        Public Visible As Boolean
    End Class
    ''' <summary>
    ''' Uses the same first-match rule as GetParametersSetting, keyed on NodeType, and returns
    ''' Nothing when no filter exists for the type.
    ''' </summary>
    Public Function GetNodeTypeParameterFilter(ByVal in_TypeName As String) As KNCustomizedDisplaySetting.NodeTypeParameterFilter
        For Each NodeTypeFilter As KNCustomizedDisplaySetting.NodeTypeParameterFilter In NodeTypeParameterFilters
            If NodeTypeFilter.NodeType = in_TypeName Then Return NodeTypeFilter
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Performs a two-level lookup that returns Nothing when either the node type filter or the
    ''' parameter inside it is absent, which IsParameterVisibleSetting treats as "use the default".
    ''' </summary>
    Public Function GetParameterVisibleSetting(ByVal in_TypeName As String, in_ParameterName As String) As KNCustomizedDisplaySetting.ParameterVisibleSetting
        Dim Filter As KNCustomizedDisplaySetting.NodeTypeParameterFilter = GetNodeTypeParameterFilter(in_TypeName)
        If Filter Is Nothing Then
            Return Nothing
        Else
            Return Filter.GetParametersSetting(in_ParameterName)
        End If
    End Function
    ''' <summary>
    ''' Example: ShowParameters is Customized, DefaultShowParameters is False, and the filter for
    ''' type "A" holds "P" with Visible True. Then ("A","P") gives True, while ("A","Q") and
    ''' ("B","P") give False through the default. A value outside the enum falls through the Select
    ''' and returns False.
    ''' </summary>
    Public Function IsParameterVisibleSetting(ByVal in_TypeName As String, in_ParameterName As String) As Boolean
        Select Case ShowParameters
            Case EnumParametersDisplay.AllParameters
                Return True
            Case EnumParametersDisplay.NoneParameters
                Return False
            Case EnumParametersDisplay.Customized
                Dim Filter As KNCustomizedDisplaySetting.ParameterVisibleSetting = GetParameterVisibleSetting(in_TypeName, in_ParameterName)
                If Filter Is Nothing Then
                    Return Me.DefaultShowParameters
                Else
                    Return Filter.Visible
                End If
        End Select
    End Function
    ''' <summary>
    ''' Writes one complete kndisplay element at the writer's current position and leaves document
    ''' start and end to the caller. Load expects exactly these attribute names and this child
    ''' order, so any change here must be mirrored there.
    ''' </summary>
    Public Sub Save(ByVal in_XMLWriter As System.Xml.XmlTextWriter)
        With in_XMLWriter
            .WriteStartElement("kndisplay")
            .WriteAttributeString("name", Me.Name)
            .WriteAttributeString("showcontent", Me.ShowContent.ToString)
            .WriteAttributeString("showparameters", Me.ShowParameters.ToString)
            .WriteAttributeString("alignment", Me.Alignment.ToString)
            .WriteAttributeString("autosize", Me.AutoSize.ToString)
            .WriteAttributeString("defaultshowparameters", Me.DefaultShowParameters.ToString)
            .WriteStartElement("defaultsize")
            ' The Single values are converted to text implicitly here and read back with
            ' Single.Parse in Load.
            .WriteAttributeString("width", Me.DefaultSize.Width)
            .WriteAttributeString("height", Me.DefaultSize.Height)
            .WriteEndElement()
            .WriteStartElement("minblocksize")
            .WriteAttributeString("width", Me.MinBlockSize.Width)
            .WriteAttributeString("height", Me.MinBlockSize.Height)
            .WriteEndElement()
            .WriteStartElement("maxblocksize")
            .WriteAttributeString("width", Me.MaxBlockSize.Width)
            .WriteAttributeString("height", Me.MaxBlockSize.Height)
            .WriteEndElement()
            ' Filters are written only in Customized mode, so filters held under any other mode
            ' are lost in a Save and Load round trip.
            If Me.ShowParameters = EnumParametersDisplay.Customized Then
                .WriteStartElement("NodeTypeParameterFilters")
                For Each ParameterFilter As KNCustomizedDisplaySetting.NodeTypeParameterFilter In Me.NodeTypeParameterFilters
                    .WriteStartElement("NodeTypeParameterFilter")
                    .WriteStartElement("nodetype")
                    .WriteString(ParameterFilter.NodeType)
                    .WriteEndElement()
                    For Each ParameterSetting As KNCustomizedDisplaySetting.ParameterVisibleSetting In ParameterFilter.ParameterSettings
                        .WriteStartElement("ParameterVisibleSetting")
                        .WriteStartElement("name")
                        .WriteString(ParameterSetting.Name)
                        .WriteEndElement()
                        .WriteStartElement("visible")
                        .WriteString(ParameterSetting.Visible.ToString)
                        .WriteEndElement()
                        .WriteEndElement()
                    Next
                    .WriteEndElement()
                Next
                .WriteEndElement()
            End If
            .WriteEndElement()
        End With
    End Sub
    ''' <summary>
    ''' Reads one kndisplay element written by Save; if the first content node is not kndisplay,
    ''' nothing is read. On success the reader ends after the kndisplay end tag. A missing attribute
    ''' makes its Parse call throw, but a missing name falls back to the default through the Name
    ''' getter.
    ''' </summary>
    Public Sub Load(ByVal in_XMLReader As System.Xml.XmlTextReader)
        Dim _width, _height As Single
        ' Skips the XML declaration, comments and whitespace so that the reader sits on the first
        ' element.
        in_XMLReader.MoveToContent()
        ' With whitespace nodes dropped, each Name check below lands directly on the next element
        ' after ReadStartElement, ReadEndElement or Skip.
        in_XMLReader.WhitespaceHandling = Xml.WhitespaceHandling.None
        If in_XMLReader.Name = "kndisplay" Then
            Name = in_XMLReader.GetAttribute("name")
            ShowContent = Boolean.Parse(in_XMLReader.GetAttribute("showcontent"))
            ShowParameters = [Enum].Parse(GetType(EnumParametersDisplay), in_XMLReader.GetAttribute("showparameters"))
            Alignment = [Enum].Parse(GetType(Lassalle.Flow.Alignment), in_XMLReader.GetAttribute("alignment"))
            Me.AutoSize = Boolean.Parse(in_XMLReader.GetAttribute("autosize"))
            Me.DefaultShowParameters = Boolean.Parse(in_XMLReader.GetAttribute("defaultshowparameters"))
            in_XMLReader.ReadStartElement("kndisplay")
            ' The three size elements are optional but must come in Save's order. An absent one
            ' leaves its field unchanged, and each Skip moves past the element to its next
            ' sibling.
            If in_XMLReader.Name = "defaultsize" Then
                _width = Single.Parse(in_XMLReader.GetAttribute("width"))
                _height = Single.Parse(in_XMLReader.GetAttribute("height"))
                Me.DefaultSize = New SizeF(_width, _height)
                in_XMLReader.Skip()
            End If
            If in_XMLReader.Name = "minblocksize" Then
                _width = Single.Parse(in_XMLReader.GetAttribute("width"))
                _height = Single.Parse(in_XMLReader.GetAttribute("height"))
                Me.MinBlockSize = New SizeF(_width, _height)
                in_XMLReader.Skip()
            End If
            If in_XMLReader.Name = "maxblocksize" Then
                _width = Single.Parse(in_XMLReader.GetAttribute("width"))
                _height = Single.Parse(in_XMLReader.GetAttribute("height"))
                Me.MaxBlockSize = New SizeF(_width, _height)
                in_XMLReader.Skip()
            End If
            ' Mirrors Save: the filter block is read only in Customized mode.
            If Me.ShowParameters = EnumParametersDisplay.Customized Then
                If in_XMLReader.Name = "NodeTypeParameterFilters" Then
                    ' This must be captured before ReadStartElement, because afterwards the reader
                    ' is on the next node. An empty filter list is written as a self-closing
                    ' element with no end tag, so an unconditional ReadEndElement would consume
                    ' the kndisplay end tag instead.
                    Dim _emptyFilters As Boolean = in_XMLReader.IsEmptyElement
                    in_XMLReader.ReadStartElement("NodeTypeParameterFilters")
                    ' Loops while the next element is another filter, and each parsed filter is
                    ' appended to whatever NodeTypeParameterFilters already holds.
                    While in_XMLReader.Name = "NodeTypeParameterFilter"
                        in_XMLReader.ReadStartElement("NodeTypeParameterFilter")
                        Dim _NodeTypeParameterFilter As New KNCustomizedDisplaySetting.NodeTypeParameterFilter
                        in_XMLReader.ReadStartElement("nodetype")
                        _NodeTypeParameterFilter.NodeType = in_XMLReader.ReadString()
                        in_XMLReader.ReadEndElement()
                        While in_XMLReader.Name = "ParameterVisibleSetting"
                            Dim _ParameterVisibleSetting As New KNCustomizedDisplaySetting.ParameterVisibleSetting
                            in_XMLReader.ReadStartElement("ParameterVisibleSetting")
                            in_XMLReader.ReadStartElement("name")
                            _ParameterVisibleSetting.Name = in_XMLReader.ReadString()
                            in_XMLReader.ReadEndElement()
                            in_XMLReader.ReadStartElement("visible")
                            ' The "True" or "False" text written by Save becomes a Boolean through
                            ' Visual Basic's implicit string conversion.
                            _ParameterVisibleSetting.Visible = in_XMLReader.ReadString()
                            in_XMLReader.ReadEndElement()
                            in_XMLReader.ReadEndElement()
                            _NodeTypeParameterFilter.ParameterSettings.Add(_ParameterVisibleSetting)
                        End While
                        Me.NodeTypeParameterFilters.Add(_NodeTypeParameterFilter)
                        in_XMLReader.ReadEndElement()
                    End While
                    If Not _emptyFilters Then in_XMLReader.ReadEndElement()
                End If
            End If
            ' Consumes the kndisplay end tag, which requires every child to have been read or
            ' skipped above.
            in_XMLReader.ReadEndElement()
        End If
    End Sub
End Class
