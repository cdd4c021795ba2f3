''' <summary>
''' Checks that a logger tied to a cache appends one line per call to
''' stats\&lt;user&gt;&lt;yyyyMMdd&gt;.stats in the cache folder. Each line begins with its record
''' kind, and fields are split by AsciiDelimiter, a comma until it is changed. A logger without a
''' repository returns False.
''' </summary>
Public Class LoggerTests

    <Fact> Sub AppendsToTheDailyStatsFile()
        Dim cache As klCache = TestCache.Open(klCache.CacheStyle.HighSpeed)
        Dim logger As New klCacheLogger()
        logger.Repository = cache
        logger.UserName = "ann"
        logger.ScannerID = "S1"
        Assert.True(logger.WriteEvent("B1", "Scan", 2, 5, 1, 0))
        Assert.True(logger.WriteScanStats(1, 0, 2, 5, 1, 0))
        ' The new delimiter applies to later lines only; the first two lines keep commas.
        logger.AsciiDelimiter = "|"
        Assert.True(logger.WriteIndexStats(1, 3, 2))
        Dim file As String = Path.Combine(cache.Path, "stats", "ann" & Today() & ".stats")
        Dim lines As String() = System.IO.File.ReadAllLines(file)
        Assert.Equal(3, lines.Length)
        Assert.StartsWith("Event,", lines(0))
        Assert.EndsWith(",S1,B1,Scan,ann,2,5,1,0", lines(0))
        Assert.EndsWith(",ann,1,2,5,S1,1,0,0", lines(1))
        Assert.StartsWith("Index|", lines(2))
        Assert.EndsWith("|ann|1|2|3", lines(2))
    End Sub

    <Fact> Sub NoRepositoryWritesNothing()
        Assert.False(New klCacheLogger().WriteEvent("B1", "Scan", 1, 1, 0, 0))
    End Sub

End Class
