Imports System.Net.Sockets
Imports System.Threading
Imports SpiffCast

''' <summary>
''' Streaming through the VLC stand-in and the remote control through uutx: args go over
''' HTTP as the pages send them, WebServer.ProcessArgs runs them, and the tests read what the
''' stand-ins did. Each test stops its stream.
''' </summary>
<Collection("Program")> _
Public Class StreamingTests
    Private Shared sFixtureSource As String

    Private Shared Function Key(ByVal sFile As String) As String
        Return ProgramFixture.KeyOf(Path.Combine("media", If(sFile = "clip.mp4", "Clips", "Abbey Road"), sFile))
    End Function

    Private Shared Sub Send(ByVal sArgs As String)
        Assert.Equal(200, ProgramFixture.Request("about.htm?" & sArgs).Status)
    End Sub

    Private Shared Function WaitFor(ByVal fDone As Func(Of Boolean)) As Boolean
        Return ProgramFixture.WaitFor(fDone, 20)
    End Function

    ' The stand-in's answer on its control port, "" while none listens there.
    Private Shared Function Ask(ByVal sRequest As String) As String
        Try
            Using oClient As New Net.WebClient
                Return oClient.DownloadString("http://127.0.0.1:46875/requests/" & sRequest)
            End Using
        Catch ex As Net.WebException
            Return ""
        End Try
    End Function

    ' The command lines of the stand-ins this run's program started (their input is in WorkDir).
    Private Shared Function Running() As String()
        Dim colLines As New List(Of String)
        For Each sDir As String In Directory.GetDirectories("/proc")
            Try
                Dim sLine As String = File.ReadAllText(sDir & "/cmdline").Replace(ChrW(0), " ")
                If sLine.Contains("VLC.exe") AndAlso sLine.Contains(ProgramFixture.WorkDir) Then colLines.Add(sLine)
            Catch ex As Exception
            End Try
        Next
        Return colLines.ToArray()
    End Function

    ' Starts a stream; returns the stand-in's arguments once it runs with sExpected among them and answers.
    Private Shared Function Stream(ByVal sArg As String, ByVal sExpected As String) As String
        Send(sArg)
        Assert.True(WaitFor(Function() Running().Any(Function(s) s.Contains(sExpected)) AndAlso Ask("status.xml") <> ""), sArg)
        Return Running().Single()
    End Function

    ' Points VIDEOSOURCE at a source long enough to pause and seek in (25 s at the stand-in's
    ' 1000 kbit/s; byte i is i Mod 251). Done puts the fixture's back and stops the stream.
    Private Shared Function LiveSource() As String
        LiveSource = Path.Combine(ProgramFixture.WorkDir, "live.mp4")
        If Not File.Exists(LiveSource) Then File.WriteAllBytes(LiveSource, Enumerable.Range(0, 3200000).Select(Function(i) CByte(i Mod 251)).ToArray())
        If sFixtureSource Is Nothing Then sFixtureSource = oSettings.GetSettings("VIDEOSOURCE")
        oSettings.AddSettings("VIDEOSOURCE", LiveSource)
    End Function

    Private Shared Sub Done()
        If sFixtureSource IsNot Nothing Then oSettings.AddSettings("VIDEOSOURCE", sFixtureSource)
        Send("stopstreaming=1")
        Assert.True(WaitFor(Function() Running().Length = 0))
    End Sub

    <Fact()> _
    Public Sub StreamAudioServesTheSongAndANewStreamStopsTheOld()
        Try
            Dim bSong() As Byte = File.ReadAllBytes(Path.Combine(ProgramFixture.WorkDir, "media", "Abbey Road", "come.mp3"))
            Stream("streamaudio=" & Key("come.mp3") & "_MP3-128K", "come.mp3")
            Using oClient As New TcpClient("127.0.0.1", CInt(oSettings.GetSettings("VLCSTREAMINGPORT")))
                oClient.GetStream().Write(Text.Encoding.ASCII.GetBytes("GET / HTTP/1.0" & vbCrLf & vbCrLf), 0, 18)
                Dim bServed() As Byte = HttpAnswer.Read(oClient.GetStream()).Body
                ' From where play has got to, to the end of the song.
                Assert.InRange(bServed.Length, 1, bSong.Length)
                Assert.Equal(bSong.Skip(bSong.Length - bServed.Length), bServed)
            End Using
            ' Stream() finds the new stand-in the only one running.
            Stream("streamaudio=" & Key("something.mp3") & "_FLASH-MP3-96K", "something.mp3")
            Assert.True(WaitFor(Function() Ask("playlist.xml").Contains("something.mp3")))
        Finally
            Done()
        End Try
    End Sub

    <Fact()> _
    Public Sub StreamVideoStartsWithTheWorkedOutSizesAndLiveUsesTheVideoSource()
        Try
            Dim sArgs As String = Stream("streamvideo=" & Key("clip.mp4") & "_FLASH-FLV-VBR-100_320_180_1000", "clip.mp4")
            Assert.Contains("vb=800,width=320,height=176,vfilter=canvas{width=320,height=180,aspect=16:9},acodec=mp3,ab=128,", sArgs)
            Assert.Equal(oMediaCollection.GetTitleByKey(Key("clip.mp4")), gsNowPlayingTitle)

            sArgs = Stream("streamvideo=live_FLASH-LIVE-VBR-100_256_192_1000", LiveSource())
            Assert.Contains("VLC.exe " & LiveSource() & " --intf", sArgs)
            Assert.Contains("width=256,height=192,vfilter=canvas{width=342,height=192,aspect=16:9}", sArgs)
            Assert.Equal("Live TV", gsNowPlayingTitle)
        Finally
            Done()
        End Try
    End Sub

    <Fact()> _
    Public Sub StreamSizesFollowTheClientsBandwidth()
        Try
            Dim sArgs As String = Stream("streamvideo=" & Key("clip.mp4") & "_WM-WMV-VBR-100_640_360_1000", "vcodec=WMV2")
            Assert.Contains("vb=800,width=640,height=352,vfilter=canvas{width=640,height=360,aspect=16:9},acodec=wma2,ab=128,", sArgs)
            sArgs = Stream("streamvideo=" & Key("clip.mp4") & "_WM-WMV-VBR-100_640_360_600", "vb=350")
            Assert.Contains("vb=350,width=320,height=176,vfilter=canvas{width=320,height=180,aspect=16:9},acodec=wma2,ab=96,", sArgs)
            ' Too little bandwidth: the stream stops, none starts, and the next arg runs at once.
            Assert.Equal({"POWER 20DF10EF"}, Press("streamvideo=" & Key("clip.mp4") & "_WM-WMV-VBR-100_640_360_10&button=POWER", "POWER 20DF10EF"))
            Assert.Empty(Running())
        Finally
            Done()
        End Try
    End Sub

    <Fact()> _
    Public Sub PauseResumeSeekAndStopReachTheStreamer()
        Try
            Stream("streamvideo=live_WM-LIVE-VBR-100_320_240_1000", LiveSource())
            Send("pausestreaming=1")
            Assert.True(WaitFor(Function() Ask("status.xml").Contains("<state>paused</state>")))
            Send("resumestreaming=1")
            Assert.True(WaitFor(Function() Ask("status.xml").Contains("<state>playing</state>")))
            Send("streamseek=50")
            Dim dPosition As Double = 0
            Assert.True(WaitFor(Function()
                                    Dim oMatch = Text.RegularExpressions.Regex.Match(ProgramFixture.Request("streamerposition.xml").Text, "<option value='([\d.]+)'>Position</option>")
                                    dPosition = If(oMatch.Success, Val(oMatch.Groups(1).Value), 0)
                                    Return dPosition >= 0.5
                                End Function))
            Assert.InRange(dPosition, 0.5, 0.7)
            Done()
            Assert.Equal("", gsNowPlayingTitle)
        Finally
            Done()
        End Try
    End Sub

    <Fact()> _
    Public Sub DynamicFlashRelaysTheStreamAndThePlayerFilesNameIt()
        Try
            Stream("streamvideo=live_FLASH-LIVE-VBR-100_320_240_1000", LiveSource())
            Dim sPort As String = oSettings.GetSettings("VLCSTREAMINGPORT")
            Dim sAsx As String = ProgramFixture.Request("nowplaying.asx", bAuth:=False).Text
            Assert.Contains("<TITLE>Live TV</TITLE>", sAsx)
            Assert.Matches("<REF HREF=""http://\d+\.\d+\.\d+\.\d+:" & sPort & "/"" />", sAsx)
            Dim sScript As String = ProgramFixture.Request("openplayer_common.js").Text
            Assert.Contains("var nowplayingtitle = 'Live TV';", sScript)
            Assert.Contains("var streamhost = '127.0.0.1';", sScript)
            Assert.Contains("var streamport = '" & sPort & "';", sScript)

            Using oClient As New TcpClient("127.0.0.1", ProgramFixture.Port)
                oClient.ReceiveTimeout = 10000
                Dim bRequest() As Byte = Text.Encoding.ASCII.GetBytes("GET /dynamicflash.flv HTTP/1.1" & vbCrLf & "User-Agent: " & ProgramFixture.Browser & vbCrLf & "Connection: close" & vbCrLf &
                    "Authorization: Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(ProgramFixture.User & ":" & ProgramFixture.Password)) & vbCrLf & vbCrLf)
                oClient.GetStream().Write(bRequest, 0, bRequest.Length)
                Dim oAll As New MemoryStream
                Dim b(65535) As Byte
                Dim iRead As Integer = 1
                While oAll.Length < 60000 AndAlso iRead > 0
                    iRead = oClient.GetStream().Read(b, 0, b.Length)
                    oAll.Write(b, 0, iRead)
                End While
                Dim sAll As String = Text.Encoding.ASCII.GetString(oAll.ToArray())
                Assert.Contains("Content-Length: -1" & vbCrLf & "Content-Type: video/x-flv" & vbCrLf & vbCrLf, sAll)
                ' A run of the source's bytes, each one more than the last (Mod 251).
                Dim bBody() As Byte = oAll.ToArray().Skip(sAll.IndexOf(vbCrLf & vbCrLf) + 4).ToArray()
                Assert.True(bBody.Length > 1000)
                Assert.True(Enumerable.Range(1, bBody.Length - 1).All(Function(i) bBody(i) = (bBody(i - 1) + 1) Mod 251))
                ' The streamer stops: the relay ends and closes the connection.
                Send("stopstreaming=1")
                While iRead > 0
                    iRead = oClient.GetStream().Read(b, 0, b.Length)
                End While
            End Using
        Finally
            Done()
        End Try
    End Sub

    <Fact()> _
    Public Sub FrameGrabGivesTheNewVideoPicturesSizeAndLength()
        Dim oClip As MediaItem = oMediaCollection.GetMediaItemByKey(Key("clip.mp4"))
        For Each sSize As String In New String() {"big", "small"}
            Assert.True(File.Exists(Path.Combine(ProgramFixture.WorkDir, "WWWRoot", "mediaimages", oClip.Key & "_" & sSize & ".jpg")), sSize)
        Next
        Assert.Equal("320x240", oClip.Dimensions)
        Assert.Equal("00:00:00", oClip.Duration)
        Assert.Contains("H264", oClip.VideoCodec)
        Assert.Contains("AAC", oClip.AudioCodec)
        ' VLC tells its position as a fraction: play has reached the seek's place, so the frame is
        ' taken there at once, without the pause path's 10 s more.
        Dim oWatch As Stopwatch = Stopwatch.StartNew()
        Assert.True(oMediaCollection.GetVideoFrame(oClip))
        Assert.InRange(oWatch.Elapsed.TotalSeconds, 0, 25)
    End Sub

    ' Presses buttons in one request, with codes added to remotecodes.txt for the while; returns the
    ' lines uutx recorded once sLast is among them.
    Private Shared Function Press(ByVal sButtons As String, ByVal sLast As String, ByVal ParamArray sExtraCodes() As String) As String()
        Dim sCodes As String = Path.Combine(ProgramFixture.WorkDir, "Tools", "remotecodes.txt")
        Dim sSent As String = Path.Combine(ProgramFixture.WorkDir, "Tools", "uutx_sent.txt")
        Dim sShipped As String = File.ReadAllText(sCodes)
        File.AppendAllLines(sCodes, sExtraCodes)
        File.Delete(sSent)
        Try
            Send(sButtons)
            Assert.True(WaitFor(Function() File.Exists(sSent) AndAlso File.ReadAllText(sSent).Contains(sLast)))
            Return File.ReadAllLines(sSent)
        Finally
            File.WriteAllText(sCodes, sShipped)
        End Try
    End Function

    <Fact()> _
    Public Sub ButtonRecordsTheCodeRefusesAnUnknownNameAndNeverPassesAnOption()
        Assert.Equal({"POWER 20DF10EF", "MUTE 20DF906F"}, Press("button=POWER&button=NOSUCH&button=-MUTE&button=MUTE", "MUTE 20DF906F", "-MUTE 99"))
    End Sub

    <Fact()> _
    Public Sub QuoteArgumentKeepsQuotesAndBackslashes()
        Assert.Equal({"A\""B\ 51", "C\\""D 52", "END 53"}, Press("button=A\""B\&button=C\\""D&button=END", "END 53", "A\""B\ 51", "C\\""D 52", "END 53"))
    End Sub

    <Fact()> _
    Public Sub GetVLCArgsPicksTheLineOfTheConfigAsked()
        Assert.StartsWith("""<AUDIO FILE PLACEHOLDER>"" --intf dummy", GetVLCArgs("MP3-128K"))
        Assert.Contains("mux=ffmpeg{mux=flv},dst=127.0.0.1:54759/stream.flv", GetVLCArgs("FLASH-MP3-96K"))
        ' A name that begins another config's name is not that config.
        Assert.Equal("", GetVLCArgs("FLASH-FLV-VBR-10"))
        Assert.Equal("", GetVLCArgs("MP3"))
    End Sub
End Class
