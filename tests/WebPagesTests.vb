Imports System.Text.RegularExpressions

''' <summary>
''' The WWWRoot views, themes and file serving through the running web server.
''' </summary>
<Collection("Program")> _
Public Class WebPagesTests

    Private Shared Function Page(ByVal sPath As String, Optional ByVal sHeaders As String = "") As String
        Dim oAnswer As HttpAnswer = ProgramFixture.Request(sPath, sExtraHeaders:=sHeaders)
        Assert.Equal(200, oAnswer.Status)
        Return oAnswer.Text
    End Function

    ' The song titles that songs.htm lists, in its order.
    Private Shared Function Songs(ByVal sQuery As String) As String()
        Return Regex.Matches(Page("songs.htm" & sQuery), "play\('[^']+\.xml'\); return false;"">([^<]*)</a>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Private Shared Function Key(ByVal sRelative As String) As String
        Return ProgramFixture.KeyOf(sRelative)
    End Function

    Private Shared Function WorkFile(ByVal ParamArray saParts() As String) As Byte()
        Return File.ReadAllBytes(Path.Combine(ProgramFixture.WorkDir, Path.Combine(saParts)))
    End Function

    <Fact()> _
    Public Sub SongsPageFiltersAndLinksBackToTheReferer()
        Assert.Equal({"Come Together"}, Songs(""))
        Assert.Equal({"Come Together", "Something"}, Songs("?genrefilter=Rock"))
        Assert.Equal({"1999"}, Songs("?artistfilter=Prince"))
        Assert.Equal({"Come Together", "Something"}, Songs("?albumfilter=Abbey+Road"))
        Assert.Equal({"Old Song"}, Songs("?yearfilter=1959"))
        Assert.Equal({"Something"}, Songs("?titlestartswithfilter=S"))
        Assert.Contains("(Prince)", Page("songs.htm?artistfilter=Prince"))
        Assert.Contains("Search for &#39;old&#39;", Page("songs.htm?search=old"))
        ' Filter and search texts are shown as text.
        Assert.Contains("Search for &#39;R&amp;B&#39;", Page("songs.htm?search=R%26B"))
        Assert.Contains("(&lt;Unknown&gt;)", Page("songs.htm?artistfilter=%3CUnknown%3E"))
        Assert.Contains("Photos (&lt;Family&gt;)", Page("photos.htm?albumfilter=%3CFamily%3E"))
        Dim sPage As String = Page("songs.htm?albumfilter=Abbey+Road", "Referer: http://127.0.0.1/albums.htm" & vbCrLf)
        Assert.Contains("<a href=""/albums.htm"">Albums</a>", sPage)
        Assert.Contains("href=""songs.htm?titlestartswithfilter=other""", sPage)
        Assert.Contains("songs.htm?genrefilter=Rock", sPage)
        Assert.DoesNotContain("href=""/videos.htm""", Page("songs.htm?albumfilter=Abbey+Road", "Referer: http://127.0.0.1/videos.htm" & vbCrLf))
    End Sub

    <Fact()> _
    Public Sub AlbumsArtistsAndGenresByLetter()
        Dim sAlbums As String = Page("albums.htm")
        Assert.Contains("songs.htm?albumfilter=Abbey+Road", sAlbums)
        Assert.Contains("2 tracks", sAlbums)
        Assert.DoesNotContain("Vintage", sAlbums)
        Assert.Contains("albums.htm?albumstartswithfilter=V", sAlbums)
        Assert.Contains("songs.htm?albumfilter=Vintage", Page("albums.htm?albumstartswithfilter=V"))
        Dim sArtists As String = Page("artists.htm?artiststartswithfilter=T")
        Assert.Contains("songs.htm?artistfilter=The+Beatles", sArtists)
        Assert.Contains("2 tracks", sArtists)
        Assert.DoesNotContain("Prince", sArtists)
        Dim sGenres As String = Page("genres.htm?genrestartswithfilter=F")
        Assert.Contains("songs.htm?genrefilter=Funk", sGenres)
        Assert.DoesNotContain("genrefilter=Rock", sGenres)
        Assert.Contains("genres.htm?genrestartswithfilter=J", sGenres)
        ' Other: the genres outside A-Z; a song without a genre has none to list.
        Assert.DoesNotContain("songs.htm?genrefilter=", Page("genres.htm?genrestartswithfilter=other"))
    End Sub

    <Fact()> _
    Public Sub PhotosAndPhotoAlbums()
        Dim sPhotos As String = Page("photos.htm?titlestartswithfilter=B")
        Assert.Contains("beach", sPhotos)
        Assert.Contains("200x100", sPhotos)
        Assert.Contains(Key(Path.Combine("photos", "Holiday", "beach.jpg")) & ".jpg", sPhotos)
        Assert.DoesNotContain("garden", sPhotos)
        Assert.Contains("garden", Page("photos.htm?albumfilter=Family"))
        Dim sAlbums As String = Page("photo_albums.htm?albumstartswithfilter=H")
        Assert.Contains("photos.htm?albumfilter=Holiday", sAlbums)
        Assert.Contains("1 image", sAlbums)
        Assert.DoesNotContain("Family", sAlbums)
    End Sub

    <Fact()> _
    Public Sub VideosVideoAlbumsAndTheVideoDetail()
        Dim sClipKey As String = Key(Path.Combine("media", "Clips", "clip.mp4"))
        Assert.Contains("videodetail.htm?videokey=" & sClipKey, Page("videos.htm"))
        Dim sAlbums As String = Page("video_albums.htm")
        Assert.Contains("videos.htm?albumfilter=Clips", sAlbums)
        Assert.Contains("1 video", sAlbums)
        Dim sDetail As String = Page("videodetail.htm?videokey=" & sClipKey)
        Assert.Contains("<h1>clip</h1>", sDetail)
        Assert.Contains("4.00 KB", sDetail)
        Assert.Contains("Windows Media", sDetail)
        Assert.Contains("Flash Video", sDetail)
        Assert.Contains("openplayer('" & sClipKey & "', '100'", sDetail)
        Assert.Contains("sendplaytostreamer()", sDetail)
    End Sub

    <Fact()> _
    Public Sub LiveVideoPageCarriesTheSourceSize()
        Dim sPage As String = Page("livevideo.htm")
        Assert.Contains("Source: 320x240", sPage)
        Assert.Contains("openplayer('live', '100', '320', '240'", sPage)
    End Sub

    <Fact()> _
    Public Sub AboutShowsTheAboutText()
        Assert.False(String.IsNullOrEmpty(GlobalVariables.gsAboutText))
        Assert.Contains(Web.HttpUtility.HtmlEncode(GlobalVariables.gsAboutText.Split(vbCr)(0)), Page("about.htm"))
    End Sub

    <Fact()> _
    Public Sub ThemeCssIsFilledAndThemesPageListsBothAndCookiePicksOne()
        Dim sCss As String = Page("theme/default/mc_default.css")
        Assert.DoesNotContain("PLACEHOLDER", sCss)
        Assert.Contains("url(background_default.jpg)", sCss)
        Assert.Matches("body \{ background: #[0-9A-Fa-f]{6} ", sCss)
        Assert.DoesNotContain("#000000", sCss)

        Dim sThemes As String = Page("themes.htm")
        For Each sTheme As String In {"default", "slate"}
            Assert.Contains("settheme('" & sTheme & "')", sThemes)
            Assert.Contains("src=""/theme/" & sTheme & "/" & sTheme & "_small.jpg""", sThemes)
            Assert.Equal(200, ProgramFixture.Request("theme/" & sTheme & "/" & sTheme & "_small.jpg").Status)
        Next

        Dim sCookie As String = "Cookie: themename=slate" & vbCrLf
        Assert.Contains("href=""/theme/slate/mc_slate.css""", Page("about.htm", sCookie))
        Assert.Contains("href=""/theme/default/mc_default.css""", Page("about.htm"))
        Assert.Contains("url(background_slate.jpg)", Page("theme/slate/mc_slate.css", sCookie))
    End Sub

    <Fact()> _
    Public Sub ThemeColoursTakeTheSchemeInAnyCaseAndPurpleKeepsItsPlaceOnTheWheel()
        ' 990099 is the wheel's entry at 315 degrees, so it comes back as it is.
        Assert.Equal("#990099", New RYBColor("#990099", "mono", "default", False, 0, False).col(0).sColorHex(0))
        Dim oLower As New RYBColor("#5A7A9A", "triad", "soft", True, 30 / 360, False)
        Dim oCapital As New RYBColor("#5A7A9A", "Triad", "soft", True, 30 / 360, False)
        Assert.Matches("^#[0-9A-F]{6}$", oLower.col(2).sColorHex(0))
        Assert.Equal(oLower.col(2).sColorHex, oCapital.col(2).sColorHex)
    End Sub

    <Fact()> _
    Public Sub FilesByPathAndKeyRangesHeadMissingAndOutsideTheRoot()
        Assert.Equal(WorkFile("WWWRoot", "scripts", "spiffcast.js"), ProgramFixture.Request("scripts/spiffcast.js").Body)
        Dim sSong As String = Path.Combine("media", "Abbey Road", "something.mp3")
        Dim abSong() As Byte = WorkFile(sSong)
        Dim oSong As HttpAnswer = ProgramFixture.Request(Key(sSong) & ".mp3")
        Assert.Contains("Content-Type: audio/mpeg", oSong.Headers)
        Assert.Equal(abSong, oSong.Body)
        Assert.Equal(WorkFile("photos", "Holiday", "beach.jpg"), ProgramFixture.Request(Key(Path.Combine("photos", "Holiday", "beach.jpg")) & ".jpg").Body)

        Dim oRange As HttpAnswer = ProgramFixture.Request(Key(sSong) & ".mp3", sExtraHeaders:="Range: bytes=100-199" & vbCrLf)
        Assert.Equal(206, oRange.Status)
        Assert.Contains("Content-Range: bytes 100-199/" & abSong.Length, oRange.Headers)
        Assert.Equal(abSong.Skip(100).Take(100).ToArray(), oRange.Body)

        Dim oHead As HttpAnswer = ProgramFixture.Request(Key(sSong) & ".mp3", sMethod:="HEAD")
        Assert.Equal(200, oHead.Status)
        Assert.Contains("Content-Length: " & abSong.Length, oHead.Headers)
        Assert.Empty(oHead.Body)

        Dim oMissing As HttpAnswer = ProgramFixture.Request("scripts/nosuch.js")
        Assert.Equal(404, oMissing.Status)
        Assert.Contains("404 Not Found", oMissing.Text)

        For Each sOutside As String In {"..\settings.txt", "../settings.txt", "..%5Csettings.txt", "scripts\..\..\settings.txt"}
            Dim oAnswer As HttpAnswer = ProgramFixture.Request(sOutside)
            Assert.DoesNotContain("WEBSERVERPASSWORD", oAnswer.Text)
        Next
    End Sub

    <Fact()> _
    Public Sub UnknownAgentGetsUnsupportedBrowserAndABrowserGetsItsCookies()
        Dim oCurl As HttpAnswer = ProgramFixture.Request("about.htm", sUserAgent:="curl/7.88.1")
        Assert.Contains("Unsupported browser", oCurl.Text)
        Assert.DoesNotContain(GlobalVariables.gsAboutText, oCurl.Text)
        Dim oBrowser As HttpAnswer = ProgramFixture.Request("about.htm")
        Assert.Contains("Set-Cookie: browsername=firefox;", oBrowser.Headers)
        Assert.Contains("Set-Cookie: platform=windows;", oBrowser.Headers)
    End Sub

    <Fact()> _
    Public Sub APageHoldingPlaylistUrlGetsTheGuardsPage()
        Dim sFile As String = Path.Combine(ProgramFixture.WorkDir, "WWWRoot", "guarded.htm")
        File.WriteAllText(sFile, "<html><body>var playlist_url = 'x';</body></html>")
        Try
            Dim oAnswer As HttpAnswer = ProgramFixture.Request("guarded.htm")
            Assert.Equal(404, oAnswer.Status)
            Assert.Contains("This page has been changed and is not served.", oAnswer.Text)
            Assert.DoesNotContain("playlist_url", oAnswer.Text)
        Finally
            File.Delete(sFile)
        End Try
    End Sub

    <Fact()> _
    Public Sub DonateButtonAndTheFiveAmounts()
        Assert.Contains("location='paypaldonate.htm'", Page("about.htm"))
        Assert.Equal(200, ProgramFixture.Request("paypaldonate.gif").Status)
        Dim sDonate As String = Page("paypaldonate.htm")
        Assert.Equal({"5.00", "10.00", "15.00", "20.00", "25.00"}, Regex.Matches(sDonate, "A Donation of \$([0-9.]+)").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray())
    End Sub

    <Fact()> _
    Public Sub TitleStartsWithOtherListsTitlesOutsideAToZ()
        Assert.Equal({"02", "1999"}, Songs("?titlestartswithfilter=other"))
        Assert.Equal({"1999"}, Songs("?titlestartswithfilter=other&genrefilter=Funk"))
    End Sub

    <Fact()> _
    Public Sub SearchLooksInTitleAlbumArtistYearAndGenre()
        Assert.Equal({"Come Together"}, Songs("?search=together"))
        Assert.Equal({"Old Song"}, Songs("?search=vintage"))
        Assert.Equal({"Come Together", "Something"}, Songs("?search=beatles"))
        Assert.Equal({"Come Together", "Something"}, Songs("?search=1969"))
        Assert.Equal({"1999"}, Songs("?search=FUNK"))
    End Sub

    <Fact()> _
    Public Sub RangePastTheFileEndOrOpenGetsTheBytesToTheEnd()
        Dim sSong As String = Path.Combine("media", "Abbey Road", "something.mp3")
        Dim abSong() As Byte = WorkFile(sSong)
        Dim oRange As HttpAnswer = ProgramFixture.Request(Key(sSong) & ".mp3", sExtraHeaders:="Range: bytes=" & (abSong.Length - 10) & "-" & (abSong.Length + 5000) & vbCrLf)
        Assert.Equal(206, oRange.Status)
        Assert.Contains("Content-Range: bytes " & (abSong.Length - 10) & "-" & (abSong.Length - 1) & "/" & abSong.Length, oRange.Headers)
        Assert.Equal(abSong.Skip(abSong.Length - 10).ToArray(), oRange.Body)
        ' An open end, as browsers ask for media, also runs to the file's end.
        oRange = ProgramFixture.Request(Key(sSong) & ".mp3", sExtraHeaders:="Range: bytes=100-" & vbCrLf)
        Assert.Contains("Content-Range: bytes 100-" & (abSong.Length - 1) & "/" & abSong.Length, oRange.Headers)
        Assert.Equal(abSong.Skip(100).ToArray(), oRange.Body)
    End Sub
End Class
