Imports System.Net
Imports System.Threading
Imports SpiffCast

''' <summary>
''' The media collection as the started program holds it: scan, persist, queries, the song and video
''' info and art edits sent as args, web searches, and the rules they rest on.
''' </summary>
<Collection("Program")> _
Public Class MediaCollectionTests
    Private ReadOnly EditFile As String = Path.Combine(ProgramFixture.WorkDir, "media", "Edit", "edit.mp3")
    Private ReadOnly EditKey As String = CreateHash(EditFile)
    Private ReadOnly ClipKey As String = ProgramFixture.KeyOf(Path.Combine("media", "Clips", "clip.mp4"))
    Private ReadOnly ComeKey As String = ProgramFixture.KeyOf(Path.Combine("media", "Abbey Road", "come.mp3"))
    Private Const ArtPage As String = "<img src=""BASE/image/logo.jpg"" /><a href=""BASE/info/first""><img src=""BASE/image/art.jpg"" /></a> <a href=""BASE/info/second"">x</a>"

    <Fact()> _
    Public Sub ScanReadsTagsArtVideosAndPhotos()
        ' The video and beach.jpg lie in read-only folders (ProgramFixture.MakeMedia).
        Dim oSong As MediaItem = oMediaCollection.GetMediaItemByKey(ComeKey)
        Assert.Equal({"Come Together", "The Beatles", "Abbey Road", "Rock", "1969", "1"}, {oSong.Title, oSong.Artist, oSong.Album, oSong.Genre, oSong.Year, oSong.TrackNum})
        Assert.Equal(120, ArtWidth(ComeKey, "big"))
        Assert.Equal(64, ArtWidth(ComeKey, "small"))
        Dim oVideo As MediaItem = oMediaCollection.GetMediaItemByKey(ClipKey)
        Assert.Equal({"Clips", "clip"}, {oVideo.Album, oVideo.Title})
        Assert.NotEqual("", oVideo.Dimensions)
        Dim oPhoto As MediaItem = oMediaCollection.GetMediaItemByKey(ProgramFixture.KeyOf(Path.Combine("photos", "Holiday", "beach.jpg")))
        Assert.Equal({"Holiday", "200x100"}, {oPhoto.Album, oPhoto.Dimensions})
        Assert.Equal(64, ArtWidth(oPhoto.Key, "small"))
    End Sub

    <Fact()> _
    Public Sub NextStartLoadsTheBinWithoutScanningAndARescanMarksARemovedFileUnavailable()
        Dim sBin As String = Path.Combine(ProgramFixture.WorkDir, "mediacollection.bin")
        Dim bBin() As Byte = File.ReadAllBytes(sBin), bBak() As Byte = File.ReadAllBytes(sBin & ".bak")
        Dim sNew As String = Path.Combine(ProgramFixture.WorkDir, "media", "Edit", "new.mp3")
        ProgramFixture.WriteMp3(sNew, "Newcomer", "N", "N", "Pop", 2000, 1, False)
        Dim oNext As New MediaCollection
        oNext.colAudioMediaTypes = oMediaCollection.colAudioMediaTypes
        oNext.colMediaDirectories = oMediaCollection.colMediaDirectories
        Dim thrdWatcher As New Thread(AddressOf oNext.MediaWatcher)
        thrdWatcher.IsBackground = True
        thrdWatcher.Start()
        Try
            WaitFor(Function() oNext.colFoundMedia.Count > 0 AndAlso Not oNext.bMediaCollectionBuilding)
            Assert.Equal("Come Together", oNext.GetTitleByKey(ComeKey))
            Assert.False(oNext.colFoundMedia.Contains(CreateHash(sNew)))
            thrdWatcher.Interrupt()
            WaitFor(Function() oNext.colFoundMedia.Contains(CreateHash(sNew)) AndAlso Not oNext.bMediaCollectionBuilding)
            File.Delete(sNew)
            thrdWatcher.Interrupt()
            WaitFor(Function() Not oNext.bMediaCollectionBuilding AndAlso Not oNext.GetMediaItemByKey(CreateHash(sNew)).ItemAvailable)
        Finally
            File.WriteAllBytes(sBin, bBin)
            File.WriteAllBytes(sBin & ".bak", bBak)
        End Try
    End Sub

    <Fact()> _
    Public Sub QueriesFilterSortAndCount()
        Assert.Equal({"Come Together", "Something"}, oMediaCollection.GetTitlesByYear("audio", "1969").Cast(Of MediaItem).Select(Function(o) o.Title))
        Dim colYears As String() = oMediaCollection.GetYearsList("AUDIO").Cast(Of String).ToArray()
        Assert.Equal(colYears.OrderBy(Function(s) s), colYears)
        Assert.Subset(New HashSet(Of String)(colYears), New HashSet(Of String)({"1959", "1969", "1982"}))
        Assert.Equal(2, oMediaCollection.GetItemCountByType("photo"))
        Assert.Equal("Come Together", oMediaCollection.GetTitleByKey(ComeKey))
        Assert.Equal("", oMediaCollection.GetTitleByKey("NOSUCHKEY"))
        Assert.Equal({"1999", "02"}, oMediaCollection.GetTitles("AUDIO", "", "", "", "other", "", "").Cast(Of MediaItem).Select(Function(o) o.Title).OrderByDescending(Function(s) s))
        Assert.Equal(2, oMediaCollection.GetTitles("AUDIO", "Rock", "", "", "", "beatles", "").Count)
    End Sub

    <Fact()> _
    Public Sub SongInfoAndGenresAreServedAndASaveWritesTheTags()
        Dim sTags As String = "<option value='New Title'>Title</option><option value='Someone'>Artist</option><option value='Record'>Album</option><option value='Pop'>Genre</option><option value='2001'>Year</option><option value='3'>Track Number</option><option value='9'>Track Count</option><option value='note'>Comments</option>"
        SendArg("saveaudiomediainfo", EditKey & "<DELIM>" & sTags & "<DELIM>")
        Assert.Equal(sTags, ProgramFixture.Request("audiomediainfo.xml?key=" & EditKey).Text)
        Using oFile As TagLib.File = TagLib.File.Create(EditFile)
            Dim oTag As TagLib.Id3v2.Tag = CType(oFile.GetTag(TagLib.TagTypes.Id3v2), TagLib.Id3v2.Tag)
            Assert.Equal({"3", "New Title", "Someone", "Record", "Pop", "2001", "3", "9", "note"}, {CStr(oTag.Version), oTag.Title, oTag.FirstPerformer, oTag.Album, oTag.FirstGenre, CStr(oTag.Year), CStr(oTag.Track), CStr(oTag.TrackCount), oTag.Comment})
        End Using
        SendArg("saveaudiomediainfo", EditKey & "<DELIM><option value='Edit Me'>Title</option><DELIM>")

        Dim sCustom As String = Path.Combine(ProgramFixture.WorkDir, "custom_genres.txt")
        File.WriteAllText(sCustom, "# mine" & vbLf & "Chiptune" & vbLf)
        Dim sGenres As String = ProgramFixture.Request("musicgenres.xml").Text
        File.Delete(sCustom)
        Assert.StartsWith("<option value='-------Standard Genres-------'>-------Standard Genres-------</option><option value='Blues'>Blues</option>", sGenres)
        Assert.Contains("<option value='----Additional Collection Genres----'>", sGenres)
        Assert.EndsWith("<option value='----Custom Collection Genres----'>----Custom Collection Genres----</option><option value='Chiptune'>Chiptune</option>", sGenres)
    End Sub

    <Fact()> _
    Public Sub VideoInfoIsServedAndSaved()
        Dim sTags As String = "<option value='Space Clip'>Title</option><option value='Kubrick'>Director</option><option value='1968'>Year</option><option value='odd'>Comments</option>"
        SendArg("savevideomediainfo", ClipKey & "<DELIM>" & sTags & "<DELIM>")
        Assert.Equal(sTags, ProgramFixture.Request("videomediainfo.xml?key=" & ClipKey).Text)
        SendArg("savevideomediainfo", ClipKey & "<DELIM><option value='clip'>Title</option><DELIM>")
    End Sub

    <Fact()> _
    Public Sub ArtSelectListsFoundPicturesAndAPendingOneBecomesTheArtOnSave()
        Using oSite As New SearchSite(ArtPage)
            Dim sArt As String = oSite.Base & "/image/art.jpg"
            Dim sPage As String = ProgramFixture.Request("audioartselect.htm?key=" & EditKey).Text
            Assert.Contains("savependingart('" & EditKey & "', '" & Web.HttpUtility.UrlEncode(sArt) & "', 'URL')", sPage)
            Assert.DoesNotContain("logo.jpg", sPage)
            Assert.Contains("<img src=""" & sArt & """", ProgramFixture.Request("videoartselect.htm?key=" & ClipKey).Text)

            SendArg("setpendingalbumart", EditKey & "<DELIM>" & sArt & "<DELIM>URL")
            SendArg("saveaudiomediainfo", EditKey & "<DELIM><option value='Edit Me'>Title</option><DELIM>")
            Assert.Equal(90, ArtWidth(EditKey, "big"))
            Assert.Equal(64, ArtWidth(EditKey, "small"))
            Using oFile As TagLib.File = TagLib.File.Create(EditFile)
                Assert.Equal(1, oFile.Tag.Pictures.Length)
            End Using
            SendArg("setpendingalbumart", ClipKey & "<DELIM>" & sArt & "<DELIM>URL")
            SendArg("savevideomediainfo", ClipKey & "<DELIM><option value='clip'>Title</option><DELIM>")
            Assert.Equal(90, ArtWidth(ClipKey, "big"))

            SendArg("clearpendingalbumart", EditKey)
            SendArg("clearpendingalbumart", ClipKey)
            Assert.Equal({"", ""}, {oMediaCollection.GetMediaItemByKey(EditKey).PendingAlbumArtRawID, oMediaCollection.GetMediaItemByKey(ClipKey).PendingAlbumArtSource})
        End Using

        Dim sPicture As String = Path.Combine(ProgramFixture.WorkDir, "local.png")
        ProgramFixture.MakePicture(sPicture, 150, 40, Drawing.Imaging.ImageFormat.Png)
        oMediaCollection.SetAlbumArt(EditKey, sPicture)
        Assert.Equal(150, ArtWidth(EditKey, "big"))
        Using oFile As TagLib.File = TagLib.File.Create(EditFile)
            Assert.Equal(150, New Drawing.Bitmap(New MemoryStream(oFile.Tag.Pictures(0).Data.Data)).Width)
        End Using
    End Sub

    <Fact()> _
    Public Sub ItemInfoUrlIsTheFirstLinkFound()
        Using oSite As New SearchSite(ArtPage)
            Assert.Equal("<option value='" & oSite.Base & "/info/first'>INFOURL</option>", ProgramFixture.Request("getiteminfourl.xml?key=" & ComeKey).Text)
        End Using
    End Sub

    <Fact()> _
    Public Sub V1GenreIndexIsNamedAndV1FillsTheTags()
        Dim oSong As MediaItem = oMediaCollection.GetMediaItemByKey(ProgramFixture.KeyOf(Path.Combine("media", "v1only.mp3")))
        Assert.Equal({"Old Song", "Elder", "Vintage", "Jazz", "1959"}, {oSong.Title, oSong.Artist, oSong.Album, oSong.Genre, oSong.Year})
    End Sub

    <Fact()> _
    Public Sub UntaggedTitleIsTheFileNameBeforeTheFirstDot()
        Assert.Equal("02", oMediaCollection.GetTitleByKey(ProgramFixture.KeyOf(Path.Combine("media", "02.Untagged.mp3"))))
    End Sub

    <Fact()> _
    Public Sub AlbumsKeepCaseVariantsAndOtherMeansOutsideAToZ()
        Dim oCollection As New MediaCollection
        Dim iC As Integer = 0
        For Each sAlbum As String In {"Abbey Road", "ABBEY ROAD", "Abbey Road", "1999", "(Live)", "Zebra"}
            iC += 1
            oCollection.Add("AUDIO", "/songs/" & iC & ".mp3", iC & ".mp3", ".mp3").Album = sAlbum
        Next
        Dim fAlbums = Function(sFilter As String) oCollection.GetAlbums("audio", sFilter).Cast(Of MediaItem).Select(Function(o) o.Album).OrderBy(Function(s) s, StringComparer.Ordinal)
        Assert.Equal({"(Live)", "1999", "ABBEY ROAD", "Abbey Road", "Zebra"}, fAlbums(""))
        Assert.Equal({"(Live)", "1999"}, fAlbums("other"))
    End Sub

    <Fact()> _
    Public Sub WebSearchParsesBetweenMarkersWithInclusiveFlagsExclusionsAndRegex()
        Dim sSearches As String = String.Join(vbLf, {"TEST_1:BASE/search?q=<TITLE>", "TEST_RESULTS_PARSE_START_1:<b>", "TEST_RESULTS_PARSE_END_1:</b>",
            "TEST_START_PARSE_INCLUSIVE_1:1", "TEST_END_PARSE_INCLUSIVE_1:0", "TEST_RESULTS_STARTS_WITH_1:", "TEST_RESULTS_REGEX_1:^<b>[a-z]+$",
            "TEST_RESULTS_EXCLUDE_IF_CONTAINS_1:skip<DELIM>bad"})
        Using oSite As New SearchSite("<b>one</b> <b>bad</b> <b>Three3</b>", sSearches)
            Assert.Equal(New Object() {"<b>one"}, DoWebSearch("TEST", New MediaItem("K", "AUDIO", "", "", "")).ToArray())
        End Using
    End Sub

    <Fact()> _
    Public Sub SaveWithABadTrackNumberLeavesTheFile()
        Dim bBefore() As Byte = File.ReadAllBytes(EditFile)
        SendArg("saveaudiomediainfo", EditKey & "<DELIM><option value='Never'>Title</option><option value='x'>Track Number</option><DELIM>")
        Assert.Equal(bBefore, File.ReadAllBytes(EditFile))
        Assert.NotEqual("Never", oMediaCollection.GetTitleByKey(EditKey))
    End Sub

    ''' <summary>
    ''' Sends an arg as the page script does, then a marking arg behind it, and waits for the mark:
    ''' ProcessArgs runs args one at a time, so the first one is done.
    ''' </summary>
    Private Shared Sub SendArg(ByVal sName As String, ByVal sValue As String)
        Dim oMarked As MediaItem = oMediaCollection.GetMediaItemByKey(ProgramFixture.KeyOf(Path.Combine("photos", "Family", "garden.png")))
        Dim sMark As String = "M" & Guid.NewGuid.ToString("N").ToUpper
        ProgramFixture.Request("songs.htm?" & sName & "=" & Uri.EscapeDataString(sValue) & "&setpendingalbumart=" & Uri.EscapeDataString(oMarked.Key & "<DELIM>x<DELIM>" & sMark))
        WaitFor(Function() oMarked.PendingAlbumArtSource = sMark)
    End Sub

    Private Shared Sub WaitFor(ByVal fDone As Func(Of Boolean))
        Assert.True(ProgramFixture.WaitFor(fDone, 90))
    End Sub

    Private Shared Function ArtWidth(ByVal sKey As String, ByVal sSize As String) As Integer
        Using oImg As New Drawing.Bitmap(New MemoryStream(File.ReadAllBytes(Path.Combine(ProgramFixture.WorkDir, "WWWRoot", "mediaimages", sKey & "_" & sSize & ".jpg"))))
            Return oImg.Width
        End Using
    End Function

    ''' <summary>
    ''' A search site on 127.0.0.1: the page for any search, a 90x70 JPEG for /image/*. searches.txt
    ''' points at it (the shipped one, or the lines given, BASE being its address) until Dispose.
    ''' </summary>
    Private Class SearchSite
        Implements IDisposable
        Private ReadOnly sFile As String = Path.Combine(ProgramFixture.WorkDir, "searches.txt")
        Private ReadOnly sShipped As String = File.ReadAllText(sFile)
        Private ReadOnly oListener As New HttpListener
        Public ReadOnly Base As String = "http://127.0.0.1:" & ProgramFixture.FreePort()

        Public Sub New(ByVal sPage As String, Optional ByVal sSearches As String = Nothing)
            File.WriteAllText(sFile, Text.RegularExpressions.Regex.Replace(If(sSearches, sShipped), "http://127\.0\.0\.1:\d+", "BASE").Replace("BASE", Base))
            Dim oJpeg As New MemoryStream
            Using oBitmap As New Drawing.Bitmap(90, 70)
                oBitmap.Save(oJpeg, Drawing.Imaging.ImageFormat.Jpeg)
            End Using
            Dim bPage() As Byte = Text.Encoding.UTF8.GetBytes(sPage.Replace("BASE", Base))
            oListener.Prefixes.Add(Base & "/")
            oListener.Start()
            Dim thrdServe As New Thread(Sub() Serve(bPage, oJpeg.ToArray()))
            thrdServe.IsBackground = True
            thrdServe.Start()
        End Sub

        Private Sub Serve(ByVal bPage() As Byte, ByVal bJpeg() As Byte)
            Try
                While True
                    Dim oContext As HttpListenerContext = oListener.GetContext()
                    Dim bBody() As Byte = If(oContext.Request.Url.AbsolutePath.StartsWith("/image/"), bJpeg, bPage)
                    oContext.Response.OutputStream.Write(bBody, 0, bBody.Length)
                    oContext.Response.Close()
                End While
            Catch ex As Exception
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            oListener.Close()
            File.WriteAllText(sFile, sShipped)
        End Sub
    End Class
End Class
