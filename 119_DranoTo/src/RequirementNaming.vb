''' --------------------------------------------------------------------------------
''' <summary>RequirementNaming: class for the specific requirement name (ID)</summary>
''' --------------------------------------------------------------------------------
Public Class RequirementNaming
  '<Summary>
  'Member variables
  '</Summary>
  Private m_prefix As String
  Private m_seperator As String
  Private m_start As String
  Private m_stop As String

  '<Summary>
  'Constructors
  '</Summary>
  Public Sub New()
    ' Default
  End Sub

  ' Scheme property (set automatically when string assigned)
  Public Property Scheme() As String
    Get
      ' For example, prefix "REQ", separator "." and range 0 to 99 give "[REQ][.][0^99]".
      Scheme = "[" + m_prefix + "][" + m_seperator + "][" + m_start + "^" + m_stop + "]"
    End Get
    Set(ByVal Value As String)
      Dim elems As String()
      ' default values
      m_start = CStr(0)
      m_stop = CStr(99)
      m_prefix = ""
      m_seperator = "."
      ' parse scheme
      Try
        elems = Split(Value, "]")
        ' Substring(1) drops each part's leading "[".
        m_prefix = elems(0).Substring(1)
        m_seperator = elems(1).Substring(1)
        Dim n As String() = Split(elems(2).Substring(1), "^")
        m_start = n(0)
        m_stop = n(1)
      Catch ex As System.Exception
      End Try
    End Set
  End Property

  ' Prefix property (read only)
  Public ReadOnly Property Prefix() As String
    Get
      Prefix = m_prefix
    End Get
  End Property

  ' Seperator property (read only)
  Public ReadOnly Property Seperator() As String
    Get
      Seperator = m_seperator
    End Get
  End Property

  ' Start property (read only)
  Public ReadOnly Property StartNumber() As String
    Get
      StartNumber = m_start
    End Get
  End Property

  ' Stop property (read only)
  Public ReadOnly Property StopNumber() As String
    Get
      StopNumber = m_stop
    End Get
  End Property

  ' Get next number function
  Public Function GetNextNumber(ByRef in_number As Integer) As String
    Dim number As String
    Dim sNumber As String
    ' Both branches give the prefix, separator and in_number + 1 without padding. For example,
    ' "REQ", "." and 4 give "REQ.5". in_number itself is not changed.
    If ((in_number <= 99) And (in_number >= 0)) Then
      ' number within leading zeros
      sNumber = CStr(in_number + 1)
      number = m_prefix + m_seperator + LTrim$(Str(CDbl(sNumber)))
    Else
      ' number >= 100
      sNumber = CStr(in_number + 1)
      number = m_prefix + m_seperator + LTrim$(Str(CDbl(sNumber)))
    End If
    GetNextNumber = number
  End Function

  ' Get number function
  Public Function GetNumber(ByVal in_name As String) As Integer
    Dim sNumber As String
    ' A name shorter than the prefix plus separator, or one without the prefix, gives 0. The
    ' separator's characters are skipped, not compared.
    If in_name.Length < (m_prefix.Length + m_seperator.Length) Then
      GetNumber = 0
      Exit Function
    End If
    ' test prefix
    If in_name.Substring(0, m_prefix.Length) <> m_prefix Then
      ' no prefix
      GetNumber = 0
      Exit Function
    End If
    sNumber = in_name.Substring(m_prefix.Length + m_seperator.Length)
    On Error GoTo ErrorHandler
    ' For example, "REQ.12" gives 12. If the rest is not an integer, the handler returns the
    ' character code of its first character.
    GetNumber = CInt(sNumber)
    Exit Function
ErrorHandler:
    If sNumber.Length > 0 Then GetNumber = Asc(sNumber) Else GetNumber = 0
  End Function
End Class
