''' <summary>
''' The main window and the program's start: loads the settings, starts the media scan and the web
''' server, and shows their status and the log that LogAdd queues.
''' </summary>
Public Class Form1
    Public oWebServer As WebServer

    <STAThread()> _
    Public Shared Sub Main()
        Application.EnableVisualStyles()
        Application.Run(My.Forms.Form1)
        ' The web server's threads run until the process ends: closing the window ends it.
        Environment.Exit(0)
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        gsVersion = "1.0"
        gsAboutText = "SpiffCast " & gsVersion & ": your music, photos and videos, in any browser on your network."

        oSettings.LoadSettings()

        With oMediaCollection
            .colAudioMediaTypes.Add(".mp3", ".mp3")
            For Each sExtension As String In New String() {".mp4", ".m4v", ".mov", ".wmv"}
                .colVideoMediaTypes.Add(sExtension, sExtension)
            Next
            For Each sExtension As String In New String() {".jpg", ".jpeg", ".png", ".gif"}
                .colPhotoTypes.Add(sExtension, sExtension)
            Next
            For Each sDirectory As String In oSettings.GetSettings("MEDIADIRECTORIES").Split("|"c)
                If sDirectory.Trim <> "" Then .colMediaDirectories.Add(sDirectory.Trim)
            Next
            For Each sDirectory As String In oSettings.GetSettings("PHOTODIRECTORIES").Split("|"c)
                If sDirectory.Trim <> "" Then .colPhotoDirectories.Add(sDirectory.Trim)
            Next
        End With

        Dim thrdMediaWatcher As New Threading.Thread(AddressOf oMediaCollection.MediaWatcher)
        thrdMediaWatcher.IsBackground = True
        thrdMediaWatcher.Start()
        Dim thrdMediaSaver As New Threading.Thread(AddressOf oMediaCollection.MediaSaver)
        thrdMediaSaver.IsBackground = True
        thrdMediaSaver.Start()

        tmrLog.Enabled = True

        oWebServer = New WebServer
        oWebServer.Init(oSettings.GetSettings("WEBSERVERPORT"), oSettings.GetSettings("SSLWEBSERVERPORT"), Net.Dns.GetHostAddresses(Net.Dns.GetHostName())(0).ToString)
    End Sub

    Public Sub Status(ByVal sText As String)
        lblStatus.Text = sText
    End Sub

    Public Sub WebServerStarted(ByVal bStarted As Boolean)
        If bStarted Then
            LogAdd("Web server started")
        Else
            LogAdd("Web server not started")
            frmMessage.lblMessage.Text = lblStatus.Text
            frmMessage.Show()
        End If
    End Sub

    Public Sub SSLWebServerStarted(ByVal bStarted As Boolean)
        If bStarted Then
            LogAdd("SSL web server started")
        Else
            LogAdd("SSL web server not started")
        End If
    End Sub

    Private Sub tmrLog_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrLog.Tick
        ' LogAdd appends from other threads without a lock: take only the lines counted here.
        Dim iCount As Integer = garrLogAddQueue.Count
        For iLine As Integer = 0 To iCount - 1
            lstLog.Items.Add(garrLogAddQueue(iLine))
        Next
        garrLogAddQueue.RemoveRange(0, iCount)
        If gbKillThisApplication Then
            Environment.Exit(0)
        End If
    End Sub
End Class
