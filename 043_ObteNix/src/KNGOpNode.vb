' Draws a small plus or minus marker node in the ObteNix graph that shows whether its design-map
' node is extended. The constructor adds plus and minus pictures to AddFlow1's image list, each at
' full size and as a 10×10 thumbnail, and fixes the node in place. Draw then chooses among those
' four image indexes using Extended and CompactMode.
Imports System.Drawing
<Runtime.InteropServices.ComVisible(False)> Public Class KNGOpNode
    Inherits KNGNode

    Private WithEvents m_lvwList As New ListView
    Private m_Glink As KNGLink
    ''' <summary>
    ''' Indexes into AddFlow1.Images; -1 means the picture was not loaded. The "m" variants hold the
    ''' thumbnails.
    ''' </summary>
    Private m_PlusImageIndex As Integer = -1
    Private m_MinusImageIndex As Integer = -1
    Private m_PlusImagemIndex As Integer = -1
    Private m_MinusImagemIndex As Integer = -1

    Public Sub New(ByVal in_Graph As ObteNix, ByVal in_designmapNode As DranoTo.KNDesignMapNode)
        MyBase.New(in_Graph, in_designmapNode)

        m_IsAuxNode = True 'this use this to save and to show the image itself

        ' If a picture cannot be loaded, both of its indexes stay -1.
        If m_PlusImageIndex = -1 Then
            Dim _map As Bitmap
            _map = GetMyImage("+.png")
            If Not _map Is Nothing Then
                m_PlusImageIndex = in_Graph.AddFlow1.Images.Add(_map)
                m_PlusImagemIndex = in_Graph.AddFlow1.Images.Add(PublicShare.GetThumbnail(_map, New System.Drawing.Size(10, 10)))
            End If
            _map = GetMyImage("-.png")
            If Not _map Is Nothing Then
                m_MinusImageIndex = in_Graph.AddFlow1.Images.Add(_map)
                m_MinusImagemIndex = in_Graph.AddFlow1.Images.Add(PublicShare.GetThumbnail(_map, New System.Drawing.Size(10, 10)))
            End If
        End If


        ' A 16×16 size matches the full-size images. The transparent border and disabled X/Y
        ' movement keep the marker fixed.
        MyBase.Size = New Size(16, 16)
        MyBase.DrawColor = Color.Transparent
        MyBase.XMoveable = False
        MyBase.YMoveable = False

    End Sub

    ''' <summary>
    ''' Example: Extended False with CompactMode True selects m_PlusImagemIndex at 10×10. Returns
    ''' False without drawing when there is no DesignMapNode.
    ''' </summary>
    Friend Overrides Function Draw() As Boolean

        If DesignMapNode Is Nothing Then Return False

        If Not m_designMapNode.Extended Then
            If m_ObteNix.CompactMode Then
                MyBase.ImageIndex = m_PlusImagemIndex
                MyBase.Size = New Size(10, 10)
            Else
                MyBase.ImageIndex = m_PlusImageIndex
                MyBase.Size = New Size(16, 16)
            End If
        Else
            If m_ObteNix.CompactMode Then
                MyBase.ImageIndex = m_MinusImagemIndex
                MyBase.Size = New Size(10, 10)
            Else
                MyBase.ImageIndex = m_MinusImageIndex
                MyBase.Size = New Size(16, 16)
            End If
        End If

        Return True
    End Function
    Public Overloads Overrides Sub Dispose()

        MyBase.Dispose()
    End Sub
    Public Overloads Sub Remove()

        MyBase.Remove()
    End Sub

    Public Overrides ReadOnly Property ID() As String
        Get
            Return ""
        End Get
    End Property

End Class
