''' <summary>
''' Compares two sections of key=value lines. After diff, AryFromText and AryToText hold one column
''' per line: row 0 the key, row 1 the value, row 2 the state: "S" same line, "D" same key with
''' another value, "I" a line only on that side. Pairs ("S" and "D") come first, at the same index
''' on both sides and in the order of From; the lines of one side only follow.
''' </summary>
Friend Class CKeyValueDiff

    Public AryFromText(,) As String
    Public AryToText(,) As String

    Public Sub diff(ByVal i_strFrom As String, ByVal i_strTo As String)
        Dim fromLines As List(Of String()) = SplitLines(i_strFrom)
        Dim toLines As List(Of String()) = SplitLines(i_strTo)
        Dim toPaired(toLines.Count - 1) As Boolean
        Dim pairs As New List(Of Integer())
        Dim fromOnly As New List(Of String())

        For fi As Integer = 0 To fromLines.Count - 1
            Dim fromLine As String() = fromLines(fi)
            Dim found As Integer = -1
            For j As Integer = 0 To toLines.Count - 1
                If toPaired(j) Then Continue For
                ' Lines with a key pair by key, lines without one only with the same text.
                If fromLine(0) <> "" AndAlso toLines(j)(0) = fromLine(0) Then found = j : Exit For
                If fromLine(0) = "" AndAlso toLines(j)(0) = "" AndAlso toLines(j)(1) = fromLine(1) Then found = j : Exit For
            Next
            If found < 0 Then
                fromOnly.Add(fromLine)
            Else
                toPaired(found) = True
                pairs.Add(New Integer() {fi, found})
            End If
        Next

        ReDim AryFromText(2, fromLines.Count - 1)
        ReDim AryToText(2, toLines.Count - 1)
        Dim i As Integer = 0
        For Each pair As Integer() In pairs
            Dim fromLine As String() = fromLines(pair(0))
            Dim toLine As String() = toLines(pair(1))
            Dim state As String = If(fromLine(1) = toLine(1), "S", "D")
            SetColumn(AryFromText, i, fromLine, state)
            SetColumn(AryToText, i, toLine, state)
            i += 1
        Next
        Dim k As Integer = i
        For Each fromLine As String() In fromOnly
            SetColumn(AryFromText, k, fromLine, "I")
            k += 1
        Next
        k = i
        For j As Integer = 0 To toLines.Count - 1
            If Not toPaired(j) Then
                SetColumn(AryToText, k, toLines(j), "I")
                k += 1
            End If
        Next
    End Sub

    Private Shared Sub SetColumn(ByVal ary(,) As String, ByVal index As Integer, ByVal line As String(), ByVal state As String)
        ary(0, index) = line(0)
        ary(1, index) = line(1)
        ary(2, index) = state
    End Sub

    ' Splits into {key, value}; a line without "=" has an empty key and is all value. Blank lines
    ' are left out.
    Private Shared Function SplitLines(ByVal text As String) As List(Of String())
        Dim result As New List(Of String())
        For Each line As String In If(text, "").Replace(vbCrLf, vbLf).Split(CChar(vbLf))
            If Trim(line) = "" Then Continue For
            Dim pos As Integer = line.IndexOf("="c)
            If pos < 0 Then
                result.Add(New String() {"", line})
            Else
                result.Add(New String() {line.Substring(0, pos), line.Substring(pos + 1)})
            End If
        Next
        Return result
    End Function

End Class
