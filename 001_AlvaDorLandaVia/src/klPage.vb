' Represents one page image of a klDocument and follows the document's layout. HighSpeed pages are
' files named after the document with "_" and a five-digit number, have no INI of their own and
' report position 0. Flexible pages are "Page N" files whose sibling "Page N.ini" stores
' General/Position, which klDocument.GetPages uses for ordering and Order rewrites across all
' pages. Files named after the page followed by "_" are companions: Clone moves them to the new
' page's name and Delete removes them.
Imports System.IO

<Serializable()> _
Public Class klPage : Implements IDisposable

#Region " Variables "

#Region " Member Variables "

    Private mFullName, mName As String
    Private mPageNum As Long
    Private mDoc As klDocument
    Private mCacheType As klCache.CacheStyle = klCache.CacheStyle.HighSpeed
    Private mPosition As Integer
    ''' <summary>
    ''' Left unset for HighSpeed pages, so INI-based members apply only to Flexible pages.
    ''' </summary>
    Private mINIFile As String

#End Region

#Region " Properties "

#Region " Document "

    Public Property Document() As klDocument
        Get
            Return mDoc
        End Get
        Set(ByVal Value As klDocument)
            mDoc = Value
        End Set
    End Property

#End Region

#Region " FullName "

    Public ReadOnly Property FullName() As String
        Get
            Return mFullName
        End Get
    End Property

#End Region

#Region " Name "

    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

#End Region

    Public ReadOnly Property CacheStyle() As klCache.CacheStyle
        Get
            Return mCacheType
        End Get
    End Property

    ''' <summary>
    ''' Same INI access as klDocument.Setting but against the page's own INI; missing keys read as
    ''' "", and values are trimmed both ways.
    ''' </summary>
    Default Public Property Setting(ByVal section As String, ByVal key As String) As String
        Get

            Dim mbufString As New System.Text.StringBuilder(modUtil.MAX_SIZE)
            Dim default_string As String = ""
            modUtil.GetPrivateProfileString(section, key, default_string, mbufString, modUtil.MAX_SIZE, Me.mINIFile)
            Return Trim(mbufString.ToString)

        End Get
        Set(ByVal Value As String)
            Value = Value.Trim
            WritePrivateProfileString(section, key, Value, Me.mINIFile)
        End Set
    End Property

#End Region

#Region " Friend Properties "

    Friend Property CacheType() As klCache.CacheStyle
        Get
            Return mCacheType
        End Get
        Set(ByVal Value As klCache.CacheStyle)
            mCacheType = Value
        End Set
    End Property

    ''' <summary>
    ''' HighSpeed pages always report 0 and ignore writes; for Flexible pages an empty or
    ''' non-numeric stored value makes Parse throw.
    ''' </summary>
    Public Property Position() As Integer
        Get
            If Me.mCacheType = klCache.CacheStyle.HighSpeed Then
                Return 0
            Else
                mPosition = Integer.Parse(Me.Setting("General", "Position"))
                Return mPosition
            End If
        End Get
        Set(ByVal Value As Integer)
            If Me.mCacheType = klCache.CacheStyle.Flexible Then
                mPosition = Value
                Me.Setting("General", "Position") = Value.ToString
            End If
        End Set
    End Property

#End Region

#End Region

#Region " Methods and Properties: klPage "

#Region " Methods: klPage.Friends "

    Friend Sub SetDocument(ByVal document As klDocument)
        mDoc = document
    End Sub

#End Region

#Region " Methods: klPage "

    ''' <summary>
    ''' Companions are deleted first, each failure ignored, then the image and INI; only the second
    ''' stage reports errors, through the batch cache.
    ''' </summary>
    Public Function Delete() As Boolean
        Try

            Dim companions() As String = Nothing

            ' Companions are looked up in the document's folder, which for HighSpeed pages is the
            ' batch folder.
            companions = Directory.GetFiles(Document.FullName, Name + "_*", SearchOption.TopDirectoryOnly)

            If Not IsNothing(companions) Then

                For Each companion As String In companions

                    Try

                        File.Delete(companion)

                    Catch

                    End Try

                Next

            End If

        Catch

        End Try


        Try

            ' File.Exists is False for a null path, so HighSpeed pages, which have no INI path,
            ' skip the INI deletion.
            If File.Exists(mFullName) Then

                File.Delete(mFullName)

                If File.Exists(mINIFile) Then

                    File.Delete(mINIFile)

                End If

                If mDoc.Pages.Contains(Name) Then mDoc.Pages.Remove(Name)

                Return True

            Else

                If File.Exists(mINIFile) Then

                    File.Delete(mINIFile)

                End If

                If mDoc.Pages.Contains(mName) Then mDoc.Pages.Remove(mName)

                Return True

            End If
        Catch Ex As Exception

            mDoc.Batch.Cache.errMessage = Ex.Message

            Return False

        End Try

    End Function

    Public Function Clone(ByVal copyMetadata As Boolean, ByVal inputDoc As klDocument, ByVal newPos As Integer) As klPage

        ' CreatePage gives the copy the next free number in the target document, which need not
        ' match this page's number.
        Dim newPage As klPage = inputDoc.CreatePage()
        Dim newName As String
        Dim fileName As String

        ' The source image overwrites the new page's file, including the empty placeholder a
        ' HighSpeed page creates.
        File.Copy(Me.FullName, newPage.FullName, True)

        If copyMetadata And mCacheType = klCache.CacheStyle.Flexible Then
            'copy the ini file too; a HighSpeed page has none, its document's ini holds its data

            File.Copy(Me.FullName.Substring(0, Me.FullName.LastIndexOf(".") + 1) & "ini", newPage.FullName.Substring(0, newPage.FullName.LastIndexOf(".") + 1) & "ini", True)
            ' Set after the INI copy because the copied file carries the source page's position.
            newPage.Position = newPos

        End If

        Dim companions() As String = Nothing

        companions = Directory.GetFiles(Document.FullName, Name + "_*", SearchOption.TopDirectoryOnly)

        If Not IsNothing(companions) Then

            For Each fileName In companions

                Try

                    ' For example "Page 2_note.txt" becomes "Page 5_note.txt" when the copy is
                    ' page 5.
                    newName = System.IO.Path.GetFileName(fileName).Replace(Name + "_", newPage.Name + "_")
                    Dim newPath As String = System.IO.Path.Combine(inputDoc.FullName, newName)
                    File.Copy(fileName, newPath, True)
                    ' Companions are moved, not copied: the source file is deleted after copying,
                    ' and a failure skips that file only.
                    File.Delete(fileName)

                Catch ex As Exception

                End Try

            Next

        End If
        Return newPage

    End Function

#End Region

#Region " Methods: IDisposable Implementation "

    ' use this routine to free any managed resources and null all object references
    Public Sub Dispose() Implements IDisposable.Dispose

        Dim info As FileInfo

        If File.Exists(mFullName) Then

            info = New FileInfo(mFullName)
            Try

                ' An empty image is a placeholder from the constructor that never got data, so it
                ' is removed on disposal.
                If info.Length = 0 Then

                    File.Delete(mFullName)

                End If

            Catch ex As Exception


            End Try

        End If

        mDoc = Nothing
        info = Nothing

    End Sub

#End Region

#Region " Methods: Order and Position "

    ''' <summary>
    ''' Moves this page to newPosition and renumbers the other Flexible pages around it, keeping
    ''' their order; errors go to the batch cache.
    ''' </summary>
    Sub Order(ByVal newPosition As Integer)

        Dim pg As klPage = Nothing

        Try

            ' Exit Try still runs the Finally block; HighSpeed pages have no stored positions to
            ' reorder.
            If mCacheType = klCache.CacheStyle.HighSpeed Then

                Exit Try

            End If

            ' Pages rebuilds from disk sorted by position, so the other pages are renumbered in
            ' their current order.
            Dim pages As Collection = mDoc.Pages
            Dim currentPosition As Integer = 1

            For Each pg In pages

                ' Skips the target slot; with A, B, C at 1, 2, 3 and C moved to 1, A becomes 2, B
                ' 3 and C 1.
                If currentPosition = newPosition Then

                    currentPosition += 1

                End If

                If Not pg.Name = Name Then

                    pg.Position = currentPosition
                    currentPosition += 1

                End If

            Next

            Position = newPosition

        Catch ex As Exception

            mDoc.Batch.Cache.errMessage = ex.Message

        Finally

            pg = Nothing

        End Try

    End Sub

#End Region

#End Region

#Region " Constructors: klPage "

    ''' <summary>
    ''' Builds the file name from the page number; a new Flexible page records its number as its
    ''' position.
    ''' </summary>
    Friend Sub New(ByVal document As klDocument, ByVal pageNum As Integer, ByVal cacheType As klCache.CacheStyle)

        Dim mstream As FileStream = Nothing

        mDoc = document
        mPageNum = pageNum
        mCacheType = cacheType

        If (cacheType = klCache.CacheStyle.HighSpeed) Then

            ' Five-digit padding, e.g. page 7 of "Doc 1" is "Doc 1_00007.tif", so file names sort
            ' in numeric order.
            mFullName = mDoc.FullName & mDoc.Name & "_" & pageNum.ToString.PadLeft(5, CChar("0")) & "." & mDoc.Extension

        Else

            mFullName = mDoc.FullName & "Page " & pageNum.ToString & "." & mDoc.Extension
            mINIFile = System.IO.Path.ChangeExtension(mFullName, "ini")
            ' Only a missing INI is initialised, so reopening an existing page keeps its stored
            ' position.
            If Not File.Exists(mINIFile) Then
                Me.Position = pageNum
            End If

        End If

        If cacheType = klCache.CacheStyle.HighSpeed Then

            Try

                ' Creates an empty placeholder for a new page so later scans count this page number;
                ' an existing image is kept. A creation failure is ignored.
                If Not File.Exists(FullName) Then mstream = System.IO.File.Create(FullName)

            Catch Ex As Exception
            Finally

                If Not IsNothing(mstream) Then

                    mstream.Close()

                End If

            End Try

        End If

        mName = System.IO.Path.GetFileNameWithoutExtension(mFullName)

    End Sub

    ''' <summary>
    ''' Takes an explicit path, used for a HighSpeed document's single unnumbered file.
    ''' </summary>
    Friend Sub New(ByVal document As klDocument, ByVal pageNum As Integer, ByVal cacheType As klCache.CacheStyle, ByVal fullName As String)

        mDoc = document
        mPageNum = pageNum
        mCacheType = cacheType

        If (cacheType = klCache.CacheStyle.HighSpeed) Then

            mFullName = fullName

        Else

            mFullName = fullName
            mINIFile = mDoc.FullName & "Page " & pageNum.ToString & ".ini"

        End If
        ' The name comes from the number, not the file name, so it can differ from the file on
        ' disk.
        mName = "Page " & pageNum.ToString

    End Sub

    ''' <summary>
    ''' Opens an existing Flexible page file and reads its number from the INI, falling back to the
    ''' file name.
    ''' </summary>
    Friend Sub New(ByVal document As klDocument, ByVal cacheType As klCache.CacheStyle, ByVal fullName As String)

        mDoc = document
        mCacheType = cacheType

        If (cacheType = klCache.CacheStyle.HighSpeed) Then

            Throw New Exception("Overload failed for HighSpeed cache type.")

        End If

        mFullName = fullName
        mINIFile = System.IO.Path.ChangeExtension(mFullName, "ini")
        If File.Exists(mINIFile) Then
            ' Val yields 0 for a missing or non-numeric value, which triggers the fallback below.
            mPageNum = Val(Me.Setting("General", "Position"))
        End If
        mName = System.IO.Path.GetFileNameWithoutExtension(mFullName)
        If mPageNum = 0 Then
            Dim stNum As String = Replace(mName, "Page ", "")
            If Not IsNumeric(stNum) Then
                ' A suffix in brackets is dropped, e.g. "Page 7(2)" becomes "7"; a name that stays
                ' non-numeric gives 1.
                If stNum.IndexOf("(") > -1 Then
                    stNum = stNum.Substring(0, stNum.IndexOf("("))
                End If
            End If
            If Not IsNumeric(stNum) Then
                mPageNum = 1
            Else

                mPageNum = CInt(stNum)
            End If

            ' The derived number is stored so later reads and GetPages ordering use it.
            Me.Setting("General", "Position") = mPageNum.ToString

        End If

    End Sub

#End Region

End Class
