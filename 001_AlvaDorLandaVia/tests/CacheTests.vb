''' <summary>
''' Checks what a cache does with its folder. That covers the path it reports, settings in
''' repository.ini, the error for a missing folder, and the names of the batches it creates. A
''' generated name is the day as yyyyMMdd, a five-digit counter kept as Day under [Batch], and the
''' scanner ID. The counter goes on while LastDate under [Batch] is today and starts again at 1
''' otherwise.
''' </summary>
Public Class CacheTests

    <Fact> Sub OpensFolderAndKeepsRepositorySettings()
        Dim dir As String = NewFolder()
        Dim cache As New klCache(dir, klCache.CacheStyle.Flexible)
        cache.ScannerID = "S9"
        cache("Repository", "Owner") = "  scan desk  "
        ' Path ends with a backslash, so callers append names straight to it.
        Assert.Equal(dir & "\", cache.Path)
        Assert.Equal(klCache.CacheStyle.Flexible, cache.CacheType)
        Assert.Equal("S9", cache.ScannerID)
        Dim again As New klCache(dir)
        ' A new instance rereads the file, matching section and key case-insensitively and
        ' returning the value trimmed.
        Assert.Equal("scan desk", again("repository", "OWNER"))
        Assert.Contains("Owner=scan desk", File.ReadAllText(Path.Combine(dir, "repository.ini")))
        Assert.Equal("", cache("Repository", "Missing"))
    End Sub

    <Fact> Sub MissingFolderIsReportedAndCreatesNoBatch()
        Dim cache As New klCache(Path.Combine(NewFolder(), "nothere"))
        Assert.StartsWith("Cache Path", cache.ErrorMessage)
        ' A cache whose folder is missing hands back Nothing instead of a batch.
        Assert.Null(cache.CreateBatch(False, "B1"))
    End Sub

    <Fact> Sub CreatesBatchWithGeneratedName()
        Dim cache As klCache = TestCache.Open(klCache.CacheStyle.HighSpeed)
        Dim batch As klBatch = cache.CreateBatch(False)
        Assert.Equal(Today() & "00001S1", batch.Name)
        Assert.True(Directory.Exists(cache.Path & batch.Name))
        Assert.Equal("1", cache("Batch", "Day"))
        Assert.Equal(Today() & "00002S1", cache.CreateBatch(False).Name)
        Assert.False(batch.IsLocked)
    End Sub

    <Fact> Sub DailyCounterGoesOnWithinTheDayAndRestartsOnANewDay()
        Dim cache As klCache = TestCache.Open(klCache.CacheStyle.HighSpeed, "")
        cache("Batch", "LastDate") = Now.ToShortDateString()
        cache("Batch", "Day") = "41"
        Dim batch As klBatch = cache.CreateBatch(False)
        ' LastDate is today, so the counter goes on from 41 to 42.
        Assert.Equal(Today() & "00042", batch.Name)
        ' With an empty scanner ID the counter is also the batch's Position.
        Assert.Equal("42", batch("General", "Position"))
        cache("Batch", "LastDate") = Now.AddDays(-1).ToShortDateString()
        ' Yesterday's LastDate restarts the counter at 00001.
        Assert.Equal(Today() & "00001", cache.CreateBatch(False).Name)
    End Sub

    <Fact> Sub GivenNameAndLockedBatch()
        Dim cache As klCache = TestCache.Open(klCache.CacheStyle.HighSpeed)
        Dim batch As klBatch = cache.CreateBatch(True, "Morning")
        Assert.Equal("Morning", batch.Name)
        Assert.True(batch.IsLocked)
        Assert.True(File.Exists(cache.Path & "Morning.lock"))
        ' A name already taken gives Nothing.
        Assert.Null(cache.CreateBatch(False, "Morning"))
        cache.Dispose()
        Assert.False(File.Exists(cache.Path & "Morning.lock"))
    End Sub

    <Fact> Sub GeneratedNameStartsRepositoryIni()
        Dim cache As New klCache(NewFolder())
        ' NewFolder leaves out repository.ini. The first generated name still gets counter 00001,
        ' and Day is written.
        Assert.Equal(Today() & "00001", cache.CreateBatch(False).Name)
        Assert.Equal("1", cache("Batch", "Day"))
    End Sub

End Class
