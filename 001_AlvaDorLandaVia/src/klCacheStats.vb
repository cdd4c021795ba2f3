' Records scanning and indexing counts in an OLE DB database and moves date ranges of those
' records into archive tables. The constructors build the connection string and set IsJet, and
' every public function checks IsJet to choose between Jet syntax (# date delimiters, text and
' number column types) and the other dialect (quoted dates, varchar and int types). Each of the
' five public functions opens the shared connection through Connect, runs its commands and closes
' it again in its Finally block through Disconnect, so one OleDbConnection object lives across
' calls but is open only during one. The write and archive functions read and write the tables
' that CreateDatabaseLayout creates, so that layout must exist before they are called. Dispose
' closes and releases the connection object.
#Region " Imports "

Imports System.Data.OleDb

#End Region

#Region " landaVia "

''' ----------------------------------------------------------------------------
''' <summary>
''' Provides an interface for writing klClient events to an Access database or a SQL database
''' </summary>
''' ----------------------------------------------------------------------------
<Serializable()> _
Public Class klCacheStats

    Implements IDisposable

#Region " Fields "

    ''' <summary>
    ''' Full OLE DB connection string, handed to the connection object when Connect first creates
    ''' it.
    ''' </summary>
    Private mConnString As String
    ''' <summary>
    ''' In the string constructor this holds everything before the first semicolon, so
    ''' "Provider=SQLOLEDB;Data Source=s" gives "Provider=SQLOLEDB". Setting it afterwards changes
    ''' neither the connection string nor IsJet.
    ''' </summary>
    Private mProvider As String
    ''' <summary>
    ''' Defaults to the Windows account name of the current process; it is written into Event rows
    ''' and is part of the key of the per-day ScannerStats and IndexingStats rows.
    ''' </summary>
    Private mUserName As String = Environment.UserName
    ''' <summary>
    ''' Nothing until assigned; SqlText turns Nothing into empty text, so rows written before it is
    ''' set carry an empty scanner id.
    ''' </summary>
    Private mScannerID As String
    ''' <summary>
    ''' Created lazily by Connect and reused by later calls; each public function closes it, and
    ''' only Dispose releases it.
    ''' </summary>
    Private mConn As OleDb.OleDbConnection
    ''' <summary>
    ''' Selects the SQL dialect for every statement; both constructors assign it, so the initial
    ''' True only matters until one of them runs.
    ''' </summary>
    Private IsJet As Boolean = True

#End Region

#Region " Properties "

    Public Property ConnectionString() As String
        Get
            Return mConnString
        End Get
        Set(ByVal Value As String)
            mConnString = Value
            ' A connection already made is closed between calls, so it takes the new string.
            If Not IsNothing(mConn) Then mConn.ConnectionString = Value
        End Set
    End Property

    Private Property Connection() As OleDbConnection
        Get
            Return mConn
        End Get
        Set(ByVal Value As OleDbConnection)
            mConn = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the field changes here; the connection string and the IsJet choice stay as the
    ''' constructor set them.
    ''' </summary>
    Public Property Provider() As String
        Get
            Return mProvider
        End Get
        Set(ByVal Value As String)
            mProvider = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored in each Event row and used, with UserName and the day, to find the ScannerStats row
    ''' to update.
    ''' </summary>
    Public Property ScannerID() As String
        Get
            Return mScannerID
        End Get
        Set(ByVal Value As String)
            mScannerID = Value
        End Set
    End Property

    ''' <summary>
    ''' Can replace the process account name, e.g. when several operators share one login;
    ''' WriteIndexStats keys its daily row on this value alone.
    ''' </summary>
    Public Property UserName() As String
        Get
            Return mUserName
        End Get
        Set(ByVal Value As String)
            mUserName = Value
        End Set
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' constructor
    ''' </summary>
    Public Sub New(ByVal provider As String, ByVal dbFile As String)
        ' An empty provider means Jet 4.0, so a caller can pass only the database file.
        If provider = "" Then
            mProvider = "Microsoft.Jet.OLEDB.4.0"
            IsJet = True
        Else
            mProvider = provider
            ' Upper-casing makes the test ignore case, but only this exact provider name counts as
            ' Jet; for example "SQLOLEDB" sets IsJet to False.
            If mProvider.ToUpper = "MICROSOFT.JET.OLEDB.4.0" Then
                IsJet = True
            Else
                IsJet = False
            End If
        End If
        ' Only an explicitly passed Jet name causes the exception; in every other case an empty
        ' file yields a string holding just the Provider part, and the rest must be supplied
        ' through ConnectionString.
        If dbFile = "" Then
            If provider.ToUpper = "MICROSOFT.JET.OLEDB.4.0" Then
                Throw New Exception("No Database file specified")
            Else
                mConnString = "Provider=" & mProvider
            End If
        Else
            ' For provider "" and dbFile "stats.mdb" this gives
            ' "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=stats.mdb;Persist Security
            ' Info=False".
            mConnString = "Provider=" & mProvider & ";Data Source=" & dbFile & ";Persist Security Info=False"
        End If

    End Sub

    ''' <summary>
    ''' constructor
    ''' </summary>
    Public Sub New(ByVal connString As String)
        mConnString = connString
        ' The string must contain at least one semicolon; one without any is rejected before IsJet
        ' is set.
        If mConnString.IndexOf(";") > -1 Then
            mProvider = mConnString.Substring(0, mConnString.IndexOf(";"))
        Else
            Throw New Exception(connString & " is not a valid OleDB connection string")
        End If

        ' The search is case-sensitive and looks anywhere in the string, so
        ' "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=a.mdb" sets IsJet, while a lower-case
        ' "jet" does not.
        If mConnString.IndexOf("Jet") > -1 Then
            IsJet = True
        Else
            IsJet = False
        End If
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Create the original database layout for cache stats.  This is
    '''	typially only done with access databases where upgrades to 
    ''' databases are a problem durring deployment.
    ''' </summary>
    Public Function CreateDatabaseLayout() As Boolean
        ' Creates three live tables and three archive tables with identical columns; ArchiveStats
        ' copies rows between them positionally, so each pair must keep the same column order.
        Dim cmd As OleDbCommand = Nothing
        Dim sql As String
        Try
            ' When Connect returns False nothing is created and the function still returns True.
            If Connect() Then
                If IsJet Then
                    ' DateTime is bracketed because it is also a Jet type name; Jet "number"
                    ' columns hold the counts.
                    sql = "CREATE TABLE Event (ScannerID text, BatchName text, Operation text, [DateTime] DateTime, UserName text, Documents number, Pages number, BlankPages number, BarPatchPages number);"
                    cmd = New OleDbCommand(sql, mConn)
                    ' Each CREATE runs separately, so if one table already exists the exception
                    ' stops the sequence and tables created before it remain.
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    sql = "CREATE TABLE IndexingStats(UserName text, IndexDate DateTime, Batches number, Documents number, Rejects number);"
                    cmd = New OleDbCommand(sql, mConn)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    sql = "CREATE TABLE ScannerStats(UserName text, ScanDate DateTime, Batches number, Documents number, Pages number, ScannerID text, BlankPages number, BarPatchPages number, ReScanBatches number)"
                    cmd = New OleDbCommand(sql, mConn)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    sql = "CREATE TABLE Event_Archive (ScannerID text, BatchName text, Operation text, [DateTime] DateTime, UserName text, Documents number, Pages number, BlankPages number, BarPatchPages number);"
                    cmd = New OleDbCommand(sql, mConn)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    sql = "CREATE TABLE IndexingStats_Archive(UserName text, IndexDate DateTime, Batches number, Documents number, Rejects number);"
                    cmd = New OleDbCommand(sql, mConn)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    sql = "CREATE TABLE ScannerStats_Archive(UserName text, ScanDate DateTime, Batches number, Documents number, Pages number, ScannerID text, BlankPages number, BarPatchPages number, ReScanBatches number)"
                    cmd = New OleDbCommand(sql, mConn)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                Else
                    ' In this dialect ScannerID is 10 characters wide in Event and Event_Archive
                    ' but 20 in ScannerStats and its archive, so a longer id fits only the stats
                    ' tables.
                    sql = "CREATE TABLE Event (ScannerID varchar(10), BatchName varchar(50), Operation varchar(50), DateTime DateTime, UserName varchar(50), Documents int, Pages int, BlankPages int, BarPatchPages int);"
                    cmd = New OleDbCommand(sql, mConn)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    sql = "CREATE TABLE IndexingStats(UserName varchar(50), IndexDate DateTime, Batches int, Documents int, Rejects int);"
                    cmd = New OleDbCommand(sql, mConn)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    sql = "CREATE TABLE ScannerStats(UserName varchar(50), ScanDate DateTime, Batches int, Documents int, Pages int, ScannerID varchar(20), BlankPages int, BarPatchPages int, ReScanBatches int)"
                    cmd = New OleDbCommand(sql, mConn)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    sql = "CREATE TABLE Event_Archive(ScannerID varchar(10), BatchName varchar(50), Operation varchar(50), DateTime DateTime, UserName varchar(50), Documents int, Pages int, BlankPages int, BarPatchPages int);"
                    cmd = New OleDbCommand(sql, mConn)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    sql = "CREATE TABLE IndexingStats_Archive(UserName varchar(50), IndexDate DateTime, Batches int, Documents int, Rejects int);"
                    cmd = New OleDbCommand(sql, mConn)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    sql = "CREATE TABLE ScannerStats_Archive(UserName varchar(50), ScanDate DateTime, Batches int, Documents int, Pages int, ScannerID varchar(20), BlankPages int, BarPatchPages int, ReScanBatches int)"
                    cmd = New OleDbCommand(sql, mConn)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                End If
            End If
            Return True
        Catch ex As Exception
            Throw ex
        Finally
            ' The last command was already disposed in the sequence; disposing it again here only
            ' matters when an exception left it open mid-sequence.
            If Not IsNothing(cmd) Then cmd.Dispose()
            cmd = Nothing
            ' Runs on success and on failure, leaving the connection closed for the next call.
            Disconnect()
        End Try
    End Function

    ''' <summary>
    ''' move the events to the archive database, delete them from the live database
    ''' </summary>
    ''' <returns>
    '''	if successful it returns true
    '''	otherwise this function raises an exception
    ''' </returns>
    Public Function ArchiveStats(ByVal startDate As String, ByVal endDate As String) As Boolean
        ' Moves one inclusive date range from each of the three live tables into its archive
        ' table: select the rows, insert each one into the archive, then delete the range from the
        ' live table.
        Dim sql As String
        Dim da As OleDbDataAdapter
        Dim cmd As OleDbCommand = Nothing
        Dim row As DataRow
        ' One DataSet per table; it is replaced after each table so that each Fill lands in a
        ' fresh Tables(0).
        Dim ds As New DataSet()
        da = Nothing

        Try
            ' When Connect returns False nothing is archived and the function still returns True.
            If Connect() Then
                If IsJet Then
                    'archive the events
                    sql = "SELECT * FROM Event WHERE [DateTime] >= ? AND [DateTime] <= ?"
                    da = New OleDbDataAdapter(sql, mConn)
                    ' OleDb matches "?" placeholders by position, not by name, so startDate must
                    ' be added before endDate; both bounds are inclusive and passed as text for
                    ' the provider to convert.
                    da.SelectCommand.Parameters.AddWithValue("?", startDate)
                    da.SelectCommand.Parameters.AddWithValue("?", endDate)
                    ' Fill creates Tables(0) even when no row matches, so the loop simply runs
                    ' zero times for an empty range.
                    da.Fill(ds)
                    If Not IsNothing(ds.Tables(0)) Then
                        For Each row In ds.Tables(0).Rows
                            With row
                                ' VALUES has no column list, so the values must follow the
                                ' column order of Event_Archive as created in
                                ' CreateDatabaseLayout. Reordering either side shifts data
                                ' into the wrong columns or fails on type. The date goes
                                ' between # delimiters, month first.
                                sql = "INSERT INTO Event_Archive Values('" & SqlText(.Item("ScannerID")) & _
                                      "','" & SqlText(.Item("BatchName")) & _
                                      "','" & SqlText(.Item("Operation")) & _
                                      "',#" & SqlDate(.Item("DateTime")) & _
                                      "#,'" & SqlText(.Item("UserName")) & _
                                      "'," & .Item("Documents") & _
                                      "," & .Item("Pages") & _
                                      "," & .Item("BlankPages") & _
                                      "," & .Item("BarPatchPages") & ");"
                                ' One command object serves every row of a table; only its text
                                ' changes between rows.
                                If IsNothing(cmd) Then
                                    cmd = New OleDbCommand(sql, mConn)
                                Else
                                    cmd.CommandText = sql
                                End If
                                cmd.ExecuteNonQuery()
                            End With
                        Next
                    End If
                    'remove the newly archived data
                    sql = "DELETE FROM Event WHERE [DateTime] >= ? AND [DateTime] <= ?"
                    ' The DELETE uses the same two bounds as the SELECT. It runs only after every
                    ' insert succeeded; an exception part way leaves the live rows in place while
                    ' the archive keeps the copies already inserted.
                    cmd = New OleDbCommand(sql, mConn)
                    cmd.Parameters.AddWithValue("?", startDate)
                    cmd.Parameters.AddWithValue("?", endDate)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    ' Disposing and replacing the DataSet, and dropping the command, makes the
                    ' next table start with an empty Tables(0) and a new command.
                    If Not IsNothing(ds) Then ds.Dispose()
                    ds = New DataSet
                    cmd = Nothing

                    'archive indexing stats
                    sql = "SELECT * FROM IndexingStats WHERE IndexDate >= ? AND IndexDate <= ?"
                    da = New OleDbDataAdapter(sql, mConn)
                    da.SelectCommand.Parameters.AddWithValue("?", startDate)
                    da.SelectCommand.Parameters.AddWithValue("?", endDate)
                    da.Fill(ds)
                    If Not IsNothing(ds.Tables(0)) Then
                        For Each row In ds.Tables(0).Rows
                            With row
                                ' Values follow IndexingStats_Archive's column order: UserName,
                                ' IndexDate, Batches, Documents, Rejects.
                                sql = "INSERT INTO IndexingStats_Archive Values('" & SqlText(.Item("UserName")) & _
                                      "',#" & SqlDate(.Item("IndexDate")) & _
                                      "#," & .Item("Batches") & _
                                      "," & .Item("Documents") & _
                                      "," & .Item("Rejects") & _
                                       ");"
                                If IsNothing(cmd) Then
                                    cmd = New OleDbCommand(sql, mConn)
                                Else
                                    cmd.CommandText = sql
                                End If
                                cmd.ExecuteNonQuery()
                            End With
                        Next
                    End If
                    'remove the newly archived data
                    sql = "DELETE FROM IndexingStats WHERE IndexDate >= ? AND IndexDate <= ?"
                    cmd = New OleDbCommand(sql, mConn)
                    cmd.Parameters.AddWithValue("?", startDate)
                    cmd.Parameters.AddWithValue("?", endDate)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    If Not IsNothing(ds) Then ds.Dispose()
                    ds = New DataSet
                    cmd = Nothing

                    'archive scanner stats
                    sql = "SELECT * FROM ScannerStats WHERE ScanDate >= ? AND ScanDate <= ?"
                    da = New OleDbDataAdapter(sql, mConn)
                    da.SelectCommand.Parameters.AddWithValue("?", startDate)
                    da.SelectCommand.Parameters.AddWithValue("?", endDate)
                    da.Fill(ds)
                    If Not IsNothing(ds.Tables(0)) Then
                        For Each row In ds.Tables(0).Rows
                            With row
                                ' Values follow ScannerStats_Archive's column order, where
                                ' ScannerID is sixth, after Pages and before the blank, bar-patch
                                ' and rescan counts.
                                sql = "INSERT INTO ScannerStats_Archive Values('" & SqlText(.Item("UserName")) & _
                                      "',#" & SqlDate(.Item("ScanDate")) & _
                                      "#," & .Item("Batches") & _
                                      "," & .Item("Documents") & _
                                      "," & .Item("Pages") & _
                                      ",'" & SqlText(.Item("ScannerID")) & _
                                       "'," & .Item("BlankPages") & _
                                       "," & .Item("BarPatchPages") & _
                                       "," & .Item("ReScanBatches") & ");"
                                If IsNothing(cmd) Then
                                    cmd = New OleDbCommand(sql, mConn)
                                Else
                                    cmd.CommandText = sql
                                End If
                                cmd.ExecuteNonQuery()
                            End With
                        Next
                    End If
                    'remove the newly archived data
                    sql = "DELETE FROM ScannerStats WHERE ScanDate >= ? AND ScanDate <= ?"
                    cmd = New OleDbCommand(sql, mConn)
                    cmd.Parameters.AddWithValue("?", startDate)
                    cmd.Parameters.AddWithValue("?", endDate)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    If Not IsNothing(ds) Then ds.Dispose()
                    ds = New DataSet
                    cmd = Nothing

                Else
                    'archive the events
                    sql = "SELECT * FROM Event WHERE [DateTime] >= '" & SqlText(startDate) & "' AND [DateTime] <= '" & SqlText(endDate) & "'"
                    da = New OleDbDataAdapter(sql, mConn)
                    da.Fill(ds)
                    If Not IsNothing(ds.Tables(0)) Then
                        For Each row In ds.Tables(0).Rows
                            With row
                                ' Same positional order as the Jet branch, but the date goes
                                ' between single quotes instead of # delimiters.
                                sql = "INSERT INTO Event_Archive Values('" & SqlText(.Item("ScannerID")) & _
                                      "','" & SqlText(.Item("BatchName")) & _
                                      "','" & SqlText(.Item("Operation")) & _
                                      "','" & SqlDate(.Item("DateTime")) & _
                                      "','" & SqlText(.Item("UserName")) & _
                                      "'," & .Item("Documents") & _
                                      "," & .Item("Pages") & _
                                      "," & .Item("BlankPages") & _
                                      "," & .Item("BarPatchPages") & ");"
                                If IsNothing(cmd) Then
                                    cmd = New OleDbCommand(sql, mConn)
                                Else
                                    cmd.CommandText = sql
                                End If
                                cmd.ExecuteNonQuery()
                            End With
                        Next
                    End If
                    'remove the newly archived data
                    sql = "DELETE FROM Event WHERE [DateTime] >= '" & SqlText(startDate) & "' AND [DateTime] <= '" & SqlText(endDate) & "'"
                    cmd = New OleDbCommand(sql, mConn)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    If Not IsNothing(ds) Then ds.Dispose()
                    ds = New DataSet
                    cmd = Nothing

                    'archive indexing stats
                    sql = "SELECT * FROM IndexingStats WHERE IndexDate >= '" & SqlText(startDate) & "' AND IndexDate <= '" & SqlText(endDate) & "'"
                    da = New OleDbDataAdapter(sql, mConn)
                    da.Fill(ds)
                    If Not IsNothing(ds.Tables(0)) Then
                        For Each row In ds.Tables(0).Rows
                            With row
                                sql = "INSERT INTO IndexingStats_Archive Values('" & SqlText(.Item("UserName")) & _
                                      "','" & SqlDate(.Item("IndexDate")) & _
                                      "'," & .Item("Batches") & _
                                      "," & .Item("Documents") & _
                                      "," & .Item("Rejects") & _
                                       ");"
                                If IsNothing(cmd) Then
                                    cmd = New OleDbCommand(sql, mConn)
                                Else
                                    cmd.CommandText = sql
                                End If
                                cmd.ExecuteNonQuery()
                            End With
                        Next
                    End If
                    'remove the newly archived data
                    sql = "DELETE FROM IndexingStats WHERE IndexDate >= '" & SqlText(startDate) & "' AND IndexDate <= '" & SqlText(endDate) & "'"
                    cmd = New OleDbCommand(sql, mConn)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    If Not IsNothing(ds) Then ds.Dispose()
                    ds = New DataSet
                    cmd = Nothing

                    'archive scanner stats
                    sql = "SELECT * FROM ScannerStats WHERE ScanDate >= '" & SqlText(startDate) & "' AND ScanDate <= '" & SqlText(endDate) & "'"
                    da = New OleDbDataAdapter(sql, mConn)
                    da.Fill(ds)
                    If Not IsNothing(ds.Tables(0)) Then
                        For Each row In ds.Tables(0).Rows
                            With row
                                sql = "INSERT INTO ScannerStats_Archive Values('" & SqlText(.Item("UserName")) & _
                                      "','" & SqlDate(.Item("ScanDate")) & _
                                      "'," & .Item("Batches") & _
                                      "," & .Item("Documents") & _
                                      "," & .Item("Pages") & _
                                      ",'" & SqlText(.Item("ScannerID")) & _
                                       "'," & .Item("BlankPages") & _
                                       "," & .Item("BarPatchPages") & _
                                       "," & .Item("ReScanBatches") & ");"
                                If IsNothing(cmd) Then
                                    cmd = New OleDbCommand(sql, mConn)
                                Else
                                    cmd.CommandText = sql
                                End If
                                cmd.ExecuteNonQuery()
                            End With
                        Next
                    End If
                    'remove the newly archived data
                    sql = "DELETE FROM ScannerStats WHERE ScanDate >= '" & SqlText(startDate) & "' AND ScanDate <= '" & SqlText(endDate) & "'"
                    cmd = New OleDbCommand(sql, mConn)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    If Not IsNothing(ds) Then ds.Dispose()
                    ds = New DataSet
                    cmd = Nothing

                End If
            End If
            ' Reached only when no exception occurred, whether or not any rows were in range.
            Return True
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(cmd) Then cmd.Dispose()
            cmd = Nothing
            ' Only the last adapter is disposed here; each table's adapter replaced the previous
            ' one in da.
            If Not IsNothing(da) Then da.Dispose()
            da = Nothing
            Disconnect()
        End Try
    End Function

    ''' <summary>
    ''' This function writes a scanning or indexing event to the Event table
    ''' </summary>
    ''' <returns>
    ''' if successful it returns true
    ''' otherwise this function raises an exception
    ''' </returns>
    Public Function WriteEvent(ByVal batchName As String, ByVal operation As String, ByVal docs As Integer, _
                               ByVal pages As Integer, ByVal blankPages As Integer, ByVal barPatchPages As Integer) As Boolean

        ' Appends one Event row stamped with the current date and time, the ScannerID and the
        ' UserName; returns True when a row was inserted.
        Dim cmd As OleDbCommand = Nothing
        Dim i As Integer
        Dim sql As String

        Try
            ' When Connect returns False control falls through to the final Return False.
            If Connect() Then
                ' Now carries both date and time and is written month first, whatever the
                ' current culture. Jet needs the # delimiters, while other providers get
                ' quoted text.
                sql = "INSERT INTO Event(ScannerID,BatchName,Operation, [DateTime], UserName, Documents, Pages, BlankPages, BarPatchPages)"
                If IsJet Then
                    sql &= " VALUES('" & SqlText(mScannerID) & "','" & SqlText(batchName) & "','" & SqlText(operation) & "',#" & SqlDate(Now) & "#"
                Else
                    sql &= " VALUES('" & SqlText(mScannerID) & "','" & SqlText(batchName) & "','" & SqlText(operation) & "','" & SqlDate(Now) & "'"
                End If
                ' Counts are appended as integers, so for docs 4, pages 10, blankPages 1,
                ' barPatchPages 2 the tail reads ",4,10,1,2)".
                sql &= ",'" & SqlText(mUserName) & "'," & docs & "," & pages & "," & blankPages & "," & barPatchPages & ")"
                cmd = New OleDbCommand(sql, mConn)
                ' ExecuteNonQuery returns the number of rows affected; a single-row INSERT gives
                ' 1.
                i = cmd.ExecuteNonQuery
                If i > 0 Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' The Finally block runs even after the Return inside the Try, so the connection is
            ' closed on every path.
            If Not IsNothing(cmd) Then cmd.Dispose()
            cmd = Nothing
            Disconnect()
        End Try
        ' Reached only when Connect returned False.
        Return False
    End Function

    ''' <summary>
    ''' The WriteScanStats function records scanning events to the ScannerStats table of the 
    '''	klCacheStats database.The information recorded in this database is designed to provide a quick determination of the productivity of scanned documents.  It in this way provides an expectation 
    ''' of productivity for documents in the queue to be imported and indexed.
    ''' </summary>
    ''' <param name="batches">no of batches</param>
    ''' <param name="rescans">no of rescan batches</param>
    ''' <param name="docs">no of docs</param>
    ''' <param name="pages">no of pages</param>
    ''' <param name="blankPages">no of blank pages</param>
    ''' <param name="barPatchPages">no of barpatch pages</param>
    ''' <returns>
    ''' if successful it returns true
    ''' otherwise this function returns false
    ''' </returns>
    Public Function WriteScanStats(ByVal batches As Integer, ByVal rescans As Integer, _
                                   ByVal docs As Integer, ByVal pages As Integer, _
                                   ByVal blankPages As Integer, ByVal barPatchPages As Integer) As Boolean

        ' Keeps one running row per user, scanner and day: it reads that row and either adds the
        ' arguments to it or inserts a new row with them.
        Dim cmd As OleDbCommand = Nothing
        Dim sql As String
        Dim i As Integer
        Dim ds As DataSet = Nothing
        Dim da As OleDbDataAdapter = Nothing
        Dim row As DataRow
        ' Starts as True, so the insert path leaves it True unless no row was written.
        Dim result As Boolean = True

        Try
            If Connect() Then
                ' The key is user, scanner and day; two scanners used by one user on one day get
                ' separate rows.
                If IsJet Then
                    ' The pattern drops the time, so the key is the date only; the INSERT below
                    ' writes the same string, with "/" whatever the current culture.
                    sql = "SELECT * FROM ScannerStats WHERE UserName = '" & SqlText(mUserName) & "' AND ScannerID = '" & SqlText(mScannerID) & "' AND ScanDate = #" & SqlDate(Now, "MM/dd/yyyy") & "#;"
                Else
                    sql = "SELECT * FROM ScannerStats WHERE UserName = '" & SqlText(mUserName) & "' AND ScannerID = '" & SqlText(mScannerID) & "' AND ScanDate = '" & SqlDate(Now, "MM/dd/yyyy") & "';"
                End If

                ds = New DataSet
                da = New OleDbDataAdapter(sql, mConn)
                da.Fill(ds)
                ' Only the first matching row is read; its totals are the base for the update.
                If ds.Tables(0).Rows.Count > 0 Then
                    row = ds.Tables(0).Rows(0)

                    ' New totals are computed here from the stored values plus the arguments, e.g.
                    ' a stored Batches of 3 and batches 2 write Batches=5. CInt requires each
                    ' stored count to be numeric.
                    sql = "UPDATE ScannerStats SET Batches=" & CInt(row("Batches")) + batches & ", BlankPages=" & _
                            CInt(row("BlankPages")) + blankPages & ", BarPatchPages=" & _
                            CInt(row("BarPatchPages")) + barPatchPages & ", ReScanBatches=" & _
                            CInt(row("ReScanBatches")) + rescans & ", Documents=" & _
                            CInt(row("Documents")) + docs & ", Pages=" & _
                            CInt(row("Pages")) + pages & " WHERE UserName = '" & _
                            SqlText(mUserName) & "' AND ScannerID = '" & SqlText(mScannerID) & "' AND "
                    ' The WHERE uses the same key as the SELECT, so every row with that key
                    ' receives the same totals.
                    If IsJet Then
                        sql &= "ScanDate = #" & SqlDate(Now, "MM/dd/yyyy") & "#;"
                    Else
                        sql &= "ScanDate = '" & SqlDate(Now, "MM/dd/yyyy") & "';"
                    End If
                    cmd = New OleDbCommand(sql, mConn)

                    i = cmd.ExecuteNonQuery()
                    row = Nothing
                    ' Zero affected rows means the keyed row was not found at update time.
                    If i > 0 Then
                        result = True
                    Else
                        result = False
                    End If

                Else
                    'this user has not done scanning yet so add a row
                    sql = "INSERT INTO ScannerStats (UserName, ScanDate, Batches, Documents, Pages, ScannerID, BlankPages, BarPatchPages, ReScanBatches) VALUES ("
                    sql &= "'" & SqlText(mUserName) & "'"
                    If IsJet Then
                        sql &= ",#" & SqlDate(Now, "MM/dd/yyyy") & "#"
                    Else
                        sql &= ",'" & SqlDate(Now, "MM/dd/yyyy") & "'"
                    End If
                    sql &= "," & batches
                    sql &= "," & docs
                    sql &= "," & pages
                    sql &= ",'" & SqlText(mScannerID) & "'"
                    sql &= "," & blankPages
                    sql &= "," & barPatchPages
                    sql &= "," & rescans & ");"

                    cmd = New OleDbCommand(sql, mConn)
                    i = cmd.ExecuteNonQuery()
                    ' Only a failed insert changes the result; otherwise it stays at its initial
                    ' True.
                    If i < 1 Then
                        result = False
                    End If
                End If
            End If
            ' When Connect returns False, result is still True and is returned.
            Return result
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(cmd) Then cmd.Dispose()
            ' The DataSet and adapter are released here on every path, together with the command.
            If Not IsNothing(ds) Then ds.Dispose()
            If Not IsNothing(da) Then da.Dispose()
            da = Nothing
            cmd = Nothing
            ds = Nothing
            Disconnect()
        End Try
    End Function

    ''' <summary>
    ''' This function writes indexing statistics to the IndexingStats table
    ''' </summary>
    ''' <param name="batches">no of batches</param>
    ''' <param name="rejects">no of rejects</param>
    ''' <param name="docs">no of docs</param>
    ''' <returns>
    '''	if successful it returns true
    '''	if unsuccessful it returns false
    ''' </returns>
    Public Function WriteIndexStats(ByVal batches As Integer, ByVal rejects As Integer, ByVal docs As Integer) As Boolean

        ' Same read-then-add pattern as WriteScanStats, but the daily row is keyed on user and day
        ' only, with no scanner.
        Dim cmd As OleDbCommand = Nothing
        Dim sql As String
        Dim ds As DataSet = Nothing
        Dim da As OleDbDataAdapter = Nothing
        Dim row As DataRow
        Dim i As Integer
        ' Starts as False, so a Connect that returns False makes the function return False.
        Dim result As Boolean = False
        Try
            If Connect() Then
                If IsJet Then
                    sql = "SELECT * FROM IndexingStats WHERE UserName = '" & SqlText(mUserName) & "' AND IndexDate = #" & SqlDate(Now, "MM/dd/yyyy") & "#;"
                Else
                    sql = "SELECT * FROM IndexingStats WHERE UserName = '" & SqlText(mUserName) & "' AND IndexDate = '" & SqlDate(Now, "MM/dd/yyyy") & "';"
                End If

                ds = New DataSet
                da = New OleDbDataAdapter(sql, mConn)
                da.Fill(ds)
                If ds.Tables(0).Rows.Count > 0 Then
                    row = ds.Tables(0).Rows(0)
                    ' Example: a stored row with Batches 2, Rejects 0, Documents 40, plus batches
                    ' 1, rejects 1, docs 15, writes Batches=3, Rejects=1, Documents=55.
                    sql = "UPDATE IndexingStats SET Batches=" & CInt(row("Batches")) + batches & ", Rejects=" & CInt(row("Rejects")) + rejects & ", Documents=" & CInt(row("Documents")) + docs & " WHERE UserName = '" & SqlText(mUserName) & "' AND "
                    If IsJet Then
                        sql &= "IndexDate = #" & SqlDate(Now, "MM/dd/yyyy") & "#;"
                    Else
                        sql &= "IndexDate = '" & SqlDate(Now, "MM/dd/yyyy") & "';"
                    End If
                    cmd = New OleDbCommand(sql, mConn)

                    i = cmd.ExecuteNonQuery()
                    row = Nothing
                    If i > 0 Then
                        result = True
                    Else
                        result = False
                    End If

                Else
                    'this user has not done indexing yet so add a row
                    sql = "INSERT INTO IndexingStats (UserName, IndexDate, Batches, Documents, Rejects) VALUES ("
                    sql &= "'" & SqlText(mUserName) & "'"
                    If IsJet Then
                        sql &= ",#" & SqlDate(Now, "MM/dd/yyyy") & "#"
                    Else
                        sql &= ",'" & SqlDate(Now, "MM/dd/yyyy") & "'"
                    End If
                    sql &= "," & batches
                    sql &= "," & docs
                    sql &= "," & rejects & ");"

                    cmd = New OleDbCommand(sql, mConn)
                    i = cmd.ExecuteNonQuery()
                    If i > 0 Then
                        result = True
                    Else
                        result = False
                    End If
                End If
            End If
            Return result
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(cmd) Then cmd.Dispose()
            If Not IsNothing(ds) Then ds.Dispose()
            If Not IsNothing(da) Then da.Dispose()
            da = Nothing
            cmd = Nothing
            ds = Nothing
            Disconnect()
        End Try
    End Function
#End Region

#Region " Private Methods "

    ''' <summary>
    '''connect to the klScannerStats database, if connection is esatblished return true 
    ''' </summary>
    ''' <returns> true if connection is established</returns>
    Private Function Connect() As Boolean
        ' The first call creates the connection from mConnString; later calls reuse that object.
        If IsNothing(mConn) Then
            mConn = New OleDbConnection(mConnString)
            ' Open raises an exception when it cannot connect, so a failure normally reaches the
            ' caller as that exception rather than as False.
            mConn.Open()
            If mConn.State = ConnectionState.Open Then
                Return True
            Else
                Return False
            End If
        Else
            ' Since every public function closes the connection in Finally, the connection is
            ' normally closed here and gets reopened.
            If mConn.State = ConnectionState.Open Then
                Return True
            Else
                ' Reopening uses the string stored on the connection, which the ConnectionString
                ' setter keeps equal to mConnString.
                mConn.Open()
                If mConn.State = ConnectionState.Open Then
                    Return True
                Else
                    Return False
                End If
            End If
        End If

    End Function

    ''' <summary>
    '''This function closes the connection to the klScannerStats database
    ''' </summary>
    Private Sub Disconnect()
        ' Closes but keeps the object so the next Connect can reopen it; Close on an already
        ' closed connection does nothing.
        If Not IsNothing(mConn) Then
            mConn.Close()
        End If
    End Sub

    ''' <summary>
    ''' doubles single quotes so that a value can stand inside a SQL text literal
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        ' Convert.ToString gives empty text for Nothing and DBNull, and doubled quotes keep a
        ' value such as it's inside the literal as it''s.
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' writes a date month first with "/" for a SQL date literal, whatever the current culture
    ''' </summary>
    Private Function SqlDate(ByVal value As Date, Optional ByVal pattern As String = "MM/dd/yyyy HH:mm:ss") As String
        ' The invariant culture keeps "/" and ":" literal and HH gives a 24-hour clock, so March 5
        ' at 14:07:09 becomes "03/05/", the four-digit year, then " 14:07:09"; the short pattern
        ' drops the time.
        Return value.ToString(pattern, Globalization.CultureInfo.InvariantCulture)
    End Function

#End Region

#Region " Implements IDisposable "

    ''' <summary>
    ''' destructor.  Must disconnect from the database to maintain state.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closes only a connection that is not already closed, then releases it.
        If Not IsNothing(mConn) Then
            If mConn.State <> System.Data.ConnectionState.Closed Then
                mConn.Close()
            End If
            mConn.Dispose()
            ' With the field cleared, a later public call would make Connect create a new
            ' connection from mConnString.
            mConn = Nothing
        End If
    End Sub

#End Region

End Class

#End Region
