Namespace SelteRen
Public Module SelteRen_PathExtended
    ''' <summary>
    ''' Path of filePath relative to the directory currentDir, e.g. "..\data\t.csv" or "data/t.csv"
    ''' (with the system's separator). A path on another root comes back unchanged. Throws when a
    ''' path is not absolute.
    ''' </summary>
    Public Function GetRelativePath(currentDir As String, filePath As String) As String
        Dim dirUri As New Uri(currentDir.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar)
        Dim relUri As Uri = dirUri.MakeRelativeUri(New Uri(filePath))
        If relUri.IsAbsoluteUri Then Return filePath
        Return Uri.UnescapeDataString(relUri.ToString).Replace("/"c, IO.Path.DirectorySeparatorChar)
    End Function
End Module
End Namespace
