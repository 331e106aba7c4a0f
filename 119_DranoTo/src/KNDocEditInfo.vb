''' <summary>
''' Holds one document's edit record as five strings: the document ID, the editor, the local and
''' server versions, and the machine name. The public properties read and write those fields
''' directly. The Friend Stub property converts to and from NorteVo.DocEditInfo, where Editor maps
''' to userID and MachineName maps to editHost.
''' </summary>
Public Class KNDocEditInfo
    Public Sub New()

    End Sub
    Private m_docID As String
    Private m_editor As String
    Private m_localVersion As String
    Private m_serverVersion As String
    Private m_machineName As String

    ''' <summary>
    ''' The getter builds a new NorteVo.DocEditInfo on every read, so changing the returned object
    ''' leaves this instance unchanged; assign the object back through the setter to apply the
    ''' change.
    ''' </summary>
    Friend Property Stub() As NorteVo.DocEditInfo
        Get
            Dim sdei As New NorteVo.DocEditInfo
            sdei.docID = m_docID
            sdei.localVersion = m_localVersion
            sdei.serverVersion = m_serverVersion
            sdei.userID = m_editor
            sdei.editHost = m_machineName
            Return sdei
        End Get
        Set(ByVal Value As NorteVo.DocEditInfo)
            ' A Nothing value leaves all five fields as they were rather than clearing them.
            If Value Is Nothing Then Return
            With Value
                m_docID = .docID
                m_localVersion = .localVersion
                m_serverVersion = .serverVersion
                m_editor = .userID
                m_machineName = .editHost
            End With
        End Set
    End Property
    Public Property ID() As String
        Get
            Return m_docID
        End Get
        Set(ByVal Value As String)
            m_docID = Value
        End Set
    End Property
    Public Property Editor() As String
        Get
            Return m_editor
        End Get
        Set(ByVal Value As String)
            m_editor = Value
        End Set
    End Property
    Public Property LocalVersion() As String
        Get
            Return m_localVersion
        End Get
        Set(ByVal Value As String)
            m_localVersion = Value
        End Set
    End Property
    Public Property ServerVersion() As String
        Get
            Return m_serverVersion
        End Get
        Set(ByVal Value As String)
            m_serverVersion = Value
        End Set
    End Property
    Public Property MachineName() As String
        Get
            Return m_machineName
        End Get
        Set(ByVal Value As String)
            m_machineName = Value
        End Set
    End Property
End Class
