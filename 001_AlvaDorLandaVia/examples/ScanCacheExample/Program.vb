' Opens the cache folder named on the command line, fills it in both layouts and prints what
' it reads back from disk.
Module Program

    ''' <summary>
    ''' Main runs the steps in a fixed order: it writes a repository setting, fills a HighSpeed
    ''' batch, switches the cache to Flexible and fills a second batch, logs stats and renames one
    ''' batch by phase, and then rereads everything through new cache instances.
    ''' </summary>
    Sub Main(ByVal args As String())
        ' Without a folder argument the process ends with exit code 2 before anything touches the
        ' disk.
        If args.Length < 1 Then
            Console.WriteLine("usage: ScanCacheExample <cache folder>")
            Environment.Exit(2)
        End If
        ' CreateDirectory also succeeds when the folder already exists.
        System.IO.Directory.CreateDirectory(args(0))

        ' The third argument is the scanner ID. A generated batch name is the day as yyyyMMdd, a
        ' five-digit daily counter and this ID, for example 00001S1 after the date.
        Dim cache As New klCache(args(0), klCache.CacheStyle.HighSpeed, "S1")
        ' The value is stored as Owner under [Repository] in the folder's repository.ini.
        cache("Repository", "Owner") = "example"
        Console.WriteLine("repository.ini Owner = " & cache("Repository", "Owner"))

        ' HighSpeed layout: "Document 0001.ini" beside "Document 0001_00001.tif".
        Dim fast As klBatch = cache.CreateBatch(False)
        ' False leaves the batch unlocked; the tests show that True also writes a lock file beside
        ' the batch folder.
        fast("General", "DocType") = "Invoice"
        Dim doc As klDocument = fast.CreateDocument()
        doc("Index", "Customer") = "ACME"
        ' The example writes each page's file itself, at the path CreatePage returns. Pages take
        ' the document name plus a five-digit number, so these become _00001 and _00002.
        System.IO.File.WriteAllText(doc.CreatePage().FullName, "image 1")
        System.IO.File.WriteAllText(doc.CreatePage().FullName, "image 2")

        ' Flexible layout: a "Document 1" folder holding "Page N.tif" and "Page N.ini".
        cache.CacheType = klCache.CacheStyle.Flexible
        Dim flex As klBatch = cache.CreateBatch(False, "Letters")
        flex("General", "DocType") = "Letter"
        Dim letter As klDocument = flex.CreateDocument()
        ' A Flexible page gets its ini at once; the image file is the scanner's to write.
        For side As Integer = 1 To 2
            Dim page As klPage = letter.CreatePage()
            page("General", "Side") = If(side = 1, "front", "back")
            System.IO.File.WriteAllText(page.FullName, "image " & side)
        Next

        ' Repository has to be set before any write. The tests show a logger without one writes
        ' nothing and returns False.
        Dim logger As New klCacheLogger()
        logger.Repository = cache
        logger.UserName = "example"
        logger.ScannerID = "S1"
        logger.WriteScanStats(2, 0, 2, 4, 0, 0)

        ' Setting Phase renames the batch folder on disk, here to Letters.Index. Its settings and
        ' documents go with it.
        flex.Phase = "Index"

        ' Batches leaves out locked batches, and both batches here are unlocked. A rerun on the
        ' same folder counts earlier runs' batches too.
        Console.WriteLine(cache.Batches.Count & " batches on disk")
        ' New instances see only what reached the disk. The DocType filter is case-sensitive, so
        ' each call lists only that type's batches.
        PrintBatches(New klCache(args(0), klCache.CacheStyle.HighSpeed), "Invoice")
        PrintBatches(New klCache(args(0), klCache.CacheStyle.Flexible), "Letter")
        For Each f As String In System.IO.Directory.GetFiles(System.IO.Path.Combine(args(0), "stats"))
            Console.WriteLine("stats " & System.IO.Path.GetFileName(f) & ": " & System.IO.File.ReadAllText(f).Trim())
        Next
        ' ErrorMessage stays empty unless a cache operation failed, such as a phase rename onto an
        ' existing folder.
        If cache.ErrorMessage <> "" Then Console.WriteLine("error: " & cache.ErrorMessage)
        ' Dispose frees the locks this instance holds.
        cache.Dispose()
    End Sub

    Private Sub PrintBatches(ByVal cache As klCache, ByVal docType As String)
        For Each batch As klBatch In cache.GetBatches(docType:=docType)
            Console.WriteLine("batch " & batch.Name & " phase '" & batch.Phase & "' DocType " & batch("General", "DocType"))
            For Each d As klDocument In batch.Documents
                Console.WriteLine("  document " & d.Name & " (" & d.CacheStyle.ToString() & ") Customer=" & d("Index", "Customer"))
                For Each p As klPage In d.Pages
                    Dim side As String = ""
                    ' Only Flexible pages have an ini of their own; a HighSpeed page's settings
                    ' belong to its document.
                    If p.CacheStyle = klCache.CacheStyle.Flexible Then side = " side " & p("General", "Side")
                    Console.WriteLine("    page " & p.Name & " position " & p.Position & side & ": " & System.IO.File.ReadAllText(p.FullName))
                Next
            Next
        Next
    End Sub

End Module
