Imports System.Threading
Imports System.Windows.Forms
Imports SpiffCast

''' <summary>
''' The program as Form1 starts it: the window, sign-in, settings and the persisted collection.
''' </summary>
<Collection("Program")> _
Public Class ProgramTests

    <Fact()> _
    Public Sub StartShowsStatusLocalIPAndLogAndTellsWhenThePortIsTaken()
        Assert.StartsWith("Web server running at http://", ProgramFixture.ControlText("lblStatus"))
        Assert.Contains(":" & ProgramFixture.Port & " and https://", ProgramFixture.ControlText("lblStatus"))
        Assert.StartsWith("Local IP: ", ProgramFixture.ControlText("lblLocalIP"))

        ProgramFixture.Request("about.htm")
        Assert.True(ProgramFixture.WaitFor(Function() CBool(ProgramFixture.MainForm.Invoke(Function() CType(ProgramFixture.MainForm.Controls("lstLog"), ListBox).Items.Cast(Of String).Any(Function(s) s.EndsWith(" GET about.htm")))), 5))

        ' A second server on the same port: the window says so and frmMessage tells the user.
        ProgramFixture.MainForm.Invoke(Sub() Call New WebServer().Init(CStr(ProgramFixture.Port), "", "127.0.0.1"))
        Dim oMessage As Form = CType(ProgramFixture.MainForm.Invoke(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Name = "frmMessage")), Form)
        Assert.NotNull(oMessage)
        Assert.Equal("Unable to start web server, is port already in use?", CStr(ProgramFixture.MainForm.Invoke(Function() oMessage.Controls("lblMessage").Text)))
        ProgramFixture.MainForm.Invoke(Sub() oMessage.Close())
    End Sub

    <Fact()> _
    Public Sub SignInRefusesAWrongPasswordAndLocksOutAfter25Failures()
        Assert.Equal(200, ProgramFixture.Request("about.htm", sFromAddress:="127.0.0.3").Status)

        Dim oAnswer As HttpAnswer = ProgramFixture.Request("about.htm", sPassword:="wrong", sFromAddress:="127.0.0.2")
        Assert.Equal(401, oAnswer.Status)
        Assert.Contains("WWW-Authenticate: Basic", oAnswer.Headers)
        For iTry As Integer = 2 To 25
            ProgramFixture.Request("about.htm", sPassword:="wrong", sFromAddress:="127.0.0.2")
        Next
        ' Locked out: even the right password gets no answer from that address.
        Dim oClient As New Net.Sockets.TcpClient(New Net.IPEndPoint(Net.IPAddress.Parse("127.0.0.2"), 0))
        oClient.Connect("127.0.0.1", ProgramFixture.Port)
        oClient.ReceiveTimeout = 2000
        Dim bRequest() As Byte = Text.Encoding.ASCII.GetBytes("GET /about.htm HTTP/1.1" & vbCrLf & "Authorization: Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(ProgramFixture.User & ":" & ProgramFixture.Password)) & vbCrLf & vbCrLf)
        oClient.GetStream().Write(bRequest, 0, bRequest.Length)
        Assert.Equal(0, HttpAnswer.Read(oClient.GetStream()).Status)
        oClient.Close()
        Assert.Equal(200, ProgramFixture.Request("about.htm", sFromAddress:="127.0.0.3").Status)
    End Sub

    <Fact()> _
    Public Sub SettingsKeepColonsInValuesSkipLinesWithoutOneAndRoundTrip()
        Dim sFile As String = Path.GetTempFileName()
        File.WriteAllText(sFile, "a:b:c" & vbLf & "no colon here" & vbLf & ":empty key" & vbLf)
        Dim oSettings As New Settings(sFile)
        oSettings.LoadSettings()
        Assert.Equal("b:c", oSettings.GetSettings("a"))
        Assert.Equal(1, oSettings.htSettings.Count)

        oSettings.AddSettings("WEBSERVERPORT", "8080")
        oSettings.SaveSettings()
        Dim oReloaded As New Settings(sFile)
        oReloaded.LoadSettings()
        Assert.Equal("b:c", oReloaded.GetSettings("a"))
        Assert.Equal("8080", oReloaded.GetSettings("WEBSERVERPORT"))
        File.Delete(sFile)
    End Sub

    <Fact()> _
    Public Sub TheCollectionIsPersistedAndLoadedByTheNextStart()
        Dim sKey As String = ProgramFixture.KeyOf(Path.Combine("media", "Abbey Road", "come.mp3"))
        Assert.True(File.Exists(Path.Combine(ProgramFixture.WorkDir, "mediacollection.bin")))

        Dim oNextStart As New MediaCollection
        Dim thrdWatcher As New Thread(AddressOf oNextStart.MediaWatcher)
        thrdWatcher.IsBackground = True
        thrdWatcher.Start()
        Thread.Sleep(500)
        Assert.True(ProgramFixture.WaitFor(Function() Not oNextStart.bMediaCollectionBuilding, 60))
        Assert.Equal("Come Together", oNextStart.GetTitleByKey(sKey))
        Assert.Equal(oMediaCollection.colFoundMedia.Count, oNextStart.colFoundMedia.Count)
    End Sub

    <Fact()> _
    Public Sub KillThisApplicationFromTheWebEndsTheProgram()
        KillFromTheWeb("")
        ' With the HTTPS port taken, the web server still runs and still carries out its args.
        Dim oTaken As New Net.Sockets.TcpListener(Net.IPAddress.Any, 0)
        oTaken.Start()
        Try
            KillFromTheWeb("SSLWEBSERVERPORT:" & CType(oTaken.LocalEndpoint, Net.IPEndPoint).Port & vbLf)
        Finally
            oTaken.Stop()
        End Try
    End Sub

    ' Starts the program in a folder of its own with sMoreSettings, and ends it from the web.
    Private Shared Sub KillFromTheWeb(ByVal sMoreSettings As String)
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "spiffcast-kill-" & Guid.NewGuid.ToString("N"))
        ProgramFixture.CopyFolder(Path.Combine(ProgramFixture.WorkDir, "WWWRoot"), Path.Combine(sDir, "WWWRoot"))
        File.Copy(Path.Combine(ProgramFixture.WorkDir, "SSLCertificate.cer"), Path.Combine(sDir, "SSLCertificate.cer"))
        Dim iPort As Integer = ProgramFixture.FreePort()
        File.WriteAllText(Path.Combine(sDir, "settings.txt"), "WEBSERVERPORT:" & iPort & vbLf & "WEBSERVERUSER:u" & vbLf & "WEBSERVERPASSWORD:p" & vbLf & sMoreSettings)
        Dim oStart As New ProcessStartInfo("mono", """" & GetType(WebServer).Assembly.Location & """")
        oStart.WorkingDirectory = sDir
        oStart.UseShellExecute = False
        Dim oProgram As Process = Process.Start(oStart)
        Try
            Dim bSent As Boolean = False
            Dim dtGiveUp As DateTime = Now.AddSeconds(30)
            While Not bSent AndAlso Now < dtGiveUp
                Try
                    Using oClient As New Net.WebClient
                        oClient.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("u:p")))
                        oClient.Headers.Add("User-Agent", ProgramFixture.Browser)
                        Try
                            oClient.DownloadString("http://127.0.0.1:" & iPort & "/x.htm?killthisapplication=1")
                        Catch ex As Net.WebException When ex.Response IsNot Nothing
                        End Try
                        bSent = True
                    End Using
                Catch ex As Net.WebException
                    Thread.Sleep(300)
                End Try
            End While
            Assert.True(bSent)
            Assert.True(oProgram.WaitForExit(10000))
        Finally
            If Not oProgram.HasExited Then oProgram.Kill()
            Directory.Delete(sDir, True)
        End Try
    End Sub
End Class
