' Keeps an in-memory catalogue of audio, video and photo files and answers browse queries over it:
' listing albums, artists, genres, titles and years, letter indexes, and per-album and per-artist
' counts. MediaWatcher loads the catalogue from disk or builds it by walking the configured
' folders, and then rescans on a fixed interval. Every entry is created or refreshed through Add,
' which sets the dirty flag that MediaSaver polls so it can persist changes between scans. Audio
' entries take their fields from tags, and cover images and thumbnails are written under
' WWWRoot\mediaimages, named by item key. Video thumbnails come from frames grabbed by an external
' player process.
Imports Microsoft.VisualBasic.Strings
Imports System
Imports System.Threading
Imports System.Diagnostics
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports HundredMilesSoftware.UltraID3Lib
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Xml
Imports System.Xml.XPath


''' <summary>
''' MediaWatcher and MediaSaver loop forever and never return, so each must run on its own thread.
''' The query methods read colFoundMedia while those loops may be replacing or pruning it.
''' </summary>
Public Class MediaCollection

    ''' <summary>
    ''' MediaItem entries keyed by the hash that Add computes from the full file path. All lookups
    ''' by key go through this collection. At startup it may be replaced wholesale by the
    ''' deserialized file.
    ''' </summary>
    Public colFoundMedia As New Collection
    ''' <summary>
    ''' Matched with Collection.Contains, which tests keys rather than values, so extensions must be
    ''' added as keys in lower case with the leading dot, for example ".mp3".
    ''' </summary>
    Public colAudioMediaTypes As New Collection
    ''' <summary>
    ''' Same keying rule as the audio types: the lower-case extension with its dot is the key.
    ''' </summary>
    Public colVideoMediaTypes As New Collection
    ''' <summary>
    ''' Same keying rule: lower-case extension with its dot as the key, tested against
    ''' FileSystemInfo.Extension.
    ''' </summary>
    Public colPhotoTypes As New Collection
    ''' <summary>
    ''' Root folder paths. Each is walked recursively on every scan, after all photo roots have been
    ''' walked.
    ''' </summary>
    Public colMediaDirectories As New Collection
    ''' <summary>
    ''' Root folder paths for photos, walked recursively before the media roots on each scan.
    ''' </summary>
    Public colPhotoDirectories As New Collection

    ''' <summary>
    ''' True for the whole of a MediaWatcher pass, persisting included; MediaSaver skips its save
    ''' while it is set.
    ''' </summary>
    Public bMediaCollectionBuilding As Boolean = False
    ''' <summary>
    ''' Reset to zero at the start of each pass and incremented once for every file whose extension
    ''' matches one of the three type collections.
    ''' </summary>
    Public lScanCounter As Long
    ''' <summary>
    ''' Set by every Add and SaveMediaImage call. Only a PersistCollection call that fully succeeds
    ''' clears it.
    ''' </summary>
    Public bCollectionDirty As Boolean = False

    ''' <summary>
    ''' sType is upper-cased before comparing, so stored Type values must be upper case, as the
    ''' "AUDIO", "VIDEO" and "PHOTO" passed to Add are. Every query here also skips items whose
    ''' ItemAvailable flag the last scan cleared.
    ''' </summary>
    Public Function GetItemCountByType(ByVal sType As String) As Long
        Dim lCount As Long

        sType = sType.ToUpper()
        With Me
            Dim oMediaItem As MediaItem
            For Each oMediaItem In .colFoundMedia
                If oMediaItem.ItemAvailable = True AndAlso oMediaItem.Type = sType Then lCount = lCount + 1
            Next
        End With
        Return lCount
    End Function

    ''' <summary>
    ''' Returns one representative MediaItem per distinct album name, sorted by name. The caller
    ''' reads the album from that item. The filter takes an empty string for all, "OTHER" for names
    ''' not starting with A–Z, or a prefix.
    ''' </summary>
    Public Function GetAlbums(ByVal sType As String, ByVal sAlbumStartsWithFilter As String) As ArrayList
        Dim colTemp As New ArrayList
        Dim colAlbums As New ArrayList
        Dim colAlbumNames As New ArrayList

        sType = sType.ToUpper()
        sAlbumStartsWithFilter = sAlbumStartsWithFilter.ToUpper

        Dim sAlbumsKey As String
        With Me
            Dim oMediaItem As MediaItem
            For Each oMediaItem In .colFoundMedia
                If oMediaItem.ItemAvailable = True AndAlso oMediaItem.Type = sType AndAlso oMediaItem.Album <> "" Then
                    ' The album text leads the string so that sorting orders by album. The key
                    ' follows so the item can be found again after the sort.
                    sAlbumsKey = oMediaItem.Album & "<DELIM>" & oMediaItem.Key
                    If sAlbumStartsWithFilter = "" Then
                        ' Dedupes on the exact album text, so the first item met stands for its
                        ' album. ArrayList.Contains is case-sensitive, so "Abbey Road" and "ABBEY
                        ' ROAD" are listed separately.
                        If colAlbumNames.Contains(oMediaItem.Album) = False Then
                            colAlbumNames.Add(oMediaItem.Album)
                            colTemp.Add(sAlbumsKey)
                        End If
                    ElseIf sAlbumStartsWithFilter = "OTHER" Then
                        Dim sFirstCharacter As String = ""
                        sFirstCharacter = oMediaItem.Album.ToUpper.Substring(0, 1)

                        ' Codes 65–90 are A–Z after upper-casing. For example "2 Tone" gives '2'
                        ' (code 50) and is kept, while "blue" gives 'B' (66) and is skipped.
                        If Asc(sFirstCharacter) < 65 Or Asc(sFirstCharacter) > 90 Then
                            If colAlbumNames.Contains(oMediaItem.Album) = False Then
                                colAlbumNames.Add(oMediaItem.Album)
                                colTemp.Add(sAlbumsKey)
                            End If
                        End If
                    Else
                        ' Both sides are upper case, so a filter of "b" matches "Blue Train" and
                        ' "blur" alike.
                        If oMediaItem.Album.ToUpper.StartsWith(sAlbumStartsWithFilter) Then
                            If colAlbumNames.Contains(oMediaItem.Album) = False Then
                                colAlbumNames.Add(oMediaItem.Album)
                                colTemp.Add(sAlbumsKey)
                            End If
                        End If
                    End If
                End If
            Next
        End With

        ' The default comparer orders by the album text first. The appended keys never decide the
        ' order, because each album name occurs only once.
        colTemp.Sort()

        Dim sTempAlbum As String
        Dim sAlbumString() As String
        For Each sTempAlbum In colTemp
            ' Element 1 is the item key, provided the album text itself holds no delimiter text.
            sAlbumString = Split(sTempAlbum, "<DELIM>", , CompareMethod.Text)
            ' An item is looked up by key here, so an entry removed between the loop and this line
            ' would raise.
            colAlbums.Add(colFoundMedia.Item(sAlbumString(1)))
        Next

        Return colAlbums
    End Function

    ''' <summary>
    ''' Same scheme as GetAlbums: one representative item per distinct artist, with the same empty,
    ''' "OTHER" and prefix filter rules.
    ''' </summary>
    Public Function GetArtists(ByVal sType As String, ByVal sArtistStartsWithFilter As String) As ArrayList
        Dim colTemp As New ArrayList
        Dim colArtists As New ArrayList
        Dim colArtistNames As New ArrayList

        sType = sType.ToUpper()
        sArtistStartsWithFilter = sArtistStartsWithFilter.ToUpper

        Dim sArtistsKey As String
        With Me
            Dim oMediaItem As MediaItem
            For Each oMediaItem In .colFoundMedia
                If oMediaItem.ItemAvailable = True AndAlso oMediaItem.Type = sType AndAlso oMediaItem.Artist <> "" Then
                    ' Artist text first so the sort orders by artist; the key is kept so the item
                    ' can be found after the split.
                    sArtistsKey = oMediaItem.Artist & "<DELIM>" & oMediaItem.Key
                    If sArtistStartsWithFilter = "" Then
                        ' The first item met for an artist is the one returned, and artists
                        ' differing only in case stay separate.
                        If colArtistNames.Contains(oMediaItem.Artist) = False Then
                            colArtistNames.Add(oMediaItem.Artist)
                            colTemp.Add(sArtistsKey)
                        End If
                    ElseIf sArtistStartsWithFilter = "OTHER" Then
                        Dim sFirstCharacter As String = ""
                        sFirstCharacter = oMediaItem.Artist.ToUpper.Substring(0, 1)

                        ' Keeps artists whose upper-cased first character is outside A–Z (codes
                        ' 65–90), such as digits, punctuation or accented letters.
                        If Asc(sFirstCharacter) < 65 Or Asc(sFirstCharacter) > 90 Then
                            If colArtistNames.Contains(oMediaItem.Artist) = False Then
                                colArtistNames.Add(oMediaItem.Artist)
                                colTemp.Add(sArtistsKey)
                            End If
                        End If
                    Else
                        ' Case-insensitive prefix match, because both the filter and the artist
                        ' are upper-cased.
                        If oMediaItem.Artist.ToUpper.StartsWith(sArtistStartsWithFilter) Then
                            If colArtistNames.Contains(oMediaItem.Artist) = False Then
                                colArtistNames.Add(oMediaItem.Artist)
                                colTemp.Add(sArtistsKey)
                            End If
                        End If
                    End If
                End If
            Next
        End With

        ' Orders by artist name; the key suffix never breaks ties because the names are already
        ' distinct.
        colTemp.Sort()

        Dim sTempArtist As String
        Dim sArtistString() As String
        For Each sTempArtist In colTemp
            ' Element 1 of the split is the item key.
            sArtistString = Split(sTempArtist, "<DELIM>", , CompareMethod.Text)
            colArtists.Add(colFoundMedia.Item(sArtistString(1)))
        Next

        Return colArtists
    End Function

    ''' <summary>
    ''' Builds the distinct upper-cased first letters of genres for one type, sorted, for use as a
    ''' letter index. Genres "rock", "Rap" and "Jazz" give J and R. Items with no genre contribute
    ''' nothing.
    ''' </summary>
    Public Function GetGenreStartsWithCharacters(ByVal sType As String) As ArrayList
        Dim colGenres As New ArrayList
        Dim sGenre As String

        sType = sType.ToUpper()
        With Me
            Dim oMediaItem As MediaItem
            For Each oMediaItem In .colFoundMedia
                If oMediaItem.ItemAvailable = True AndAlso oMediaItem.Type = sType Then
                    sGenre = oMediaItem.Genre
                    If sGenre <> "" Then
                        ' Only the first character is kept, upper-cased, so "rock" and "Rock" fall
                        ' into the same letter.
                        sGenre = sGenre.ToUpper.Substring(0, 1)
                        If colGenres.Contains(sGenre) = False Then
                            colGenres.Add(sGenre)
                        End If
                    End If
                End If
            Next
        End With

        colGenres.Sort()
        Return colGenres
    End Function

    ''' <summary>
    ''' Distinct upper-cased first characters of album names, sorted. Digits and symbols come back
    ''' as they are, for example '2'; they are not folded into an "OTHER" entry.
    ''' </summary>
    Public Function GetAlbumStartsWithCharacters(ByVal sType As String) As ArrayList
        Dim colAlbumStartCharacters As New ArrayList
        Dim sAlbum As String

        sType = sType.ToUpper()
        With Me
            Dim oMediaItem As MediaItem
            For Each oMediaItem In .colFoundMedia
                If oMediaItem.ItemAvailable = True AndAlso oMediaItem.Type = sType Then
                    sAlbum = oMediaItem.Album
                    If sAlbum <> "" Then
                        sAlbum = sAlbum.ToUpper.Substring(0, 1)
                        If colAlbumStartCharacters.Contains(sAlbum) = False Then
                            colAlbumStartCharacters.Add(sAlbum)
                        End If
                    End If
                End If
            Next
        End With

        colAlbumStartCharacters.Sort()
        Return colAlbumStartCharacters
    End Function

    ''' <summary>
    ''' Counts available items of the type whose album equals sAlbum exactly, case included. Passing
    ''' "" counts the items that have no album.
    ''' </summary>
    Public Function GetAlbumItemCount(ByVal sType As String, ByVal sAlbum As String) As Long
        Dim lItemCount As Long = 0

        sType = sType.ToUpper()
        With Me
            Dim oMediaItem As MediaItem
            For Each oMediaItem In .colFoundMedia
                If oMediaItem.ItemAvailable = True AndAlso oMediaItem.Type = sType Then
                    If sAlbum = oMediaItem.Album Then
                        lItemCount = lItemCount + 1
                    End If
                End If
            Next
        End With

        Return lItemCount
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match on artist among the available items of the type. An empty
    ''' sArtist counts the items with no artist.
    ''' </summary>
    Public Function GetArtistItemCount(ByVal sType As String, ByVal sArtist As String) As Long
        Dim lItemCount As Long = 0

        sType = sType.ToUpper()
        With Me
            Dim oMediaItem As MediaItem
            For Each oMediaItem In .colFoundMedia
                If oMediaItem.ItemAvailable = True AndAlso oMediaItem.Type = sType Then
                    If sArtist = oMediaItem.Artist Then lItemCount = lItemCount + 1
                End If
            Next
        End With

        Return lItemCount
    End Function

    ''' <summary>
    ''' Distinct upper-cased first characters of artist names for one type, sorted. Empty artists
    ''' are skipped.
    ''' </summary>
    Public Function GetArtistStartsWithCharacters(ByVal sType As String) As ArrayList
        Dim colArtistStartCharacters As New ArrayList
        Dim sArtist As String

        sType = sType.ToUpper()
        With Me
            Dim oMediaItem As MediaItem
            For Each oMediaItem In .colFoundMedia
                If oMediaItem.ItemAvailable = True AndAlso oMediaItem.Type = sType Then
                    sArtist = oMediaItem.Artist
                    If sArtist <> "" Then
                        sArtist = sArtist.ToUpper.Substring(0, 1)
                        If colArtistStartCharacters.Contains(sArtist) = False Then colArtistStartCharacters.Add(sArtist)
                    End If
                End If
            Next
        End With

        colArtistStartCharacters.Sort()
        Return colArtistStartCharacters
    End Function

    ''' <summary>
    ''' Distinct upper-cased first characters of titles for one type, sorted, for the title letter
    ''' index.
    ''' </summary>
    Public Function GetTitleStartsWithCharacters(ByVal sType As String) As ArrayList
        Dim colTitleStartCharacters As New ArrayList
        Dim sTitle As String

        sType = sType.ToUpper()
        With Me
            Dim oMediaItem As MediaItem
            For Each oMediaItem In .colFoundMedia
                If oMediaItem.ItemAvailable = True AndAlso oMediaItem.Type = sType Then
                    sTitle = oMediaItem.Title
                    If sTitle <> "" Then
                        sTitle = sTitle.ToUpper.Substring(0, 1)
                        If colTitleStartCharacters.Contains(sTitle) = False Then colTitleStartCharacters.Add(sTitle)
                    End If
                End If
            Next
        End With

        colTitleStartCharacters.Sort()
        Return colTitleStartCharacters
    End Function

    ''' <summary>
    ''' Returns the available items of a type that pass all filters, sorted by title. An empty
    ''' filter is ignored. Artist, genre, album and year must match exactly and case-sensitively.
    ''' The search text is upper-cased and looked for in five fields. The title filter follows the
    ''' same empty, "OTHER" and prefix rules as the album and artist lists.
    ''' </summary>
    Public Function GetTitles(ByVal sType As String, _
                              ByVal sGenreFilter As String, _
                              ByVal sArtistFilter As String, _
                              ByVal sAlbumFilter As String, _
                              ByVal sTitleStartsWithFilter As String, _
                              ByVal sSearchFilter As String, _
                              ByVal sYearFilter As String) As ArrayList

        Dim colTitlesWithKeys As New ArrayList
        Dim colTitles As New ArrayList
        Dim sFirstCharacter As String = ""

        sType = sType.ToUpper()
        sTitleStartsWithFilter = sTitleStartsWithFilter.ToUpper
        sSearchFilter = sSearchFilter.ToUpper

        With Me
            Dim sTitleKey As String
            Dim oMediaItem As MediaItem
            For Each oMediaItem In .colFoundMedia
                ' Each parenthesised term is true when its filter is empty. VB's Or evaluates both
                ' sides, but neither side can fail here.
                If oMediaItem.ItemAvailable = True AndAlso _
                    oMediaItem.Type = sType AndAlso _
                    ((sArtistFilter = "") Or (sArtistFilter = oMediaItem.Artist)) AndAlso _
                    ((sGenreFilter = "") Or (sGenreFilter = oMediaItem.Genre)) AndAlso _
                    ((sAlbumFilter = "") Or (sAlbumFilter = oMediaItem.Album)) AndAlso _
                    ((sYearFilter = "") Or (sYearFilter = oMediaItem.Year)) AndAlso _
                    ((sSearchFilter = "") Or _
                     (InStr(" " & oMediaItem.Title.ToUpper & " ", sSearchFilter) > 0) Or _
                     (InStr(" " & oMediaItem.Album.ToUpper & " ", sSearchFilter) > 0) Or _
                     (InStr(" " & oMediaItem.Artist.ToUpper & " ", sSearchFilter) > 0) Or _
                     (InStr(" " & oMediaItem.Year.ToUpper & " ", sSearchFilter) > 0) Or _
                     (InStr(" " & oMediaItem.Genre.ToUpper & " ", sSearchFilter) > 0) _
                    ) Then

                    ' The key is part of the string, so different items with the same title are
                    ' all kept. Only the same item appearing twice would be dropped.
                    sTitleKey = oMediaItem.Title & "<DELIM>" & oMediaItem.Key
                    If sTitleStartsWithFilter = "" Then
                        If colTitles.Contains(sTitleKey) = False Then
                            colTitles.Add(sTitleKey)
                        End If
                    ElseIf sTitleStartsWithFilter = "OTHER" Then
                        sFirstCharacter = ""
                        sFirstCharacter = oMediaItem.Title.ToUpper.Substring(0, 1)

                        ' Titles whose upper-cased first character lies outside A–Z (65–90) fall
                        ' in the "OTHER" bucket.
                        If Asc(sFirstCharacter) < 65 Or Asc(sFirstCharacter) > 90 Then
                            If colTitles.Contains(sTitleKey) = False Then
                                colTitles.Add(sTitleKey)
                            End If
                        End If
                    Else
                        ' Case-insensitive prefix test against the upper-cased title.
                        If oMediaItem.Title.ToUpper.StartsWith(sTitleStartsWithFilter) Then
                            If colTitles.Contains(sTitleKey) = False Then
                                colTitles.Add(sTitleKey)
                            End If
                        End If
                    End If
                End If
            Next
        End With

        ' Sorts by title text, then by key where titles are equal, because the whole string is
        ' compared.
        colTitles.Sort()

        Dim sTempTitle As String
        Dim sTitleString() As String
        For Each sTempTitle In colTitles
            sTitleString = Split(sTempTitle, "<DELIM>", , CompareMethod.Text)
            ' Element 1 is the item key, which is valid while the title holds no delimiter text.
            colTitlesWithKeys.Add(colFoundMedia.Item(sTitleString(1)))
        Next

        Return colTitlesWithKeys
    End Function

    ''' <summary>
    ''' Returns distinct genre strings rather than items, sorted. With no filter an empty genre is
    ''' included as "", so items without a genre still have a bucket.
    ''' </summary>
    Public Function GetGenres(ByVal sType As String, ByVal sGenreStartsWithFilter As String) As ArrayList
        Dim colGenres As New ArrayList
        Dim sFirstCharacter As String = ""

        sType = sType.ToUpper()
        sGenreStartsWithFilter = sGenreStartsWithFilter.ToUpper

        With Me
            Dim sGenre As String
            Dim oMediaItem As MediaItem
            For Each oMediaItem In .colFoundMedia
                If oMediaItem.ItemAvailable = True AndAlso oMediaItem.Type = sType Then

                    sGenre = oMediaItem.Genre

                    If sGenreStartsWithFilter = "" Then
                        If colGenres.Contains(sGenre) = False Then
                            colGenres.Add(sGenre)
                        End If
                    ElseIf sGenreStartsWithFilter = "OTHER" AndAlso sGenre <> "" Then
                        sFirstCharacter = ""
                        sFirstCharacter = oMediaItem.Genre.ToUpper.Substring(0, 1)

                        If Asc(sFirstCharacter) < 65 Or Asc(sFirstCharacter) > 90 Then
                            If colGenres.Contains(sGenre) = False Then
                                colGenres.Add(sGenre)
                            End If
                        End If
                    Else
                        ' Case-insensitive prefix match; the stored genre is still added in its
                        ' original case.
                        If oMediaItem.Genre.ToUpper.StartsWith(sGenreStartsWithFilter) Then
                            If colGenres.Contains(sGenre) = False Then
                                colGenres.Add(sGenre)
                            End If
                        End If
                    End If
                End If
            Next
        End With

        colGenres.Sort()
        Return colGenres
    End Function

    ''' <summary>
    ''' Lists the available items of a type that have a year, ordered by year and then title. A
    ''' non-empty sYearFilter keeps one exact year only.
    ''' </summary>
    Public Function GetTitlesByYear(ByVal sType As String, _
                                    ByVal sYearFilter As String) As ArrayList

        Dim colTitlesWithYearSortPlusKeys As New ArrayList
        Dim colTitlesWithKeys As New ArrayList

        sType = sType.ToUpper()

        With Me
            Dim oMediaItem As MediaItem
            For Each oMediaItem In .colFoundMedia
                If oMediaItem.ItemAvailable = True AndAlso _
                    oMediaItem.Type = sType AndAlso _
                    (oMediaItem.Year <> "") AndAlso ((sYearFilter = "") Or (sYearFilter = oMediaItem.Year)) _
                    Then
                    ' Year, title and key are joined so one string sort orders by year, then
                    ' title, and still carries the key.
                    Dim sTitleForSort As String = oMediaItem.Year & "<DELIM>" & oMediaItem.Title & "<DELIM>" & oMediaItem.Key
                    If colTitlesWithYearSortPlusKeys.Contains(sTitleForSort) = False Then
                        colTitlesWithYearSortPlusKeys.Add(sTitleForSort)
                    End If
                End If
            Next
        End With

        ' Years sort as text: "1999" comes before "2005", but a year written with fewer digits
        ' would sort out of numeric order.
        colTitlesWithYearSortPlusKeys.Sort()

        Dim sTempTitle As String
        Dim sTitleString() As String
        For Each sTempTitle In colTitlesWithYearSortPlusKeys
            sTitleString = Split(sTempTitle, "<DELIM>", , CompareMethod.Text)
            ' Element 2 is the key, the third field of the year, title and key string.
            colTitlesWithKeys.Add(colFoundMedia.Item(sTitleString(2)))
        Next

        Return colTitlesWithKeys
    End Function

    ''' <summary>
    ''' Distinct non-empty year strings for one type, in text order, compared exactly.
    ''' </summary>
    Public Function GetYearsList(ByVal sType As String) As ArrayList
        Dim colYears As New ArrayList
        Dim sYear As String

        sType = sType.ToUpper()
        With Me
            Dim oMediaItem As MediaItem
            For Each oMediaItem In .colFoundMedia
                If oMediaItem.ItemAvailable = True AndAlso oMediaItem.Type = sType AndAlso oMediaItem.Year <> "" Then
                    sYear = oMediaItem.Year
                    If colYears.Contains(sYear) = False Then
                        colYears.Add(sYear)
                    End If
                End If
            Next
        End With

        colYears.Sort()
        Return colYears
    End Function

    ''' <summary>
    ''' Collection.Item raises when the key is absent, so callers must know the key exists. The two
    ''' getters below turn a missing key into "" instead.
    ''' </summary>
    Public Function GetMediaItemByKey(ByVal sKey As String) As MediaItem
        With Me
            Dim oMediaItem As MediaItem
            oMediaItem = .colFoundMedia.Item(sKey)
            Return oMediaItem
        End With
    End Function

    ''' <summary>
    ''' Returns "" for an unknown key. The tag and art writers below use "" as their signal to do
    ''' nothing.
    ''' </summary>
    Public Function GetFilespecByKey(ByVal sKey As String) As String
        Dim sTempFilespec As String = ""

        With Me
            Try
                sTempFilespec = .colFoundMedia.Item(sKey).Filespec
            Catch ex As Exception
            End Try
        End With

        Return sTempFilespec
    End Function

    ''' <summary>
    ''' Returns "" when the key is unknown, because the failed lookup is swallowed.
    ''' </summary>
    Public Function GetTitleByKey(ByVal sKey As String) As String
        Dim sTempTitle As String = ""

        With Me
            Try
                sTempTitle = .colFoundMedia.Item(sKey).Title
            Catch ex As Exception
            End Try
        End With

        Return sTempTitle
    End Function

    ''' <summary>
    ''' Endless scan loop for its own thread. The first pass loads the catalogue from
    ''' mediacollection.bin and only walks the folders if that load fails. Every later pass walks
    ''' all roots with forced image refresh, marks what was seen, prunes stale entries, persists,
    ''' and sleeps.
    ''' </summary>
    Public Sub MediaWatcher()
        Dim bInitialLoad As Boolean = True
        Dim bInitialLoadSucceeded As Boolean
        ' Stays True unless the first pass's load fails. That failure is what routes the first
        ' pass into a full scan.
        Dim bDeserializeSucceeded As Boolean = True
        Dim oFilestream As FileStream
        While True

            bMediaCollectionBuilding = True
            lScanCounter = 0
            Dim dStartScan As DateTime = Now()
            bInitialLoadSucceeded = False

            If bInitialLoad = True Then
                Try
                    ' OpenOrCreate makes an empty file when none exists. Deserializing that
                    ' throws, which routes the first pass into a full scan.
                    oFilestream = New FileStream(Directory.GetCurrentDirectory & "\mediacollection.bin", FileMode.OpenOrCreate)
                    Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                    ' On success the whole collection is replaced, keys and availability flags
                    ' included, as they were last saved.
                    Me.colFoundMedia = CType(formatter.Deserialize(oFilestream), Collection)
                Catch ex As Exception
                    bDeserializeSucceeded = False
                End Try

                ' Runs even if opening failed; closing a stream that was never opened raises, and
                ' that is swallowed.
                Try
                    oFilestream.Close()
                Catch ex As Exception
                End Try

                ' After a successful load the first pass does no scan and no availability or prune
                ' step. The loaded flags are used until the next pass.
                If Not bDeserializeSucceeded Then
                    Dim sTemp As String
                    For Each sTemp In Me.colPhotoDirectories
                        ' On the first pass existing image files on disk are reused (force flag
                        ' False), which keeps an initial build from regenerating every image.
                        RecursiveFilePhotoSearch(sTemp, False)
                    Next
                    For Each sTemp In Me.colMediaDirectories
                        RecursiveFileMediaSearch(sTemp, False)
                    Next
                    bInitialLoadSucceeded = True
                End If

            Else
                ' Every later pass forces audio art and photo thumbnails to be rewritten, even if
                ' the files exist.
                Dim sTemp As String
                For Each sTemp In Me.colPhotoDirectories
                    RecursiveFilePhotoSearch(sTemp, True)
                Next
                For Each sTemp In Me.colMediaDirectories
                    RecursiveFileMediaSearch(sTemp, True)
                Next
                bInitialLoadSucceeded = True
            End If


            ' Only a pass that actually walked the folders may mark and prune. Otherwise every
            ' loaded entry would look stale relative to dStartScan.
            If bInitialLoadSucceeded Then

                Dim oMediaItem As MediaItem
                For Each oMediaItem In Me.colFoundMedia
                    ' Add stamps LastUpdate with Now for each existing file it meets, so entries
                    ' not reached during this pass fall before dStartScan and are hidden from the
                    ' queries.
                    If oMediaItem.LastUpdate >= dStartScan Then
                        oMediaItem.ItemAvailable = True
                    Else
                        oMediaItem.ItemAvailable = False
                    End If
                Next

                'Cleanup orphans - entries not updated for more than 7 days
                Try
                    Dim dNow As DateTime = Now
                    Dim sDeleteKey As String = ""
                    For Each oMediaItem In Me.colFoundMedia
                        ' With a two-hour cycle, a file missing for just over seven days is
                        ' removed on the first pass after that point, together with its two image
                        ' files.
                        If oMediaItem.LastUpdate.AddDays(7) < dNow Then
                            sDeleteKey = oMediaItem.Key
                            If sDeleteKey <> "" Then
                                Try
                                    ' Kill raises if the image was never made; each delete is
                                    ' isolated so the others still run.
                                    Kill(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & sDeleteKey & "_big.jpg")
                                Catch ex As Exception
                                End Try
                                Try
                                    Kill(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & sDeleteKey & "_small.jpg")
                                Catch ex As Exception
                                End Try
                                Try
                                    ' Removal happens inside the For Each over the same
                                    ' collection. A failure here skips only this entry, and the
                                    ' outer Try stops pruning for the rest of the pass.
                                    Me.colFoundMedia.Remove(sDeleteKey)
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    Next
                Catch ex As Exception
                End Try
            End If


            'Persist MediaCollection results for next load
            PersistCollection()

            ' Both flags are cleared only after the save, so MediaSaver cannot persist at the same
            ' time as the pass's own save. Later passes then take the rescan branch.
            bMediaCollectionBuilding = False
            bInitialLoad = False

            Try
                Thread.Sleep(7200000) '120 mins
            Catch ex As Exception
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Endless loop for its own thread. Once a minute it saves the catalogue if something marked it
    ''' dirty and no scan is running, so art or tag edits made between scans reach disk within about
    ''' a minute.
    ''' </summary>
    Public Sub MediaSaver()
        While True

            ' A scan persists at its own end, so skipping here while a scan is running avoids two
            ' writers on the same file.
            If Me.bCollectionDirty = True AndAlso Me.bMediaCollectionBuilding = False Then
                PersistCollection()
            End If

            Try
                Thread.Sleep(60000) '60 seconds
            Catch ex As Exception
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Walks one directory tree depth first. Audio files go through the tag reader, and video files
    ''' become entries with their fields taken from the path. The Try surrounds the whole loop, so
    ''' an error on one entry abandons the rest of that directory; subtrees already visited keep
    ''' their results.
    ''' </summary>
    Private Sub RecursiveFileMediaSearch(ByVal path As String, ByVal bForceMediaImageRefresh As Boolean)
        Dim di As New DirectoryInfo(path)

        Try
            Dim aEntries As IO.FileSystemInfo() = di.GetFileSystemInfos
            Dim oEntry As IO.FileSystemInfo

            For Each oEntry In aEntries

                ' A bit test on the attributes, so directories that also carry other flags such as
                ' Hidden are still entered.
                If (oEntry.Attributes And FileAttributes.Directory) = FileAttributes.Directory Then
                    RecursiveFileMediaSearch(oEntry.FullName, bForceMediaImageRefresh)
                Else
                    'Determine audio files
                    If colAudioMediaTypes.Contains(oEntry.Extension.ToLower) Then
                        ' Audio and video are tested separately, so an extension registered in
                        ' both would be counted and added twice under the same key.
                        Me.lScanCounter = Me.lScanCounter + 1
                        ' GetID3Tags creates or refreshes the entry through Add and stores the tag
                        ' fields and embedded art.
                        GetID3Tags(oEntry.FullName, oEntry.Name, oEntry.Extension, "AUDIO", bForceMediaImageRefresh)
                    End If

                    If colVideoMediaTypes.Contains(oEntry.Extension.ToLower) Then
                        Me.lScanCounter = Me.lScanCounter + 1
                        Dim sArtist As String = ""
                        ' A video's album is its containing folder's name: "D:\Movies\Alien.avi"
                        ' gives the album "Movies".
                        Dim sAlbum As String = di.Name
                        Dim sGenre As String = ""
                        ' Strips the extension: "Alien.avi" minus ".avi" leaves "Alien".
                        Dim sTitle As String = oEntry.Name.Substring(0, oEntry.Name.Length - oEntry.Extension.Length)
                        Dim sYear As String = ""

                        Dim oMediaItem As MediaItem
                        ' The same path hashes to the same key, so a rescan updates the existing
                        ' entry and refreshes its LastUpdate.
                        oMediaItem = Add("VIDEO", oEntry.FullName, oEntry.Name, oEntry.Extension)
                        oMediaItem.Title = sTitle
                        oMediaItem.Artist = sArtist
                        oMediaItem.Genre = sGenre
                        oMediaItem.Album = sAlbum
                        oMediaItem.Year = sYear

                        Dim fiFile As New FileInfo(oEntry.FullName)
                        ' The file is sized again on each pass, so a changed file shows its new
                        ' size.
                        oMediaItem.SizeBytes = GlobalVariables.ConvertBytesToString(fiFile.Length)

                        Dim fiBigImage As New FileInfo(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & oMediaItem.Key & "_big.jpg")
                        ' HasImage only reflects whether a big image file exists; video scanning
                        ' never creates one itself.
                        If fiBigImage.Exists Then
                            oMediaItem.HasImage = True
                        Else
                            oMediaItem.HasImage = False
                        End If

                        Dim fiSmallImage As New FileInfo(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & oMediaItem.Key & "_small.jpg")
                        ' The force flag is not consulted for video: a frame is grabbed only when
                        ' no small image exists. That keeps the slow player launch to once per
                        ' file.
                        If fiSmallImage.Exists Then
                            oMediaItem.HasThumbImage = True
                        Else
                            oMediaItem.HasThumbImage = False

                            ' Launches the player, waits several seconds and writes both images.
                            ' The scan thread blocks for that time.
                            GetVideoFrame(oMediaItem)
                        End If
                    End If

                End If

            Next

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Walks one directory tree and adds photo files, with the folder name as album and the file
    ''' name as title. It generates 64-pixel-wide thumbnails when they are missing or when refresh
    ''' is forced. As in the media walk, an error abandons the rest of the current directory.
    ''' </summary>
    Private Sub RecursiveFilePhotoSearch(ByVal path As String, ByVal bForceMediaImageRefresh As Boolean)
        Dim di As New DirectoryInfo(path)

        Try
            Dim aEntries As IO.FileSystemInfo() = di.GetFileSystemInfos
            Dim oEntry As IO.FileSystemInfo

            For Each oEntry In aEntries

                If (oEntry.Attributes And FileAttributes.Directory) = FileAttributes.Directory Then
                    RecursiveFilePhotoSearch(oEntry.FullName, bForceMediaImageRefresh)
                Else
                    'Determine photo files
                    If colPhotoTypes.Contains(oEntry.Extension.ToLower) Then
                        Me.lScanCounter = Me.lScanCounter + 1
                        ' Album is the containing folder's name, as for video.
                        Dim sAlbum As String = di.Name
                        ' Title is the file name without its extension: "beach.jpg" gives "beach".
                        Dim sTitle As String = oEntry.Name.Substring(0, oEntry.Name.Length - oEntry.Extension.Length)

                        Dim oMediaItem As MediaItem
                        oMediaItem = Add("PHOTO", oEntry.FullName, oEntry.Name, oEntry.Extension)
                        oMediaItem.Title = sTitle
                        oMediaItem.Album = sAlbum

                        Dim fiFile As New FileInfo(oEntry.FullName)
                        oMediaItem.SizeBytes = GlobalVariables.ConvertBytesToString(fiFile.Length)

                        Try
                            Dim fiSmallImage As New FileInfo(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & oMediaItem.Key & "_small.jpg")
                            ' And evaluates both sides here. The thumbnail is kept only when it
                            ' exists and refresh is not forced.
                            If fiSmallImage.Exists And Not bForceMediaImageRefresh Then
                                oMediaItem.HasThumbImage = True
                            Else
                                oMediaItem.HasThumbImage = False

                                'Generate thumbnail and dimensions
                                Try
                                    ' The old thumbnail is deleted first so a failed regeneration
                                    ' leaves no stale image behind; the flag above is already
                                    ' False.
                                    Kill(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & oMediaItem.Key & "_small.jpg")
                                Catch ex As Exception
                                End Try
                                ' FromFile keeps the source file open until the image is disposed.
                                ' Dimensions are only recorded when a thumbnail is regenerated, so
                                ' entries with kept thumbnails keep their stored value.
                                Dim imgTemp As System.Drawing.Image = System.Drawing.Image.FromFile(oEntry.FullName)
                                oMediaItem.Dimensions = imgTemp.Width & "x" & imgTemp.Height
                                ' SaveThumbnail disposes imgTemp when it succeeds; the failure
                                ' branch below is the only place that disposes it otherwise.
                                If SaveThumbnail(imgTemp, Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & oMediaItem.Key & "_small.jpg", 64) Then
                                    oMediaItem.HasThumbImage = True
                                Else
                                    oMediaItem.HasThumbImage = False
                                    imgTemp.Dispose()
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If

            Next

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Reads a file's ID3 v2.3 tag, then uses the v1 tag to fill any field still empty. It then
    ''' creates or refreshes the catalogue entry through Add and copies the fields in. It finishes
    ''' by saving the first embedded picture as the item's art. Any read failure leaves the fields
    ''' empty, and the entry is still added.
    ''' </summary>
    Private Sub GetID3Tags(ByVal sFilespec As String, ByVal sFileName As String, ByVal sExtension As String, ByVal sType As String, ByVal bForceMediaImageRefresh As Boolean)
        Dim sArtist As String = ""
        Dim sGenre As String = ""
        Dim sAlbum As String = ""
        Dim sTitle As String = ""
        Dim sYear As String = ""
        Dim sTrackNum As String = ""
        Dim sTrackCount As String = ""
        Dim sComments As String = ""

        Dim oID3 As New UltraID3
        Try
            oID3.Read(sFilespec)
            Dim metaExcErrors() As ID3MetaDataException = oID3.GetExceptions(ID3ExceptionLevels.Error)
            Dim metaExcWarnings() As ID3MetaDataException = oID3.GetExceptions(ID3ExceptionLevels.Warning)
            If metaExcErrors.Length Then
            End If
            If metaExcWarnings.Length Then
            End If

            ' Version 2.3 values are taken first; the v1 block below only fills gaps field by
            ' field.
            With oID3.ID3v23Tag
                sArtist = .Artist
                ' The album text is re-decoded from one code page to the other.
                ' WriteV2TagProperties applies the reverse pair, so an album written there reads
                ' back unchanged here.
                sAlbum = UltraID3.GetCustomEncodedText(.Album, System.Text.Encoding.GetEncoding(28591), System.Text.Encoding.GetEncoding(1257))
                sGenre = .Genre
                sTitle = .Title
                sYear = .Year.ToString
                sTrackNum = .TrackNum.ToString
                sTrackCount = .TrackCount.ToString
                sComments = .Comments
            End With
            With oID3.ID3v1Tag
                If sArtist = "" Then sArtist = .Artist
                If sAlbum = "" Then sAlbum = .Album
                If sGenre = "" Then
                    Try
                        ' The v1 genre is a number used as an index into the library's genre
                        ' table. A bad index leaves the genre empty.
                        sGenre = oID3.GenreInfos(.Genre).ToString
                    Catch ex As Exception
                    End Try
                End If
                If sTitle = "" Then sTitle = .Title
                If sYear = "" Then sYear = .Year.ToString
                ' Track count has no v1 fallback here, so it is only ever taken from the v2.3 tag.
                If sTrackNum = "" Then sTrackNum = .TrackNum.ToString
                If sComments = "" Then sComments = .Comments.ToString
            End With
        Catch
        End Try

        'Title fallback on file name
        Try
            ' Falls back to the text before the first dot of the file name: "01.Intro.mp3" gives
            ' the title "01".
            Dim sTempFilename() As String = sFileName.Split(CChar("."))
            If sTitle = "" Then sTitle = sTempFilename(0)
        Catch ex As Exception
        End Try

        Dim oMediaItem As MediaItem
        ' Add runs even when the tag could not be read, so untagged audio still gets an entry, and
        ' every pass overwrites the fields below from the file.
        oMediaItem = Add(sType, sFilespec, sFileName, sExtension)
        oMediaItem.Title = sTitle
        oMediaItem.Artist = sArtist
        oMediaItem.Genre = sGenre
        oMediaItem.Album = sAlbum
        oMediaItem.Year = sYear
        oMediaItem.TrackNum = sTrackNum
        oMediaItem.TrackCount = sTrackCount
        oMediaItem.Comments = sComments

        'Do we want to refresh the embedded album art?
        Try
            ' Only the first picture frame is used. Files without one keep whatever image files
            ' already exist on disk.
            Dim colPictureFrames As ID3FrameCollection = oID3.ID3v23Tag.Frames.GetFrames(MultipleInstanceFrameTypes.Picture)
            If colPictureFrames.Count > 0 Then
                Dim id3pf As ID3PictureFrame = CType(colPictureFrames(0), ID3PictureFrame)
                With id3pf
                    If id3pf.Picture Is Nothing = False Then
                        ' The force flag passes through, so a normal pass keeps existing images
                        ' and a forced one rewrites both.
                        SaveMediaImage(id3pf.Picture, oMediaItem, bForceMediaImageRefresh)
                    End If
                End With
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Writes the big image and the 64-pixel thumbnail for an item unless they exist and refresh is
    ''' not forced, updating HasImage and HasThumbImage. The big image is written first because
    ''' SaveThumbnail disposes img once it succeeds. The item is marked dirty even if nothing was
    ''' written.
    ''' </summary>
    Public Sub SaveMediaImage(ByVal img As System.Drawing.Image, ByRef oMediaItem As MediaItem, ByVal bForceMediaImageRefresh As Boolean)
        Try
            Dim fiBigImage As New FileInfo(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & oMediaItem.Key & "_big.jpg")
            ' And evaluates both operands. The existing file is kept only when it is present and
            ' refresh is not forced.
            If fiBigImage.Exists And Not bForceMediaImageRefresh Then
                oMediaItem.HasImage = True
            Else
                oMediaItem.HasImage = False
                Try
                    ' The old file is removed so the save that follows never hits an existing
                    ' file.
                    Kill(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & oMediaItem.Key & "_big.jpg")
                Catch ex As Exception
                End Try
                ' Separators are normalised to the platform's so the same path string works where
                ' '\' is not the separator.
                img.Save((Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & oMediaItem.Key & "_big.jpg").Replace("\"c, Path.DirectorySeparatorChar))
                oMediaItem.HasImage = True
            End If

            ' Runs after the big image, because a successful SaveThumbnail disposes img. Reversing
            ' the order would make the big-image save fail.
            Try
                Dim fiSmallImage As New FileInfo(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & oMediaItem.Key & "_small.jpg")
                If fiSmallImage.Exists And Not bForceMediaImageRefresh Then
                    oMediaItem.HasThumbImage = True
                Else
                    oMediaItem.HasThumbImage = False
                    Try
                        Kill(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & oMediaItem.Key & "_small.jpg")
                    Catch ex As Exception
                    End Try
                    ' Failure leaves the flag False. A success consumes img, so callers must not
                    ' use it afterwards.
                    If SaveThumbnail(img, Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & oMediaItem.Key & "_small.jpg", 64) Then
                        oMediaItem.HasThumbImage = True
                    Else
                        oMediaItem.HasThumbImage = False
                    End If
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
        ' Set after every call so MediaSaver persists the new flags within a minute.
        Me.bCollectionDirty = True
    End Sub

    ''' <summary>
    ''' Rewrites an audio file's ID3 tag from edited values and then re-reads the file into its
    ''' catalogue entry. It returns silently for unknown keys and non-audio items. It also returns
    ''' silently if anything fails before the write, in which case the file and entry stay
    ''' unchanged.
    ''' </summary>
    Public Sub WriteV2TagProperties(ByVal sKey As String, ByVal sTitle As String, ByVal sArtist As String, ByVal sAlbum As String, ByVal sGenre As String, ByVal sYear As String, ByVal sTrackNum As String, ByVal sTrackCount As String, ByVal sComments As String)
        Dim sFilespec As String = ""
        sFilespec = GetFilespecByKey(sKey)
        If sFilespec = "" Then Exit Sub

        Dim sType As String = ""
        Try
            sType = colFoundMedia.Item(sKey).Type
        Catch ex As Exception
        End Try
        ' Type is stored upper case, so only entries added as "AUDIO" reach the tag code.
        If sType <> "AUDIO" Then Exit Sub

        Dim oID3v2 As New UltraID3
        Try
            oID3v2.Read(sFilespec)

            Dim oFrame As ID3PictureFrame
            ' The v1 tag is emptied and excluded from the write. Only the v2.3 tag carries the
            ' edited values.
            With oID3v2.ID3v1Tag
                .WriteFlag = False
                .Clear()
            End With

            Try
                ' The first picture frame is kept in a variable so it survives the frame clear
                ' below.
                Dim colPictureFrames As ID3FrameCollection = oID3v2.ID3v23Tag.Frames.GetFrames(MultipleInstanceFrameTypes.Picture)
                If colPictureFrames.Count > 0 Then
                    oFrame = CType(colPictureFrames(0), ID3PictureFrame)
                End If
            Catch ex As Exception
            End Try

            Try
                ' Clearing every v2.3 frame drops any field not set below, except the one picture
                ' re-added next.
                oID3v2.ID3v23Tag.Frames.Clear()
            Catch ex As Exception
            End Try
            Try
                If oFrame.IsSet Then oID3v2.ID3v23Tag.Frames.Add(oFrame)
            Catch ex As Exception
            End Try

            With oID3v2.ID3v23Tag
                .WriteFlag = True
                ' Reverse of the code-page pair used when reading, so the album round-trips
                ' through GetID3Tags unchanged.
                .Album = UltraID3.GetCustomEncodedText(sAlbum.Trim, System.Text.Encoding.GetEncoding(1257), System.Text.Encoding.GetEncoding(28591))
                .Artist = sArtist.Trim
                .Comments = sComments.Trim
                .Genre = sGenre.Trim
                .Title = sTitle.Trim
                ' "" becomes no value. Non-numeric text, or numbers outside the Short range such
                ' as "40000", throw FormatException or OverflowException. That abandons the whole
                ' edit before Write.
                .TrackNum = GetNullableShort(sTrackNum)
                .TrackCount = GetNullableShort(sTrackCount)
                .Year = GetNullableShort(sYear)
            End With

            ' Write happens only after every field has been set, so a parse error never leaves a
            ' half-written tag.
            oID3v2.Write()
        Catch ex As Exception
            Exit Sub
        End Try

        Dim sFilename As String = ""
        Dim sExtension As String = ""
        sFilename = colFoundMedia.Item(sKey).Filename
        sExtension = colFoundMedia.Item(sKey).Extension

        If sFilename <> "" And sExtension <> "" Then
            ' Re-reading through the same filespec finds the existing entry by key and refreshes
            ' its fields. The force flag is False, so existing images are kept.
            GetID3Tags(sFilespec, sFilename, sExtension, "AUDIO", False)
        End If

    End Sub

    ''' <summary>
    ''' Replaces an audio file's embedded cover with an image file. The image is re-encoded as a
    ''' JPEG at quality 80 into the item's big image and embedded as the tag's only picture. The
    ''' images and fields are then regenerated from the rewritten tag.
    ''' </summary>
    Public Sub SetAlbumArt(ByVal sKey As String, ByVal sImageFilespec As String)
        Dim sFilespec As String = ""
        sFilespec = GetFilespecByKey(sKey)
        If sFilespec = "" Then Exit Sub

        Dim sType As String = ""
        Try
            sType = colFoundMedia.Item(sKey).Type
        Catch ex As Exception
        End Try
        If sType <> "AUDIO" Then Exit Sub

        Dim oImg As System.Drawing.Image
        Dim id3 As New UltraID3

        Try
            Try
                ' Clears the old big image so the JPEG save below creates a fresh file.
                Kill(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & sKey & "_big.jpg")
            Catch ex As Exception
            End Try
            oImg = System.Drawing.Image.FromFile(sImageFilespec)
            ' Errors inside this helper are swallowed; if nothing was written, the Bitmap load
            ' below throws and the outer Try ends the operation.
            SaveJPGWithCompressionSetting(oImg, Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & sKey & "_big.jpg", 80)

            id3.Read(sFilespec)
            'Just delete old picture frames until we find the other targets
            id3.ID3v23Tag.Frames.Remove(FrameTypes.Picture)

            ' The picture is built from the re-encoded JPEG rather than the source file, so the
            ' tag holds the same bytes as the big image on disk.
            Dim oBitmap As Bitmap = New Bitmap((Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & sKey & "_big.jpg").Replace("\"c, Path.DirectorySeparatorChar))
            Dim pict As New ID3PictureFrame(oBitmap, PictureTypes.Other, String.Empty, TextEncodingTypes.UTF16)
            id3.ID3v23Tag.Frames.Add(pict)
            ' Every earlier picture frame was removed above, so the file ends with exactly one
            ' picture.
            id3.Write()

            Try
                ' Disposing the Bitmap releases its hold on the big JPEG so it can be deleted
                ' below.
                oBitmap.Dispose()
                oBitmap = Nothing
                oImg.Dispose()
                oImg = Nothing
                pict = Nothing
                id3 = Nothing
            Catch ex As Exception
            End Try

            Dim sFilename As String = ""
            Dim sExtension As String = ""
            sFilename = colFoundMedia.Item(sKey).Filename
            sExtension = colFoundMedia.Item(sKey).Extension

            If sFilename <> "" And sExtension <> "" Then
                'Delete old thumbnail files
                Try
                    ' Both images are deleted so that GetID3Tags, with the force flag True,
                    ' rebuilds them from the picture just embedded.
                    Kill(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & sKey & "_big.jpg")
                Catch ex As Exception
                End Try
                Try
                    Kill(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & sKey & "_small.jpg")
                Catch ex As Exception
                End Try

                ' Refreshes the entry's fields and regenerates both image files from the new tag.
                GetID3Tags(sFilespec, sFilename, sExtension, "AUDIO", True)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets a video item's art from an image downloaded by URL. The image is saved as a JPEG in the
    ''' temp folder, reloaded, and passed to SaveMediaImage with forced refresh to make the big
    ''' image and thumbnail. The temp file is then deleted. Only entries typed VIDEO are handled.
    ''' </summary>
    Public Sub SetVideoArtFromURL(ByVal sKey As String, ByVal sURL As String)
        Dim sFilespec As String = ""
        sFilespec = GetFilespecByKey(sKey)
        If sFilespec = "" Then Exit Sub

        Dim sType As String = ""
        Try
            sType = colFoundMedia.Item(sKey).Type
        Catch ex As Exception
        End Try
        If sType <> "VIDEO" Then Exit Sub

        Try
            Dim oMediaItem As MediaItem = Me.GetMediaItemByKey(sKey)

            Dim oGetHTMLFromURL As New GetHTMLFromURL
            Dim oImg As System.Drawing.Image = Nothing
            ' When the call returns True, oImg holds the downloaded image; a False result leaves
            ' everything unchanged.
            If oGetHTMLFromURL.GetJPEGURL(sURL, 5000, 2, 1000, oImg) Then
                Try
                    Kill(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\temp\" & sKey & "_big.jpg")
                Catch ex As Exception
                End Try
                ' Quality 80. The temp folder keeps this intermediate apart from the final big
                ' image that SaveMediaImage writes.
                SaveJPGWithCompressionSetting(oImg, Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\temp\" & sKey & "_big.jpg", 80)
                oMediaItem.HasImage = True

                Dim imgThumbnail As System.Drawing.Image
                ' The saved file is loaded back and passed on. SaveThumbnail disposes imgThumbnail on
                ' success, and the temp file can only be deleted after that handle is released.
                imgThumbnail = System.Drawing.Image.FromFile((Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\temp\" & sKey & "_big.jpg").Replace("\"c, Path.DirectorySeparatorChar))
                ' Forced, so existing art is always replaced.
                SaveMediaImage(imgThumbnail, oMediaItem, True)
                Try
                    imgThumbnail.Dispose()
                    imgThumbnail = Nothing
                    oImg.Dispose()
                    oImg = Nothing
                    Kill(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\temp\" & sKey & "_big.jpg")
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Sets an audio item's art from an image downloaded by URL. The steps match SetAlbumArt:
    ''' re-encode to the big JPEG, embed it as the only picture, delete both images, and regenerate
    ''' them from the tag. A failed download changes nothing.
    ''' </summary>
    Public Sub SetAlbumArtFromURL(ByVal sKey As String, ByVal sURL As String)
        Dim sFilespec As String = ""
        sFilespec = GetFilespecByKey(sKey)
        If sFilespec = "" Then Exit Sub

        Dim sType As String = ""
        Try
            sType = colFoundMedia.Item(sKey).Type
        Catch ex As Exception
        End Try
        If sType <> "AUDIO" Then Exit Sub

        Dim id3 As New UltraID3

        Try
            Dim oGetHTMLFromURL As New GetHTMLFromURL
            Dim oImg As System.Drawing.Image = Nothing
            ' On True the image arrives through oImg. Nothing is deleted before this point, so a
            ' failed download keeps the current art.
            If oGetHTMLFromURL.GetJPEGURL(sURL, 5000, 2, 1000, oImg) Then
                Try
                    Kill(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & sKey & "_big.jpg")
                Catch ex As Exception
                End Try
                ' Quality 80. If the save fails silently, the Bitmap load below throws and the
                ' outer Try ends the operation.
                SaveJPGWithCompressionSetting(oImg, Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & sKey & "_big.jpg", 80)
                id3.Read(sFilespec)
                'Just delete old picture frames until we find the other targets
                id3.ID3v23Tag.Frames.Remove(FrameTypes.Picture)

                ' Loading the re-encoded file keeps the embedded picture byte-identical to the big
                ' image on disk.
                Dim oBitmap As Bitmap = New Bitmap((Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & sKey & "_big.jpg").Replace("\"c, Path.DirectorySeparatorChar))
                Dim pict As New ID3PictureFrame(oBitmap, PictureTypes.Other, String.Empty, TextEncodingTypes.UTF16)
                id3.ID3v23Tag.Frames.Add(pict)
                id3.Write()

                Try
                    ' Releases the lock the Bitmap holds on the big JPEG, which the deletes below
                    ' need.
                    oBitmap.Dispose()
                    oBitmap = Nothing
                    oImg.Dispose()
                    oImg = Nothing
                    pict = Nothing
                    id3 = Nothing
                Catch ex As Exception
                End Try

                Dim sFilename As String = ""
                Dim sExtension As String = ""
                sFilename = colFoundMedia.Item(sKey).Filename
                sExtension = colFoundMedia.Item(sKey).Extension

                If sFilename <> "" And sExtension <> "" Then
                    'Delete old thumbnail files
                    Try
                        ' Removing both images forces GetID3Tags to rebuild them from the newly
                        ' embedded picture.
                        Kill(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & sKey & "_big.jpg")
                    Catch ex As Exception
                    End Try
                    Try
                        Kill(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\" & sKey & "_small.jpg")
                    Catch ex As Exception
                    End Try

                    GetID3Tags(sFilespec, sFilename, sExtension, "AUDIO", True)
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Saves an image as a JPEG with the given quality, on the 0–100 scale the JPEG encoder uses.
    ''' Failures are swallowed, so callers can only detect them by the output file being missing.
    ''' </summary>
    Private Sub SaveJPGWithCompressionSetting(ByVal image As System.Drawing.Image, ByVal szFileName As String, ByVal lCompression As Long)
        Try
            Dim eps As New EncoderParameters(1)
            eps.Param(0) = New EncoderParameter(Encoder.Quality, lCompression)
            Dim ici As ImageCodecInfo = Me.GetEncoderInfo("image/jpeg")
            ' The path's separators are normalised before saving, as in the other save helpers.
            image.Save(szFileName.Replace("\"c, Path.DirectorySeparatorChar), ici, eps)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first installed image encoder whose MIME type equals mimeType, for example
    ''' "image/jpeg".
    ''' </summary>
    Private Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo
        Dim j As Integer
        Dim encoders As ImageCodecInfo()
        encoders = ImageCodecInfo.GetImageEncoders()
        For j = 0 To encoders.Length
            If encoders(j).MimeType = mimeType Then
                Return encoders(j)
            End If
        Next j
        Return Nothing
    End Function

    ''' <summary>
    ''' "" maps to no value. Any other text goes through Byte.Parse, which throws on non-numeric
    ''' text or values above 255.
    ''' </summary>
    Private Function GetNullableByte(ByVal value As String) As Nullable(Of Byte)
        If value <> String.Empty Then
            Return Byte.Parse(value)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' "" maps to no value. Other text goes through Short.Parse, which throws on non-numeric text
    ''' or anything outside -32768 to 32767. WriteV2TagProperties relies on that throw to abandon an
    ''' edit.
    ''' </summary>
    Private Function GetNullableShort(ByVal value As String) As Nullable(Of Short)
        If value <> String.Empty Then
            Return Short.Parse(value)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Lists the genre names from the library's table, in table order, skipping the entry numbered
    ''' 255. Any failure returns what was gathered so far.
    ''' </summary>
    Public Function GetStandardMusicGenres() As ArrayList
        Dim colStandardGenres As New ArrayList
        Dim id3 As New UltraID3
        Try
            For Each member As GenreInfo In id3.GenreInfos
                If member.Number <> 255 Then
                    colStandardGenres.Add(member.Name)
                End If
            Next
        Catch ex As Exception
        End Try
        Return colStandardGenres
    End Function

    ''' <summary>
    ''' Writes a JPEG thumbnail at most w pixels wide, at quality 60. Images no wider than w are
    ''' written at their own size. On success both the resized and the original image are disposed,
    ''' so the caller's image is consumed. On failure it returns False and leaves imgTmp for the
    ''' caller to dispose.
    ''' </summary>
    Public Function SaveThumbnail(ByRef imgTmp As System.Drawing.Image, ByVal sFilespec As String, ByVal w As Integer) As Boolean
        Try
            'this code takes an image and resizes the bitmap
            Dim newImage As Bitmap
            Dim ratio As Double
            'smallest dimension for resizing
            If imgTmp.Width > w Then
                'save proportionally
                ratio = imgTmp.Width / w
                ' Height scales by the same ratio: a 640x480 image with w=64 gives ratio 10 and a
                ' 64x48 thumbnail.
                newImage = New Bitmap(w, CInt(imgTmp.Height / ratio))
                Dim rec1 As New Rectangle(0, 0, w, newImage.Height)
                Dim g As Graphics = Graphics.FromImage(newImage)
                'sharp resize
                g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                g.InterpolationMode = Drawing2D.InterpolationMode.High
                ' Draws the full source rectangle into the smaller target, using the high-quality
                ' settings above.
                g.DrawImage(imgTmp, rec1, 0, 0, imgTmp.Width, imgTmp.Height, GraphicsUnit.Pixel)
                g.Dispose()
            Else
                'use original image
                newImage = CType(imgTmp, Bitmap)
            End If
            'save thumbnail

            'get jpeg image codec
            Dim codecs As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders

            ' The codec is chosen by its format description "JPEG". If none is found, ici stays
            ' Nothing and the save below throws into the False path.
            Dim ici As ImageCodecInfo = Nothing
            Dim i As Integer = 0
            For i = 0 To codecs.Length - 1
                If codecs(i).FormatDescription.Equals("JPEG") Then
                    ici = codecs(i)
                    Exit For
                End If
            Next i

            'set encoder format for jpeg
            Dim oEncoder As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
            Dim oEncoderParams As New EncoderParameters(1)
            ' Quality 60 on the JPEG scale gives small thumbnails. Big images use 80 in
            ' SaveJPGWithCompressionSetting.
            Dim oEncoderParam As New EncoderParameter(oEncoder, 60)
            oEncoderParams.Param(0) = oEncoderParam

            'save resized image
            newImage.Save(sFilespec.Replace("\"c, Path.DirectorySeparatorChar), ici, oEncoderParams)
            ' For small images newImage and imgTmp are the same object, and the second Dispose is
            ' then a no-op.
            newImage.Dispose()
            imgTmp.Dispose()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Grabs one video frame as an item's art by driving an external player. It launches the player
    ''' on the file, reads duration, bitrate and codecs from its local HTTP status XML, and seeks a
    ''' few percent in. If the seek did not take effect, it pauses the current playlist entry
    ''' instead. It asks for a snapshot and kills the player. Any temp file named with the item key
    ''' is then turned into the big image and thumbnail. Returns True if one was saved.
    ''' </summary>
    Public Function GetVideoFrame(ByRef oMediaItem As MediaItem) As Boolean
        Dim lLength As Long
        Dim bMediaItemImageSaved As Boolean = False
        Dim lSeekPercent As Long = 3 'Default value initialization

        Try
            Dim sVLCDirectory As String = GlobalVariables.oSettings.GetSettings("VLCDIRECTORY")
            Dim sVidSnapShotExpectedFileStart As String = ""
            sVidSnapShotExpectedFileStart = oMediaItem.Key
            ' The folder path is given a trailing backslash so the executable name can be
            ' appended.
            If sVLCDirectory.EndsWith("\") = False Then sVLCDirectory = sVLCDirectory & "\"
            Dim sConvertArgs As String = GlobalVariables.GetVLCArgs("SNAPSHOT")
            ' The argument template comes from settings, and its placeholders are filled here. The
            ' prefix embeds the item key so snapshot files can be matched later.
            sConvertArgs = sConvertArgs.Replace("<VIDEO FILE PLACEHOLDER>", oMediaItem.Filespec)
            sConvertArgs = sConvertArgs.Replace("<MEDIA IMAGES DIRECTORY>", Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\temp\")
            sConvertArgs = sConvertArgs.Replace("<VIDSNAP PREFIX PLACEHOLDER>", "vidsnap_" & sVidSnapShotExpectedFileStart & "_")
            Dim oProcess As Process = GlobalVariables.Shell(sVLCDirectory, "VLC", " " & sConvertArgs, False, False, True)

            Dim oGetHTMLFromURL As New GetHTMLFromURL
            ' Gives the player time to start its HTTP interface before the first status request.
            Thread.Sleep(3000)
            Dim sResponse As String = ""

            '<root>
            '<fullscreen>false</fullscreen>
            '<volume>84</volume>
            '<length>180020</length>
            '<random>false</random>
            '<position>0.0988893434405327</position>
            '<state>paused</state>
            '<loop>false</loop>
            '</root>

            'VLC Integrated Web Server
            'This was noted on vlc-devel mail list on May 14, 2005
            'Later modifications says it was included in 0.8.2-test3

            'Additional API info:
            'http://developers.videolan.org/vlc/vlc-doc-developerguide/media-ctrl/ch23s06.html

            'The html interface to VLC has to be activated either using the VLC settings dialog, either randomly with the vlc commandline:
            'vlc --extraintf http
            'then http://localhost:8080/requests/status.xml will be available

            sResponse = ""
            ' All control goes through the local HTTP interface on port 54758, so the argument
            ' template has to enable that interface on that port.
            sResponse = oGetHTMLFromURL.GetURL("http://127.0.0.1:54758/requests/status.xml", 5000, 1, 1000)

            Try
                Dim xd As New XPath.XPathDocument(New StringReader(sResponse))
                Dim xNav As XPath.XPathNavigator = xd.CreateNavigator
                Dim xiter As XPath.XPathNodeIterator

                'http://127.0.0.1:54758/requests/status.xml 
                '<category name="General"><info name="Duration">00:01:00</info></category>

                Try
                    ' Duration is stored as the player reports it, for example "00:01:00". A
                    ' missing node leaves the old value.
                    xiter = xNav.Select("//category[@name = 'General']//info[@name = 'Duration']")
                    xiter.MoveNext()
                    If xiter.Current.Name = "info" Then
                        oMediaItem.Duration = xiter.Current.Value
                    End If
                Catch ex As Exception
                End Try

                '<stats>
                '           <readpackets>26685</readpackets>
                '           <lostabuffers>0</lostabuffers>
                '           <demuxreadpackets>23871</demuxreadpackets>
                '           <demuxreadbytes>27424785</demuxreadbytes>
                '           <demuxbitrate>7.58399</demuxbitrate>
                '           <displayedpictures>2001</displayedpictures>
                '           <lostpictures>0</lostpictures>
                '           <sentpackets>0</sentpackets>
                '           <sentbytes>0</sentbytes>
                '           <sendbitrate>0</sendbitrate>
                '           <decodedaudio>8432</decodedaudio>
                '           <playedabuffers>8408</playedabuffers>
                '           <lostabuffers>185</lostabuffers>
                '           <decodedvideo>2001</decodedvideo>
                '           <played_abuffers>0</played_abuffers>
                '           <lost_abuffers>0</lost_abuffers>
                '       </stats>

                Try
                    xiter = xNav.Select("//stats//demuxbitrate")
                    xiter.MoveNext()
                    If xiter.Current.Name = "demuxbitrate" Then
                        ' demuxbitrate is scaled by 1,000,000 before formatting: 7.58399 becomes
                        ' 7583990.
                        oMediaItem.Bitrate = GlobalVariables.ConvertBitrateToString(CLng("" & Val(xiter.Current.Value) * 1000000))
                    End If
                Catch ex As Exception
                End Try

                '<information>
                '<category name="game">
                '<info name="title">Space Trek</info>
                '<info name="game_title">spacetrek</info>
                '</category>
                '<category name="meta">
                '<info name="filename">spacetrek</info>
                '</category>
                '</information>

                Dim bVideoLayerFound As Boolean = False
                Dim sVideoLayerFoundValue As String = ""
                Try
                    xiter = xNav.Select("//information//category")
                    ' Stops at the first category that has a child whose value is "VIDEO". The
                    ' value of that category's child named "Codec" is then taken as the video
                    ' codec.
                    Do Until bVideoLayerFound = True Or xiter.MoveNext() = False
                        If xiter.Current.HasChildren = True Then
                            xiter.Current.MoveToFirstChild()
                            If xiter.Current.Value.ToUpper = "VIDEO" Then
                                bVideoLayerFound = True
                            End If
                            If xiter.Current.HasAttributes Then
                                If xiter.Current.GetAttribute("name", "") = "Codec" Then
                                    sVideoLayerFoundValue = xiter.Current.Value.ToString
                                End If
                            End If
                            Do Until xiter.Current.MoveToNext() = False
                                If xiter.Current.Value.ToUpper = "VIDEO" Then
                                    bVideoLayerFound = True
                                End If
                                If xiter.Current.HasAttributes Then
                                    If xiter.Current.GetAttribute("name", "") = "Codec" Then
                                        sVideoLayerFoundValue = xiter.Current.Value.ToString
                                    End If
                                End If
                            Loop
                            ' Only assigned once the video category is found, so a stream without
                            ' one keeps the item's previous codec.
                            If bVideoLayerFound Then oMediaItem.VideoCodec = sVideoLayerFoundValue
                        End If
                    Loop
                Catch ex As Exception
                End Try

                Dim bAudioLayerFound As Boolean = False
                Dim sAudioLayerFoundValue As String = ""
                Try
                    xiter = xNav.Select("//information//category")
                    ' Same walk as above, looking for the category marked "AUDIO" and its Codec
                    ' entry.
                    Do Until bAudioLayerFound = True Or xiter.MoveNext() = False
                        If xiter.Current.HasChildren Then
                            xiter.Current.MoveToFirstChild()
                            If xiter.Current.Value.ToUpper = "AUDIO" Then
                                bAudioLayerFound = True
                            End If
                            If xiter.Current.HasAttributes Then
                                If xiter.Current.GetAttribute("name", "") = "Codec" Then
                                    sAudioLayerFoundValue = xiter.Current.Value.ToString
                                End If
                            End If
                            Do Until xiter.Current.MoveToNext() = False
                                If xiter.Current.Value.ToUpper = "AUDIO" Then
                                    bAudioLayerFound = True
                                End If
                                If xiter.Current.HasAttributes Then
                                    If xiter.Current.GetAttribute("name", "") = "Codec" Then
                                        sAudioLayerFoundValue = xiter.Current.Value.ToString
                                    End If
                                End If
                            Loop
                            If bAudioLayerFound Then oMediaItem.AudioCodec = sAudioLayerFoundValue
                        End If
                    Loop
                Catch ex As Exception
                End Try

                '<length>180020</length>
                Try

                    ' lLength starts at 1000 so that a missing or non-positive length keeps the
                    ' 3% seek. If the status XML cannot be parsed at all, this line is never
                    ' reached, lLength stays 0, and the 30% seek is used.
                    lLength = 1000
                    xiter = xNav.Select("/root/length")
                    xiter.MoveNext()
                    If xiter.Current.Name = "length" Then
                        ' Val reads the leading number: "180020" gives 180020. Anything
                        ' non-numeric gives 0, which the next line turns back into 1000.
                        lLength = CLng(Val(xiter.Current.Value))
                    End If
                    If lLength <= 0 Then lLength = 1000
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try

            ' Pause before seeking so playback has begun.
            Thread.Sleep(3000)

            'New code to handle sub-1m video snapshot problem
            If lLength < 300 Then
                ' A length of 120 gives a 30% seek, while 180020 keeps the default 3%.
                lSeekPercent = 30
            End If

            ' %25 is the URL-encoded percent sign, so the player receives a value such as "3%".
            sResponse = oGetHTMLFromURL.GetURL("http://127.0.0.1:54758/requests/status.xml?command=seek&val=" & lSeekPercent & "%25 ", 5000, 1, 1000)
            Thread.Sleep(3000)

            sResponse = ""
            sResponse = oGetHTMLFromURL.GetURL("http://127.0.0.1:54758/requests/status.xml", 5000, 1, 1000)

            Dim lPosition As Long = 0
            Try
                Dim xd As New XPath.XPathDocument(New StringReader(sResponse))
                Dim xNav As XPath.XPathNavigator = xd.CreateNavigator
                Dim xiter As XPath.XPathNodeIterator

                Try
                    xiter = xNav.Select("/root/position")
                    xiter.MoveNext()
                    If xiter.Current.Name = "position" Then
                        ' Position is a fraction of the length: 0.0988 times 100 rounds to 10. A
                        ' response that cannot be parsed leaves 0.
                        lPosition = CLng(Val(xiter.Current.Value) * 100)
                    End If
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try

            'Get bitrate and snarfle snapshot, then turn off video
            If lPosition >= lSeekPercent - 1 Then
                ' A position of at least seek percent minus 1 (2 for a 3% seek) means the seek
                ' took effect. The bitrate is read again from this later response before the
                ' snapshot.
                Try
                    Dim xd As New XPath.XPathDocument(New StringReader(sResponse))
                    Dim xNav As XPath.XPathNavigator = xd.CreateNavigator
                    Dim xiter As XPath.XPathNodeIterator

                    Try
                        xiter = xNav.Select("//stats//demuxbitrate")
                        xiter.MoveNext()
                        If xiter.Current.Name = "demuxbitrate" Then
                            oMediaItem.Bitrate = GlobalVariables.ConvertBitrateToString(CLng("" & Val(xiter.Current.Value) * 1000000))
                        End If
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                End Try

                'HKEY_LOCAL_MACHINE\SOFTWARE\VideoLAN\VLC
                'Appendix B. VLC Input and Playback
                'Table B.3. Variables for snapshot

                '<snapshot-path>((string))
                '    Path where to save the snapshots taken. This can either be a directory or a filename. If it is a directory you want to use, be sure to put a / at the end. 
                '    This var expects an absolute path, you can use any of the standard formats. You shouldn't use backslashes though, even on Windows, since backslash is an 
                '    escape character in VLC. 
                '    Example: c:/My Pictures/MySnapshot.png 

                '<snapshot-prefix>((string))
                '    This is the common filename prefix for all your snapshots 
                '    Example: MySnapshot 

                '<snapshot-format>((string))
                '    Image format in which to save snapshots. The only currently available formats are 'png', 'jpg' and 'tga'. 

                '<snapshot-sequential>((bool))
                '    Set this variable to 0, if you want to disable the filename sequence. At each snapshot, the filename will be updated to the current time and the same 
                '    filename will not be used twice. 

                'Snapshot of the current video output:
                'http://127.0.0.1:54758/requests/status.xml?command=snapshot 

                '<root><snapshot>/cygdrive/c/videolan/vidsnap_2005-05-15_00-10-20.png</snapshot></root>

                sResponse = oGetHTMLFromURL.GetURL("http://127.0.0.1:54758/requests/status.xml?command=snapshot ", 5000, 1, 1000)
                ' Long wait so the player can finish writing the snapshot file before it is
                ' killed.
                Thread.Sleep(10000)

            Else
                'http://127.0.0.1:54758/requests/playlist.xml
                '<root>
                '   <node name="Playlist">
                '       <leaf uri="file:///C:/SpiffCast_Videos/Star%2520Wars%2520Episode%2520I%2520-%2520The%2520Phantom%2520Menace.avi" name="Star Wars Episode I - The Phantom Menace.avi" id="7" duration="000100000" size="701000704">
                '       </leaf>
                '   </node>
                '</root>

                'Pause whatever is playing, take a snapshot, and then deadlock it's progress through the video
                sResponse = oGetHTMLFromURL.GetURL("http://127.0.0.1:54758/requests/playlist.xml", 5000, 1, 1000)

                ' Stays -1 unless the playlist XML names a current entry, and in that case no
                ' snapshot is requested.
                Dim currentPlaylistID As Long = -1

                '<leaf current="current" uri="file:///C:/SpiffCast_Videos/Simpsons/Simpsons_03x00_The_Simpsons_Christmas_Special.avi" duration="000101786" id="5" name="The Simpsons Christmas Special.avi" size="1013319680">
                'http://127.0.0.1:54758/requests/status.xml?command=pl_pause&id=5 
                '<root><command><![CDATA[pl_pause]]></command></root>

                Try
                    Dim xd As New XPath.XPathDocument(New StringReader(sResponse))
                    Dim xNav As XPath.XPathNavigator = xd.CreateNavigator
                    Dim xiter As XPath.XPathNodeIterator
                    Try
                        ' The current entry is the leaf marked current="current"; its id attribute
                        ' is passed to the pause command.
                        xiter = xNav.Select("//leaf[@current = 'current']")
                        xiter.MoveNext()
                        If xiter.Current.Name = "leaf" Then
                            If xiter.Current.HasAttributes Then
                                currentPlaylistID = CLng(Val(xiter.Current.GetAttribute("id", "")))
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                End Try

                If currentPlaylistID > -1 Then
                    'Pause playback 
                    sResponse = oGetHTMLFromURL.GetURL("http://127.0.0.1:54758/requests/status.xml?command=pl_pause&id=" & currentPlaylistID, 5000, 1, 1000)
                    ' Each command is followed by a ten-second wait so the pause, and then the
                    ' snapshot file, have time to complete.
                    Thread.Sleep(10000)
                    sResponse = oGetHTMLFromURL.GetURL("http://127.0.0.1:54758/requests/status.xml?command=snapshot ", 5000, 1, 1000)
                    Thread.Sleep(10000)
                End If

            End If

            Try
                ' Kill raises if the player has already exited; that is swallowed.
                oProcess.Kill()
            Catch ex As Exception
                'try kill process
            End Try

            ' Snapshots land in the temp folder named through the prefix placeholder. Files whose
            ' name contains the item key are picked up here.
            Dim oDirTemp As New DirectoryInfo(Directory.GetCurrentDirectory & "\WWWRoot\mediaimages\temp\")
            Try
                Dim aTempFiles As FileSystemInfo()
                aTempFiles = oDirTemp.GetFileSystemInfos
                Dim oTempFile As FileSystemInfo
                For Each oTempFile In aTempFiles
                    If oTempFile.Attributes <> FileAttributes.Directory Then
                        ' Matching is by substring on the key, so every file holding it, not only
                        ' the expected prefix, is processed.
                        If InStr(oTempFile.Name, sVidSnapShotExpectedFileStart) > 0 Then
                            Dim img As System.Drawing.Image = System.Drawing.Image.FromFile(oTempFile.FullName)
                            oMediaItem.Dimensions = img.Width & "x" & img.Height
                            ' Forced refresh replaces any existing art. SaveMediaImage consumes
                            ' img through SaveThumbnail, so the Dispose below is a second call.
                            SaveMediaImage(img, oMediaItem, True)
                            Try
                                img.Dispose()
                                img = Nothing
                            Catch ex As Exception
                            End Try
                            Try
                                Kill(oTempFile.FullName)
                            Catch ex As Exception
                            End Try

                            ' Set only after a file was processed without error, and the return
                            ' value depends on it alone.
                            bMediaItemImageSaved = True
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try

        Try
        Catch ex As Exception
        End Try

        Return bMediaItemImageSaved
    End Function


    ''' <summary>
    ''' The single way entries enter or are refreshed. The key is CreateHash of the full path, so a
    ''' file seen again updates its existing entry instead of adding a duplicate. Every call marks
    ''' the catalogue dirty, even when nothing else changes.
    ''' </summary>
    Public Function Add(ByVal sType As String, ByVal sFilespec As String, _
                        ByVal sFilename As String, ByVal sExtension As String
                        ) As MediaItem

        Dim sHashedKey As String = GlobalVariables.CreateHash(sFilespec)
        Me.bCollectionDirty = True

        ' For an existing entry the new type, name and extension are ignored; only the timestamp
        ' and availability change.
        If colFoundMedia.Contains(sHashedKey) Then
            Dim oMedia As MediaItem = CType(colFoundMedia(sHashedKey), MediaItem)
            ' This timestamp is what MediaWatcher compares with the start of the pass to decide
            ' availability, and what its seven-day prune tests.
            oMedia.LastUpdate = Now()
            oMedia.ItemAvailable = True

            Return oMedia
        Else
            Dim oMedia As MediaItem = New MediaItem(sHashedKey, sType, sFilespec, _
                                                     sFilename, sExtension)
            ' Added under the hashed key, the key every lookup in this class uses.
            colFoundMedia.Add(oMedia, sHashedKey)
            Return oMedia
        End If
    End Function

    ''' <summary>
    ''' Saves the catalogue to mediacollection.bin with a fallback. The current file is copied to a
    ''' temporary backup before the new one is written. On success that copy becomes
    ''' mediacollection.bin.bak, one save behind. On failure it is copied back over the failed file.
    ''' Any error anywhere is swallowed.
    ''' </summary>
    Private Sub PersistCollection()
        Dim bMediaPersistSuccess As Boolean = True

        Try
            'Local Media Persist Logic
            Try
                ' Copy fails harmlessly on the very first save, when no file exists yet; the
                ' restore path then has nothing to bring back.
                System.IO.File.Copy(Directory.GetCurrentDirectory & "\mediacollection.bin", Directory.GetCurrentDirectory & "\mediacollection.bin.baktemp", True)
            Catch ex As Exception
            End Try

            Try
                ' Deleting first means FileMode.Create below always starts from an empty file.
                Kill(Directory.GetCurrentDirectory & "\mediacollection.bin")
            Catch ex As Exception
            End Try

            Dim oFilestream As FileStream
            Try

                ' If this throws, oFilestream stays Nothing, and the Close below also fails and
                ' marks the save as unsuccessful.
                oFilestream = New FileStream(Directory.GetCurrentDirectory & "\mediacollection.bin", FileMode.Create)

                Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                formatter.Serialize(oFilestream, Me.colFoundMedia)

            Catch ex As Exception
                bMediaPersistSuccess = False
            End Try

            Try
                ' A failed close counts as a failed save, because the file may not be complete on
                ' disk.
                oFilestream.Close()
            Catch ex As Exception
                bMediaPersistSuccess = False
            End Try

            If bMediaPersistSuccess Then
                ' Cleared only here, so a failed save leaves the catalogue dirty and MediaSaver
                ' retries within a minute.
                Me.bCollectionDirty = False

                'Create backup of the media collection
                'Delete any previous backup -- copy the last version to disk, creating a backup
                Try
                    Kill(Directory.GetCurrentDirectory & "\mediacollection.bin.bak")
                Catch ex As Exception
                End Try

                Try
                    ' The .bak file holds the version from before this save, giving one generation
                    ' to fall back on.
                    System.IO.File.Copy(Directory.GetCurrentDirectory & "\mediacollection.bin.baktemp", Directory.GetCurrentDirectory & "\mediacollection.bin.bak", True)
                Catch ex As Exception
                End Try

            Else
                'Restore the last version
                Try
                    ' The partial file is removed before the previous version is restored from the
                    ' temporary copy.
                    Kill(Directory.GetCurrentDirectory & "\mediacollection.bin")
                Catch ex As Exception
                End Try
                Try
                    System.IO.File.Copy(Directory.GetCurrentDirectory & "\mediacollection.bin.baktemp", Directory.GetCurrentDirectory & "\mediacollection.bin", True)
                Catch ex As Exception
                End Try
            End If

            Try
                ' The temporary copy is removed on both paths, so only .bin and .bak remain
                ' between saves.
                Kill(Directory.GetCurrentDirectory & "\mediacollection.bin.baktemp")
            Catch ex As Exception
            End Try

        Catch ex As Exception
        End Try

    End Sub

End Class
