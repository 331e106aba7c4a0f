' Stores a status text and raises ReportStatus with the new text on every assignment to Status,
' even when the text is unchanged.
Option Strict On
Imports System.Runtime.CompilerServices
Public Class KNStatusReport
    Event ReportStatus(ByVal status As String)
    Private m_status As String
    Property Status() As String
        Get
            Return m_status
        End Get
        Set(ByVal Value As String)
            m_status = Value
            RaiseEvent ReportStatus(m_status)
        End Set
    End Property
End Class
