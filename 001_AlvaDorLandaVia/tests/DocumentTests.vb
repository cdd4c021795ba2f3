''' <summary>
''' Checks documents in both layouts. HighSpeed documents are ini files named Document 0001,
''' Document 0002 in the batch folder, and Flexible ones are folders named Document 1, Document 2. A
''' new document takes one more than the highest number present, not the count, so a gap left by a
''' delete stays free while deleting the highest frees that number again. The tests also cover
''' document settings, GetIndices reading the [Index] section into two collections keyed by name,
''' and Clone with and without metadata.
''' </summary>
Public Class DocumentTests

    <Fact> Sub HighSpeedDocumentsAreIniFilesNumberedFromTheHighest()
        Dim batch As klBatch = TestCache.Open(klCache.CacheStyle.HighSpeed).CreateBatch(False, "B1")
        For i As Integer = 1 To 3
            batch.CreateDocument()
        Next
        Assert.True(File.Exists(batch.FullName & "Document 0002.ini"))
        ' A document's number is also stored as Position under [General].
        Assert.Equal("2", batch.Documents("Document 0002")("General", "Position"))
        Assert.True(batch.Documents("Document 0002").Delete())
        ' After 0002 is deleted the highest is 0003, so the next is 0004 and 0002 stays unused.
        Assert.Equal("Document 0004", batch.CreateDocument().Name)
        Assert.Equal("Document 0001,Document 0003,Document 0004", Names(batch.Documents))
    End Sub

    <Fact> Sub FlexibleDocumentsAreFoldersInNumberOrder()
        Dim batch As klBatch = TestCache.Open(klCache.CacheStyle.Flexible).CreateBatch(False, "B1")
        For i As Integer = 1 To 10
            batch.CreateDocument()
        Next
        Assert.True(Directory.Exists(batch.FullName & "Document 10"))
        ' A new Flexible document stores tif as Extension under [Index].
        Assert.Equal("tif", batch.Documents("Document 10")("Index", "Extension"))
        ' The order is numeric: Document 10 follows Document 9, where text sorting would put it
        ' after Document 1.
        Assert.EndsWith("Document 9,Document 10", Names(batch.Documents))
        Assert.True(batch.Documents("Document 10").Delete())
        ' Deleting the highest, Document 10, makes 10 the next number again.
        Assert.Equal("Document 10", batch.CreateDocument().Name)
    End Sub

    <Fact> Sub SettingsExtensionAndIndices()
        Dim doc As klDocument = TestCache.Open(klCache.CacheStyle.Flexible).CreateBatch(False, "B1").CreateDocument()
        Assert.Equal("tif", doc.Extension)
        doc.Extension = "jpg"
        doc("General", "DocType") = "Invoice"
        doc("Index", "Customer") = "ACME"
        doc("Index", "Amount") = "12.50"
        Dim indices As Collection = Nothing, values As Collection = Nothing
        doc.GetIndices(indices, values)
        ' Reading runs from [Index] to the end, so the [General] keys written after it count too.
        Assert.Equal(5, indices.Count)
        Assert.Equal("ACME", values("Customer"))
        Assert.Equal("jpg", values("Extension"))
        Assert.Equal("Invoice", doc("general", "doctype"))
    End Sub

    <Fact> Sub GetIndicesStopsAtTheFirstEmptyLine()
        Dim doc As klDocument = TestCache.Open(klCache.CacheStyle.HighSpeed).CreateBatch(False, "B1").CreateDocument()
        ' This ini has A=1, a repeated A, B=x=y, a blank line and C=3. The expected count of 1
        ' means only A=1 is listed.
        File.WriteAllText(doc.FullName & doc.Name & ".ini", "[Index]" & vbLf & "A=1" & vbLf & "A=2" & vbLf & "B=x=y" & vbLf & vbLf & "C=3" & vbLf)
        Dim indices As Collection = Nothing, values As Collection = Nothing
        doc.GetIndices(indices, values)
        Assert.Equal(1, indices.Count)
        Assert.Equal("1", values("A"))
        ' The blank line right after [General] ends the read before [Index] is reached, so nothing
        ' is found.
        File.WriteAllText(doc.FullName & doc.Name & ".ini", "[General]" & vbLf & vbLf & "[Index]" & vbLf & "A=1" & vbLf)
        doc.GetIndices(indices, values)
        Assert.Equal(0, indices.Count)
    End Sub

    <Fact> Sub CloneWithAndWithoutMetadata()
        Dim batch As klBatch = TestCache.Open(klCache.CacheStyle.Flexible).CreateBatch(False, "B1")
        Dim doc As klDocument = batch.CreateDocument()
        doc("Index", "Customer") = "ACME"
        doc("General", "DocType") = "Invoice"
        For i As Integer = 1 To 2
            Dim page As klPage = doc.CreatePage()
            page("General", "Side") = "side" & i
            File.WriteAllText(page.FullName, "image" & i)
        Next
        ' Without metadata the clone gets copies of the page images but empty settings. It becomes
        ' Document 2.
        Dim bare As klDocument = doc.Clone(False)
        Assert.Equal("Document 2", bare.Name)
        Assert.Equal("", bare("Index", "Customer"))
        Assert.Equal("", bare.Pages("Page 2")("General", "Side"))
        Assert.Equal("image2", File.ReadAllText(bare.Pages("Page 2").FullName))
        Dim full As klDocument = doc.Clone(True)
        Assert.Equal("ACME", full("Index", "Customer"))
        Assert.Equal("Invoice", full("General", "DocType"))
        ' With metadata the settings are copied, but Position is the clone's own number, 3.
        Assert.Equal("3", full("General", "Position"))
        Assert.Equal("side2", full.Pages("Page 2")("General", "Side"))
        Assert.Equal(3, batch.Documents.Count)
        ' A HighSpeed page has no ini of its own: its index data is the document's.
        Dim fast As klDocument = TestCache.Open(klCache.CacheStyle.HighSpeed).CreateBatch(False, "B1").CreateDocument()
        fast("Index", "Customer") = "ACME"
        File.WriteAllText(fast.CreatePage().FullName, "image1")
        File.WriteAllText(fast.CreatePage().FullName, "image2")
        Dim copy As klDocument = fast.Clone(True)
        Assert.Equal("ACME", copy("Index", "Customer"))
        ' HighSpeed page names follow the new document, so the copy's pages are named Document
        ' 0002_0000N.
        Assert.Equal("image2", File.ReadAllText(copy.Pages("Document 0002_00002").FullName))
    End Sub

End Class
