''' <summary>
''' Stores named properties in one string of "|NAME=value" entries, for example "|COLOR=red|SIZE=2".
''' SetProperty writes names in upper case and replaces or appends an entry, GetProperty looks a
''' name up without regard to case, and PropertyCollection splits the string into KNNameValue pairs.
''' Properties exposes the raw string, so it can be saved and restored whole.
''' </summary>
Public Class KNProperties
    '** Private attributes
    Private m_property As String

    '** Public methods
    Public Function SetProperty(ByVal in_propertyName As String, ByVal in_propertyValue As String) As String
        Dim p() As String
        Dim i As Integer
        Dim idx As Integer

        idx = -1
        in_propertyName = UCase(in_propertyName)

        ' An empty store starts with a leading "|", so the first Split piece is always empty and
        ' never matches.
        If m_property = "" Then
            m_property = m_property & "|" & in_propertyName & "=" & in_propertyValue
        Else
            p = Split(m_property, "|")
            For i = LBound(p) To UBound(p)
                ' An entry matches when it starts with the name followed by "=", so "COL" does
                ' not match "COLOR=red". The last match wins.
                If p(i).Length > in_propertyName.Length AndAlso UCase(p(i).Substring(0, in_propertyName.Length + 1)) = in_propertyName & "=" Then
                    idx = i
                End If
            Next i

            If idx > -1 Then
                p(idx) = in_propertyName & "=" & in_propertyValue
                ' Joining all pieces, including the empty first one, keeps the leading "|" and the
                ' other entries as they were.
                m_property = Join(p, "|")
            Else
                m_property = m_property & "|" & in_propertyName & "=" & in_propertyValue
            End If
        End If

        ' Returns the whole updated string, for example "|COLOR=red|SIZE=2" after setting size to
        ' 2 on "|COLOR=red".
        SetProperty = m_property
    End Function

    Public Function GetProperty(ByVal in_propertyName As String) As String
        Dim res As String
        Dim p() As String
        Dim i As Integer
        Dim idx As Integer
        Dim idx2 As Integer

        idx = -1
        If m_property = "" Then
            res = ""
        Else
            p = Split(m_property, "|")
            For i = LBound(p) To UBound(p)
                ' Both sides are upper-cased here, so names that came in through the Properties
                ' setter in lower case are still found.
                If p(i).Length > in_propertyName.Length AndAlso UCase(p(i).Substring(0, in_propertyName.Length + 1)) = UCase(in_propertyName) & "=" Then
                    idx = i
                End If
            Next i

            If idx > -1 Then
                idx2 = p(idx).IndexOf("=")
                ' The value is everything after the first "=", so "|NOTE=a=b" gives "a=b" for
                ' NOTE, and a missing name gives "".
                res = p(idx).Substring(idx2 + 1)
            Else
                res = ""
            End If
        End If

        GetProperty = res
    End Function

    Public Function PropertyCollection() As ArrayList
        Dim res As New ArrayList()
        Dim ps() As String
        Dim i As Integer
        Dim idx2 As Integer
        Dim temp As KNNameValue

        If m_property <> "" Then
            ps = Split(m_property, "|")
            For i = LBound(ps) To UBound(ps)
                temp = New KNNameValue()
                idx2 = ps(i).IndexOf("=")
                ' Pieces without "=", including the empty leading one, are left out of the result.
                If idx2 > -1 Then
                    temp.Name = ps(i).Substring(0, idx2)
                    temp.Value = ps(i).Substring(idx2 + 1)

                    res.Add(temp)
                End If
            Next i
        End If

        PropertyCollection = res
    End Function


    Public Sub Clear()
        m_property = ""
    End Sub

    '** Properties
    Public Property Properties() As String
        Get
            Properties = m_property
        End Get
        Set(ByVal Value As String)
            m_property = Value
        End Set
    End Property

End Class
