' Manages a cache root folder whose subfolders are batches, with a repository.ini in the root
' holding the daily batch counter. CreateBatch names new batches from the date, a per-day counter
' and the scanner ID. GetBatches scans the subfolders, filtering by phase, DocType setting and
' lock state, optionally through a selection dialog, and OpenBatch finds a single batch folder by
' name. Each batch built here gets this cache's type, and failures are recorded in errMessage and
' errDetail, which klBatch writes to as well, rather than thrown. Path must be set, by a
' constructor or the Path property, before any of these calls.
Option Strict On

Imports System
Imports System.IO
Imports System.IO.Directory
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

<Serializable()> Public Class klCache
	Implements IDisposable
	''' <summary>
	''' In klBatch, HighSpeed documents are INI files inside the batch folder and Flexible documents
	''' are subfolders.
	''' </summary>
	Public Enum CacheStyle
		HighSpeed = 0
		Flexible = 1
	End Enum
#Region "Private Member Data"
	Private mBatches As Collection = New Collection()
	Private mPath As String
	Private mCacheStyle As CacheStyle = CacheStyle.HighSpeed
	Private mScannerID As String = ""
	Private repINIFile As String
	''' <summary>
	''' Only CreateBatch checks this flag. Setting Path sets it anew.
	''' </summary>
	Private pathFound As Boolean = True
#End Region

#Region "Internal Properties"
	''' <summary>
	''' Hold only the most recent error; the shown code overwrites them on each failure and never
	''' clears them.
	''' </summary>
	Friend errMessage As String
	Friend errDetail As String

#End Region

#Region "Default Property"
	''' <summary>
	''' Reads and writes repository.ini in the cache root. A missing key reads as an empty string,
	''' and reads are limited to MAX_SIZE characters.
	''' </summary>
	Default Public Property [Setting](ByVal section As String, ByVal key As String) As String
		Get
			Dim strVal As New StringBuilder(MAX_SIZE)
			Dim strDefault As String = ""
			GetPrivateProfileString(section, key, strDefault, strVal, MAX_SIZE, repINIFile)
			Return Trim(strVal.ToString)
		End Get
		Set(ByVal Value As String)
			Value = Value.Trim()
			WritePrivateProfileString(section, key, Value, repINIFile)
		End Set
	End Property
#End Region

#Region "Public Properties"
	Public Property Path() As String
		Get
			Return mPath
		End Get
		Set(ByVal Value As String)
			' A missing folder only records a message and clears pathFound. The batch collection
			' is reset, and the repository path follows the new root.
			mPath = FixDir(Value)
			pathFound = True
			If Not Directory.Exists(mPath) Then
				errMessage = "Cache Path " & mPath & " does not exist"
				pathFound = False
			End If
			mBatches = New Collection
			repINIFile = mPath & "repository.ini"
		End Set
	End Property

	Public ReadOnly Property ErrorDetail() As String
		Get
			Return errDetail
		End Get
	End Property

	Public ReadOnly Property ErrorMessage() As String
		Get
			Return errMessage
		End Get
	End Property

	Public Property Batches() As Collection
		Get
			' Each read rescans the disk and builds new batch objects, leaving out locked
			' batches.
			mBatches = GetBatches(False, False, False)
			Return mBatches
		End Get
		Set(ByVal Value As Collection)
			mBatches = Value
		End Set
	End Property

	Public Property CacheType() As CacheStyle
		Get
			Return mCacheStyle
		End Get
		Set(ByVal Value As CacheStyle)
			mCacheStyle = Value
		End Set
	End Property

	Public Property ScannerID() As String
		Get
			Return mScannerID
		End Get
		Set(ByVal value As String)
			mScannerID = value
		End Set
	End Property

#End Region

#Region "Public Constructors"
	''' <summary>
	''' Leaves mPath and repINIFile unset until Path is assigned.
	''' </summary>
	Public Sub New()
	End Sub

	Public Sub New(ByVal cachePath As String)
		mPath = FixDir(cachePath)
		If Not Directory.Exists(mPath) Then
			errMessage = "Cache Path " & mPath & " does not exist"
			pathFound = False
		End If
		repINIFile = mPath & "repository.ini"
	End Sub

	Public Sub New(ByVal cacheType As CacheStyle)
		mCacheStyle = cacheType
	End Sub

	Public Sub New(ByVal cachePath As String, ByVal cacheType As CacheStyle)
		mCacheStyle = cacheType
		mPath = FixDir(cachePath)
		If Not Directory.Exists(mPath) Then
			errMessage = "Cache Path " & mPath & " does not exist"
			pathFound = False
		End If
		repINIFile = mPath & "repository.ini"
	End Sub
	Public Sub New(ByVal cachePath As String, ByVal cacheType As CacheStyle, ByVal scannerID As String)
		mCacheStyle = cacheType
		mPath = FixDir(cachePath)
		If Not Directory.Exists(mPath) Then
			errMessage = "Cache Path " & mPath & " does not exist"
			pathFound = False
		End If
		repINIFile = mPath & "repository.ini"
		mScannerID = scannerID
	End Sub

#End Region

#Region "Public Methods"
	''' <summary>
	''' An empty name or "DEFAULT" in any letter case makes a generated name; any other name is used
	''' as given.
	''' </summary>
	Public Function CreateBatch(Optional ByVal lock As Boolean = True, Optional ByVal name As String = "DEFAULT") As klBatch
		Dim batch As klBatch
		Dim bName As String
		Try
			If pathFound Then
				If name = "" Or name.ToUpper() = "DEFAULT" Then
					bName = GetNewBatchName()
				Else
					bName = name
				End If
				batch = New klBatch(Me, bName, lock, "")
				batch.CacheType = mCacheStyle

				' Position is set from the five digits before the scanner ID of a generated name,
				' and from the last five characters of a given one. For example, "X00042" gives 42.
				Dim counter As String = Right$(bName, BATCH_WIDTH)
				' A generated name differs from the name argument, and its counter starts at
				' character 9, right after the eight-digit date.
				If bName <> name Then counter = Mid$(bName, 9, BATCH_WIDTH)
				If IsNumeric(counter) Then batch.Position = CLng(counter)
				' A name already in this cache's collection makes Add throw, which lands in the
				' Catch.
				mBatches.Add(batch, batch.Name)
			Else
				Return Nothing
			End If
			' The constructor has already locked when lock is True, and LockBatch returns at once
			' when the lock file exists, so this call adds nothing.
			If lock Then batch.LockBatch()
			Return batch
		Catch e As Exception
			' A batch that was made but not added releases the lock it took.
			If Not IsNothing(batch) Then batch.Dispose()
			errMessage = e.Message
			errDetail = e.ToString
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Disposes only the batches held in mBatches, which are those from CreateBatch and the last
	''' read of Batches; batches from OpenBatch or a direct GetBatches call are not tracked.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		If (Not IsNothing(mBatches)) Then
			For Each batch As klBatch In mBatches
				batch.Dispose()
			Next
		End If
	End Sub

	Public Function GetBatches(Optional ByVal dialog As Boolean = False, Optional ByVal multiselect As Boolean = False, Optional ByVal locked As Boolean = True, Optional ByVal phase As String = "*", Optional ByVal docType As String = "*", Optional ByVal count As Integer = 0) As Collection
		Dim batches As New Collection
		Dim dirNames() As String
		' When a docType is given with phase "*", the pattern becomes "**", which still lists
		' every folder. A phase such as "Scan" keeps only folders whose names end with it.
		If phase = "*" And docType = "*" Then
			dirNames = GetDirectories(Me.mPath)
		Else
			dirNames = GetDirectories(Me.mPath, "*" & phase)
		End If
		' Sorted by name, so generated batch names come out in date-and-counter order.
		Array.Sort(dirNames)
		Dim batch As klBatch
		Dim dir, batchName, dirPhase As String
		Dim examined As Long = 0

		For Each dir In dirNames
			' count limits the folders examined, not the batches returned. Folders that are not
			' batches still count, so count 3 with one stray folder yields at most two batches.
			If count > 0 And examined = count Then Exit For
			dirPhase = ""
			If docType = "*" Then
				batchName = System.IO.Path.GetFileName(dir)
				' The batch name is the folder name up to its last dot, and the phase is the text
				' after it. A folder counts as a batch only if it holds "<name>.ini".
				If batchName.IndexOf(".") > 0 Then
					batchName = batchName.Substring(0, batchName.LastIndexOf("."))
					dirPhase = dir.Substring(dir.LastIndexOf(".") + 1)
				End If
				If File.Exists(dir & "\" & batchName & ".ini") Then
					' Built without a lock so that scanning takes no locks. With locked False,
					' batches whose lock file exists are left out.
					batch = New klBatch(Me, batchName, False, dirPhase)
					batch.CacheType = mCacheStyle
					If Not locked Then
						If Not batch.IsLocked Then
							batches.Add(batch, batch.Name)
						End If
					Else
						batches.Add(batch, batch.Name)
					End If
				End If
			Else
				batchName = System.IO.Path.GetFileName(dir)
				If batchName.IndexOf(".") > 0 Then
					batchName = batchName.Substring(0, batchName.LastIndexOf("."))
					dirPhase = dir.Substring(dir.LastIndexOf(".") + 1)
				Else
					dirPhase = ""
				End If
				If File.Exists(dir & "\" & batchName & ".ini") Then
					batch = New klBatch(Me, batchName, False, dirPhase)
					batch.CacheType = mCacheStyle
					' DocType is read from the batch's own INI, General section, and must match
					' exactly.
					If batch("General", "DocType") = docType Then
						If Not locked Then
							If Not batch.IsLocked Then
								batches.Add(batch, batch.Name)
							End If
						Else
							batches.Add(batch, batch.Name)
						End If
					End If
				End If
			End If
			examined += 1
		Next

		' The result becomes whatever the form's Batches holds after the dialog closes.
		If dialog Then
			Dim frmOpen As New frmOpenBatch
			frmOpen.MultiSelect = multiselect
			frmOpen.BuildBatchList(batches)
			frmOpen.ShowDialog()
			batches = frmOpen.Batches
		End If

		Return batches
	End Function

	''' <summary>
	''' The wildcard "*name*" also matches longer names, such as "AB12" for "B1", so the loop keeps
	''' only the first sorted folder named exactly the batch or the batch followed by a dot.
	''' </summary>
	Public Function OpenBatch(ByVal batchName As String, Optional ByVal phase As String = "", Optional ByVal lock As Boolean = True) As klBatch
		Dim BatchesDirectory As String = String.Empty
		Try
			Dim batchDirs() As String
			If phase = "" Then
				batchDirs = GetDirectories(mPath, "*" & batchName & "*")
			Else
				batchDirs = GetDirectories(mPath, "*" & batchName & "." & phase & "*")
			End If
			Array.Sort(batchDirs)
			For Each dir As String In batchDirs
				' Only the batch's own folder, with or without a phase, matches.
				Dim folder As String = System.IO.Path.GetFileName(dir)
				If folder = batchName Or folder.StartsWith(batchName & ".") Then
					BatchesDirectory = folder
					Exit For
				End If
			Next
			' With no phase given, the phase is the text after the first dot of the found folder.
			' When no folder matched, the phase stays empty and the klBatch constructor creates
			' the plain folder.
			If phase = "" Then
				If BatchesDirectory.IndexOf(".") > -1 Then
					phase = BatchesDirectory.Substring(BatchesDirectory.IndexOf(".") + 1)
				End If
			End If
			Dim Batch As klBatch
			Batch = New klBatch(Me, batchName, lock, phase)
			Return Batch
		Catch ex As Exception
			errMessage = ex.Message
			errDetail = ex.ToString
			Return Nothing
		End Try
	End Function

#End Region

#Region "Private Methods"

	''' <summary>
	''' Builds the year, two-digit month and two-digit day, then the counter padded to BATCH_WIDTH,
	''' then the scanner ID.
	''' </summary>
	Private Function GetNewBatchName() As String
		Dim dtToday As New StringBuilder
		Dim val As New StringBuilder

		dtToday.Append(Now.Year.ToString)
		dtToday.Append(Now.Month.ToString.PadLeft(2, CChar("0")))
		dtToday.Append(Now.Day.ToString.PadLeft(2, CChar("0")))

		GetPrivateProfileString("Batch", "LastDate", "01/01/0001", val, MAX_SIZE, repINIFile)
		Dim lngDayDocs As Long
		' The counter continues only when LastDate parses and falls on today: a stored Day of 4
		' gives 5. A missing or unparsable LastDate, or one from another day, restarts the counter
		' at 1.
		If IsDate(val.ToString.Trim) Then
			' LastDate is written with ToShortDateString and read back with CDate, both using the
			' current culture's date format.
			If DateDiff(DateInterval.Day, CDate(val.ToString.Trim), Now) = 0 Then
				GetPrivateProfileString("Batch", "Day", "1", val, MAX_SIZE, repINIFile)
				lngDayDocs = CLng(val.ToString) + 1
			Else
				lngDayDocs = 1
			End If
		Else
			lngDayDocs = 1
		End If

		' The counter is saved before the name is returned, so a later failure in CreateBatch
		' still uses up that number.
		UpdateRepository(lngDayDocs)

		dtToday.Append(lngDayDocs.ToString.PadLeft(BATCH_WIDTH, CChar("0")))
		dtToday.Append(mScannerID)
		Return dtToday.ToString
	End Function

	Private Sub UpdateRepository(ByVal lngDayDocs As Long)
		'Defect 10772
		'Fixed and issue with the 6.0 Wizard where it sets the repository.ini as read only.
		Dim repIniFileInfo As New FileInfo(repINIFile)
		If repIniFileInfo.Exists Then repIniFileInfo.Attributes = FileAttributes.Normal
		'End Defect 10772
		WritePrivateProfileString("Batch", "Day", lngDayDocs.ToString, repINIFile)
		WritePrivateProfileString("Batch", "LastDate", Now.ToShortDateString(), repINIFile)
	End Sub
#End Region
End Class
