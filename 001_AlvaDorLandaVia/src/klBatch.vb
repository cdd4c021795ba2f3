' Manages one batch folder under a cache root, named after the batch and optionally suffixed with
' ".phase", which holds a settings INI named after the batch plus its document entries. A lock
' file in the cache root marks the batch as in use: LockBatch holds a write stream open on it, and
' UnlockBatch, Close, Delete and Dispose release it. The document collection is rebuilt from disk
' on each read of Documents, after a phase change and on Open. HighSpeed documents are read as INI
' files and Flexible documents as subfolders. Most operations catch their exceptions and record
' them on the owning cache's errMessage and errDetail instead of throwing.
Option Strict On

Imports System
Imports System.IO
Imports System.Collections
Imports System.IO.Directory
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports AlvaDor.LandaVia.klCache

<Serializable()> Public Class klBatch
	Implements IDisposable


#Region "Member Data"
	''' <summary>
	''' Full folder path of the batch, ending with a backslash once initialized, and carrying the
	''' ".phase" suffix when a phase is set.
	''' </summary>
	Private mFullName As String
	Private mName As String
	''' <summary>
	''' Keyed by document name, and replaced with a fresh collection whenever GetDocuments runs.
	''' </summary>
	Private mDocs As Collection = New Collection()
	Private mPhase As String
	Private mPosition As Long
	Private mINIFile As String
	''' <summary>
	''' Sits in the cache root rather than inside the batch folder, so its path stays the same when
	''' a phase change renames the folder.
	''' </summary>
	Private mLockFile As String
	Private mLockStream As FileStream
	Private mCacheType As CacheStyle = CacheStyle.HighSpeed

#End Region

#Region "Public Properties"
	Public ReadOnly Property FullName() As String
		Get
			Return mFullName
		End Get
	End Property

	Public ReadOnly Property Name() As String
		Get
			Return mName
		End Get
	End Property

	''' <summary>
	''' Reading rescans the disk. A collection assigned here is replaced at once by a fresh scan,
	''' because GetDocuments always builds a new collection.
	''' </summary>
	Public Property Documents() As Collection
		Get
			GetDocuments()
			Return mDocs
		End Get
		Set(ByVal Value As Collection)
			mDocs = Value
			GetDocuments()
		End Set
	End Property

	Public Property Phase() As String
		Get
			Return mPhase
		End Get
		Set(ByVal Value As String)
			Dim strPhase As String

			If (Not mFullName.EndsWith("\")) Then
				mFullName &= "\"
			End If
			Try
				' The trailing backslash added above is what this cuts off. Everything after
				' the last dot of the batch folder's own name is then dropped as the old phase.
				' For example, "C:\Cache\B1.Scan\" becomes "C:\Cache\B1.Index\".
				strPhase = mFullName.Substring(0, mFullName.LastIndexOf("\"))
				If strPhase.LastIndexOf(".") > strPhase.LastIndexOf("\") Then
					strPhase = strPhase.Substring(0, strPhase.LastIndexOf("."))
				End If
				strPhase &= "." & Value & "\"
				' The fields below change only after Rename succeeds, so a failed rename leaves
				' the object pointing at the old folder.
				Rename(mFullName, strPhase)
				mFullName = strPhase
				mPhase = Value
				' The INI path follows the renamed folder, while the lock file path is left as it
				' was.
				mINIFile = strPhase & mName & ".ini"
				GetDocuments()
			Catch e As Exception
				mCache.errMessage = e.Message
				mCache.errDetail = e.ToString
			End Try
		End Set
	End Property

	Default Public Property [Setting](ByVal section As String, ByVal key As String) As String
		Get
			' Values longer than the MAX_SIZE-character buffer come back cut short. A missing key
			' reads as an empty string.
			Dim strVal As New StringBuilder(MAX_SIZE)
			Dim strDefault As String = ""
			GetPrivateProfileString(section, key, strDefault, strVal, MAX_SIZE, mINIFile)
			Return Trim(strVal.ToString)
		End Get
		Set(ByVal value As String)
			value = value.Trim()
			WritePrivateProfileString(section, key, value, mINIFile)
		End Set
	End Property

	''' <summary>
	''' Only checks whether the file exists, so a lock file left by any other instance or process
	''' also counts as locked.
	''' </summary>
	Public ReadOnly Property IsLocked() As Boolean
		Get
			Return File.Exists(mLockFile)
		End Get
	End Property

	Public ReadOnly Property CacheStyle() As CacheStyle
		Get
			Return mCacheType
		End Get
	End Property

	Public ReadOnly Property Cache() As klCache
		Get
			Return mCache
		End Get
	End Property
#End Region

#Region "Friend Properties"
	''' <summary>
	''' Each assignment is also written to the batch INI under General/Position.
	''' </summary>
	Friend Property Position() As Long
		Get
			Return mPosition
		End Get
		Set(ByVal Value As Long)
			mPosition = Value
			Me("General", "Position") = mPosition.ToString()
		End Set
	End Property

	Friend Property CacheType() As CacheStyle
		Get
			Return mCacheType
		End Get
		Set(ByVal Value As CacheStyle)
			mCacheType = Value
		End Set
	End Property
#End Region

#Region "Friend Member Data"
	Friend mCache As klCache
#End Region
	''' <summary>
	''' Does nothing if the lock file already exists, whoever created it. Otherwise it creates the
	''' file and keeps the stream open until unlocked.
	''' </summary>
	Friend Sub LockBatch()
		If (Not File.Exists(mLockFile)) Then
			If IsNothing(mLockStream) Then
				mLockStream = New FileStream(mLockFile, FileMode.OpenOrCreate, FileAccess.Write)
			End If
		End If
	End Sub
	''' <summary>
	''' The stream is closed before the delete, so this instance no longer holds the file open when
	''' it is removed.
	''' </summary>
	Friend Sub UnlockBatch()
		If (Not IsNothing(mLockStream)) Then
			mLockStream.Close()
			mLockStream = Nothing
		End If
		If File.Exists(mLockFile) Then
			File.Delete(mLockFile)
		End If
	End Sub
	''' <summary>
	''' The name comes from a disk scan in GetNextDocName, and the new document joins mDocs under
	''' that name.
	''' </summary>
	Public Function CreateDocument() As klDocument
		Dim docName As String = GetNextDocName()
		Dim newDoc As New klDocument(docName, Me, mCacheType)
		newDoc.CacheType = mCacheType
		mDocs.Add(newDoc, newDoc.Name)
		Return newDoc
	End Function

	''' <summary>
	''' Documents are disposed before the lock is released; any failure is recorded on the cache.
	''' </summary>
	Public Sub Close()
		Try
			If (Not IsNothing(mDocs)) Then
				For Each doc As klDocument In mDocs
					doc.Dispose()
				Next
			End If
			UnlockBatch()
		Catch e As Exception
			mCache.errMessage = e.Message
			mCache.errDetail = e.ToString
		End Try
	End Sub

	''' <summary>
	''' Unlocking first removes the lock file from the cache root, which the recursive folder delete
	''' would not reach. Returns False, with the error recorded, when either step throws.
	''' </summary>
	Public Function Delete() As Boolean
		Try
			UnlockBatch()
			System.IO.Directory.Delete(mFullName, True)
			Return True
		Catch e As Exception
			mCache.errMessage = e.Message
			mCache.errDetail = e.ToString()
			Return False
		End Try
	End Function

	''' <summary>
	''' The lock file is deleted only when this instance holds a lock stream, so disposing a batch
	''' opened without a lock leaves another holder's lock file in place.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		If (Not IsNothing(mLockStream)) Then
			mLockStream.Close()
			If File.Exists(mLockFile) Then
				File.Delete(mLockFile)
			End If
		End If
		If (Not IsNothing(mDocs)) Then
			For Each doc As klDocument In mDocs
				doc.Dispose()
			Next
		End If
		mCache = Nothing
		mLockStream = Nothing
	End Sub

	''' <summary>
	''' Refuses with False when a lock file exists. Otherwise it takes the lock and loads the
	''' documents, and on an exception it closes any stream it opened.
	''' </summary>
	Public Function Open() As Boolean
		Try
			If IsLocked Then
				Open = False
				Exit Function
			Else
				LockBatch()
			End If
			GetDocuments()
			Open = True
		Catch e As Exception
			If (Not IsNothing(mLockStream)) Then
				mLockStream.Close()
			End If
			mLockStream = Nothing
			mCache.errMessage = e.Message
			mCache.errDetail = e.ToString
			Open = False
		End Try
	End Function

	''' <summary>
	''' Paths are joined directly, so cache.Path is expected to end with a backslash. Example: path
	''' "C:\Cache\", name "B1", phase "Scan" gives folder "C:\Cache\B1.Scan\", lock
	''' "C:\Cache\B1.lock" and INI "C:\Cache\B1.Scan\B1.ini".
	''' </summary>
	Protected Sub InitializeBatch(ByVal cache As klCache, ByVal name As String, Optional ByVal lock As Boolean = True, Optional ByVal phase As String = "")
		mCache = cache
		mCacheType = mCache.CacheType
		mName = name
		mFullName = cache.Path & name
		mPhase = phase
		If phase <> "" Then
			mFullName &= "." & phase & "\"
		Else
			mFullName &= "\"
		End If
		mLockFile = cache.Path & mName & ".lock"
		mINIFile = mFullName & mName & ".ini"
		If Not Directory.Exists(mFullName) Then
			' A folder of the same batch without the phase suffix is moved to the phased name, so
			' an existing batch takes on the phase. Otherwise an empty folder is created.
			If Directory.Exists(Replace(mFullName, "." & phase, "")) Then
				Directory.Move(Replace(mFullName, "." & phase, ""), mFullName)
			Else
				Directory.CreateDirectory(mFullName)
			End If
		End If
		If lock Then
			LockBatch()
		End If
	End Sub

	''' <summary>
	''' HighSpeed returns the highest number among "Document NNNN.ini" files plus one, padded to
	''' four digits: files 0003 and 0007 give "Document 0008". Flexible adds one to each folder
	''' number and keeps the largest, unpadded: "Document 2" and "Document 5" give "Document 6".
	''' </summary>
	Private Function GetNextDocName() As String
		Dim docNum, newNum As Integer
		Dim s As String
		Dim NextDoc As String = String.Empty

		If mCacheType = CacheStyle.HighSpeed Then
			Dim files() As String = GetFiles(mFullName, "Document*.ini")
			If (Not IsNothing(files)) Then
				If files.Length > 0 Then
					For Each s In files
						s = System.IO.Path.GetFileNameWithoutExtension(s)
						' The number is the text after the first space, so a matching file name
						' without a space or without a numeric suffix throws here.
						newNum = CInt(Trim(s.Substring(s.IndexOf(" "))))
						If newNum > docNum Then docNum = newNum
					Next
					docNum += 1
					NextDoc = "Document " & docNum.ToString.PadLeft(4, CChar("0"))
				Else
					NextDoc = "Document 0001"
				End If
			Else
				NextDoc = "Document 0001"
			End If
		Else
			Dim Dirs() As String = GetDirectories(mFullName, "Document*")

			If (Not IsNothing(Dirs)) Then
				If Dirs.Length > 0 Then
					For Each s In Dirs
						s = System.IO.Path.GetFileName(s)
						newNum = CInt(Trim(s.Substring(s.IndexOf(" ")))) + 1
						If newNum > docNum Then docNum = newNum
					Next
					NextDoc = "Document " & docNum.ToString
				Else
					NextDoc = "Document 1"
				End If
			End If
		End If
		Return NextDoc
	End Function

	Private Function GetDirRoot(ByVal pathName As String) As String
		Dim root As String = String.Empty
		If pathName.EndsWith("\") Then root = pathName.Substring(1, pathName.Length - 1)
		root = root.Substring(root.LastIndexOf("\"))
		root = root.Substring(1, root.IndexOf("."))
		Return root
	End Function

	''' <summary>
	''' HighSpeed names are zero-padded, so sorting them as text keeps numeric order.
	''' </summary>
	Private Sub GetDocuments()
		mDocs = New Collection
		' HighSpeed documents are "Document NNNN.ini" files, listed in name order. Flexible
		' documents are subfolders.
		If mCacheType = CacheStyle.HighSpeed Then
			Dim files() As String = GetFiles(mFullName, "Document*.ini")
			Array.Sort(files)
			Dim s As String
			Dim docName As String
			Dim doc As klDocument
			If (Not IsNothing(files)) Then
				For Each s In files
					docName = System.IO.Path.GetFileNameWithoutExtension(s)
					doc = New klDocument(docName, Me, mCacheType)
					mDocs.Add(doc, doc.Name)
				Next
			End If
			Return
		End If
		' Flexible names are not padded, so directory order can put "Document 10" before "Document
		' 9". Each document is first collected by name, then reinserted in numeric order through a
		' SortedList.
		Dim dirNames() As String = GetDirectories(mFullName, "Document*")
		Dim loadOrder As New Collection
		If (Not IsNothing(dirNames)) Then
			loadOrder = New Collection
			Dim xRef As New SortedList
			Dim docDir As String
			Dim docName As String
			Dim key As String
			Dim n As Integer
			' Build the document collection with directory order
			For Each docDir In dirNames
				docName = System.IO.Path.GetFileName(docDir)
				key = docName.Substring(docName.IndexOf(" ") + 1).Trim
				n = CInt(key)
				Dim doc As New klDocument(docName, Me, CacheStyle.Flexible)
				loadOrder.Add(doc, doc.Name)
				' Keys are padded to six digits so they sort numerically: "000009" comes before
				' "000010". Two folders with the same number, such as "Document 7" and "Document
				' 07", make this Add throw.
				xRef.Add(n.ToString.PadLeft(6, CChar("0")), doc.Name)
			Next
			' Now sort them
			For Each key In xRef.Keys
				Dim doc As klDocument
				doc = CType(loadOrder.Item(xRef.Item(key)), klDocument)
				mDocs.Add(doc, doc.Name)
			Next
		End If
	End Sub

	''' <summary>
	''' Friend-only, so batches outside this assembly are obtained through klCache.
	''' </summary>
	Friend Sub New(ByVal cache As klCache, ByVal name As String, Optional ByVal lock As Boolean = True, Optional ByVal phase As String = "")
		InitializeBatch(cache, name, lock, phase)
	End Sub
End Class
