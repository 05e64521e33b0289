Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports SpiffCast

''' <summary>
''' HTTPS pages, the TLS relay to the encoder and resource updates through a proxy.
''' </summary>
<Collection("Program")> _
Public Class SecureAndUpdateTests

    ''' <summary>
    ''' A TLS connection to 127.0.0.1:iPort that takes the self-signed certificate and, iWait ms after
    ''' the handshake, sends sRequest.
    ''' </summary>
    Private Shared Function TlsSend(ByVal iPort As Integer, ByVal sRequest As String, Optional ByVal iWait As Integer = 0) As SslStream
        Dim oClient As New TcpClient("127.0.0.1", iPort)
        oClient.ReceiveTimeout = 20000
        Dim oTls As New SslStream(oClient.GetStream(), False, Function(o, c, ch, e) True)
        oTls.AuthenticateAsClient("127.0.0.1", Nothing, System.Security.Authentication.SslProtocols.Tls12, False)
        Thread.Sleep(iWait)
        Dim b() As Byte = Encoding.ASCII.GetBytes(sRequest)
        oTls.Write(b, 0, b.Length)
        Return oTls
    End Function

    Private Shared Function HttpsGet(ByVal sPath As String) As HttpAnswer
        Using oTls As SslStream = TlsSend(ProgramFixture.SSLPort, "GET /" & sPath & " HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf &
            "User-Agent: " & ProgramFixture.Browser & vbCrLf & "Connection: close" & vbCrLf & "Authorization: Basic " &
            Convert.ToBase64String(Encoding.ASCII.GetBytes(ProgramFixture.User & ":" & ProgramFixture.Password)) & vbCrLf & vbCrLf)
            Return HttpAnswer.Read(oTls)
        End Using
    End Function

    <Fact()> _
    Public Sub HttpsServesPagesAndSongsAndTheWindowShowsItRunning()
        ' The status line's https:// is ProgramTests' to check: its port clash rewrites that line later.
        Assert.True(CBool(ProgramFixture.MainForm.Invoke(Function() CType(ProgramFixture.MainForm.Controls("lstLog"), ListBox).Items.Cast(Of String).Any(Function(s) s.Contains("SSL web server started")))))

        Dim oPage As HttpAnswer = HttpsGet("songs.htm")
        Assert.Equal(200, oPage.Status)
        Assert.Contains("Come Together", oPage.Text)
        Dim oSong As HttpAnswer = HttpsGet(ProgramFixture.KeyOf(Path.Combine("media", "Abbey Road", "come.mp3")) & ".mp3")
        Assert.Equal(200, oSong.Status)
        Assert.Equal(File.ReadAllBytes(Path.Combine(ProgramFixture.WorkDir, "media", "Abbey Road", "come.mp3")), oSong.Body)
    End Sub

    <Fact()> _
    Public Sub VLCProxyRelaysTheEncoderToATlsClientWithTheHostRewritten()
        Dim bStream() As Byte = Enumerable.Range(0, 3000).Select(Function(i) CByte(i Mod 251)).ToArray()
        Dim oEncoder As New TcpListener(IPAddress.Loopback, 15697)
        oEncoder.Start()
        Dim sSeen As String = ""
        Dim thrdEncoder As New Thread(Sub()
                                          Using oVLC As TcpClient = oEncoder.AcceptTcpClient()
                                              Dim oReader As New StreamReader(oVLC.GetStream(), Encoding.ASCII)
                                              Dim sLine As String = oReader.ReadLine()
                                              While sLine <> ""
                                                  sSeen &= sLine & vbLf
                                                  sLine = oReader.ReadLine()
                                              End While
                                              oVLC.GetStream().Write(bStream, 0, bStream.Length)
                                              Thread.Sleep(2000)
                                          End Using
                                      End Sub)
        thrdEncoder.IsBackground = True
        thrdEncoder.Start()
        Try
            ' The request follows the handshake a moment later, as over a network.
            Using oTls As SslStream = TlsSend(ProgramFixture.VLCProxyPort, "GET /stream.asf HTTP/1.0" & vbCrLf & "Host: media.example:8080" & vbCrLf & "Pragma: xPlayStrm=1" & vbCrLf & vbCrLf, 200)
                Dim bGot(bStream.Length - 1) As Byte
                Dim iGot As Integer = 0
                While iGot < bGot.Length
                    Dim n As Integer = oTls.Read(bGot, iGot, bGot.Length - iGot)
                    If n = 0 Then Exit While
                    iGot += n
                End While
                Assert.Equal(bStream, bGot)
                ' The encoder closes after its stream: the relay ends and closes the client's end.
                Assert.Equal(0, oTls.Read(bGot, 0, 1))
            End Using
            Assert.Contains("GET /stream.asf HTTP/1.0" & vbLf & "Host: 127.0.0.1:15697" & vbLf & "Pragma: xPlayStrm=1" & vbLf, sSeen)
        Finally
            oEncoder.Stop()
        End Try
    End Sub

    <Fact()> _
    Public Sub ResourceUpdatesFetchThroughTheProxyKeepABackupAndStayInTheWorkingFolder()
        Dim sDir As String = Path.Combine(ProgramFixture.WorkDir, "resources")
        Directory.CreateDirectory(sDir)
        Dim sFile As String = Path.Combine(sDir, "skin.css")
        Dim bOld() As Byte = Encoding.ASCII.GetBytes("body { color: red }")
        Dim bNew() As Byte = Encoding.ASCII.GetBytes("body { color: blue }")
        File.WriteAllBytes(sFile, bNew)
        Dim sNew As String = CreateManifestFileName(sFile)
        Dim sHash As String = String.Concat(System.Security.Cryptography.MD5.Create().ComputeHash(bNew).Select(Function(b) Hex(b)))
        Assert.Equal(sHash & "^" & (Path.DirectorySeparatorChar & "resources").Replace("\", "~") & "^skin.css.bin", sNew)

        ' The proxy answers the update URL of a manifest with what htServed holds for it, else 404.
        Dim htServed As New Hashtable
        Dim colAsked As New List(Of String)
        Dim oProxy As New TcpListener(IPAddress.Loopback, 0)
        oProxy.Start()
        Dim thrdProxy As New Thread(Sub()
                                        Try
                                            While True
                                                Using oClient As TcpClient = oProxy.AcceptTcpClient()
                                                    Dim oReader As New StreamReader(oClient.GetStream(), Encoding.ASCII)
                                                    Dim sUrl As String = Uri.UnescapeDataString(oReader.ReadLine().Split(" "c)(1))
                                                    While oReader.ReadLine() <> "" : End While
                                                    colAsked.Add(sUrl)
                                                    Dim bBody() As Byte = If(htServed(sUrl), New Byte() {})
                                                    Dim bHead() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 " & If(htServed.ContainsKey(sUrl), "200 OK", "404 Not Found") & vbCrLf & "Content-Length: " & bBody.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                                                    oClient.GetStream().Write(bHead, 0, bHead.Length)
                                                    oClient.GetStream().Write(bBody, 0, bBody.Length)
                                                End Using
                                            End While
                                        Catch ex As Exception
                                        End Try
                                    End Sub)
        thrdProxy.IsBackground = True
        thrdProxy.Start()
        Dim oSavedProxy As IWebProxy = WebRequest.DefaultWebProxy
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & CType(oProxy.LocalEndpoint, IPEndPoint).Port)
        Dim sUrlNew As String = "http://updates.example/clientresources/version" & gsVersion & "/download/" & sNew
        Try
            ' Matching: nothing fetched, no backup.
            Assert.True(CreateManifestFile(sNew))
            Assert.Empty(colAsked)
            Assert.False(File.Exists(sFile & ".bak"))

            ' Differing: the new bytes replace the old, which stay as .bak.
            File.WriteAllBytes(sFile, bOld)
            htServed(sUrlNew) = bNew
            Assert.True(CreateManifestFile(sNew))
            Assert.Equal(New String() {sUrlNew}, colAsked.ToArray())
            Assert.Equal(bNew, File.ReadAllBytes(sFile))
            Assert.Equal(bOld, File.ReadAllBytes(sFile & ".bak"))

            ' Corrupt download: deleted, and the backup put back.
            File.WriteAllBytes(sFile, bOld)
            htServed(sUrlNew) = Encoding.ASCII.GetBytes("truncated")
            Assert.True(CreateManifestFile(sNew))
            Assert.Equal(bOld, File.ReadAllBytes(sFile))

            ' Missing: fetched.
            File.Delete(sFile)
            htServed(sUrlNew) = bNew
            Assert.True(CreateManifestFile(sNew))
            Assert.Equal(bNew, File.ReadAllBytes(sFile))

            ' A path out of the working folder: refused before any fetch.
            colAsked.Clear()
            For Each sUp As String In New String() {"~..", "/.."}
                Assert.False(CreateManifestFile(sHash & "^" & sUp & "^escaped.css.bin"))
            Next
            Assert.Empty(colAsked)
            Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(ProgramFixture.WorkDir), "escaped.css")))
        Finally
            WebRequest.DefaultWebProxy = oSavedProxy
            oProxy.Stop()
        End Try
    End Sub
End Class
