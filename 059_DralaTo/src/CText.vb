''' <summary>
''' A text held as numbered lines (1-based), each line keeping its own line break. CTextProcessor
''' builds the versions and the difference scripts from it, DralaToControl reads the scripts back.
''' </summary>
Friend Class CText

    Public TextLines As New Collection

    ' Where the running search of GetNextLine goes on.
    Private m_searchFrom As Integer

    ''' <summary>
    ''' Adds the text line by line; a line ends after its line feed, and what follows the last line
    ''' feed (also an empty rest) is the last line. Without bKeepLineBreaks the breaks are dropped.
    ''' </summary>
    Public Sub AddText(ByVal sText As String, ByVal bKeepLineBreaks As Boolean)
        If sText Is Nothing Then sText = ""
        Dim iStart As Integer = 0
        Do
            Dim iEnd As Integer = sText.IndexOf(vbLf, iStart)
            If iEnd < 0 Then
                AddLine(sText.Substring(iStart))
                Exit Do
            End If
            Dim sLine As String = sText.Substring(iStart, iEnd - iStart + 1)
            If Not bKeepLineBreaks Then sLine = sLine.TrimEnd(ControlChars.Cr, ControlChars.Lf)
            AddLine(sLine)
            iStart = iEnd + 1
        Loop
    End Sub

    Public Sub AddLine(ByVal sLine As String)
        Dim oLine As New CTextLine
        oLine.LineText = sLine
        oLine.LineNumber = TextLines.Count + 1
        oLine.Hash = If(sLine, "").GetHashCode()
        TextLines.Add(oLine)
    End Sub

    Public Function GetFullText() As String
        Dim sb As New System.Text.StringBuilder
        For Each oLine As CTextLine In TextLines
            sb.Append(oLine.LineText)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Number of the next line at or after iStartLine whose hash is iHash, 0 when there is none.
    ''' bNewSearch starts the search at iStartLine; without it the search goes on after the line
    ''' found last.
    ''' </summary>
    Public Function GetNextLine(ByVal iHash As Integer, ByVal iStartLine As Integer, ByVal bNewSearch As Boolean) As Int16
        If bNewSearch Then m_searchFrom = iStartLine
        Do While m_searchFrom <= TextLines.Count
            Dim iLine As Integer = m_searchFrom
            m_searchFrom += 1
            If CType(TextLines.Item(iLine), CTextLine).Hash = iHash Then Return CShort(iLine)
        Loop
        Return 0
    End Function

End Class

Friend Class CTextLine
    Public LineText As String
    Public LineNumber As Integer
    Public Hash As Integer
End Class

''' <summary>A run of equal lines: where it starts in the current and previous versions, and how long it is.</summary>
Friend Class CMatch
    Public CurrentStart As Integer
    Public PreviousStart As Integer
    Public Length As Integer

    Public Sub SetValues(ByVal iCurrentStart As Integer, ByVal iPreviousStart As Integer, ByVal iLength As Integer)
        CurrentStart = iCurrentStart
        PreviousStart = iPreviousStart
        Length = iLength
    End Sub
End Class
