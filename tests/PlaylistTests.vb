Imports System.Text.RegularExpressions

''' <summary>
''' Playlists through the running web server as the page script drives it.
''' </summary>
<Collection("Program")> _
Public Class PlaylistTests

    Private Shared Function Key(ByVal sFile As String) As String
        Return ProgramFixture.KeyOf(Path.Combine("media", "Abbey Road", sFile))
    End Function

    Private Shared Function Xml(ByVal sPath As String, Optional ByVal sFrom As String = "127.0.0.1") As String
        Return ProgramFixture.Request(sPath, sFromAddress:=sFrom).Text
    End Function

    ' As addalltoplaylist() does: start, DATA chunks, then the name encoded twice.
    Private Shared Function Save(ByVal sName As String, ByVal ParamArray saData() As String) As String
        Xml("saveplayliststart.xml")
        For Each sData As String In saData
            Xml("saveplaylistaddsongs.xml?DATA=" & sData)
        Next
        Return Xml("saveplaylistcomplete.xml?NAME=" & Uri.EscapeDataString(Uri.EscapeDataString(sName)))
    End Function

    Private Shared Function Saved(ByVal sName As String) As String
        Return File.ReadAllText(Path.Combine(ProgramFixture.WorkDir, "WWWRoot", "playlists", sName & ".xml"))
    End Function

    Private Shared Function Titles(ByVal sXspf As String) As String()
        Return Regex.Matches(sXspf, "<title>(.*?)</title>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact()> _
    Public Sub SaveInTwoDataCallsWritesTheSongsAsXspf()
        Assert.Equal("<option value='TRUE'>Result</option>", Save("Road Trip", Key("come.mp3") & "," & Key("something.mp3") & ",", Key("1999.mp3")))
        Dim sXspf As String = Saved("Road Trip")
        Assert.StartsWith("<?xml version=""1.0"" encoding=""UTF-8""?><playlist version=""0"" xmlns=""http://xspf.org/ns/0/""><trackList><track><location>" & Key("come.mp3") & ".mp3</location><creator>The Beatles</creator><album>Abbey Road</album><image>/mediaimages/" & Key("come.mp3") & "_big.jpg</image><title>Come Together</title>", sXspf)
        Assert.Equal(New String() {"Come Together", "Something", "1999"}, Titles(sXspf))
        Assert.Equal(1, Regex.Matches(sXspf, "<image>").Count)
    End Sub

    <Fact()> _
    Public Sub SavedPlaylistIsListedReadAndDeletedAndNothingOutsideTheFolder()
        Save("Listed", Key("1999.mp3") & "," & Key("come.mp3"))
        Assert.Contains("<option value='/playlists/Listed.xml'>Listed</option>", Xml("playlists.xml"))
        Assert.Equal("<option value='" & Key("1999.mp3") & "'>1999</option><option value='" & Key("come.mp3") & "'>Come Together</option>", Xml("playlisttracks.xml?playlist=Listed"))

        Dim sOutside As String = Path.Combine(ProgramFixture.WorkDir, "WWWRoot", "outside.xml")
        File.WriteAllText(sOutside, "keep")
        Xml("deleteplaylist.xml?NAME=..%5Coutside")
        Xml("deleteplaylist.xml?NAME=..%2Foutside")
        Assert.True(File.Exists(sOutside))
        File.Delete(sOutside)

        Assert.Equal("<option value='TRUE'>Result</option>", Xml("deleteplaylist.xml?NAME=Listed"))
        Assert.DoesNotContain("Listed", Xml("playlists.xml"))
    End Sub

    ' The text that a callback= answer's script hands sCallback, as the script reads it.
    Private Shared Function CallbackText(ByVal sAnswer As String, ByVal sCallback As String) As String
        Dim oMatch As Match = Regex.Match(sAnswer, "<script type=""text/javascript"">" & vbCrLf & Regex.Escape(sCallback) & "\(""(.*)""\);" & vbCrLf & "</script>")
        Assert.True(oMatch.Success, sAnswer)
        Assert.DoesNotContain("<", oMatch.Groups(1).Value)
        Return Regex.Unescape(oMatch.Groups(1).Value)
    End Function

    <Fact()> _
    Public Sub KeyXmlIsTheSongsOneTrackPlaylistAndCallbackWrapsIt()
        Dim sXspf As String = Xml(Key("something.mp3") & ".xml")
        Assert.Equal("<?xml version=""1.0"" encoding=""UTF-8""?><playlist version=""0"" xmlns=""http://xspf.org/ns/0/""><trackList><track><location>" & Key("something.mp3") & ".mp3</location><creator>The Beatles</creator><album>Abbey Road</album><title>Something</title><meta rel="""">audio</meta></track></trackList></playlist>", sXspf)
        Assert.Equal(sXspf, CallbackText(Xml(Key("something.mp3") & ".xml?callback=show"), "show"))

        ' A title with a backslash reaches the script's function as it is.
        Dim sList As String = Path.Combine(ProgramFixture.WorkDir, "WWWRoot", "playlists", "Slash.xml")
        File.WriteAllText(sList, "<playlist><trackList><track><location>K1.mp3</location><title>Either\Or</title></track></trackList></playlist>")
        Try
            Dim sTracks As String = Xml("playlisttracks.xml?playlist=Slash")
            Assert.Equal("<option value='K1'>Either\Or</option>", sTracks)
            Assert.Equal(sTracks, CallbackText(Xml("playlisttracks.xml?playlist=Slash&callback=player.show"), "player.show"))
        Finally
            File.Delete(sList)
        End Try
    End Sub

    <Fact()> _
    Public Sub PendingSaveIsKeptPerClientAddress()
        Xml("saveplayliststart.xml", "127.0.0.4")
        Xml("saveplaylistaddsongs.xml?DATA=" & Key("come.mp3") & ",", "127.0.0.4")
        Xml("saveplayliststart.xml", "127.0.0.5")
        Xml("saveplaylistaddsongs.xml?DATA=" & Key("something.mp3") & ",", "127.0.0.5")
        Xml("saveplaylistcomplete.xml?NAME=Four", "127.0.0.4")
        Assert.Equal(New String() {"Come Together"}, Titles(Saved("Four")))
    End Sub

    <Fact()> _
    Public Sub NameWithUnsafeCharactersIsSavedAndListedUnderItsSafeName()
        Save("Rock/Pop: Vol. 2?", Key("1999.mp3"))
        Assert.Equal(New String() {"1999"}, Titles(Saved("Rock_Pop_ Vol. 2_")))
        Assert.Contains("<option value='/playlists/Rock_Pop_ Vol. 2_.xml'>Rock_Pop_ Vol. 2_</option>", Xml("playlists.xml"))
    End Sub

    <Fact()> _
    Public Sub UnknownKeyIsSkippedInASavedList()
        Save("Skips", Key("come.mp3") & ",NOSUCHKEY," & Key("1999.mp3"))
        Assert.Equal(New String() {"Come Together", "1999"}, Titles(Saved("Skips")))
    End Sub
End Class
