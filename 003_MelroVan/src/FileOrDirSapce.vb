''' <summary>
''' Sizes of folders, for the cache shown in the settings panel.
''' </summary>
Public Class FileOrDirSapce
    ''' <summary>
    ''' The bytes of every file under a folder and its subfolders; 0 when the folder is missing.
    ''' </summary>
    Public Shared Function GetDirectorySpace(path As String) As Long
        If Not IO.Directory.Exists(path) Then Return 0
        Return New IO.DirectoryInfo(path).EnumerateFiles("*", IO.SearchOption.AllDirectories).Sum(Function(f) f.Length)
    End Function

    ''' <summary>
    ''' A readable size: 1536 gives "1.5 KB".
    ''' </summary>
    Public Shared Function BtoGB(bytes As Long) As String
        Dim units() As String = {"B", "KB", "MB", "GB", "TB"}
        Dim size As Double = bytes
        Dim i As Integer = 0
        While size >= 1024 AndAlso i < units.Length - 1
            size /= 1024
            i += 1
        End While
        Return Math.Round(size, 1).ToString(Globalization.CultureInfo.InvariantCulture) & " " & units(i)
    End Function
End Class
