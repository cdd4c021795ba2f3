' Drives the Open Batch dialog as a user would: a timer in the dialog's own message loop picks
' rows and presses a button.
Public Class OpenBatchDialogTests

    ''' <summary>
    ''' GetBatches with dialog:=True shows the dialog modally, so this code only runs again once it
    ''' closes. A WinForms Timer ticks inside that modal loop and plays the user, picking rows and
    ''' pressing the named button.
    ''' </summary>
    Private Function Pick(ByVal cache As klCache, ByVal multiselect As Boolean, ByVal rows As Integer(), ByVal button As String) As Collection
        Dim timer As New Timer()
        timer.Interval = 100
        AddHandler timer.Tick, Sub()
                                   For Each form As Form In Application.OpenForms
                                       If form.Name <> "frmOpenBatch" Then Continue For
                                       ' Stopping on the first tick that finds the dialog keeps a
                                       ' later tick from clicking again.
                                       timer.Stop()
                                       Dim list As ListBox = CType(form.Controls("lstBatches"), ListBox)
                                       Assert.Equal(3, list.Items.Count)
                                       For Each row As Integer In rows
                                           ' With single selection each SetSelected replaces the
                                           ' last, so rows {0,1} leave only row 1 picked.
                                           list.SetSelected(row, True)
                                       Next
                                       CType(form.Controls(button), Button).PerformClick()
                                       Exit For
                                   Next
                               End Sub
        timer.Start()
        Return cache.GetBatches(dialog:=True, multiselect:=multiselect)
    End Function

    Private Function Cache() As klCache
        Dim c As klCache = TestCache.Open(klCache.CacheStyle.HighSpeed)
        For Each name As String In {"B1", "B2", "B3"}
            c.CreateBatch(False, name)("General", "DocType") = "Invoice"
        Next
        Return c
    End Function

    <Fact> Sub ReturnsWhatTheUserPicked()
        Dim picked As Collection = Pick(Cache(), True, {0, 2}, "btnOK")
        Assert.Equal(2, picked.Count)
        ' The Collection is 1-based, and picks follow list order: rows 0 and 2 are B1 and B3.
        Assert.Equal("B1", picked(1).Name)
        Assert.Equal("B3", picked(2).Name)
        Dim one As Collection = Pick(Cache(), False, {0, 1}, "btnOK")
        Assert.Equal(1, one.Count)
        Assert.Equal("B2", one(1).Name)
    End Sub

    <Fact> Sub CancelReturnsNothingPicked()
        ' Cancel empties the result even though a row was selected.
        Assert.Equal(0, Pick(Cache(), True, {1}, "btnCancel").Count)
    End Sub

End Class
