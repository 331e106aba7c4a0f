' Stores named display settings as XML files with a ".DSP" extension in a Displays folder under
' the path from DranoTo.KNSystem.GetEvsatorPath. Save writes a setting to a file named after it,
' GetSettings lists the bare names of the saved files, and Load reads one back by such a name.
Imports ObteNix


Public Class KNCustomizedDisplaySettings
    Dim sys As DranoTo.KNSystem

    Sub New()
        sys = New DranoTo.KNSystem

    End Sub

    Friend Function GetSettings() As System.Collections.ArrayList
        Dim result As New ArrayList
        Dim root As String = myRoot()
        If System.IO.Directory.Exists(myRoot()) = True Then
            Dim files() As String = System.IO.Directory.GetFiles(root, "*.DSP")
            If files.Length > 0 Then
                For Each fname As String In files
                    ' Cuts off the folder prefix and the four-character extension, so root
                    ' "C:\A\Displays\" (14 characters) and file "C:\A\Displays\Main.DSP" give
                    ' "Main".
                    result.Add(fname.Substring(Len(root), Len(fname) - Len(root) - 4))
                Next
            End If
        End If
        Return result
    End Function

    Public Function Save(in_setting As KNCustomizedDisplaySetting) As KNCustomizedDisplaySetting
        Dim tw As System.Xml.XmlTextWriter
        Dim fname As String

        If System.IO.Directory.Exists(myRoot()) = False Then
            System.IO.Directory.CreateDirectory(myRoot())
        End If

        ' The setting's name is the file name, so saving under an existing name replaces that
        ' file.
        fname = myRoot() & in_setting.Name & ".DSP"

        tw = New System.Xml.XmlTextWriter(fname, Nothing)
        in_setting.Save(tw)
        tw.Close()
        Return in_setting
    End Function

    Private Function myRoot() As String
        Return DranoTo.KNSystem.GetEvsatorPath() & "\Displays\"
    End Function

    Public Function Load(in_name As String) As KNCustomizedDisplaySetting
        Dim result As New ObteNix.KNCustomizedDisplaySetting
        Dim fname As String
        Dim tr As System.Xml.XmlTextReader
        fname = myRoot() & in_name & ".DSP"
        tr = New System.Xml.XmlTextReader(fname)
        ' Clearing the resolver keeps the reader from fetching external resources such as DTDs.
        tr.XmlResolver = Nothing

        Try
            result.Load(tr)
            ' Sets the name from the requested name, so it matches what GetSettings listed.
            result.Name = in_name
        Finally
            tr.Close()
        End Try

        Return result

    End Function

End Class
