''' <summary>
''' Holds one action's result: a single answer string, the IDs that tie it to a legacy object type
''' and design node, and a table of per-question answers. The Stub property copies the identifying
''' fields and the answer to and from the NorteVo.EventAnswer transfer object.
''' </summary>
Public Class ActionAnswer
    Public LegacyObjectTypeID As String
    Public DesignNodeID As String
    Public DesignNodeRevision As Integer
    Private m_answer As String
    Private m_answerValues As New Hashtable

    ''' <summary>
    ''' Get builds a new EventAnswer on every call, so edits to the returned object do not flow
    ''' back. Neither direction carries the question table.
    ''' </summary>
    Friend Property Stub() As DranoTo.NorteVo.EventAnswer
        Get
            Dim stuff As New DranoTo.NorteVo.EventAnswer
            stuff.designNodeID = DesignNodeID
            stuff.answer = Answer
            stuff.designNodeRevision = DesignNodeRevision
            stuff.legacyObjectTypeID = LegacyObjectTypeID
            Return stuff
        End Get
        Set(ByVal value As DranoTo.NorteVo.EventAnswer)
            Dim stuff As NorteVo.EventAnswer = value
            DesignNodeID = stuff.designNodeID
            Answer = stuff.answer
            DesignNodeRevision = CInt(stuff.designNodeRevision)
            LegacyObjectTypeID = stuff.legacyObjectTypeID
            stuff = Nothing
        End Set
    End Property

    Public Property Answer() As String
        Get
            Answer = m_answer
        End Get
        Set(ByVal Value As String)
            m_answer = Value
        End Set
    End Property

    Public Sub AddQuestionAnswer(ByVal in_question As String, ByVal in_answer As String)
        ' The indexer replaces any earlier value for the same question instead of throwing.
        m_answerValues(in_question) = in_answer
    End Sub

    Public Sub AddQuestionAnswer(ByVal in_question As String, ByVal in_answers() As String)
        m_answerValues(in_question) = in_answers
    End Sub

    Public Function GetNameValues() As Hashtable
        Return m_answerValues
    End Function

    Private Sub Class_Initialize_Renamed()
        LegacyObjectTypeID = "KNDB0"
        DesignNodeID = "KNDB0"
        DesignNodeRevision = -1
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
End Class
