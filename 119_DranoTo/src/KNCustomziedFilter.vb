' Turns a user-defined filter into a small XML file and back, and runs it by handing off to one of
' the built-in analysis filters. Load reads the elements in a fixed order: name, direction,
' linkTypes, nodeTypes, criteria. Save writes them in that same order, so the two methods must
' change together. The direction value picks the built-in filter in FilterWithMaps. The filter
' passes itself along so that its link types, node types and criteria sections reach the result
' map. Setup and GetNewName use the global filter list in Startup to give a new filter a name no
' other loaded filter has.
Option Strict On
Option Explicit On

Imports System.Xml

''' <summary>
''' A filter whose settings come from the user: a direction, the selected link and node types, and a
''' list of condition sections.
''' </summary>
<CLSCompliant(True)> Public Class KNCustomziedFilter
    Inherits KNFilter

    ''' <summary>
    ''' Values 0, 1 and 2 are the only ones FilterWithMaps maps to a delegate filter.
    ''' </summary>
    Private m_direction As Integer
    ''' <summary>
    ''' Holds KNLinkType objects taken from Startup.g_linkTypes(); they are saved by Name and found
    ''' again by that name on load.
    ''' </summary>
    Private m_linkTypes As ArrayList
    ''' <summary>
    ''' Holds KNNodeType objects; they are saved by DisplayName and looked up by that string in
    ''' Startup.g_nodeTypes() on load.
    ''' </summary>
    Private m_nodeTypes As ArrayList
    ''' <summary>
    ''' Holds KNConditionSection objects; each one is written as one "section" element under
    ''' "criteria".
    ''' </summary>
    Private m_blockSearchSettings As ArrayList

    ''' <summary>
    ''' Returns a fully read filter, or Nothing when any step throws (missing file, wrong element
    ''' order, unknown type name, non-numeric direction). The empty Catch leaves the function
    ''' without a Return, so Refresh can skip that file and keep loading the others.
    ''' </summary>
    Public Shared Function Load(ByVal in_fileName As String) As KNCustomziedFilter
        Dim l_reader As System.IO.FileStream
        Dim l_xmlReader As XmlTextReader
        Dim l_customFilter As KNCustomziedFilter

        Try
            l_reader = System.IO.File.OpenRead(in_fileName)
            l_xmlReader = New XmlTextReader(l_reader)
            ' With no resolver, the reader does not fetch external DTDs or entities named in the
            ' file.
            l_xmlReader.XmlResolver = Nothing

            l_customFilter = New KNCustomziedFilter()

            With l_customFilter
                l_xmlReader.MoveToContent()
                ' ReadStartElement throws unless the current element has exactly this name, so any
                ' reordering in Save breaks loading.
                l_xmlReader.ReadStartElement("filter")

                l_xmlReader.ReadStartElement("name")
                .Name = l_xmlReader.ReadString()
                l_xmlReader.ReadEndElement()

                l_xmlReader.ReadStartElement("direction")
                ' CInt throws on non-numeric text, which sends control to the Catch and makes Load
                ' return Nothing.
                .SetDirection(CInt(l_xmlReader.ReadString()))
                l_xmlReader.ReadEndElement()

                ' An empty list is written as a self-closing element, which has no end tag for
                ' ReadEndElement to consume, so it is skipped whole instead.
                If l_xmlReader.IsEmptyElement() Then
                    l_xmlReader.Skip()
                Else
                    l_xmlReader.ReadStartElement("linkTypes")

                    While l_xmlReader.Name = "linkType"
                        l_xmlReader.ReadStartElement("linkType")
                        ' The indexer looks the type up by its saved Name; a name that is not in
                        ' the global table makes the whole load fail.
                        .LinkTypes.Add(Startup.g_linkTypes()(l_xmlReader.ReadString()))
                        l_xmlReader.ReadEndElement()
                    End While

                    l_xmlReader.ReadEndElement()
                End If

                If l_xmlReader.IsEmptyElement() Then
                    l_xmlReader.Skip()
                Else
                    l_xmlReader.ReadStartElement("nodeTypes")

                    While l_xmlReader.Name = "nodeType"
                        l_xmlReader.ReadStartElement("nodeType")
                        ' Node types are keyed by the DisplayName that Save writes, not by Name as
                        ' link types are.
                        .NodeTypes.Add(Startup.g_nodeTypes()(l_xmlReader.ReadString()))
                        l_xmlReader.ReadEndElement()
                    End While

                    l_xmlReader.ReadEndElement()
                End If

                ' The criteria block follows the same rule: a self-closing element means no
                ' sections.
                If (l_xmlReader.IsEmptyElement()) Then
                    l_xmlReader.Skip()
                Else

                    l_xmlReader.ReadStartElement("criteria")

                    While (l_xmlReader.Name = "section")
                        Dim l_conditionSection As KNConditionSection = New KNConditionSection()

                        l_xmlReader.ReadStartElement("section")

                        ' An empty "major" element is skipped and MajorOperator keeps whatever
                        ' value the new KNConditionSection starts with.
                        If (Not l_xmlReader.IsEmptyElement()) Then
                            l_xmlReader.ReadStartElement("major")
                            l_conditionSection.MajorOperator = l_xmlReader.ReadString()
                            l_xmlReader.ReadEndElement()
                        Else
                            l_xmlReader.Skip()
                        End If

                        l_xmlReader.ReadStartElement("minor")
                        l_conditionSection.MinorOperator = l_xmlReader.ReadString()
                        l_xmlReader.ReadEndElement()

                        l_xmlReader.ReadStartElement("op1")
                        l_conditionSection.Operand1 = l_xmlReader.ReadString()
                        l_xmlReader.ReadEndElement()

                        l_xmlReader.ReadStartElement("op2")
                        l_conditionSection.Operand2 = l_xmlReader.ReadString()
                        l_xmlReader.ReadEndElement()

                        ' Consumes the closing "section" tag so that the loop test sees the next
                        ' sibling.
                        l_xmlReader.ReadEndElement()

                        .BlockSearchSettings.Add(l_conditionSection)
                    End While

                    l_xmlReader.ReadEndElement()
                End If
            End With

            Return l_customFilter

        Catch l_exc As System.Exception
            'go on and read the next custom dm
        Finally
            ' Closing the underlying FileStream also releases the file when parsing failed
            ' partway.
            If l_reader IsNot Nothing Then
                l_reader.Close()
            End If
        End Try

    End Function

    Public Overrides ReadOnly Property Direction() As Integer
        Get
            Return m_direction
        End Get
    End Property

    ''' <summary>
    ''' Runs the built-in filter chosen by m_direction (0 for affected, 1 for affecting, 2 for
    ''' closure) and passes Me as the custom filter so that the delegate applies this filter's
    ''' criteria to its result.
    ''' </summary>
    Public Overrides Function FilterWithMaps(ByVal in_designMap As KNDesignMap, ByVal in_filter As KNDesignMapFilter, ByVal in_beyondCurrentDM As Boolean, ByVal in_customFilter As KNCustomziedFilter) As KNDesignMap
        Dim l_filter As KNFilter

        Select Case m_direction
            Case 0
                l_filter = New KNFilterAffected()
            Case 1
                l_filter = New KNFilterAffecting()
            Case 2
                l_filter = New KNFilterClosure()
        End Select

        Return l_filter.FilterWithMaps(in_designMap, in_filter, in_beyondCurrentDM, Me)
    End Function

    ''' <summary>
    ''' An empty filter with no name, direction 0 and empty lists; Load uses it and then fills in
    ''' every field from the file.
    ''' </summary>
    Public Sub New()
        m_direction = 0
        m_linkTypes = New ArrayList()
        m_nodeTypes = New ArrayList()
        m_blockSearchSettings = New ArrayList()
    End Sub

    ''' <summary>
    ''' A new user-created filter that starts with every known link and node type selected, no
    ''' criteria, and a name made unique by GetNewName.
    ''' </summary>
    Public Sub New(ByVal in_name As String)
        Setup(in_name)
    End Sub

    Private Sub Setup(ByVal in_name As String)
        Dim l_linkType As KNLinkType
        Dim l_nodeType As KNNodeType

        m_direction = 0 'affected
        m_name = GetNewName(in_name)
        m_linkTypes = New ArrayList()
        For Each l_linkType In Startup.g_linkTypes()
            m_linkTypes.Add(l_linkType)
        Next

        m_nodeTypes = New ArrayList()
        For Each l_nodeType In Startup.g_nodeTypes()
            m_nodeTypes.Add(l_nodeType)
        Next

        m_blockSearchSettings = New ArrayList()

    End Sub

    ''' <summary>
    ''' Adds a suffix until the name no longer matches a filter in the global list. For example, if
    ''' "Impact" and "Impact_0" already exist, "Impact" is tried first, then "Impact_0", and
    ''' "Impact_1" is returned.
    ''' </summary>
    Private Function GetNewName(ByVal in_name As String) As String
        Dim l_newName As String = in_name
        Dim l_suffix As Integer

        l_suffix = 0
        While (Startup.g_filters().GetFilter(l_newName) IsNot Nothing)
            l_newName = in_name + "_" + CStr(l_suffix)
            l_suffix += 1
        End While

        Return l_newName
    End Function

    ''' <summary>
    ''' Get returns the live list, so callers such as Load add to it in place; Set replaces the
    ''' reference.
    ''' </summary>
    Public Property LinkTypes() As ArrayList
        Get
            Return m_linkTypes
        End Get
        Set(ByVal Value As ArrayList)
            m_linkTypes = Value
        End Set
    End Property

    Public Property NodeTypes() As ArrayList
        Get
            Return m_nodeTypes
        End Get
        Set(ByVal Value As ArrayList)
            m_nodeTypes = Value
        End Set
    End Property

    Public Property BlockSearchSettings() As ArrayList
        Get
            Return m_blockSearchSettings
        End Get
        Set(ByVal Value As ArrayList)
            m_blockSearchSettings = Value
        End Set
    End Property

    Public Sub SetDirection(ByVal in_dir As Integer)
        m_direction = in_dir
    End Sub

    ''' <summary>
    ''' Returns True only when the user closes the form with OK; the form is given this instance as
    ''' its Filter.
    ''' </summary>
    Public Function ShowDialog(Optional ByVal isClosure As Boolean = False) As Boolean
        Dim l_dialog As frmCustomFilter

        l_dialog = New frmCustomFilter()
        l_dialog.IsClosure = isClosure
        l_dialog.Filter = Me

        Return l_dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK
    End Function

    ''' <summary>
    ''' Clears this filter's own lists and refills them, so the list objects stay the same while
    ''' their contents are replaced. Link and node types are added as the same objects, while each
    ''' condition section is added through its Clone(). The name is copied as is, with no uniqueness
    ''' check.
    ''' </summary>
    Public Sub CopyFrom(ByVal in_filter As KNCustomziedFilter)
        With (in_filter)

            Dim linkType As KNLinkType
            Dim nodeType As KNNodeType

            m_linkTypes.Clear()
            For Each linkType In .LinkTypes
                m_linkTypes.Add(linkType)
            Next

            m_nodeTypes.Clear()
            For Each nodeType In .NodeTypes
                m_nodeTypes.Add(nodeType)
            Next

            m_name = .Name
            m_direction = .Direction

            m_blockSearchSettings.Clear()
            For Each l_condition As KNConditionSection In .BlockSearchSettings
                m_blockSearchSettings.Add(l_condition.Clone())
            Next

        End With
    End Sub

    ''' <summary>
    ''' Writes the filter to a file named exactly m_name in the Filters folder, the same folder
    ''' KNFilters.Refresh reads. It returns False when the user declines to overwrite or when any
    ''' write step throws, and True only after the whole document is written.
    ''' </summary>
    Public Function Save() As Boolean
        Dim l_writer As System.IO.StreamWriter
        Dim l_xmlWriter As System.Xml.XmlTextWriter
        Dim l_nodeType As KNNodeType
        Dim l_linkType As KNLinkType
        Dim l_condSection As KNConditionSection
        Dim l_result As Boolean = False
        Dim l_mayOverwrite As Boolean = True

        If System.IO.File.Exists(KNSystem.GetEvsatorPath() + "\Filters\" + m_name) Then
            ' Asking first means a "No" answer leaves the existing file untouched, and Save
            ' returns False.
            l_mayOverwrite = (Startup.KNMsgBox("FilterAlreadyExists", MsgBoxStyle.YesNo, m_name) = MsgBoxResult.Yes)
        End If

        If l_mayOverwrite Then
            Try
                l_writer = System.IO.File.CreateText(KNSystem.GetEvsatorPath() + "\Filters\" + m_name)

                l_xmlWriter = New System.Xml.XmlTextWriter(l_writer)

                With l_xmlWriter
                    'write the name
                    .WriteStartElement("filter")

                    .WriteStartElement("name")
                    .WriteString(m_name)
                    .WriteEndElement()

                    .WriteStartElement("direction")
                    .WriteString(CStr(Direction()))
                    .WriteEndElement()

                    'write linkTypes
                    .WriteStartElement("linkTypes")
                    ' Link types are written by Name because Load looks them up in g_linkTypes by
                    ' that key.
                    For Each l_linkType In m_linkTypes
                        .WriteStartElement("linkType")
                        .WriteString(l_linkType.Name)
                        .WriteEndElement()
                    Next
                    .WriteEndElement()

                    'write nodeTypes
                    .WriteStartElement("nodeTypes")
                    ' DisplayName is written here because Load indexes g_nodeTypes by the same
                    ' string.
                    For Each l_nodeType In m_nodeTypes
                        .WriteStartElement("nodeType")
                        .WriteString(l_nodeType.DisplayName)
                        .WriteEndElement()
                    Next
                    .WriteEndElement()

                    'write advanced criteria
                    .WriteStartElement("criteria")
                    ' Every section writes all four child elements in the order Load expects:
                    ' major, minor, op1, op2.
                    For Each l_condSection In m_blockSearchSettings
                        .WriteStartElement("section")

                        .WriteStartElement("major")
                        .WriteString(l_condSection.MajorOperator)
                        .WriteEndElement()

                        .WriteStartElement("minor")
                        .WriteString(l_condSection.MinorOperator)
                        .WriteEndElement()

                        .WriteStartElement("op1")
                        .WriteString(l_condSection.Operand1)
                        .WriteEndElement()

                        .WriteStartElement("op2")
                        .WriteString(l_condSection.Operand2)
                        .WriteEndElement()

                        .WriteEndElement()
                    Next
                    .WriteEndElement()

                    .WriteEndElement()
                End With

                l_result = True
            Catch l_exc As System.Exception
                'just fall through for now
            Finally
                ' Closing the StreamWriter flushes its buffer and releases the file, whether or
                ' not writing succeeded.
                If (l_writer IsNot Nothing) Then
                    l_writer.Close()
                End If
            End Try
        End If

        Return l_result
    End Function
End Class
