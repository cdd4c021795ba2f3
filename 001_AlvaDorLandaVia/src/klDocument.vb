' Models one document of a batch as image files on disk plus an INI file of settings, in one of
' two layouts chosen by the cache style. In HighSpeed style the document's page files sit directly
' in the batch folder, named after the document with a "_" and a padded number, beside a
' "name.ini". In Flexible style the document owns a sub-folder of "Page N" images, each with its
' own INI. Page lists are always rebuilt from disk by GetPages, and CreatePage, Clone, Delete and
' Dispose all work on that rebuilt collection. Settings and Position are written straight to the
' INI through the Win32 profile-string calls.
Imports System.IO

<Serializable()> _
Public Class klDocument : Implements IDisposable

#Region " Variables "

#Region " Member Variables "

    Protected mName As String
    Protected mFullName As String
    Protected mBatch As klBatch
    ''' <summary>
    ''' Selects the layout that every path and file scan in this class depends on, so it must be
    ''' fixed before any page work.
    ''' </summary>
    Protected mCacheType As klCache.CacheStyle = klCache.CacheStyle.HighSpeed
    Protected mExtension As String
    ''' <summary>
    ''' Keyed by page name; GetPages replaces it wholesale on every scan.
    ''' </summary>
    Private mPages As New Collection
    Private mPosition As Long

#End Region

#Region " Properties "

    ''' <summary>
    ''' Full path of this document's INI file, set by the constructor; every Setting and Position
    ''' call reads or writes this file.
    ''' </summary>
    Protected iniFile As String

#End Region

#End Region

#Region " Methods and Properties: klDocument "

#Region " Properties: klDocument "

    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

    Public ReadOnly Property FullName() As String
        Get
            Return mFullName
        End Get
    End Property

    ''' <summary>
    ''' Each read rescans the disk through GetPages, so a collection assigned through the setter
    ''' lasts only until the next read.
    ''' </summary>
    Public Property Pages() As Collection
        Get
            GetPages()
            Return mPages
        End Get
        Set(ByVal Value As Collection)
            mPages = Value
        End Set
    End Property

    Public ReadOnly Property Batch() As klBatch
        Get
            Return mBatch
        End Get
    End Property

    ''' <summary>
    ''' Returns "" when the key, section or file is missing, because the default passed is empty;
    ''' values longer than MAX_SIZE characters are cut to the buffer. Both get and set trim the
    ''' value.
    ''' </summary>
    Default Public Property Setting(ByVal section As String, ByVal key As String) As String
        Get

            Dim mbufString As New System.Text.StringBuilder(modUtil.MAX_SIZE)
            Dim default_string As String = ""
            modUtil.GetPrivateProfileString(section, key, default_string, mbufString, modUtil.MAX_SIZE, Me.iniFile)
            Return Trim(mbufString.ToString)

        End Get
        Set(ByVal Value As String)
            Value = Value.Trim
            WritePrivateProfileString(section, key, Value, Me.iniFile)
        End Set
    End Property

    ''' <summary>
    ''' Read from the INI on every call, with "tif" used when the key is empty; the result is also
    ''' cached in mExtension, which the scans use directly.
    ''' </summary>
    Public Property Extension() As String
        Get
            mExtension = Me.Setting("Index", "Extension")
            If mExtension = "" Then mExtension = "tif"
            Return mExtension
        End Get
        Set(ByVal Value As String)
            mExtension = Value
            Me.Setting("Index", "Extension") = Value
        End Set
    End Property

    Public ReadOnly Property CacheStyle() As klCache.CacheStyle
        Get
            Return mCacheType
        End Get
    End Property

    Friend Property CacheType() As klCache.CacheStyle
        Get
            Return mCacheType
        End Get
        Set(ByVal Value As klCache.CacheStyle)
            mCacheType = Value
        End Set
    End Property

#End Region

#Region " Methods: klDocument "

    ''' <summary>
    ''' Works out the next free page number from the files on disk, builds the page (which names its
    ''' file from that number) and registers it in mPages.
    ''' </summary>
    Public Function CreatePage() As klPage

        Dim PageName As String
        Dim pageFiles() As String

        If IsNothing(mPages) Then GetPages()
        If IsNothing(mPages) Then mPages = New Collection

        Dim lastNum As Integer
        Dim oPage As klPage
        Dim pn As Integer

        If mCacheType = klCache.CacheStyle.HighSpeed Then

            ' The padded five-digit numbers in HighSpeed names make this text sort match numeric
            ' order, so the last entry holds the highest page.
            pageFiles = Directory.GetFiles(mFullName, mName & "*" & mExtension)
            Array.Sort(pageFiles)
            If Not IsNothing(pageFiles) Then

                If pageFiles.Length > 0 Then

                    PageName = pageFiles(pageFiles.Length - 1)

                    PageName = System.IO.Path.GetFileNameWithoutExtension(PageName)
                    ' For example "Doc 3_00004" yields "00004", which is 4, so the new page is
                    ' number 5.
                    lastNum = CType(PageName.Substring(PageName.IndexOf("_") + 1), Integer) + 1

                Else

                    lastNum = 1

                End If

            Else

                lastNum = 1

            End If

        Else

            'go through the existing pages, find the last page number.
            pageFiles = Directory.GetFiles(mFullName, "Page*.*" & mExtension & "*")
            ' Flexible page numbers are not padded, so every name is checked for the highest value
            ' instead of relying on sort order.
            If Not IsNothing(pageFiles) Then

                If pageFiles.Length > 0 Then

                    'get the last page number
                    For Each Page As String In pageFiles

                        PageName = System.IO.Path.GetFileNameWithoutExtension(Page)

                        If IsNumeric(PageName.Substring(PageName.IndexOf(" ") + 1)) Then
                            pn = CType(PageName.Substring(PageName.IndexOf(" ")), Integer)
                        End If

                        ' For example files "Page 2" and "Page 7" leave lastNum at 7, and the new
                        ' page becomes 8.
                        If pn > lastNum Then lastNum = pn

                    Next Page

                    lastNum = lastNum + 1

                Else

                    lastNum = 1

                End If

            End If

        End If

        oPage = New klPage(Me, lastNum, Me.mCacheType)

        ' The page name is the key, so a name already present in mPages makes Add throw.
        mPages.Add(oPage, oPage.Name)

        Return oPage

    End Function

    ''' <summary>
    ''' Removes this document's files and its entry in the batch, reporting failure through the
    ''' batch cache's error fields instead of throwing.
    ''' </summary>
    Public Function Delete() As Boolean

        Dim PageName As String
        Try
            If Me.mCacheType = klCache.CacheStyle.HighSpeed Then

                ' In HighSpeed style the batch folder is shared, so only files with this
                ' document's name and "_" prefix are removed, not the folder.
                Dim pageFiles() As String = Directory.GetFiles(mFullName, mName & "_*")
                If Not IsNothing(pageFiles) Then

                    For Each PageName In pageFiles

                        File.Delete(PageName)

                    Next PageName

                End If

                If File.Exists(Me.iniFile) Then
                    File.Delete(Me.iniFile)
                End If

            Else

                ' A Flexible document owns its folder, so the folder and everything in it are
                ' deleted recursively.
                Directory.Delete(mFullName, True)

            End If

            If mBatch.Documents.Contains(Me.Name) Then mBatch.Documents.Remove(Me.Name)

            Return True

        Catch Ex As Exception

            mBatch.mCache.errMessage = Ex.Message
            mBatch.mCache.errDetail = Ex.ToString
            Return False

        End Try

    End Function

    Public Function Clone(ByVal copyMetadata As Boolean) As klDocument

        Dim newDoc As klDocument
        Dim Page As klPage
        newDoc = Me.Batch.CreateDocument()

        ' The new document's position is saved now because copying the INI below overwrites the
        ' Position it was given.
        Dim docpos As Integer = newDoc.Position

        ' Pages are cloned in mPages order, each one through CreatePage on the new document, so
        ' they take consecutive numbers there.
        For Each Page In mPages

            Page.Clone(copyMetadata, newDoc, Page.Position)

        Next

        If copyMetadata = True Then

            ' Overwriting the new document's INI copies all settings, including the source's
            ' Position, which is why docpos is written back afterwards.
            File.Copy(System.IO.Path.Combine(FullName, Name & ".ini"), System.IO.Path.Combine(newDoc.FullName, newDoc.Name & ".ini"), True)
            'also copy the document type
            newDoc.Setting("General", "DocType") = Me.Setting("General", "DocType")
            newDoc.Position = docpos

        End If
        Return newDoc

    End Function

    ''' <summary>
    ''' Fills the two collections in step, both keyed by index name: colIndices holds the names and
    ''' colValues the matching values. On any error both are set to Nothing.
    ''' </summary>
    Public Sub GetIndices(ByRef colIndices As Collection, ByRef colValues As Collection)

        Dim sr As StreamReader = Nothing
        Try
            colIndices = New Collection
            colValues = New Collection

            sr = New StreamReader(iniFile)
            Dim line As String = sr.ReadLine()
            Dim usingIndices As Boolean = False
            ' ReadLine returns Nothing at end of file, which VB compares equal to "", so reading
            ' stops at the first blank line or at the end.
            While line <> ""
                If line.ToUpper = "[INDEX]" Then
                    usingIndices = True
                End If
                ' The flag is never cleared, so every line after the [INDEX] header is considered
                ' until reading stops.
                If usingIndices Then
                    Dim arr As String() = line.Split(CChar("="))
                    ' Only lines with exactly one "=" count; the header itself and values
                    ' containing "=" are skipped.
                    If arr.Length = 2 Then
                        Dim index As String = arr(0)
                        Dim value As String = arr(1)
                        ' The first occurrence of a name wins; Collection keys ignore case, so
                        ' "Foo" and "FOO" count as one.
                        If Not colIndices.Contains(index) Then
                            colIndices.Add(index, index)
                            colValues.Add(value, index)
                        End If
                    End If
                End If
                line = sr.ReadLine
            End While

        Catch Ex As Exception

            mBatch.mCache.errMessage = Ex.Message
            mBatch.mCache.errDetail = Ex.ToString
            colIndices = Nothing
            colValues = Nothing

        Finally
            If Not IsNothing(sr) Then sr.Close()
        End Try

    End Sub

#End Region

#Region " Methods: IDisposable Implementation "

    ' use this routine to free any managed resources and null all object references
    Public Sub Dispose() Implements IDisposable.Dispose

        If Not IsNothing(mPages) Then

            Dim Page As klPage

            ' Disposing a page deletes its image when the file is empty, which clears placeholders
            ' from pages that never received data.
            For Each Page In mPages

                Page.Dispose()

            Next

        End If

        mBatch = Nothing
        mPages = Nothing

    End Sub

#End Region

#Region "Methods: GetPages "

    ''' <summary>
    ''' Rebuilds mPages from the files on disk and returns it, ordered by page number in both
    ''' layouts.
    ''' </summary>
    Public Function GetPages() As Collection

        Dim PageName As String
        Dim pageList() As String
        Dim pageNum As Long
        Dim lowest As Long
        Dim listingNum As Long
        Dim sortKey As String
        Dim page As klPage
        Dim pageNumText As String
        Dim sorted As SortedList

        Dim pages As Collection = Nothing

        mPages = New Collection

        If mCacheType = klCache.CacheStyle.HighSpeed Then

            pageList = Directory.GetFiles(Me.mFullName, mName & "*." & Extension)
            If Not IsNothing(pageList) Then

                lowest = 1
                pageList = Directory.GetFiles(mFullName, mName & "*." & mExtension)
                Array.Sort(pageList)
                If Not IsNothing(pageList) Then

                    For Each PageName In pageList

                        pageNumText = System.IO.Path.GetFileNameWithoutExtension(PageName)

                        ' A name with "_" after its first character is numbered, e.g. "Doc
                        ' 3_00002" becomes "00002" and then page 2.
                        If (pageNumText.IndexOf("_") > 0) Then

                            pageNumText = pageNumText.Replace(mName & "_", "")

                            If IsNumeric(pageNumText) Then

                                pageNum = CType(pageNumText, Integer)
                                page = New klPage(Me, CType(pageNum, Integer), Me.mCacheType)

                                mPages.Add(page, page.Name)

                            End If

                        Else

                            ' A file with no "_" is taken as the document's single page, kept
                            ' under its own full path.
                            page = New klPage(Me, 1, klCache.CacheStyle.HighSpeed, PageName)

                            mPages.Add(page, page.Name)

                            Exit For 'theres only one page in a high speed doc

                        End If

                    Next

                End If

            End If

            Return mPages

        Else

            pageList = Directory.GetFiles(mFullName, "Page*." + mExtension)
            Array.Sort(pageList)

            If Not IsNothing(pageList) Then

                'go get the page numbers, look for missing pages, dups, etc...

                sorted = New SortedList
                pages = New Collection

                listingNum = 1
                For Each PageName In pageList

                    page = New klPage(Me, Me.mCacheType, PageName)

                    ' A stored Position decides order; without one, the page's place in the sorted
                    ' listing is used.
                    If IsNumeric(page.Setting("General", "Position")) Then

                        pageNum = CType(page.Setting("General", "Position"), Long)

                    Else
                        pageNum = listingNum
                    End If

                    ' Padding to six digits keeps text order equal to numeric order, e.g. 12
                    ' becomes "000012".
                    sortKey = pageNum.ToString.PadLeft(6, CChar("0"))

                    lowest = 1

                    ' On a clash the key gets a suffix; two pages at position 3 give "000003" and
                    ' "0000031", which sorts after the first but before "000004".
                    While sorted.ContainsKey(sortKey)

                        If lowest = 1 Then

                            sortKey = sortKey & lowest

                        Else

                            sortKey = sortKey.Substring(0, sortKey.Length - 2) & lowest

                        End If

                    End While

                    pages.Add(page, sortKey)
                    sorted.Add(sortKey, page.FullName)

                    listingNum = listingNum + 1

                Next

                ' Rebuilt in ascending key order, re-keyed by page name, so callers get pages in
                ' position order.
                mPages = New Collection

                For Each sortKey In sorted.Keys
                    page = CType(pages(sortKey), klPage)
                    mPages.Add(page, page.Name)
                Next

                pages = mPages

            End If

            Return pages

        End If

    End Function

#End Region

#Region "Methods: Position "

    ''' <summary>
    ''' Setting the position writes it to the INI at once, creating the file when it does not yet
    ''' exist.
    ''' </summary>
    Friend Property Position() As Long
        Set(ByVal Value As Long)
            mPosition = Value
            WritePrivateProfileString("General", "Position", mPosition.ToString, Me.iniFile)
        End Set
        Get
            Return mPosition
        End Get
    End Property

#End Region

#End Region

#Region " Constructors: klDocument "

    ''' <summary>
    ''' Builds paths from the batch folder; a new document also takes its position from the number
    ''' after the first space in its name.
    ''' </summary>
    Friend Sub New(ByVal name As String, ByVal batch As klBatch, ByVal cacheType As klCache.CacheStyle)

        mName = name
        mBatch = batch
        mCacheType = cacheType

        If cacheType = klCache.CacheStyle.HighSpeed Then

            mFullName = batch.FullName
            ' HighSpeed documents keep their INI in the batch folder, named after the document.
            iniFile = mFullName & mName & ".ini"
            mExtension = Extension

            If Not File.Exists(iniFile) Then
                ' Only a document without an INI gets a position from its name, e.g. "Document 4"
                ' gives 4; an existing INI keeps its stored value.
                If IsNumeric(mName.Substring(mName.IndexOf(" ")).Trim) Then
                    Position = CInt(mName.Substring(mName.IndexOf(" ")).Trim)
                End If
            End If

        Else

            ' A Flexible document lives in its own sub-folder of the batch folder.
            mFullName = batch.FullName & name & "\"
            iniFile = mFullName & name & ".ini"

            If Me.Setting("Index", "Extension") = String.Empty Then
                mExtension = "tif"
            Else
                mExtension = Extension
            End If

            ' A missing folder marks a new document, so it is created and the extension and
            ' position are recorded only then.
            If Not Directory.Exists(mFullName) Then

                Directory.CreateDirectory(mFullName)
                Me.Setting("Index", "Extension") = mExtension

                If IsNumeric(mName.Substring(mName.IndexOf(" ")).Trim) Then
                    Position = CInt(mName.Substring(mName.IndexOf(" ")).Trim)
                End If

            End If

        End If

    End Sub

#End Region

End Class
