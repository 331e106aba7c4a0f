''' <summary>
''' Keeps the last two versions between calls, so each ProcessText call diffs the new text against
''' the one passed in before it; the scripts depend on the order of calls.
''' </summary>
Friend Class CTextProcessor


#Region "Properties"

    Public PreviousText As String
    Public CurrentText As String
    Public DifferenceScript As String

    Private moPreviousText As CText
    Private moCurrentText As CText
    Private moDifferenceScript As CText

    Private Matches As Collection


    ''' <summary>
    ''' Script format: the first line is a header (identical or changed), then one line per step:
    ''' "i:" plus the inserted text, "d:n:" to drop n previous lines, "s:n:" to keep n previous
    ''' lines.
    ''' </summary>
    Private Const csIdentical As String = ":identical:"
    Private Const csChanged As String = ":changed:"
    Private Const csInsert As String = "i:"
    Private Const csDelete As String = "d:"
    Private Const csSkip As String = "s:"

#End Region

#Region "Public Methods"


    Public Function ProcessText(ByRef sText As String) As String

        ' Accepts a single string of text, usually preceded or followed by other strings.
        ' Strings are stored as CText objects and processed sequentially when a successor has been received.


        ' Store the previous text and process

        PreviousText = CurrentText
        ' On the first call moCurrentText is still Nothing, so moPreviousText stays Nothing and
        ' ProcessChanges writes the whole text.
        If moCurrentText IsNot Nothing Then moPreviousText = moCurrentText

        ' The supplied text is immediately defined as the current text

        CurrentText = sText
        moCurrentText = New CText
        moCurrentText.AddText(CurrentText, True)

        ' Clear the difference script, the expression we will return

        DifferenceScript = ""
        moDifferenceScript = New CText

        ' VB string comparison treats Nothing as "", so an empty first text compares as identical.
        If PreviousText = CurrentText Then
            DifferenceScript = csIdentical & vbNewLine
        Else
            moDifferenceScript.AddLine(csChanged & vbNewLine)
            ProcessChanges()
        End If

        ' Return the processed text expression to the caller
        Return DifferenceScript

    End Function

#End Region

#Region "Private Methods"

    Private Sub ProcessChanges()

        ' Only process the current version if the original version was missing
        If moPreviousText Is Nothing Then
            Dim iLine As Int16
            For iLine = 1 To moCurrentText.TextLines.Count
                moDifferenceScript.AddLine(csInsert & moCurrentText.TextLines.Item(iLine).LineText & vbNewLine)
            Next
            DifferenceScript = moDifferenceScript.GetFullText
            Exit Sub
        End If

        Dim oCurrentLine As CTextLine
        Dim oPreviousLine As CTextLine

        ' Int16 counters limit a version to 32767 lines; past that the increment throws
        ' OverflowException.
        Dim iCurrentLine As Int16 = 1
        Dim iPreviousLine As Int16 = 1

        ' Drop out of the loop when all lines in the current and previous versions have been entered
        Do Until iCurrentLine > moCurrentText.TextLines.Count And iPreviousLine > moPreviousText.TextLines.Count

            If iPreviousLine > moPreviousText.TextLines.Count Then
                ' If the previous versions have been exhausted
                ' changes were code insertion, so output all the remaining current text
                Do Until iCurrentLine > moCurrentText.TextLines.Count
                    moDifferenceScript.AddLine(csInsert & moCurrentText.TextLines.Item(iCurrentLine).LineText & vbNewLine)
                    iCurrentLine = iCurrentLine + 1
                Loop
            ElseIf iCurrentLine > moCurrentText.TextLines.Count Then
                ' If the current lines have been exhausted
                ' changes were code deletions
                moDifferenceScript.AddLine(csDelete & (moPreviousText.TextLines.Count - iPreviousLine + 1) & ":" & vbNewLine)
                iPreviousLine = moPreviousText.TextLines.Count + 1
            End If

            ' After either exhaustion branch both counters are past their ends, so this block only
            ' runs while both versions still have lines.
            If iCurrentLine <= moCurrentText.TextLines.Count Or iPreviousLine <= moPreviousText.TextLines.Count Then

                ' Find and process all matching code for the current line of both versions
                Matches = New Collection

                ' Find matches for the current line from the previous version and apply to the matches collection
                oCurrentLine = moCurrentText.TextLines.Item(iCurrentLine)
                Dim iNext As Int16
                ' Only the first lookup of each scan passes True.
                Dim bExpectIdentity As Boolean = True
                Do
                    iNext = moPreviousText.GetNextLine(oCurrentLine.Hash, iPreviousLine, bExpectIdentity)
                    If bExpectIdentity Then bExpectIdentity = False
                    If iNext > 0 Then
                        Dim oNextLine As CTextLine = moPreviousText.TextLines.Item(iNext)
                        ProcessMatch(oCurrentLine, oNextLine)
                    End If
                Loop Until iNext = 0

                ' Find matches for the current previous line from the current version and add to the collection
                oPreviousLine = moPreviousText.TextLines.Item(iPreviousLine)
                bExpectIdentity = True
                Do
                    iNext = moCurrentText.GetNextLine(oPreviousLine.Hash, iCurrentLine, bExpectIdentity)
                    If bExpectIdentity Then bExpectIdentity = False
                    If iNext > 0 Then
                        Dim oNextLine As CTextLine = moCurrentText.TextLines.Item(iNext)
                        ProcessMatch(oNextLine, oPreviousLine)
                    End If
                Loop Until iNext = 0

                ' Having found all matches on both versions, identify the best match for this iteration
                Dim oBestMatch As CMatch = FindBestMatch()

                ' Matches never holds a zero-length entry, so Nothing here means no line matched
                ' in either direction.
                If oBestMatch Is Nothing Then

                    ' No matches were found, so we replace the previous line with the current line and increment both counters
                    moDifferenceScript.AddLine("d:1:" & vbNewLine)
                    moDifferenceScript.AddLine(csInsert & moCurrentText.TextLines(iCurrentLine).LineText & vbNewLine)
                    iCurrentLine = iCurrentLine + 1
                    iPreviousLine = iPreviousLine + 1

                Else

                    ' Identify and resolve any code deleted in the previous or new text
                    If oBestMatch.PreviousStart > iPreviousLine Then
                        ' & binds more loosely than -, so the count is computed before
                        ' concatenation; e.g. PreviousStart 7 with iPreviousLine 4 gives "d:3:".
                        moDifferenceScript.AddLine(csDelete & oBestMatch.PreviousStart - iPreviousLine & ":" & vbNewLine)
                        iPreviousLine = oBestMatch.PreviousStart
                    End If

                    ' Process and code inserted before the matched text
                    If oBestMatch.CurrentStart > iCurrentLine Then
                        ' Runs at least once, which the guard above makes correct; it stops on
                        ' equality with CurrentStart.
                        Do
                            moDifferenceScript.AddLine(csInsert & moCurrentText.TextLines.Item(iCurrentLine).LineText & vbNewLine)
                            iCurrentLine = iCurrentLine + 1
                        Loop Until iCurrentLine = oBestMatch.CurrentStart
                    End If

                    moDifferenceScript.AddLine(csSkip & oBestMatch.Length & ":" & vbNewLine)
                    iCurrentLine = iCurrentLine + oBestMatch.Length
                    iPreviousLine = iPreviousLine + oBestMatch.Length

                End If

            End If

        Loop

        'Return the difference script
        DifferenceScript = moDifferenceScript.GetFullText

    End Sub


    Private Sub ProcessMatch(ByRef oCurrentLine As CTextLine, ByRef oPreviousLine As CTextLine)
        Dim iCurrentLine As Short
        Dim iPreviousLine As Short
        Dim iMatches As Int16

        ' Find longest series of matching lines between the current and previous versions
        ' This sub is always presented with a matching start to this sequence
        If oCurrentLine.LineText = oPreviousLine.LineText Then

            ' When we find a line that matches, look ahead to find the length of the matching sequence
            iCurrentLine = oCurrentLine.LineNumber
            iPreviousLine = oPreviousLine.LineNumber
            Do
                iCurrentLine = iCurrentLine + 1
                iPreviousLine = iPreviousLine + 1
                iMatches += 1
                If Not (iCurrentLine > moCurrentText.TextLines.Count Or iPreviousLine > moPreviousText.TextLines.Count) _
                        AndAlso moCurrentText.TextLines.Item(iCurrentLine).LineText = moPreviousText.TextLines.Item(iPreviousLine).LineText Then
                    iMatches = iMatches
                Else
                    Exit Do
                End If
            Loop

            ' Store what we have found
            Dim oMatch As New CMatch
            oMatch.SetValues(oCurrentLine.LineNumber, oPreviousLine.LineNumber, iMatches)
            Matches.Add(oMatch)

        End If

    End Sub

    Private Function FindBestMatch() As CMatch

        Dim oMatch As CMatch = Nothing
        Dim oCursor As CMatch

        Dim iLength As Int16
        For Each oCursor In Matches
            ' Strict > keeps the first of equally long matches, so matches found from the current
            ' line win ties.
            If oCursor.Length > iLength Then
                oMatch = oCursor
                iLength = oCursor.Length
            End If
        Next

        If oMatch IsNot Nothing Then Return oMatch
        Return Nothing

    End Function

    Public Function ReconstituteText(ByRef sDifferenceScript As String, Optional ByRef sPreviousText As String = "") As String

        Dim oCurrentText As New CText       ' This is our return text

        ' If supplied, use the include text as the previous version for reconstitution
        If Not IsNothing(sPreviousText) And sPreviousText <> "" Then
            moPreviousText = New CText
            moPreviousText.AddText(sPreviousText, True)
            PreviousText = sPreviousText
        End If

        moDifferenceScript = New CText
        moDifferenceScript.AddText(sDifferenceScript, True)
        DifferenceScript = sDifferenceScript

        Dim oLine As CTextLine = moDifferenceScript.TextLines.Item(1)
        If Left(oLine.LineText, Len(csIdentical)) = csIdentical Then
            ' After processing this compares as identical, so we can treat the input text as current
            moCurrentText = New CText
            moCurrentText.AddText(PreviousText, True)
            CurrentText = PreviousText

            Return PreviousText

        ElseIf Left(oLine.LineText, Len(csChanged)) = csChanged Then

            Dim iLine As Int16 = 2
            Dim iPreviousLine As Int16 = 1

            Do Until iLine > moDifferenceScript.TextLines.Count

                oLine = moDifferenceScript.TextLines.Item(iLine)
                If Left(oLine.LineText, 2) = csDelete Then

                    ' Get the count of lines to ignore (deleted lines)
                    Dim iColon As Int16 = InStr(3, oLine.LineText, ":")
                    ' The count sits between "d:" and the next colon; "d:12:" gives 12. A
                    ' non-numeric count makes CShort throw.
                    Dim cLines As Int16 = CShort(Mid(oLine.LineText, 3, iColon - 3))
                    iPreviousLine = iPreviousLine + cLines

                ElseIf Left(oLine.LineText, 2) = csSkip Then

                    ' Get the count of lines to add from the previous version 
                    Dim iColon As Int16 = InStr(3, oLine.LineText, ":")
                    Dim cLines As Int16 = CShort(Mid(oLine.LineText, 3, iColon - 3))
                    Dim iThisLine As Int16

                    ' Copy unchanged lines before the insert
                    For iThisLine = 1 To cLines
                        ' Skipped lines past the end of the previous version are dropped without
                        ' error.
                        If iPreviousLine <= moPreviousText.TextLines.Count Then _
                                    oCurrentText.AddLine(moPreviousText.TextLines.Item(iPreviousLine).LineText)
                        iPreviousLine += 1
                    Next

                ElseIf Left(oLine.LineText, 2) = csInsert Then
                    ' Everything after "i:" is the line text; lines with no known prefix add
                    ' nothing.
                    oCurrentText.AddLine(Mid(oLine.LineText, 3))
                End If

                iLine = iLine + 1

            Loop

            ' The rebuilt text becomes current, so a following ProcessText diffs against it.
            moCurrentText = oCurrentText
            CurrentText = moCurrentText.GetFullText

            Return oCurrentText.GetFullText

        Else

            ' With no header the script is taken as the full text itself.
            moCurrentText = New CText
            moCurrentText.AddText(sDifferenceScript, True)

            CurrentText = sDifferenceScript
            Return sDifferenceScript

        End If

    End Function

#End Region


End Class
