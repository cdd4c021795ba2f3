' Makes an empty cache folder for one test, with a repository.ini unless asked not to. Its name
' holds a dot, as a user folder such as john.doe does.
Module TestCache

    Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "landavia." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    Function Open(ByVal style As klCache.CacheStyle, Optional ByVal scannerID As String = "S1") As klCache
        Dim dir As String = NewFolder()
        File.WriteAllText(Path.Combine(dir, "repository.ini"), "[Repository]" & vbLf)
        Return New klCache(dir, style, scannerID)
    End Function

    ' The names of the documents or pages of a listing, in its order.
    Function Names(ByVal items As Collection) As String
        Dim list As New List(Of String)
        For Each item As Object In items
            list.Add(item.Name)
        Next
        Return String.Join(",", list)
    End Function

    Function Today() As String
        Return Now.ToString("yyyyMMdd")
    End Function

End Module
