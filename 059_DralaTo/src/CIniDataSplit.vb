Imports System.Text.RegularExpressions

Namespace Global.IniDataSplit

    ''' <summary>
    ''' Finds the sections of an INI text. A section header is matched together with the line break
    ''' before it ("\r\n[Name]"), so the text must start with a line break for its first section to
    ''' be found, as DralaToControl's setters arrange.
    ''' </summary>
    Friend Class CIniDataSplit

        Private Shared ReadOnly SectionHeader As New Regex("\r\n\[[^\]\r\n]*\]")

        Public Function getsectionsname(ByVal i_strText As String) As MatchCollection
            Return SectionHeader.Matches(i_strText)
        End Function

        ''' <summary>
        ''' The text between the header given (as getsectionsname returns it) and the next header,
        ''' beginning with the break that ends the header line; "" when the header is not there.
        ''' </summary>
        Public Function getsectionstring(ByVal i_strText As String, ByVal i_strSection As String) As String
            Dim match As Match = SectionHeader.Match(i_strText)
            Do While match.Success
                If match.Value = i_strSection Then
                    Dim startPos As Integer = match.Index + match.Length
                    Dim nextMatch As Match = match.NextMatch()
                    Dim endPos As Integer = If(nextMatch.Success, nextMatch.Index, i_strText.Length)
                    Return i_strText.Substring(startPos, endPos - startPos)
                End If
                match = match.NextMatch()
            Loop
            Return ""
        End Function

    End Class

End Namespace
