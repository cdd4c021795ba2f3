''' <summary>
''' Appends statistics records for a scanning and indexing workflow to plain-text log files under
''' the repository's stats folder. WriteEvent, WriteScanStats and WriteIndexStats each build one
''' delimited line and append it to a file named from the user and today's date, so one user's
''' records for a day share a single file. Repository must be set before any write, and each write
''' calls EnsureStatsDirectory first so the folder exists. Failures do not raise exceptions: the
''' writers return False and copy the exception text onto the repository's errMessage and errDetail.
''' </summary>
Public Class klCacheLogger

    ''' <summary>
    ''' Supplies the base folder through Path and receives error text; while it is Nothing every
    ''' writer returns False.
    ''' </summary>
    Private mobjRep As klCache
    Private mstrUserName As String
    Private mstrScannerID As String
    ''' <summary>
    ''' Field separator placed between values; New sets it to a comma. Values are joined without
    ''' quoting.
    ''' </summary>
    Private DELIM As String

    Public Sub New()

        mobjRep = Nothing
        mstrUserName = String.Empty
        mstrScannerID = String.Empty
        DELIM = ","

    End Sub

    Public Property Repository() As klCache
        Get
            Return mobjRep
        End Get
        Set(ByVal Value As klCache)
            mobjRep = Value
        End Set
    End Property

    Public Property UserName() As String
        Get
            UserName = mstrUserName
        End Get
        Set(ByVal Value As String)
            mstrUserName = Value
        End Set
    End Property

    Public Property AsciiDelimiter() As String
        Get
            Return DELIM
        End Get
        Set(ByVal Value As String)
            DELIM = Value
        End Set
    End Property

    Public Property ScannerID() As String
        Get
            ScannerID = mstrScannerID
        End Get
        Set(ByVal Value As String)
            mstrScannerID = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes one "Event" record for a single batch operation and returns True once the line has
    ''' been written.
    ''' </summary>
    Public Function WriteEvent(ByVal vstrBatch As String, ByVal vstrOperation As String, ByVal vlngDocs As Integer, _
                               ByVal vlngPages As Integer, ByVal vlngBlankPages As Long, ByVal vlngBarPatchPages As Long) As Boolean

        Dim strLogEntry As String = String.Empty
        Dim strLog As String = String.Empty
        Dim oSR As System.IO.StreamWriter = Nothing

        Try

            If IsNothing(mobjRep) Then
                Return False
            End If

            ' StreamWriter does not create missing folders, so the stats folder must exist before
            ' the file is opened.
            If EnsureStatsDirectory() = False Then
                Return False
            End If

            ' The column order differs from the other record kinds: the scanner ID comes before
            ' batch and operation, and the user name follows the operation.
            strLogEntry = "Event" & DELIM & Now & DELIM & mstrScannerID & DELIM & vstrBatch & DELIM & vstrOperation & DELIM & mstrUserName & DELIM & vlngDocs.ToString & DELIM & vlngPages.ToString _
            & DELIM & vlngBlankPages.ToString & DELIM & vlngBarPatchPages.ToString

            ' The user name becomes part of the file name, so it must hold only valid
            ' file-name characters. Month and day are zero-padded, so March 7 gives a name
            ' ending in 0307.stats.
            strLog = mobjRep.Path & "\stats\" & mstrUserName & Now.Year.ToString & Now.Month.ToString("00") & Now.Day.ToString("00") & ".stats"

            ' The True argument opens the file for appending and creates it if absent, so earlier
            ' lines in the day's file are kept.
            oSR = New IO.StreamWriter(strLog, True)
            oSR.WriteLine(strLogEntry)
            Return True

        Catch ex As Exception
            ' Because callers only get a Boolean back, the exception details are stored on the
            ' repository for them to read.
            If Not IsNothing(mobjRep) Then
                mobjRep.errMessage = ex.Message
                mobjRep.errDetail = ex.ToString
            End If
            Return False
        Finally
            ' This runs even after Return True; closing flushes the line to disk. If the
            ' constructor threw, oSR is still Nothing and nothing is closed.
            If Not IsNothing(oSR) Then oSR.Close()
            oSR = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes one "Scan" summary record; returns False if the repository is unset or the write
    ''' fails.
    ''' </summary>
    Public Function WriteScanStats(ByVal vlngBatches As Long, ByVal vlngReScans As Long, ByVal vlngDocs As Long, ByVal vlngPages As Long, _
                                        ByVal vlngBlankPages As Long, ByVal vlngBarPatchPages As Long) As Boolean

        Dim strLogEntry As String = String.Empty
        Dim strLog As String = String.Empty
        Dim oSR As System.IO.StreamWriter = Nothing

        Try

            If IsNothing(mobjRep) Then
                Return False
            End If

            If EnsureStatsDirectory() = False Then
                Return False
            End If

            ' Re-scans is the second parameter but the last column. For example, with batches 3,
            ' rescans 1, docs 12 and pages 30, the line reads
            ' Scan,<time>,<user>,3,12,30,<scanner>,<blank>,<barpatch>,1.
            strLogEntry = "Scan" & DELIM & Now & DELIM & mstrUserName & DELIM & vlngBatches.ToString & DELIM & vlngDocs.ToString _
            & DELIM & vlngPages.ToString & DELIM & mstrScannerID & DELIM & vlngBlankPages.ToString & DELIM & vlngBarPatchPages.ToString & DELIM & vlngReScans.ToString

            strLog = mobjRep.Path & "\stats\" & mstrUserName & Now.Year.ToString & Now.Month.ToString("00") & Now.Day.ToString("00") & ".stats"

            oSR = New IO.StreamWriter(strLog, True)
            oSR.WriteLine(strLogEntry)
            Return True

        Catch ex As Exception
            If Not IsNothing(mobjRep) Then
                mobjRep.errMessage = ex.Message
                mobjRep.errDetail = ex.ToString
            End If
            Return False
        Finally
            If Not IsNothing(oSR) Then oSR.Close()
            oSR = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes one "Index" summary record into the same daily file as the scan and event records.
    ''' </summary>
    Public Function WriteIndexStats(ByVal vlngBatches As Long, ByVal vlngRejects As Long, ByVal vlngDocs As Long) As Boolean

        Dim strLogEntry As String = String.Empty
        Dim strLog As String = String.Empty
        Dim oSR As System.IO.StreamWriter = Nothing

        Try

            If IsNothing(mobjRep) Then
                Return False
            End If

            If EnsureStatsDirectory() = False Then
                Return False
            End If

            ' Docs are written before rejects, the reverse of the parameter order. Batches 2,
            ' rejects 1 and docs 40 give Index,<time>,<user>,2,40,1.
            strLogEntry = "Index" & DELIM & Now & DELIM & mstrUserName & DELIM & vlngBatches.ToString & DELIM & vlngDocs.ToString _
            & DELIM & vlngRejects.ToString

            strLog = mobjRep.Path & "\stats\" & mstrUserName & Now.Year.ToString & Now.Month.ToString("00") & Now.Day.ToString("00") & ".stats"

            oSR = New IO.StreamWriter(strLog, True)
            oSR.WriteLine(strLogEntry)
            Return True

        Catch ex As Exception
            If Not IsNothing(mobjRep) Then
                mobjRep.errMessage = ex.Message
                mobjRep.errDetail = ex.ToString
            End If
            Return False
        Finally
            If Not IsNothing(oSR) Then oSR.Close()
            oSR = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns True when the stats folder exists or has just been created. Returns False if the
    ''' repository is unset or creation throws, recording the error on the repository.
    ''' </summary>
    Private Function EnsureStatsDirectory() As Boolean

        Try

            If mobjRep Is Nothing Then
                Return False
            End If

            If System.IO.Directory.Exists(mobjRep.Path & "\stats\") = False Then
                System.IO.Directory.CreateDirectory(mobjRep.Path & "\stats\")
                Return True
            End If

            Return True

        Catch ex As Exception
            If Not IsNothing(mobjRep) Then
                mobjRep.errMessage = ex.Message
                mobjRep.errDetail = ex.ToString
            End If
            Return False
        End Try

    End Function

End Class
