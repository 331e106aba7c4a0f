''' <summary>
''' DataGridEnableEventArgs class provides data for cell enable event and content event
''' </summary>
''' <remarks></remarks>
Public Class DataGridEnableEventArgs

    Inherits System.EventArgs
    ' Store the column number.
    Private myColumnNumber As Integer
    ' Store the row number.
    Private myRowNumber As Integer
    ' Store the content value.
    Private myEnableValue As Boolean
    ''' <summary>
    ''' Highlight, Marked and DisableReason start False, False and 0. They change only when a
    ''' handler sets them.
    ''' </summary>
    Private m_highlight As Boolean

    Public Property Marked() As Boolean
        Get
            Return m_Marked
        End Get
        Set(ByVal value As Boolean)
            m_Marked = value
        End Set
    End Property
    ''' <summary>
    ''' No member has the value 0. A reason that was never set is therefore 0 and never equals
    ''' CheckedOut.
    ''' </summary>
    Public Enum Reason
        CheckedOut = 1
        Transferred = 2
        Component = 3
        CAD = 4
        NotOwner = 5
        Imported = 6
    End Enum

    Private mReason As Reason
    ' Constructors.
    ' Initialize using the row and column numbers.
    Private m_Marked As Boolean = False
    ''' <summary>
    ''' The column number passed by the grid columns is always 0.
    ''' </summary>
    Public Sub New(ByVal theRowNumber As Integer, ByVal theColumnNumber As Integer, _
    ByVal theValue As Boolean)
        myRowNumber = theRowNumber
        myColumnNumber = theColumnNumber
        myEnableValue = theValue
    End Sub

    Property ColumnNumber() As Integer
        Get
            ' The get accessor returns the column number.
            Return myColumnNumber
        End Get
        Set(ByVal Value As Integer)
            ' The set accessor sets the column number.
            myColumnNumber = Value
        End Set
    End Property

    Property RowNumber() As Integer
        Get
            ' The get accessor returns the row number.
            Return myRowNumber
        End Get
        Set(ByVal Value As Integer)
            ' The set accessor sets the row number.
            myRowNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts as the value passed to the constructor. The columns read it back after raising
    ''' CheckEnableStatus.
    ''' </summary>
    Property Enable() As Boolean
        Get
            ' The get accessor returns the value of the content.
            Return myEnableValue
        End Get
        Set(ByVal Value As Boolean)
            ' The set accessor sets the value of the content.
            myEnableValue = Value
        End Set
    End Property

    Property Highlight() As Boolean
        Get
            Return m_highlight
        End Get
        Set(ByVal Value As Boolean)
            m_highlight = Value
        End Set
    End Property

    Property DisableReason() As Reason
        Get
            Return mReason
        End Get
        Set(ByVal value As Reason)
            mReason = value
        End Set
    End Property
End Class
