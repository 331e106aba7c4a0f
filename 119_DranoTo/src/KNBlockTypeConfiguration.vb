' Reads default block types and their parameters from BlockTypeConfig.xml, next to the executing
' assembly, into a list shared by all instances. The first constructor call runs Load, which walks
' the XML forward with an XmlTextReader and expects blocks, block, parameters and parameter
' elements nested in that order. Each named block becomes a DefaultBlock whose BlockParams hold
' DefaultBlockParam entries. A missing file, a structural mismatch or a reader exception makes
' Load return False, and the constructor then throws a localized error.
Imports System.Xml

Public Class KNBlockTypeConfiguration

    ''' <summary>
    ''' Shared across instances, so every KNBlockTypeConfiguration returns the same list.
    ''' </summary>
    Shared m_defaultBlockParams As ArrayList
    ''' <summary>
    ''' Set after the first load attempt, whether or not it succeeded, so later constructions
    ''' neither reload nor throw.
    ''' </summary>
    Shared m_loadFuncCalled As Boolean = False

    Sub New()
        If (Not m_loadFuncCalled) Then
            m_defaultBlockParams = New ArrayList()
            If (Not Load()) Then
                ' The flag is set before throwing, so only the first construction reports the
                ' error; later ones see whatever Load added before it stopped.
                m_loadFuncCalled = True
                Dim errorMessage As String = Startup.GetLocalizedString("Error_BlockTypeXML")
                Throw New Exception(errorMessage)
            End If
            m_loadFuncCalled = True
        End If
    End Sub

    Public ReadOnly Property DefaultBlockParams() As ArrayList
        Get
            Return m_defaultBlockParams
        End Get
    End Property

    Private Function Load() As Boolean

        Dim xrc As XmlTextReader = Nothing
        Dim xModule As String
        Dim configFile As String

        xModule = System.Reflection.Assembly.GetExecutingAssembly.Location
        ' Builds the path from the assembly's folder; for example, C:\App\Tool.dll gives
        ' C:\App\BlockTypeConfig.xml.
        configFile = xModule.Substring(0, xModule.LastIndexOf("\")) & "\BlockTypeConfig.xml"

        If (System.IO.File.Exists(configFile)) Then

            Try
                xrc = New XmlTextReader(configFile)
                xrc.MoveToContent()
                xrc.WhitespaceHandling() = WhitespaceHandling.None

                ' The root must be a non-empty blocks element; anything else is a format error.
                If (xrc.Name = "blocks" AndAlso (Not xrc.IsEmptyElement)) Then
                    xrc.ReadStartElement("blocks")
                Else
                    ' else XML format error
                    Load = False
                    Exit Function
                End If

                ' read each default block type and their parameters
                Do

                    ' Each pass must sit on a block element, including the first child of blocks
                    ' right after its start tag.
                    If (xrc.Name <> "block") Then
                        ' else XML format error
                        Load = False
                        Exit Function
                    End If

                    If (xrc.IsEmptyElement) Then
                        xrc.Skip()
                    End If

                    ' Have block node

                    Dim blockType As String = xrc.GetAttribute("name")
                    ' A block without a name attribute is skipped whole rather than rejected.
                    If (blockType IsNot Nothing) Then

                        Dim defaultBlock As New DefaultBlock()
                        defaultBlock.BlockType = blockType.Trim()

                        xrc.ReadStartElement("block")

                        ' The first child of a named block must be parameters, otherwise the whole
                        ' file is rejected.
                        If (xrc.Name <> "parameters") Then
                            ' else XML format error
                            Load = False
                            Exit Function
                        End If

                        ' An empty parameters element adds the block with no parameters.
                        If (xrc.IsEmptyElement) Then
                            'move to next block in file
                            xrc.Skip()
                            DefaultBlockParams.Add(defaultBlock)
                            Continue Do
                        End If

                        ' Block node parameters
                        xrc.ReadStartElement("parameters")

                        ' Read each parameter
                        Do

                            If (xrc.Name <> "parameter") Then
                                ' else XML format error
                                Load = False
                                Exit Function
                            End If

                            ' Have parameter node

                            Dim parameterAutonumber As String = xrc.GetAttribute("autonumber")

                            ' Parameters either have an autonumber attribute or have paramerter attributes
                            If (parameterAutonumber IsNot Nothing) Then
                                Dim param As New DefaultBlockParam
                                Dim name As String = xrc.GetAttribute("name")
                                If (name IsNot Nothing) Then
                                    param.Name = name.Trim()
                                End If

                                ' Only the exact string "true" turns autonumbering on; "True" or
                                ' "1" leave it False.
                                If (parameterAutonumber = "true") Then
                                    param.Autonumber = True
                                Else
                                    param.Autonumber = False
                                End If

                                defaultBlock.BlockParams.Add(param)

                            Else
                                Dim param As New DefaultBlockParam

                                ' Attributes missing from the element keep the empty-string
                                ' defaults of DefaultBlockParam, and present ones are trimmed. For
                                ' example, name=" Length " unit="mm" gives Name "Length", Value ""
                                ' and Unit "mm".
                                Dim name As String = xrc.GetAttribute("name")
                                Dim value As String = xrc.GetAttribute("defaultvalue")
                                Dim unit As String = xrc.GetAttribute("unit")
                                If (name IsNot Nothing) Then
                                    param.Name = name.Trim()
                                End If
                                If (value IsNot Nothing) Then
                                    param.Value = value.Trim()
                                End If
                                If (unit IsNot Nothing) Then
                                    param.Unit = unit.Trim()
                                End If
                                param.Autonumber = False

                                ' A parameter with none of name, defaultvalue or unit is dropped.
                                If ((name IsNot Nothing) OrElse (value IsNot Nothing) OrElse (unit IsNot Nothing)) Then
                                    defaultBlock.BlockParams.Add(param)
                                End If
                            End If
                        Loop While (xrc.ReadToNextSibling("parameter"))

                        DefaultBlockParams.Add(defaultBlock)

                    Else
                        xrc.Skip()
                    End If
                Loop While (xrc.ReadToFollowing("block"))

            Catch
                ' Any exception while reading, including malformed XML, counts as a load failure.
                Load = False
                Exit Function
            Finally
                ' Runs on every exit from the Try, including the early format-error returns.
                xrc.Close()
            End Try

        Else
            ' A missing file is a failure, so the constructor throws.
            Load = False
            Exit Function
        End If

        Load = True

    End Function

End Class

Public Class DefaultBlock

    Private m_blockType As String
    ''' <summary>
    ''' Created together with the block, so BlockParams is never Nothing and callers add to it
    ''' directly.
    ''' </summary>
    Private m_blockParams As New ArrayList

    Public Property BlockType() As String
        Get
            Return m_blockType
        End Get
        Set(ByVal Value As String)
            m_blockType = Value
        End Set
    End Property

    Public ReadOnly Property BlockParams() As ArrayList
        Get
            Return m_blockParams
        End Get
    End Property

End Class

Public Class DefaultBlockParam

    Private m_autonumber As Boolean = False
    ''' <summary>
    ''' Empty-string defaults let a parameter omit attributes without leaving Nothing in its
    ''' properties.
    ''' </summary>
    Private m_name As String = ""
    Private m_value As String = ""
    Private m_unit As String = ""

    Public Property Autonumber() As Boolean
        Get
            Return m_autonumber
        End Get
        Set(ByVal Value As Boolean)
            m_autonumber = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return m_value
        End Get
        Set(ByVal Value As String)
            m_value = Value
        End Set
    End Property

    Public Property Unit() As String
        Get
            Return m_unit
        End Get
        Set(ByVal Value As String)
            m_unit = Value
        End Set
    End Property

End Class
