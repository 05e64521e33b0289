Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Starts the program once for all tests, as a user does: a working folder with the shipped files,
''' a settings.txt on free ports, small real media, then Form1.Main on its own thread.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable
    Public Const User As String = "tester"
    Public Const Password As String = "secret"
    Public Const Browser As String = "Mozilla/5.0 (Windows NT 10.0; Win64; x64) Gecko/20100101 Firefox/120.0"

    Public Shared WorkDir As String
    Public Shared Port As Integer
    Public Shared SSLPort As Integer
    Public Shared VLCProxyPort As Integer = FreePort()
    Public Shared MainForm As Form
    Public Shared RepoDir As String

    Public Sub New()
        Dim sExeDir As String = Path.GetDirectoryName(GetType(SpiffCast.WebServer).Assembly.Location)
        RepoDir = sExeDir
        While Not Directory.Exists(Path.Combine(RepoDir, "stubs"))
            RepoDir = Path.GetDirectoryName(RepoDir)
        End While
        WorkDir = Path.Combine(Path.GetTempPath(), "spiffcast-tests-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(WorkDir)
        CopyFolder(Path.Combine(sExeDir, "WWWRoot"), Path.Combine(WorkDir, "WWWRoot"))
        CopyFolder(Path.Combine(sExeDir, "Tools"), Path.Combine(WorkDir, "Tools"))
        For Each sName As String In New String() {"searches.txt", "SSLCertificate.cer"}
            If File.Exists(Path.Combine(sExeDir, sName)) Then File.Copy(Path.Combine(sExeDir, sName), Path.Combine(WorkDir, sName))
        Next
        MakeMedia()

        Port = FreePort()
        SSLPort = FreePort()
        File.WriteAllText(Path.Combine(WorkDir, "settings.txt"), String.Join(vbLf, New String() {
            "WEBSERVERPORT:" & Port, "SSLWEBSERVERPORT:" & SSLPort, "WEBSERVERUSER:" & User, "WEBSERVERPASSWORD:" & Password,
            "VLCPROXYPORT:" & VLCProxyPort,
            "VLCSTREAMINGPORT:" & FreePort(), "VLCDIRECTORY:" & WorkDir, "LIVEVIDEOWIDTH:320", "LIVEVIDEOHEIGHT:240",
            "VIDEOSOURCE:" & Path.Combine(WorkDir, "media", "Clips", "clip.mp4"),
            "MEDIADIRECTORIES:" & Path.Combine(WorkDir, "media"), "PHOTODIRECTORIES:" & Path.Combine(WorkDir, "photos")}) & vbLf)

        Environment.SetEnvironmentVariable("PATH", Path.Combine(RepoDir, "stubs", "bin") & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Directory.SetCurrentDirectory(WorkDir)

        Dim thrdProgram As New Thread(AddressOf SpiffCast.Form1.Main)
        thrdProgram.SetApartmentState(ApartmentState.STA)
        thrdProgram.IsBackground = True
        thrdProgram.Start()
        Dim dtGiveUp As DateTime = Now.AddSeconds(60)
        While MainForm Is Nothing OrElse Not ControlText("lblStatus").StartsWith("Web server running")
            If Now > dtGiveUp Then Throw New TimeoutException("The main window did not start the web server")
            Thread.Sleep(100)
            If Application.OpenForms.Count > 0 Then MainForm = Application.OpenForms(0)
        End While
        WaitForScan()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(Path.GetTempPath())
        Try
            Directory.Delete(WorkDir, True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Waits until MediaWatcher's pass is over (the new video's frame grab takes about 20 s).
    ''' </summary>
    Public Shared Sub WaitForScan()
        Thread.Sleep(500)
        WaitFor(Function() Not SpiffCast.GlobalVariables.oMediaCollection.bMediaCollectionBuilding, 120)
    End Sub

    ''' <summary>
    ''' Polls fDone every 100 ms for at most iSeconds; tells whether it came true.
    ''' </summary>
    Public Shared Function WaitFor(ByVal fDone As Func(Of Boolean), ByVal iSeconds As Integer) As Boolean
        Dim dtGiveUp As DateTime = Now.AddSeconds(iSeconds)
        While Not fDone()
            If Now > dtGiveUp Then Return False
            Thread.Sleep(100)
        End While
        Return True
    End Function

    Public Shared Function ControlText(ByVal sName As String) As String
        Return CStr(MainForm.Invoke(Function() MainForm.Controls(sName).Text))
    End Function

    Public Shared Function FreePort() As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function

    ''' <summary>
    ''' The key that MediaCollection gives a file: the hash of its full path.
    ''' </summary>
    Public Shared Function KeyOf(ByVal sRelativePath As String) As String
        Return SpiffCast.GlobalVariables.CreateHash(Path.Combine(WorkDir, sRelativePath))
    End Function

    ''' <summary>
    ''' One HTTP request on a new connection; returns the status code, and the headers and body.
    ''' </summary>
    Public Shared Function Request(ByVal sPath As String, Optional ByVal bAuth As Boolean = True, Optional ByVal sUserAgent As String = Browser,
                                   Optional ByVal sMethod As String = "GET", Optional ByVal sExtraHeaders As String = "",
                                   Optional ByVal sPassword As String = Password, Optional ByVal sFromAddress As String = "127.0.0.1") As HttpAnswer
        Using oClient As New TcpClient(New IPEndPoint(IPAddress.Parse(sFromAddress), 0))
            oClient.ReceiveTimeout = 30000
            oClient.Connect("127.0.0.1", Port)
            Dim oStream As NetworkStream = oClient.GetStream()
            Dim sRequest As String = sMethod & " /" & sPath & " HTTP/1.1" & vbCrLf & "Host: 127.0.0.1:" & Port & vbCrLf &
                "User-Agent: " & sUserAgent & vbCrLf & "Connection: close" & vbCrLf & sExtraHeaders
            If bAuth Then sRequest &= "Authorization: Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(User & ":" & sPassword)) & vbCrLf
            Dim bRequest() As Byte = Text.Encoding.ASCII.GetBytes(sRequest & vbCrLf)
            oStream.Write(bRequest, 0, bRequest.Length)
            Return HttpAnswer.Read(oStream)
        End Using
    End Function

    Public Shared Sub CopyFolder(ByVal sFrom As String, ByVal sTo As String)
        If Not Directory.Exists(sFrom) Then Exit Sub
        Directory.CreateDirectory(sTo)
        For Each sDir As String In Directory.GetDirectories(sFrom, "*", SearchOption.AllDirectories)
            Directory.CreateDirectory(sDir.Replace(sFrom, sTo))
        Next
        For Each sFile As String In Directory.GetFiles(sFrom, "*", SearchOption.AllDirectories)
            File.Copy(sFile, sFile.Replace(sFrom, sTo), True)
        Next
    End Sub

    ''' <summary>
    ''' Two albums of songs (v2.3 tags with a picture, a v1 tag only, no tag), a video and photos in
    ''' two folders.
    ''' </summary>
    Private Shared Sub MakeMedia()
        Dim sAlbum As String = Path.Combine(WorkDir, "media", "Abbey Road")
        Directory.CreateDirectory(sAlbum)
        Directory.CreateDirectory(Path.Combine(WorkDir, "media", "Clips"))
        WriteMp3(Path.Combine(sAlbum, "come.mp3"), "Come Together", "The Beatles", "Abbey Road", "Rock", 1969, 1, True)
        WriteMp3(Path.Combine(sAlbum, "something.mp3"), "Something", "The Beatles", "Abbey Road", "Rock", 1969, 2, False)
        WriteMp3(Path.Combine(sAlbum, "1999.mp3"), "1999", "Prince", "1999", "Funk", 1982, 1, False)
        WriteMp3(Path.Combine(WorkDir, "media", "v1only.mp3"), Nothing, Nothing, Nothing, Nothing, 0, 0, False)
        Using oFile As TagLib.File = TagLib.File.Create(Path.Combine(WorkDir, "media", "v1only.mp3"))
            Dim oV1 As TagLib.Tag = oFile.GetTag(TagLib.TagTypes.Id3v1, True)
            oV1.Title = "Old Song"
            oV1.Performers = New String() {"Elder"}
            oV1.Album = "Vintage"
            oV1.Genres = New String() {"Jazz"}
            oV1.Year = 1959
            oFile.Save()
        End Using
        WriteMp3(Path.Combine(WorkDir, "media", "02.Untagged.mp3"), Nothing, Nothing, Nothing, Nothing, 0, 0, False)
        File.WriteAllBytes(Path.Combine(WorkDir, "media", "Clips", "clip.mp4"), Enumerable.Repeat(CByte(7), 4096).ToArray())
        MakePicture(Path.Combine(WorkDir, "photos", "Holiday", "beach.jpg"), 200, 100, Drawing.Imaging.ImageFormat.Jpeg)
        MakePicture(Path.Combine(WorkDir, "photos", "Family", "garden.png"), 80, 60, Drawing.Imaging.ImageFormat.Png)
        Directory.CreateDirectory(Path.Combine(WorkDir, "media", "Edit"))
        WriteMp3(Path.Combine(WorkDir, "media", "Edit", "edit.mp3"), "Edit Me", "", "", "", 0, 0, False)
        ' The video's folder and a photo album are read-only, as on a share or a disc.
        For Each sFolder As String In {Path.Combine(WorkDir, "media", "Clips"), Path.Combine(WorkDir, "photos", "Holiday")}
            Dim oFolder As New DirectoryInfo(sFolder)
            oFolder.Attributes = oFolder.Attributes Or FileAttributes.ReadOnly
        Next
    End Sub

    ''' <summary>
    ''' An MP3 of silent MPEG-1 layer III frames, tagged through TagLibSharp when sTitle is given.
    ''' </summary>
    Public Shared Sub WriteMp3(ByVal sFile As String, ByVal sTitle As String, ByVal sArtist As String, ByVal sAlbum As String, ByVal sGenre As String, ByVal iYear As Integer, ByVal iTrack As Integer, ByVal bPicture As Boolean)
        Dim oData As New MemoryStream
        For iFrame As Integer = 1 To 40
            oData.Write(New Byte() {&HFF, &HFB, &H90, &H64}, 0, 4)
            oData.Write(New Byte(413) {}, 0, 414)
        Next
        File.WriteAllBytes(sFile, oData.ToArray())
        If sTitle Is Nothing Then Exit Sub
        Using oFile As TagLib.File = TagLib.File.Create(sFile)
            Dim oV2 As TagLib.Id3v2.Tag = CType(oFile.GetTag(TagLib.TagTypes.Id3v2, True), TagLib.Id3v2.Tag)
            oV2.Version = 3
            oV2.Title = sTitle
            oV2.Performers = New String() {sArtist}
            oV2.Album = sAlbum
            oV2.Genres = New String() {sGenre}
            oV2.Year = CUInt(iYear)
            oV2.Track = CUInt(iTrack)
            If bPicture Then
                Dim sPicture As String = sFile & ".jpg"
                MakePicture(sPicture, 120, 120, Drawing.Imaging.ImageFormat.Jpeg)
                oV2.Pictures = New TagLib.IPicture() {New TagLib.Picture(sPicture)}
                File.Delete(sPicture)
            End If
            oFile.Save()
        End Using
    End Sub

    Public Shared Sub MakePicture(ByVal sFile As String, ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal oFormat As Drawing.Imaging.ImageFormat)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        Using oBitmap As New Drawing.Bitmap(iWidth, iHeight)
            Using g As Drawing.Graphics = Drawing.Graphics.FromImage(oBitmap)
                g.Clear(Drawing.Color.SteelBlue)
            End Using
            oBitmap.Save(sFile, oFormat)
        End Using
    End Sub
End Class

Public Class HttpAnswer
    Public Status As Integer
    Public Headers As String = ""
    Public Body() As Byte = New Byte() {}

    Public ReadOnly Property Text() As String
        Get
            Return System.Text.Encoding.UTF8.GetString(Body)
        End Get
    End Property

    Public Shared Function Read(ByVal oStream As Stream) As HttpAnswer
        Dim oAll As New MemoryStream
        Dim b(8191) As Byte
        Dim n As Integer
        Try
            Do
                n = oStream.Read(b, 0, b.Length)
                oAll.Write(b, 0, n)
            Loop While n > 0
        Catch ex As IOException
        End Try
        Dim bAll() As Byte = oAll.ToArray()
        Dim sAll As String = System.Text.Encoding.ASCII.GetString(bAll)
        Dim iHeaderEnd As Integer = sAll.IndexOf(vbCrLf & vbCrLf)
        Dim oAnswer As New HttpAnswer
        If iHeaderEnd < 0 Then Return oAnswer
        oAnswer.Headers = sAll.Substring(0, iHeaderEnd)
        oAnswer.Status = CInt(oAnswer.Headers.Split(" "c)(1))
        oAnswer.Body = bAll.Skip(iHeaderEnd + 4).ToArray()
        Return oAnswer
    End Function
End Class

<CollectionDefinition("Program")> _
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
