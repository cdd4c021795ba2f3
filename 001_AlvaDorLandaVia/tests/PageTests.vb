''' <summary>
''' Checks pages in both layouts. HighSpeed pages are image files named after their document plus a
''' five-digit number, such as Document 0001_00001.tif. Flexible pages are Page N.tif files with an
''' optional Page N.ini in the document folder. Flexible pages are listed by the Position in their
''' ini, or by the number in the name when none is stored, and pages tied at one position stay in
''' name order. The tests also cover Order, Delete removing companion files, and Clone into another
''' document.
''' </summary>
Public Class PageTests

    Private Function FlexibleDoc(ByVal count As Integer) As klDocument
        Dim doc As klDocument = TestCache.Open(klCache.CacheStyle.Flexible).CreateBatch(False, "B1").CreateDocument()
        For i As Integer = 1 To count
            File.WriteAllText(doc.CreatePage().FullName, "image" & i)
        Next
        Return doc
    End Function

    <Fact> Sub HighSpeedPagesAreNumberedFiles()
        Dim doc As klDocument = TestCache.Open(klCache.CacheStyle.HighSpeed).CreateBatch(False, "B1").CreateDocument()
        For i As Integer = 1 To 11
            File.WriteAllText(doc.CreatePage().FullName, "image" & i)
        Next
        Assert.True(File.Exists(doc.FullName & "Document 0001_00011.tif"))
        ' The five-digit padding keeps _00010 after _00002.
        Assert.StartsWith("Document 0001_00001,Document 0001_00002,", Names(doc.Pages))
        Assert.EndsWith("Document 0001_00010,Document 0001_00011", Names(doc.Pages))
        Assert.Equal("image3", File.ReadAllText(doc.Pages("Document 0001_00003").FullName))
    End Sub

    <Fact> Sub FlexiblePagesFollowTheirStoredPosition()
        Dim doc As klDocument = FlexibleDoc(3)
        Assert.Equal("Page 1,Page 2,Page 3", Names(doc.Pages))
        doc.Pages("Page 3")("General", "Position") = "1"
        doc.Pages("Page 1")("General", "Position") = "5"
        ' Page 3 sits at 1, Page 2 falls back to 2 and Page 1 sits at 5, giving 3, 2, 1.
        Assert.Equal("Page 3,Page 2,Page 1", Names(doc.Pages))
        ' Two pages at one position keep both, in name order.
        doc.Pages("Page 1")("General", "Position") = "1"
        ' Page 1 and Page 3 both sit at 1 and list in name order, then Page 2 at 2.
        Assert.Equal("Page 1,Page 3,Page 2", Names(doc.Pages))
    End Sub

    <Fact> Sub OrderMovesAPage()
        Dim doc As klDocument = FlexibleDoc(4)
        ' Order(2) puts Page 4 second and shifts the pages after it down one, so Page 3 ends at
        ' position 4.
        doc.Pages("Page 4").Order(2)
        Assert.Equal("Page 1,Page 4,Page 2,Page 3", Names(doc.Pages))
        Assert.Equal(4, doc.Pages("Page 3").Position)
        ' A move to a later slot renumbers the others from 1, and every page stays usable.
        doc.Pages("Page 1").Order(3)
        ' Cloning finds all four pages, so every page's files still resolve after the renumbering.
        Assert.Equal(4, doc.Clone(False).Pages.Count)
        Assert.Equal("Page 4,Page 2,Page 1,Page 3", Names(doc.Pages))
        Assert.Equal(4, doc.Pages("Page 3").Position)
    End Sub

    <Fact> Sub PageWithoutStoredPositionTakesItsNumber()
        Dim doc As klDocument = FlexibleDoc(0)
        File.WriteAllText(doc.FullName & "Page 12.tif", "image12")
        File.WriteAllText(doc.FullName & "Page 2.tif", "image2")
        File.WriteAllText(doc.FullName & "Page 2.ini", "[General]" & vbLf & "Side=front" & vbLf)
        ' Page 2's ini has no Position, so it takes 2 and Page 12 takes 12. The numeric order puts
        ' 2 before 12.
        Assert.Equal("Page 2,Page 12", Names(doc.Pages))
        Assert.Equal(12, doc.Pages("Page 12").Position)
    End Sub

    <Fact> Sub DeleteTakesCompanionFiles()
        Dim doc As klDocument = FlexibleDoc(2)
        ' A companion file carries the page name plus a suffix.
        File.WriteAllText(doc.FullName & "Page 1_ocr.txt", "text")
        doc.Pages("Page 1")("General", "Side") = "front"
        Assert.True(doc.Pages("Page 1").Delete())
        ' Page 1's image, ini and companion file are all gone.
        Assert.Equal(New String() {"Document 1.ini", "Page 2.ini", "Page 2.tif"}, Directory.GetFiles(doc.FullName).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
    End Sub

    <Fact> Sub CloneCopiesImageAndMovesCompanions()
        Dim doc As klDocument = FlexibleDoc(1)
        Dim target As klDocument = doc.Batch.CreateDocument()
        File.WriteAllText(doc.FullName & "Page 1_ocr.txt", "text")
        Dim page As klPage = doc.Pages("Page 1")
        page("General", "Side") = "front"
        ' Without metadata the given position 7 is not kept and the page takes position 1. The
        ' companion file is moved, not copied.
        Dim bare As klPage = page.Clone(False, target, 7)
        Assert.Equal("image1", File.ReadAllText(bare.FullName))
        Assert.Equal(1, bare.Position)
        Assert.True(File.Exists(target.FullName & "Page 1_ocr.txt"))
        Assert.False(File.Exists(doc.FullName & "Page 1_ocr.txt"))
        Dim full As klPage = page.Clone(True, target, 7)
        ' target already holds Page 1, so this clone is named Page 2. With metadata it keeps
        ' position 7 and the Side value.
        Assert.Equal("Page 2", full.Name)
        Assert.Equal(7, full.Position)
        Assert.Equal("front", full("General", "Side"))
    End Sub

End Class
