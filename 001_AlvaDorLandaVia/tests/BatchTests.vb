''' <summary>
''' Checks how a cache lists, opens, locks, renames and deletes batches on a fresh folder that
''' Filled sets up. B1 is in phase Scan and B2 in phase Index, both unlocked; B3 has no phase and is
''' created locked. A batch folder is named after the batch, plus a dot and the phase when it has
''' one. Names rebuilds that form, so expected strings read like folder names. Every test builds its
''' own cache and depends on no other test.
''' </summary>
Public Class BatchTests

    Private Function Filled() As klCache
        Dim cache As klCache = TestCache.Open(klCache.CacheStyle.HighSpeed)
        Dim b1 As klBatch = cache.CreateBatch(False, "B1")
        b1("General", "DocType") = "Invoice"
        b1.Phase = "Scan"
        Dim b2 As klBatch = cache.CreateBatch(False, "B2")
        b2("General", "DocType") = "Letter"
        b2.Phase = "Index"
        ' B3 is created with its lock held, which is why Batches leaves it out while GetBatches
        ' lists it.
        cache.CreateBatch(True, "B3")("General", "DocType") = "Invoice"
        Return cache
    End Function

    Private Function Names(ByVal batches As Collection) As String
        Dim list As New List(Of String)
        For Each batch As klBatch In batches
            ' B1 in phase Scan gives "B1.Scan" and B3 without a phase gives "B3", matching their
            ' folders.
            list.Add(batch.Name & If(batch.Phase = "", "", "." & batch.Phase))
        Next
        Return String.Join(",", list)
    End Function

    <Fact> Sub ListsBatchesByFolderName()
        Dim cache As klCache = Filled()
        Assert.Equal("B1.Scan,B2.Index,B3", Names(cache.GetBatches()))
        Assert.Equal("B1.Scan,B2.Index", Names(cache.Batches))
        Assert.Equal("Invoice", cache.Batches("B1")("General", "DocType"))
    End Sub

    <Fact> Sub ListsByPhaseDocTypeLockAndCount()
        Dim cache As klCache = Filled()
        Assert.Equal("B1.Scan", Names(cache.GetBatches(phase:="Scan")))
        Assert.Equal("B1.Scan,B3", Names(cache.GetBatches(docType:="Invoice")))
        ' The DocType match is case-sensitive, so "invoice" finds nothing.
        Assert.Equal("", Names(cache.GetBatches(docType:="invoice")))
        ' count stops the scan after two folders in name order.
        Assert.Equal("B1.Scan,B2.Index", Names(cache.GetBatches(count:=2)))
        ' Folders without their settings file are no batches, but count still counts them.
        Directory.CreateDirectory(cache.Path & "A0")
        ' A0 sorts first and takes one of the two slots, which leaves only B1 listed.
        Assert.Equal("B1.Scan", Names(cache.GetBatches(count:=2)))
    End Sub

    <Fact> Sub OpensByNameWithOrWithoutPhase()
        Dim cache As klCache = Filled()
        ' Without a lock argument OpenBatch takes the lock. It finds B2's folder B2.Index though
        ' no phase is given.
        Dim batch As klBatch = cache.OpenBatch("B2")
        Assert.Equal("Index", batch.Phase)
        Assert.Equal("Letter", batch("General", "DocType"))
        Assert.True(batch.IsLocked)
        ' False opens without a lock. The phase picks out the folder B1.Scan.
        Assert.Equal("Invoice", cache.OpenBatch("B1", "Scan", False)("General", "DocType"))
        ' Other batch names that contain "B1" are not taken for it.
        cache.CreateBatch(False, "B10")
        cache.CreateBatch(False, "B11")
        cache.CreateBatch(False, "B12").Phase = "Index"
        Assert.Equal("Scan", cache.OpenBatch("B1", "", False).Phase)
        ' Opening B1 must not create a B1.Index folder because B12 moved to phase Index.
        Assert.False(Directory.Exists(cache.Path & "B1.Index"))
        ' Nor is a folder whose name holds the name further on.
        cache.CreateBatch(False, "AB3").Phase = "Scan"
        ' AB3.Scan holds "B3" after its first letter, yet B3 must still open as the phaseless
        ' folder.
        Assert.Equal("", cache.OpenBatch("B3", "", False).Phase)
        Assert.True(Directory.Exists(cache.Path & "B3"))
    End Sub

    <Fact> Sub LockRules()
        Dim cache As klCache = Filled()
        ' first holds the lock and second opens without one, so second still reports the batch as
        ' locked.
        Dim first As klBatch = cache.OpenBatch("B1", "Scan")
        Dim second As klBatch = cache.OpenBatch("B1", "Scan", False)
        Assert.True(second.IsLocked)
        Assert.False(second.Open())
        first.Close()
        Assert.False(second.IsLocked)
        Assert.True(second.Open())
        ' After second takes the lock, first cannot take it back.
        Assert.False(first.Open())
        ' Dispose frees only the lock this instance holds.
        first.Dispose()
        Assert.True(second.IsLocked)
        second.Dispose()
        ' The lock file carries the batch name without the phase, beside the folder.
        Assert.False(File.Exists(cache.Path & "B1.lock"))
    End Sub

    <Fact> Sub PhaseRenamesTheFolder()
        Dim cache As klCache = Filled()
        Dim batch As klBatch = cache.OpenBatch("B1", "Scan")
        batch.CreateDocument()
        ' The rename happens while the batch is open, and its settings, documents and lock must
        ' all follow.
        batch.Phase = "Index"
        Assert.True(Directory.Exists(cache.Path & "B1.Index"))
        Assert.False(Directory.Exists(cache.Path & "B1.Scan"))
        Assert.Equal("Invoice", batch("General", "DocType"))
        Assert.Equal(1, batch.Documents.Count)
        Assert.True(batch.IsLocked)
    End Sub

    <Fact> Sub PhaseOntoExistingFolderFailsOnTheCache()
        Dim cache As klCache = Filled()
        Dim batch As klBatch = cache.OpenBatch("B1", "Scan")
        Directory.CreateDirectory(cache.Path & "B1.Index")
        batch.Phase = "Index"
        ' The failed rename keeps phase Scan. The error shows up on the cache, not the batch.
        Assert.Equal("Scan", batch.Phase)
        Assert.False(String.IsNullOrEmpty(cache.ErrorMessage))
        Assert.Equal("Invoice", batch("General", "DocType"))
    End Sub

    <Fact> Sub SettingsAndDelete()
        Dim cache As klCache = Filled()
        Dim batch As klBatch = cache.OpenBatch("B3")
        batch("Scan", "Pages") = " 12 "
        ' A second instance reads the value trimmed, with section and key matched
        ' case-insensitively.
        Assert.Equal("12", cache.OpenBatch("B3", "", False)("scan", "pages"))
        Assert.True(batch.Delete())
        Assert.False(Directory.Exists(cache.Path & "B3"))
        Assert.False(batch.IsLocked)
        ' Delete removes the folder and frees the lock, so the listing drops B3.
        Assert.Equal("B1.Scan,B2.Index", Names(cache.GetBatches()))
    End Sub

End Class
