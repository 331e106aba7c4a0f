''' <summary>
''' Keeps a named list of selections as one "|"-delimited Answer string, for example "|a|b".
''' Selections parses that string into a list, and Add and Remove rebuild it.
''' </summary>
Friend Class KNList
    Public Name As String
    Public Answer As String

    Public ReadOnly Property Selections() As ArrayList
        Get
            Dim res As New ArrayList
            Dim temp As String
            Dim items() As String

            ' Empty pieces, such as the one before a leading "|", are skipped, so "|a|b" yields a
            ' and b.
            items = Answer.Split("|")

            ' first item is always empty {""}
            For Each temp In items
                If temp <> "" Then
                    res.Add(temp)
                End If
            Next

            Selections = res
        End Get
    End Property

    Public Sub Add(ByVal in_newItem As String)
        Dim item As String
        For Each item In Selections
            If in_newItem = item Then
                Return
            End If
        Next

        ' Example: Add("c") on "|a|b" gives "|a|b|c", while Add("a") leaves the string unchanged.
        Answer = Answer & "|" & in_newItem
    End Sub

    Public Sub Remove(ByVal in_item As String)
        Dim arr As ArrayList
        Dim item As String

        arr = Selections()
        ' The string is rebuilt from the parsed items, so every copy of in_item is dropped:
        ' Remove("b") on "|a|b|b" gives "|a".
        Answer = ""

        For Each item In arr
            If in_item <> item Then
                Answer = Answer & "|" & item
            End If
        Next
    End Sub

End Class
