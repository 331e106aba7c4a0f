' Holds one container tree entry and moves it between XML and the NorteVo.ContainerTreeNode form.
' Save writes a designMapTreeNode element with five children, and Load reads the same children
' back in the same fixed order, so the two must change together. Stub converts to and from the
' service object, carrying ID, parent, name and design node but not Visible.
Imports System.Xml
Public Class KNContainerTreeNode

    Public ParentID As String
    Public ID As String
    Public Name As String
    Public DesignNodeID As String
    Public Visible As Boolean

    ''' <summary>
    ''' Expects the reader on the designMapTreeNode element; on any other element nothing is read
    ''' and True is still returned. A missing or reordered child throws and Load returns False,
    ''' while fields read before the failure keep their new values.
    ''' </summary>
    Public Function Load(ByVal in_xmlReader As XmlReader) As Boolean
        Try
            If in_xmlReader.Name = "designMapTreeNode" Then
                in_xmlReader.ReadStartElement()
                in_xmlReader.ReadStartElement("ID")
                ID = in_xmlReader.ReadString()
                in_xmlReader.ReadEndElement()

                in_xmlReader.ReadStartElement("parentID")
                ParentID = in_xmlReader.ReadString()
                in_xmlReader.ReadEndElement()

                in_xmlReader.ReadStartElement("name")
                Name = in_xmlReader.ReadString()
                in_xmlReader.ReadEndElement()

                in_xmlReader.ReadStartElement("designNodeID")
                DesignNodeID = in_xmlReader.ReadString()
                in_xmlReader.ReadEndElement()

                in_xmlReader.ReadStartElement("visible")
                ' CBool parses the "True" or "False" text that Save produces from the Boolean.
                Visible = CBool(in_xmlReader.ReadString())
                in_xmlReader.ReadEndElement()

                in_xmlReader.ReadEndElement()

            End If
            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function

    Public Function Save(ByVal in_writer As XmlWriter) As Boolean

        in_writer.WriteStartElement("designMapTreeNode")


        in_writer.WriteStartElement("ID")
        in_writer.WriteString(ID)
        in_writer.WriteEndElement()

        in_writer.WriteStartElement("parentID")
        in_writer.WriteString(ParentID)
        in_writer.WriteEndElement()

        in_writer.WriteStartElement("name")
        in_writer.WriteString(Name)
        in_writer.WriteEndElement()

        in_writer.WriteStartElement("designNodeID")
        in_writer.WriteString(DesignNodeID)
        in_writer.WriteEndElement()

        in_writer.WriteStartElement("visible")
        ' The Boolean is converted implicitly to "True" or "False", which Load reads back with
        ' CBool.
        in_writer.WriteString(Visible)
        in_writer.WriteEndElement()

        in_writer.WriteEndElement()

        Return True

    End Function
    Friend Property Stub() As NorteVo.ContainerTreeNode
        Get
            Dim result As NorteVo.ContainerTreeNode = New NorteVo.ContainerTreeNode()
            result.ID = ID
            result.designNodeID = DesignNodeID
            ' Only the outgoing name passes through StripControlChar; the setter copies the
            ' incoming name unchanged.
            result.name = StripControlChar(Name)
            result.parentID = ParentID

            Return result


        End Get
        Set(ByVal value As NorteVo.ContainerTreeNode)

            ' Visible is not part of the stub, so it keeps whatever value it had before.
            With value
                ID = .ID
                DesignNodeID = .designNodeID
                Name = .name
                ParentID = .parentID

            End With

        End Set
    End Property
End Class
