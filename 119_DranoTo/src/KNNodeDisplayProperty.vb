' Holds the drawing attributes of one design-map node block: fill, text and border colors,
' gradient, border dash and width, font, and several flags. These are shown in a property grid
' whose names and categories pass through `LocalizeAttribute` via the nested attribute classes.
' `Save` writes them as a flat `appearance` XML element, and `Load` reads them back in the same
' element order. The instance owns its font, disposing replaced fonts in the setter and the
' current one in `Dispose`. `Clone` copies the settings onto a new instance for another node.
Imports System.ComponentModel

<CLSCompliantAttribute(True)>
Public Class KNNodeDisplayProperty
    Implements IDisposable

    ''' <summary>
    ''' Only the font is disposed. The background image is left alone, which matters because `Clone`
    ''' shares the same image object between instances.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not m_disposedValue Then
            If disposing Then
                m_font.Dispose()
            End If
        End If
        m_disposedValue = True
    End Sub

#Region "IDisposable Support"
    Private m_disposedValue As Boolean ' 检测冗余的方法

    ' 此代码添加，以正确实现可处置的模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。请将清理代码放入上面的 Dispose (ByVal disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


    Private m_fillColor As Color
    Private m_textColor As Color
    Private m_drawColor As Color
    Private m_showGradient As Boolean
    Private m_gradientColor As Color
    Private m_gradientMode As Drawing2D.LinearGradientMode
    Private m_dashStyle As Drawing2D.DashStyle
    Private m_width As Integer
    ''' <summary>
    ''' Owned by this instance. The setter, the constructor and `Load` store fonts in pixel units,
    ''' and the setter disposes the font it replaces.
    ''' </summary>
    Private m_font As Font
    ''' <summary>
    ''' Exposed as `Offset`, but it is neither written by `Save` nor copied by `Clone`.
    ''' </summary>
    Private m_position As Size
    Private m_node As KNDesignMapNode
    Private m_showRevision As Boolean
    Private m_background As Image
    Private m_canExtend As Boolean
    Private m_shadow As ShadowProperty

    ''' <summary>
    ''' Falls back to the key itself when the resource lookup gives null or empty, so an
    ''' untranslated "lblFont" shows as "lblFont". The attribute constructors below call this when
    ''' the attribute is instantiated.
    ''' </summary>
    Public Shared Function LocalizeAttribute(ByVal text As String) As String

        Dim rv As String = Startup.LocalizedResourceManager.GetLocalizedString(text)
        If String.IsNullOrEmpty(rv) Then
            rv = text
        End If

        Return rv
    End Function


    ''' <summary>
    ''' Computed, not stored. Each conditional look is tested in order against the node's
    ''' parameters, with a single KNCondition reused and set up again each time, and the first
    ''' satisfied one supplies the color. Failing that, a node whose owner differs from the design
    ''' map's ID is drawn light gray (ARGB 255,240,240,240); otherwise the color is `BlockColor`.
    ''' </summary>
    <KNNodeDisplayProperty.ml_DisplayName("lblConditionalColor")>
    <KNNodeDisplayProperty.ml_Category("lblBlockColor")>
    <Description("Get/Set Block color")>
    Public ReadOnly Property Color() As Color
        Get
            ' Requires the design-map node to have a KNNode attached; `ConditionalLooks` may be
            ' Nothing or empty, and both skip the loop.
            Dim node As KNNode = m_node.KNNode
            If Not node.ConditionalLooks Is Nothing Then
                If node.ConditionalLooks.Count > 0 Then
                    Dim dl As KNBlockDynamicLook
                    Dim cond As New KNCondition
                    For Each dl In node.ConditionalLooks
                        cond.SetupCondition(dl.Condition, node.Parameters)
                        If cond.IsSatisfied Then
                            Return dl.BlockColor
                        End If
                    Next
                End If

            End If

            If node.OwnerID <> m_node.DesignMap.ID Then
                Return Color.FromArgb(255, 240, 240, 240)
            End If
            Return m_fillColor
        End Get
    End Property
    ''' <summary>
    ''' The stored fill color, which `Color` falls back to and which `Save` writes as fillColor.
    ''' </summary>
    <KNNodeDisplayProperty.ml_DisplayName("lblBlockColor")>
    <KNNodeDisplayProperty.ml_Category("lblBlockColor")>
    <Description("Get/Set Block color")>
    Public Property BlockColor() As Color
        Get
            Return m_fillColor
        End Get
        Set(ByVal Value As Color)
            m_fillColor = Value
        End Set
    End Property
    <KNNodeDisplayProperty.ml_DisplayName("lblBorderColor")>
    <KNNodeDisplayProperty.ml_Category("lblBlockBorder")>
    <Description("Get/Set Block border color")>
    Public Property BorderColor() As Color
        Get
            Return m_drawColor
        End Get
        Set(ByVal Value As Color)
            m_drawColor = Value
        End Set
    End Property
    <KNNodeDisplayProperty.ml_DisplayName("lblTextColor")>
    <KNNodeDisplayProperty.ml_Category("lblBlockText")>
    <Description("Get/Set Block text font")>
    Public Property TextColor() As Color
        Get
            Return m_textColor
        End Get
        Set(ByVal Value As Color)
            m_textColor = Value
        End Set
    End Property
    <KNNodeDisplayProperty.ml_DisplayName("lblGradientColor")>
    <KNNodeDisplayProperty.ml_Category("lblBlockColor")>
    <Description("Get/Set Gradient color")>
    Public Property GradientColor() As Color
        Get
            Return m_gradientColor
        End Get
        Set(ByVal Value As Color)
            m_gradientColor = Value
        End Set
    End Property
    <KNNodeDisplayProperty.ml_DisplayName("lblShowGradient")>
    <KNNodeDisplayProperty.ml_Category("lblBlockColor")>
    <Description("Get/Set whether show gradient color")>
    Public Property ShowGradient() As Boolean
        Get
            Return m_showGradient
        End Get
        Set(ByVal Value As Boolean)
            m_showGradient = Value
        End Set
    End Property
    <KNNodeDisplayProperty.ml_DisplayName("lblGradientMode")>
    <KNNodeDisplayProperty.ml_Category("lblBlockColor")>
    <Description("Get/Set Gradient mode")>
    Public Property GradientMode() As Drawing2D.LinearGradientMode
        Get
            Return m_gradientMode
        End Get
        Set(ByVal Value As Drawing2D.LinearGradientMode)
            m_gradientMode = Value
        End Set
    End Property
    <KNNodeDisplayProperty.ml_DisplayName("lblBorderDashStyle")>
    <KNNodeDisplayProperty.ml_Category("lblBlockBorder")>
    <Description("Get/Set Block border dash style")>
    Public Property BorderDashStyle() As Drawing2D.DashStyle
        Get
            Return m_dashStyle
        End Get
        Set(ByVal Value As Drawing2D.DashStyle)
            m_dashStyle = Value
        End Set
    End Property
    <KNNodeDisplayProperty.ml_DisplayName("lblBorderWidth")>
    <KNNodeDisplayProperty.ml_Category("lblBlockBorder")>
    <Description("Get/Set Block border line width")>
    Public Property BorderWidth() As Integer
        Get
            Return m_width
        End Get
        Set(ByVal Value As Integer)
            m_width = Value
        End Set
    End Property
    <KNNodeDisplayProperty.ml_DisplayName("lblFont")>
    <KNNodeDisplayProperty.ml_Category("lblBlockText")>
    <Description("Get/Set Block text font")>
    <TypeConverter(GetType(ml_FontConverter))>
    Public Property Font() As Font
        Get
            Return m_font
        End Get
        Set(ByVal Value As Font)
            ' A point-unit font is rebuilt in pixels at 1.25 times its size, so 12 pt becomes a 15
            ' px font. In that case the caller keeps ownership of `Value`; otherwise `Value`
            ' itself is stored and later disposed by this instance.
            Dim oldFont As Font = m_font
            ' If font was delivered with s copy/paste call, the font size retrieved in pixel must be corrected
            If Value.Unit = GraphicsUnit.Point Then
                m_font = New Font(Value.FontFamily, Value.Size * 1.25, Value.Style, GraphicsUnit.Pixel, Value.GdiCharSet, Value.GdiVerticalFont)
            Else
                m_font = Value
            End If
            ' Skips disposal when the same object is assigned again, which would otherwise dispose
            ' the font now in use.
            If oldFont IsNot Nothing AndAlso oldFont IsNot m_font Then
                oldFont.Dispose()
            End If
        End Set
    End Property
    <Browsable(False)>
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Property Offset() As Size
        Get
            Return m_position
        End Get
        Set(ByVal Value As Size)

            m_position = Value

        End Set
    End Property
    <Browsable(False)>
    Public Property ShowRevsion() As Boolean
        Get
            Return m_showRevision
        End Get
        Set(ByVal Value As Boolean)
            m_showRevision = Value
        End Set
    End Property
    <Browsable(False)>
    Public Property Background() As Image
        Get
            Return m_background
        End Get
        Set(ByVal Value As Image)
            ' Assigning the same image again does nothing. Only a new reference reassigns this
            ' object to the node's `DisplayProperty`.
            If m_background IsNot Value Then
                m_background = Value
                ' raise an event to main window
                m_node.DisplayProperty = Me
            End If
        End Set
    End Property
    <Browsable(False)>
    Public Property CanExtend() As Boolean
        Get
            Return m_canExtend
        End Get
        Set(ByVal Value As Boolean)
            m_canExtend = Value
        End Set
    End Property
    ''' <summary>
    ''' The defaults are a 1-pixel solid black border, white fill, black text, a silver gradient
    ''' that is off, and 12-pixel sans serif. An empty appearance element passed to `Load` leaves
    ''' them unchanged.
    ''' </summary>
    Public Sub New(ByVal in_node As KNDesignMapNode)
        m_width = 1
        m_drawColor = Color.Black
        m_fillColor = Color.White
        m_textColor = Color.Black
        m_gradientColor = Color.Silver
        m_showGradient = False
        m_dashStyle = Drawing2D.DashStyle.Solid
        m_gradientMode = Drawing2D.LinearGradientMode.ForwardDiagonal
        m_font = New Font(FontFamily.GenericSansSerif, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        m_node = in_node
        m_showRevision = True
        m_background = Nothing
    End Sub
    ''' <summary>
    ''' The reader must be on the appearance element, otherwise nothing is consumed. The children
    ''' are read in exactly the order `Save` writes them, and `ReadStartElement` throws on any other
    ''' order or name. Only fontStyle and autoUpdate may be absent.
    ''' </summary>
    Friend Sub Load(ByVal reader As Xml.XmlTextReader)
        If reader.Name = "appearance" Then

            If reader.IsEmptyElement Then
                reader.Skip()
                Return
            End If
            reader.ReadStartElement("appearance")
            reader.ReadStartElement("fillColor")
            ' Colors are stored as signed 32-bit ARGB integers, so opaque white is stored as -1.
            m_fillColor = Color.FromArgb(Integer.Parse(reader.ReadString))
            reader.ReadEndElement()
            reader.ReadStartElement("textColor")
            m_textColor = Color.FromArgb(Integer.Parse(reader.ReadString))
            reader.ReadEndElement()
            reader.ReadStartElement("drawColor")
            m_drawColor = Color.FromArgb(Integer.Parse(reader.ReadString))
            reader.ReadEndElement()
            reader.ReadStartElement("gradientColor")
            m_gradientColor = Color.FromArgb(Integer.Parse(reader.ReadString))
            reader.ReadEndElement()
            reader.ReadStartElement("showGradient")
            m_showGradient = Boolean.Parse(reader.ReadString)
            reader.ReadEndElement()
            reader.ReadStartElement("gradientMode")
            ' Enum values are parsed by member name, matching the `ToString` output in `Save`.
            m_gradientMode = CType([Enum].Parse(m_gradientMode.GetType, reader.ReadString), Drawing2D.LinearGradientMode)
            reader.ReadEndElement()
            reader.ReadStartElement("dashStyle")
            m_dashStyle = CType([Enum].Parse(m_dashStyle.GetType, reader.ReadString), Drawing2D.DashStyle)
            reader.ReadEndElement()
            reader.ReadStartElement("lineWidth")
            m_width = CType(reader.ReadString, Integer)
            reader.ReadEndElement()
            ' Font
            reader.ReadStartElement("fontFamily")
            Dim ffamily As String = reader.ReadString
            reader.ReadEndElement()
            reader.ReadStartElement("fontSize")
            Dim fsize As Single
            Dim strFnt As String = reader.ReadString
            ' Use one size smaller, for pixel based fonts
            If Not String.IsNullOrEmpty(strFnt) AndAlso strFnt.ToLower.EndsWith("px") Then
                fsize = Single.Parse(strFnt.Substring(0, strFnt.Length - 2))
            Else
                fsize = Single.Parse(strFnt)
                fsize = fsize * 1.25
            End If
            reader.ReadEndElement()
            ' Without a fontStyle element the style stays 0, which is Regular.
            Dim fstyleInt As Integer = 0
            If reader.Name = "fontStyle" AndAlso Not reader.IsEmptyElement Then
                fstyleInt = Integer.Parse(reader.ReadString)
                reader.ReadEndElement()
            End If
            ' An unusable family name or size makes the Font constructor throw, and the default
            ' 12-pixel sans serif is used instead.
            Try
                Dim fstyle As FontStyle = CType(fstyleInt, FontStyle)
                m_font = New Font(ffamily, fsize, fstyle, GraphicsUnit.Pixel)
            Catch ex As Exception
                m_font = New Font(FontFamily.GenericSansSerif, 12, FontStyle.Regular, GraphicsUnit.Pixel)
            End Try
            ' The autoUpdate value is read only to move past it and is not kept.
            If reader.Name = "autoUpdate" AndAlso Not reader.IsEmptyElement Then
                reader.ReadString()
                reader.ReadEndElement()
            End If
            ' Closes the appearance element, leaving the reader after it for the caller.
            reader.ReadEndElement()
        End If

    End Sub
    ''' <summary>
    ''' Offset, `ShowRevsion`, Background, `CanExtend` and the shadow are not written. Font size
    ''' always gets a "px" suffix, which `Load` reads back without scaling.
    ''' </summary>
    Friend Sub Save(ByVal writer As Xml.XmlTextWriter)
        writer.WriteStartElement("appearance")
        writer.WriteStartElement("fillColor")
        writer.WriteString(m_fillColor.ToArgb.ToString)
        writer.WriteEndElement()

        writer.WriteStartElement("textColor")
        writer.WriteString(m_textColor.ToArgb.ToString)
        writer.WriteEndElement()

        writer.WriteStartElement("drawColor")
        writer.WriteString(m_drawColor.ToArgb.ToString)
        writer.WriteEndElement()

        writer.WriteStartElement("gradientColor")
        writer.WriteString(m_gradientColor.ToArgb.ToString)
        writer.WriteEndElement()

        writer.WriteStartElement("showGradient")
        writer.WriteString(m_showGradient.ToString)
        writer.WriteEndElement()

        writer.WriteStartElement("gradientMode")
        writer.WriteString(m_gradientMode.ToString)
        writer.WriteEndElement()

        writer.WriteStartElement("dashStyle")
        writer.WriteString(m_dashStyle.ToString)
        writer.WriteEndElement()

        writer.WriteStartElement("lineWidth")
        writer.WriteString(m_width.ToString)
        writer.WriteEndElement()

        writer.WriteStartElement("fontFamily")
        writer.WriteString(m_font.FontFamily.Name)
        writer.WriteEndElement()

        writer.WriteStartElement("fontSize")
        writer.WriteString(m_font.Size.ToString & "px")
        writer.WriteEndElement()

        writer.WriteStartElement("fontStyle")
        ' Style is written as its flag integer, so Bold plus Italic becomes 3.
        writer.WriteString(Convert.ToInt32(m_font.Style).ToString)
        writer.WriteEndElement()


        writer.WriteEndElement()


    End Sub
    ''' <summary>
    ''' Font is copied and goes through its setter, so the clone owns its own font object.
    ''' Background is set on the field, which skips the
    ''' setter's update of m_node. Offset and the shadow are not copied.
    ''' </summary>
    Public Function Clone(ByVal in_node As KNDesignMapNode) As KNNodeDisplayProperty
        Dim rv As KNNodeDisplayProperty = New KNNodeDisplayProperty(in_node)
        rv.BorderColor = Me.m_drawColor
        rv.BlockColor = Me.m_fillColor
        rv.TextColor = Me.m_textColor
        rv.GradientColor = Me.m_gradientColor
        rv.ShowGradient = Me.m_showGradient
        rv.GradientMode = Me.m_gradientMode
        ' The stored font is already in pixel units, so going through the setter does not rescale
        ' the copy.
        rv.Font = CType(Me.m_font.Clone(), Font)
        rv.BorderWidth = Me.m_width
        rv.BorderDashStyle = Me.m_dashStyle
        rv.m_showRevision = Me.m_showRevision
        rv.m_background = Me.m_background
        rv.m_showRevision = Me.m_showRevision
        rv.m_canExtend = Me.m_canExtend
        Return rv
    End Function

    ''' <summary>
    ''' The resource key is localized once, when the attribute is constructed, and the translated
    ''' text becomes the grid's display name.
    ''' </summary>
    Friend Class ml_DisplayNameAttribute
        Inherits DisplayNameAttribute
        Sub New(ByVal text As String)
            MyBase.New(KNNodeDisplayProperty.LocalizeAttribute(text))
        End Sub
    End Class
    ''' <summary>
    ''' Works like the display-name attribute, but the translated text becomes the grid category.
    ''' </summary>
    Friend Class ml_CategoryAttribute
        Inherits CategoryAttribute
        Sub New(ByVal text As String)
            MyBase.New(KNNodeDisplayProperty.LocalizeAttribute(text))
        End Sub
    End Class
    ''' <summary>
    ''' Returning False stops the grid from expanding Font into sub-properties, so the font is
    ''' edited only as a whole.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class ml_FontConverter
        Inherits FontConverter
        Public Overrides Function GetPropertiesSupported(ByVal context As ComponentModel.ITypeDescriptorContext) As Boolean
            Return False
        End Function
    End Class

#Region "Nested Types"

    ''' <summary>
    ''' A plain holder for shadow color, size and style with no logic of its own.
    ''' </summary>
    Public Class ShadowProperty
        ''' <summary>
        ''' The members are declared in a different order from their explicit values, so integer
        ''' conversions follow the numbers and not the declaration order.
        ''' </summary>
        Enum EnumStyle
            LeftTop = 3
            LeftBottom = 4
            RightTop = 2
            RightBottom = 1
        End Enum
        ''' <summary>
        ''' The category key "Shadow" goes through `LocalizeAttribute` and shows as "Shadow" when no
        ''' translation exists.
        ''' </summary>
        <KNNodeDisplayProperty.ml_Category("Shadow"), Description("Get/Set shadow color")>
        Public Property Color As Color
            Get
                Return m_color
            End Get
            Set(value As Color)
                m_color = value
            End Set
        End Property
        <KNNodeDisplayProperty.ml_Category("Shadow"), Description("Get/Set shadow style")>
        Public Property Size As Size
            Get
                Return m_size
            End Get
            Set(value As Size)
                m_size = value
            End Set
        End Property
        <KNNodeDisplayProperty.ml_Category("Shadow"), Description("Get/Set shadow style")>
        Public Property Style As EnumStyle
            Get
                Return m_style
            End Get
            Set(value As EnumStyle)
                m_style = value
            End Set
        End Property
        Private m_color As Color
        Private m_size As Size
        Private m_style As EnumStyle
    End Class

#End Region


End Class
