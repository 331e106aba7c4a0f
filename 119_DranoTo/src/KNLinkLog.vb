''' <summary> Class for managing the knowledegement link logs for the system </summary>
''' <remarks>
''' If the fromNodeRevision and toNodeRevision are null (0), then the
''' link log is referring to the latest revision.
''' </remarks>
Public Class KNLinkLog
    Public ID As String
    Public FromNodeID As String
    Public FromNodeRevision As Int32
    Public ToNodeID As String
    Public ToNodeRevision As Int32
    Public LinkTypeID As String
    Public IsAdd As Boolean
    Public UserID As String
    Public ActionTime As Long
    Private m_eventAnswers() As NorteVo.EventAnswer

    ''' <summary>
    ''' Passes the log to g_client and returns its result; KNLinkLogs.AddLinkLog does the same.
    ''' </summary>
    Public Shared Function AddLinkLog(ByVal in_log As KNLinkLog) As Boolean
        Return g_client.LogLink(in_log)
    End Function

    Public Shared Function GetLinkLogs(ByVal in_fromNodeID As String, ByVal in_toNodeID As String) As KNLinkLog()
        Return g_client.GetLinkLogs(in_fromNodeID, in_toNodeID)
    End Function

    Friend Property Stub() As DranoTo.NorteVo.LinkLog
        Get
            Dim objStub As New DranoTo.NorteVo.LinkLog
            With objStub
                .actionTime = (Me.ActionTime)
                ' The array reference is passed as is in both directions, so the stub and this log
                ' share the same EventAnswer objects.
                .eventAnswers = m_eventAnswers
                .fromNodeID = (Me.FromNodeID)
                .fromNodeRevision = (Me.FromNodeRevision)
                .ID = (Me.ID)
                .isAdd = (Me.IsAdd)
                .linkTypeID = (Me.LinkTypeID)
                .toNodeID = (Me.ToNodeID)
                .toNodeRevision = (Me.ToNodeRevision)
                .userID = (Me.UserID)
            End With
            Return objStub
        End Get
        Set(ByVal Value As DranoTo.NorteVo.LinkLog)
            With Value
                Me.ActionTime = (.actionTime)
                m_eventAnswers = .eventAnswers
                Me.FromNodeID = (.fromNodeID)
                Me.FromNodeRevision = (.fromNodeRevision)
                Me.ID = (.ID)
                Me.IsAdd = (.isAdd)
                Me.LinkTypeID = (.linkTypeID)
                Me.ToNodeID = (.toNodeID)
                Me.ToNodeRevision = (.toNodeRevision)
                Me.UserID = (.userID)
            End With
        End Set
    End Property

    Public Property EventAnswers() As DranoTo.NorteVo.EventAnswer()
        Get
            EventAnswers = m_eventAnswers
        End Get
        Set(ByVal Value As DranoTo.NorteVo.EventAnswer())
            m_eventAnswers = Value
        End Set
    End Property

    ''' <summary>
    ''' An add needs at least one event answer; a removal also needs both revisions to be non-zero.
    ''' When m_eventAnswers is Nothing, the exception is caught and the function returns the Boolean
    ''' default, False.
    ''' </summary>
    Public Function HasRational() As Boolean
        Try
            If IsAdd Then
                Return m_eventAnswers.Length > 0
            Else
                Return (m_eventAnswers.Length > 0) And (FromNodeRevision <> 0) And (ToNodeRevision <> 0)
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Converts each ActionAnswer to its stub into a new array sized to the list. Every item must
    ''' be an ActionAnswer. An empty list leaves the previous answers unchanged instead of clearing
    ''' them.
    ''' </summary>
    Public Sub SetNewEventAnswer(ByRef in_eventAnswers As ArrayList)
        Dim i As Integer
        If in_eventAnswers.Count > 0 Then
            ReDim m_eventAnswers(in_eventAnswers.Count - 1)
            For i = 0 To in_eventAnswers.Count - 1
                m_eventAnswers(i) = CType(in_eventAnswers(i), ActionAnswer).Stub
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a new ActionAnswer for each stored answer. When no answers are set, UBound throws and
    ''' an empty list is returned; a failure partway returns the answers converted so far.
    ''' </summary>
    Public Function GetEventAnswerCollection() As ArrayList
        Dim i As Integer
        Dim ateact As ActionAnswer
        Dim output As New ArrayList
        Try
            For i = 0 To UBound(m_eventAnswers)
                ateact = New ActionAnswer()
                ateact.Stub = m_eventAnswers(i)
                output.Add(ateact)
            Next
        Catch ex As Exception
        End Try
        Return output
    End Function

    Public Sub New()
    End Sub

End Class
