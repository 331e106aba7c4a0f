''' <summary>
''' Asks the shell for a file's icon through SHGetFileInfo, at large or small size, and returns a
''' managed copy of it. The shell's native handle is always destroyed before returning, so the
''' caller owns only the returned Icon.
''' </summary>
Friend Class IconExtractor
    Private Const SHGFI_ICON = &H100
    Private Const SHGFI_LARGEICON = &H0
    Private Const SHGFI_SMALLICON = &H1

    Private Declare Function DestroyIcon Lib "user32" (ByVal hIcon As IntPtr) As Boolean

    Public Function Extract(ByVal File As String, ByVal Size As IconSize) As System.Drawing.Icon
        Dim FileInfo As SHFILEINFO
        Dim SizeFileInfo As Integer
        Dim flags As Integer
        Dim myIcon As System.Drawing.Icon

        ' IconSize.Large uses SHGFI_ICON alone because the large-icon flag is zero, and any other
        ' size adds SHGFI_SMALLICON.
        Select Case Size
            Case IconSize.Large
                flags = SHGFI_ICON
            Case Else
                flags = SHGFI_ICON Or SHGFI_SMALLICON
        End Select

        SizeFileInfo = Runtime.InteropServices.Marshal.SizeOf(FileInfo)
        NativeMethods.SHGetFileInfo(File, 0, FileInfo, SizeFileInfo, flags)

        Try
            ' The clone is taken before the Finally block destroys the native handle that
            ' FromHandle wraps.
            myIcon = CType(System.Drawing.Icon.FromHandle(FileInfo.hIcon).Clone(), System.Drawing.Icon)
        Catch ex As System.Exception
        Finally
            If FileInfo.hIcon <> IntPtr.Zero Then DestroyIcon(FileInfo.hIcon)
        End Try

        Return myIcon
    End Function

    Public Function Extract(ByVal File As String) As System.Drawing.Icon
        ' Without a size argument, the small icon is returned.
        Return Extract(File, IconSize.Small)
    End Function
End Class
