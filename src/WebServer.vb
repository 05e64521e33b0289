Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.IO
Imports System.Web
Imports System.Management
Imports System.Security
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Hosts the program's web server and runs the commands it receives. Init imports an SSL
''' certificate, opens the plain, SSL and proxy TCP listeners and gives each its own endless accept
''' loop, and every accepted connection goes to a fresh HTTPSession or VLCProxySession on its own
''' thread. Commands arrive through the shared colArgsQueue. The long-lived ProcessArgs thread takes
''' them one at a time, publishes each in goCurrentlyProcessingArg and starts ProcessSingleArg on a
''' worker thread. That worker parses the query-style command and then starts or controls an
''' external streaming process kept in oVLCProcess, edits media metadata, or runs a command-line
''' tool, and it interrupts ProcessArgs when done so the next command can begin. StopStreaming ends
''' the current streaming process, and both stream commands call it before launching a new one.
''' </summary>
Public Class WebServer

    ''' <summary>
    ''' Handle to the external streaming process started by the stream commands. Each new launch
    ''' overwrites it, so StopStreaming only ever targets the most recently started process.
    ''' </summary>
    Private oVLCProcess As System.Diagnostics.Process
    ''' <summary>
    ''' Dispatcher thread created with the instance and started in Init. ProcessSingleArg calls
    ''' Interrupt on it to cut its 60-second wait short. A Thread object can be started only once,
    ''' so Init can start it only once per instance.
    ''' </summary>
    Private thrdProcessArgs As New System.Threading.Thread(AddressOf ProcessArgs)
    ''' <summary>
    ''' Holds the session for the most recent connection on either the plain or the SSL listener,
    ''' and each accept loop overwrites it. A session thread that is already running keeps its own
    ''' instance, because AddressOf binds to the object as it was at that moment. The
    ''' PublicIPAddress setter pushes a new address only into this latest session.
    ''' </summary>
    Private httpSession As HTTPSession

    Private thrdServer As Threading.Thread
    Private thrdServerSSL As Threading.Thread
    Private sPublicIPAddress As String

    ''' <summary>
    ''' The first address the DNS resolver returns for this machine's host name, set in Init. It is
    ''' passed to every HTTPSession and replaces the IP placeholder in streaming arguments, and it
    ''' stays empty if Init fails before that point.
    ''' </summary>
    Public sServerIP As String = ""

    Private tcpListener As System.Net.Sockets.TcpListener
    Private tcpListenerSSL As System.Net.Sockets.TcpListener
    Private tcpListenerVLCProxy As System.Net.Sockets.TcpListener

    ''' <summary>
    ''' Loaded from SSLCertificate.cer in the current directory during Init and shared by every SSL
    ''' session and proxy session. Until then it is an empty certificate object.
    ''' </summary>
    Private SSLCert As New X509Certificate2
    ''' <summary>
    ''' Queried for processor data each time a video stream is configured, to raise the pixel budget
    ''' used when scaling a FLASH container.
    ''' </summary>
    Private oMachineInfo As New MachineInformation

    Public Property PublicIPAddress() As String
        Get
            Return sPublicIPAddress
        End Get
        Set(ByVal Value As String)
            sPublicIPAddress = Value
            ' Before the first connection httpSession is Nothing, so this assignment throws and
            ' the error is ignored. The new address is still kept in the field above and reaches
            ' later sessions through their constructor.
            Try
                httpSession.PublicIPAddress = sPublicIPAddress
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Brings up the services in a fixed order: certificate import, plain HTTP listener, command
    ''' dispatcher, then the proxy and SSL listeners. The last two start only if the certificate was
    ''' both loaded and added to the store. An empty port string skips that listener. If the HTTP
    ''' port cannot be bound, Init reports it through Form1 and returns at once, so the dispatcher,
    ''' proxy and SSL listener never start. An SSL bind failure likewise skips the label and status
    ''' text. Any other exception is swallowed by the outer Try.
    ''' </summary>
    Public Sub Init(ByVal sPortNumber As String, ByVal sSSLPortNumber As String, ByVal sPublicIPAddress As String)

        ' True only when the certificate file loads and the store accepts it. It gates both the
        ' proxy and the SSL listener, so with no SSL port given neither starts, even when
        ' VLCPROXYPORT is configured.
        Dim bCertAdded As Boolean
        Try
            Me.sPublicIPAddress = sPublicIPAddress

            ' Takes the first entry of the resolved address list. That value becomes sServerIP and
            ' appears in the local IP label, the status text and the streaming arguments.
            Dim sHostname As String = Dns.GetHostName()
            Dim oServerIPAddress As IPAddress = Dns.Resolve(sHostname).AddressList(0)
            sServerIP = oServerIPAddress.ToString

            If sSSLPortNumber <> "" Then
                Dim oCertStore As X509Store
                Try
                    ' gbUseLocalMachineCertStore selects the machine-wide personal store instead
                    ' of the current user's. The store is opened ReadWrite because the Add below
                    ' needs write access.
                    If gbUseLocalMachineCertStore Then
                        oCertStore = New X509Store(StoreName.My, StoreLocation.LocalMachine)
                    Else
                        oCertStore = New X509Store(StoreName.My, StoreLocation.CurrentUser)
                    End If

                    oCertStore.Open(OpenFlags.ReadWrite)
                Catch ee As Exception
                    LogAdd("Unable to open certificate store")
                End Try

                Try
                    ' If the store failed to open, oCertStore is still Nothing and the Add throws.
                    ' bCertAdded then stays False and SSL is skipped, even though SSLCert may
                    ' already hold the loaded certificate.
                    SSLCert = New X509Certificate2(Directory.GetCurrentDirectory() & "\SSLCertificate.cer")
                    oCertStore.Add(SSLCert)
                    bCertAdded = True
                Catch ee As Exception
                    LogAdd("Unable to import and save SSL Certificate")
                End Try

                Try

                    oCertStore.Close()

                Catch ee As Exception
                    LogAdd("Unable to close certificate store")
                End Try
            End If

            If sPortNumber <> "" Then
                ' Int32.Parse throws on a non-numeric port. That exception falls outside the inner
                ' Try, so the outer Catch ends Init without any status message.
                tcpListener = New TcpListener(Int32.Parse(sPortNumber))
                Try
                    tcpListener.Start()
                Catch ex As Exception
                    Form1.Status("Unable to start web server, is port already in use?")
                    Form1.WebServerStarted(False)
                    Exit Sub
                End Try

                ' The form is told the web server is up only after the accept thread is running.
                thrdServer = New Threading.Thread(AddressOf ProcessThread)
                thrdServer.Start()
                Form1.WebServerStarted(True)
            End If

            ' The dispatcher starts only after the HTTP listener has started or been skipped,
            ' because a bind failure has already returned. Queued commands are not processed until
            ' this point.
            thrdProcessArgs.Start()

            If bCertAdded = True Then

                ' The proxy listener is optional, and a failure to start it is only logged. Unlike
                ' the HTTP and SSL listeners, Init then carries on to the SSL listener. The proxy
                ' thread is a local variable and is not kept in a field.
                If oSettings.GetSettings("VLCPROXYPORT") <> "" Then
                    Try
                        tcpListenerVLCProxy = New TcpListener(Int32.Parse(oSettings.GetSettings("VLCPROXYPORT")))
                        tcpListenerVLCProxy.Start()
                        Dim thrdServerVLCProxy As New Threading.Thread(AddressOf ProcessThreadVLCProxy)
                        thrdServerVLCProxy.Start()
                    Catch ex As Exception
                        LogAdd("Unable to start VLC proxy, is port already in use?")
                    End Try
                End If

                If sSSLPortNumber <> "" Then
                    tcpListenerSSL = New TcpListener(Int32.Parse(sSSLPortNumber))
                    Try
                        tcpListenerSSL.Start()
                    Catch ex As Exception
                        Form1.Status("Unable to start SSL web server, is port already in use?")
                        Form1.SSLWebServerStarted(False)
                        Exit Sub
                    End Try

                    thrdServerSSL = New Threading.Thread(AddressOf ProcessThreadSSL)
                    thrdServerSSL.Start()
                    Form1.SSLWebServerStarted(True)
                End If
            Else
                ' Reached when no SSL port was given, or when the certificate could not be loaded
                ' or stored.
                Form1.SSLWebServerStarted(False)
            End If

            Form1.lblLocalIP.Text = "Local IP: " & oServerIPAddress.ToString()


            Dim sStatus As String = "Web server running at"
            If sPortNumber <> "" Then
                If sPortNumber = "80" Then
                    sStatus = sStatus & " http://" & oServerIPAddress.ToString
                Else
                    sStatus = sStatus & " http://" & oServerIPAddress.ToString & ":" & sPortNumber
                End If
            End If

            If sSSLPortNumber <> "" Then
                If sPortNumber <> "" Then
                    sStatus = sStatus & " and"
                End If
                If sSSLPortNumber = "443" Then
                    sStatus = sStatus & " https://" & oServerIPAddress.ToString
                Else
                    sStatus = sStatus & " https://" & oServerIPAddress.ToString & ":" & sSSLPortNumber
                End If

            End If


            Form1.Status(sStatus)


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Accept loop for the plain HTTP listener. It blocks in AcceptTcpClient, wraps each client in
    ''' a non-SSL HTTPSession with no certificate, and runs that session's ProcessRequest on a new
    ''' thread, so a slow request does not hold up accepting the next one. The loop has no exit
    ''' condition of its own.
    ''' </summary>
    Public Sub ProcessThread()

        Dim theTCPClient As TcpClient
        While True
            theTCPClient = Nothing
            Try
                theTCPClient = tcpListener.AcceptTcpClient
                httpSession = New HTTPSession(False, theTCPClient, Nothing, sServerIP, sPublicIPAddress)
                Dim thrdClientSession As New System.Threading.Thread(AddressOf httpSession.ProcessRequest)

                thrdClientSession.Start()
            Catch ex As Exception
                Try
                    ' If AcceptTcpClient itself threw, theTCPClient is still Nothing and this test
                    ' throws. The inner Catch absorbs that, so the loop keeps accepting.
                    If theTCPClient.Connected Then
                        theTCPClient.Close()
                    End If
                Catch ex2 As Exception

                End Try

            End Try

        End While
    End Sub

    ''' <summary>
    ''' The same accept loop for the SSL listener. The only difference is that each HTTPSession
    ''' receives True and the imported SSLCert instead of False and Nothing.
    ''' </summary>
    Public Sub ProcessThreadSSL()
        Dim theTCPClient As TcpClient
        While True
            theTCPClient = Nothing
            Try
                theTCPClient = tcpListenerSSL.AcceptTcpClient
                httpSession = New HTTPSession(True, theTCPClient, SSLCert, sServerIP, sPublicIPAddress)
                Dim thrdClientSession As New System.Threading.Thread(AddressOf httpSession.ProcessRequest)

                thrdClientSession.Start()
            Catch ex As Exception
                Try
                    If theTCPClient.Connected Then
                        theTCPClient.Close()
                    End If
                Catch ex2 As Exception

                End Try

            End Try

        End While
    End Sub

    ''' <summary>
    ''' Accept loop for the proxy port. Each client goes to a VLCProxySession with SSLCert, running
    ''' on its own thread. Sessions are locals here, so they never touch the shared httpSession
    ''' field.
    ''' </summary>
    Public Sub ProcessThreadVLCProxy()
        While True
            Dim theTCPClient As TcpClient = Nothing
            Try
                theTCPClient = tcpListenerVLCProxy.AcceptTcpClient
                Dim oVLCProxySession As New VLCProxySession(theTCPClient, SSLCert)
                Dim thrdClientSession As New System.Threading.Thread(AddressOf oVLCProxySession.ProcessRequest)
                thrdClientSession.Start()
            Catch ex As Exception
                ' Closes the client when session setup fails. A Nothing client left by a failed
                ' accept throws here, and that error is ignored.
                Try : theTCPClient.Close() : Catch ex2 As Exception : End Try
            End Try
        End While
    End Sub

    Public Sub Destroy()
        Finalize()
    End Sub


    ''' <summary>
    ''' Long-running dispatcher that runs queued commands one after another. It takes the entry at
    ''' index 1, removes it, publishes it in goCurrentlyProcessingArg and runs ProcessSingleArg on a
    ''' worker thread. It then waits up to 60 seconds. ProcessSingleArg interrupts that wait when it
    ''' finishes, and a worker still running when the wait ends is aborted. While the queue is empty
    ''' it pumps Windows Forms messages and polls every 200 ms.
    ''' </summary>
    Public Sub ProcessArgs()

        Dim bInterrupted As Boolean = False

        While True
            Try
                While colArgsQueue.Count > 0

                    Dim oArg As arg

                    oArg = colArgsQueue.Item(1)
                    colArgsQueue.Remove(1)

                    ' Must be set before the worker starts, because ProcessSingleArg reads this
                    ' global on entry instead of taking a parameter.
                    goCurrentlyProcessingArg = oArg

                    Dim thrdProcess As New Threading.Thread(AddressOf ProcessSingleArg)
                    thrdProcess.Start()

                    bInterrupted = False

                    Try
                        ' Upper bound on how long one command may run. An interrupt raised while
                        ' this thread is not yet sleeping stays pending and fires as soon as this
                        ' Sleep begins, so a worker that finishes very quickly still ends the wait
                        ' at once.
                        Threading.Thread.Sleep(60000)
                    Catch ex As Threading.ThreadInterruptedException
                        bInterrupted = True
                    Catch ex As Exception

                    End Try

                    Try
                        ' Normally the worker has already finished and there is nothing to abort.
                        ' After a full 60-second wait, this ends a command that is still running.
                        thrdProcess.Abort()
                    Catch ex As Exception

                    End Try

                    Try
                        thrdProcess = Nothing
                    Catch ex As Exception

                    End Try


                End While

                ' Idle path between queue checks. Any exception here, including a late interrupt
                ' that lands in this Sleep, is absorbed by the outer Catch and the loop keeps
                ' running.
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(200)
            Catch ex As Exception

            End Try
        End While


    End Sub

    ''' <summary>
    ''' Runs the command published in goCurrentlyProcessingArg. The text is parsed like a query
    ''' string: it is split into pairs on &amp;, each pair is split on =, and the name is matched
    ''' case-insensitively. Only the text between the first and any second = is used as the value,
    ''' so an unencoded = or &amp; inside a value cuts it short. Names that match no Case are
    ''' ignored. Most branches swallow their own errors, so later pairs still run.
    ''' </summary>
    Public Sub ProcessSingleArg()
        Try
            Dim sToolsDirectory As String
            Dim saArgs(), saArgParts() As String
            Dim l As Long

            ' Tools folder under the current working directory, used only by the button command.
            sToolsDirectory = Directory.GetCurrentDirectory() & "\Tools\"
            Dim oArg As arg = goCurrentlyProcessingArg

            saArgs = oArg.sArg.Split("&")

            For l = 0 To saArgs.GetUpperBound(0)

                saArgParts = saArgs(l).Split("=")
                Select Case saArgParts(0).ToLower

                    Case "killthisapplication"
                        ' Only raises the global flag; nothing in this method acts on it.
                        gbKillThisApplication = True

                    Case "button"
                        Try
                            Dim sButton As String = saArgParts(1)
                            ' A value beginning with - is dropped so it cannot be read as another
                            ' switch. Other values are wrapped by QuoteArgument and passed after
                            ' the fixed -fremotecodes.txt option.
                            If Not sButton.StartsWith("-") Then
                                ShellandWait(sToolsDirectory, "uutx", " -fremotecodes.txt " & QuoteArgument(sButton), True)
                            End If
                        Catch ex As Exception

                        End Try


                    ' Starts a video stream. Processor data first raises the pixel budget. The
                    ' value is then split into key, payload, width, height and bandwidth, and the
                    ' payload into container, encoding, bit-rate type and quality. After the
                    ' current stream is stopped, bit rates and a scale are chosen from the
                    ' bandwidth, and the scaled frame and a 16:9 canvas are substituted into the
                    ' GetVLCArgs template before the process is launched. Any parse failure or
                    ' missing media item ends the branch silently, sometimes after the old stream
                    ' has already been stopped.
                    Case "streamvideo"
                        ' argument uses following format
                        ' streamvideo=8F627OPI0003_FLASH-FLV-VBR-100_320_180_1000 (key_payload_width_height_client bandwidth in kbit/s)

                        Dim saValueParts(), sPayload As String
                        Dim sContainerType, sEncoding, sVideoBitRateType As String
                        Dim sVLCDirectory, sFilename As String
                        Dim lMediaWidth, lMediaHeight, lVLCCanvasWidth, lVLCCanvasHeight, lAudioBitRate As Long
                        Dim lVideoBitRate, lMaxVLC, lBandwidth As Long
                        Dim lMediaWidthScaled, lMediaHeightScaled, lMediaAspectX, lMediaAspectY As Long
                        Dim oMediaItem As MediaItem
                        Dim lScalePercent As Long
                        Dim sGUID As String
                        Dim lScaledPixels As Long
                        Dim sVLCArgs As String
                        Dim lCPUMinSpeed As Long
                        Dim sBitRateQuality As String

                        sPayload = ""
                        sContainerType = ""
                        sEncoding = ""
                        sVideoBitRateType = ""
                        sBitRateQuality = ""
                        lMediaWidth = 0
                        lMediaHeight = 0
                        lVLCCanvasWidth = 0
                        lVLCCanvasHeight = 0
                        lMediaAspectX = 0
                        lMediaAspectY = 0
                        lMediaWidthScaled = 0
                        lMediaHeightScaled = 0
                        sVLCDirectory = ""
                        lBandwidth = 0
                        ' Fallback rates used when the bandwidth matches no Case, for example
                        ' values above 9999999. lMaxVLC starts at 1600 before processor speed is
                        ' added to it.
                        lVideoBitRate = 700
                        lAudioBitRate = 96
                        lMaxVLC = 1600
                        lCPUMinSpeed = 1

                        Try
                            ' get CPU minimum speed
                            Dim oProcessor As MachineInformation.Processor
                            Dim lCoreCount As Long = 0
                            Dim lCore As Long

                            ' Adds the MaxClockSpeed of only the first core of the first
                            ' processor, because both loops exit once lCoreCount reaches 1. With
                            ' one processor reporting 2400, lMaxVLC becomes 4000 and lCPUMinSpeed
                            ' becomes 1. If no processor is listed, lMaxVLC stays 1600 and
                            ' lCPUMinSpeed becomes 0.
                            For Each oProcessor In oMachineInfo.CPU.Processors

                                ' A reported core count of 0 is treated as one core, so the inner
                                ' loop always runs at least once.
                                If oProcessor.NumberOfCores = 0 Then
                                    oProcessor.NumberOfCores = 1
                                End If

                                For lCore = 1 To oProcessor.NumberOfCores
                                    lMaxVLC = lMaxVLC + oProcessor.MaxClockSpeed
                                    lCoreCount = lCoreCount + 1
                                    If lCoreCount >= 1 Then Exit For
                                Next

                                If lCoreCount >= 1 Then
                                    Exit For
                                End If
                            Next

                            lCPUMinSpeed = lCoreCount

                        Catch ex As Exception

                        End Try

                        Try
                            ' Indices 0 to 4 must all exist, 2 to 4 must be numeric, and the
                            ' payload must have four dash-separated parts. Otherwise parsing
                            ' throws and the branch ends before the current stream is stopped.
                            ' Bandwidth is floored, so 999.9 falls in the 700 To 999 band.
                            saValueParts = saArgParts(1).Split("_")
                            sGUID = saValueParts(0)
                            lMediaWidth = Long.Parse(saValueParts(2).Trim)
                            lMediaHeight = Long.Parse(saValueParts(3).Trim)
                            Dim fBandwidth As Single = 0.0

                            fBandwidth = Single.Parse(saValueParts(4).Trim)
                            lBandwidth = Math.Floor(fBandwidth)
                            sPayload = saValueParts(1)
                            saValueParts = sPayload.Split("-")

                            ' get container type, encoding and other features from filename
                            sContainerType = saValueParts(0)
                            sEncoding = saValueParts(1)
                            sVideoBitRateType = saValueParts(2)

                            ' get quality parameter from filename
                            sBitRateQuality = saValueParts(3)

                            ' stop any currently running video stream processes
                            StopStreaming()

                            ' get args needed to start VLC based on media type
                            sVLCArgs = GetVLCArgs(sPayload)

                            ' find video media in media collection based on GUID
                            ' also get video's title
                            If sGUID.ToLower = "live" Then
                                ' The key live selects a source with no file, so the file
                                ' placeholder becomes empty. Any other key is looked up in
                                ' oMediaCollection, and a failed lookup ends the branch. The title
                                ' is set before the bandwidth check, so it changes even when no
                                ' stream starts.
                                gsNowPlayingTitle = "Live TV"
                                sFilename = ""
                            Else
                                oMediaItem = oMediaCollection.GetMediaItemByKey(sGUID)
                                gsNowPlayingTitle = oMediaItem.Title
                                sFilename = oMediaItem.Filespec
                            End If

                            lScalePercent = 100

                            ' A FLASH container takes its bit rates from the bandwidth table but
                            ' its scale from the pixel budget below. Other containers take the
                            ' scale from the quality field unless a bandwidth band overrides it. A
                            ' bandwidth from 0 To 49 leaves the Try at once, so no process starts
                            ' even though the previous one was already stopped.
                            If sContainerType.ToUpper = "FLASH" Then
                                Select Case lBandwidth
                                    Case 4000 To 9999999
                                        lAudioBitRate = 128
                                        lVideoBitRate = 2500
                                    Case 2000 To 3999
                                        lAudioBitRate = 128
                                        lVideoBitRate = 1800
                                    Case 1500 To 1999
                                        lAudioBitRate = 128
                                        lVideoBitRate = 1300
                                    Case 1000 To 1499
                                        lAudioBitRate = 128
                                        lVideoBitRate = 800
                                    Case 700 To 999
                                        lAudioBitRate = 96
                                        lVideoBitRate = 550
                                    Case 500 To 699
                                        lAudioBitRate = 96
                                        lVideoBitRate = 350
                                    Case 200 To 499
                                        lAudioBitRate = 64
                                        lVideoBitRate = 100
                                    Case 100 To 199
                                        lAudioBitRate = 48
                                        lVideoBitRate = 50
                                    Case 50 To 99
                                        lAudioBitRate = 24
                                        lVideoBitRate = 25
                                    Case 0 To 49
                                        Exit Try
                                End Select

                                ' Starts at 101 because the loop decrements before testing, so 100
                                ' is the first scale tried. It then drops one percent at a time
                                ' until the scaled pixel count is below lMaxVLC times
                                ' FLASHSCALEFACTOR, which defaults to 40 if the setting is missing
                                ' or not a number. With lMaxVLC at 4000 the limit is 160000: 320
                                ' by 180 gives 57600 and passes at 100, while 1920 by 1080 stops
                                ' at 27, where 518 by 291 gives 150738. Zero dimensions give 0
                                ' pixels and keep 100, before the defaults below are applied.
                                lScalePercent = 101
                                Dim lFlashScaleFactor As Long

                                lFlashScaleFactor = 40
                                Try
                                    lFlashScaleFactor = Long.Parse(oSettings.GetSettings("FLASHSCALEFACTOR"))
                                Catch ex As Exception

                                End Try
                                Do
                                    lScalePercent = lScalePercent - 1
                                    lScaledPixels = (Math.Floor(lMediaWidth * (lScalePercent / 100)) * Math.Floor(lMediaHeight * (lScalePercent / 100)))
                                Loop Until lScaledPixels < lMaxVLC * lFlashScaleFactor

                            Else
                                ' Long.Parse throws if the quality field is not numeric, ending
                                ' the branch after the old stream was stopped. The table
                                ' overwrites this value for every band from 50 up to 9999999, so
                                ' the parsed quality survives only when the bandwidth matches no
                                ' band.
                                lScalePercent = Long.Parse(sBitRateQuality)

                                Select Case lBandwidth
                                    Case 4000 To 9999999
                                        lAudioBitRate = 128
                                        lVideoBitRate = 2500
                                        lScalePercent = 100
                                    Case 2000 To 3999
                                        lAudioBitRate = 128
                                        lVideoBitRate = 1800
                                        lScalePercent = 100
                                    Case 1500 To 1999
                                        lAudioBitRate = 128
                                        lVideoBitRate = 1300
                                        lScalePercent = 100
                                    Case 1000 To 1499
                                        lAudioBitRate = 128
                                        lVideoBitRate = 800
                                        lScalePercent = 100
                                    Case 700 To 999
                                        lAudioBitRate = 96
                                        lVideoBitRate = 550
                                        lScalePercent = 75
                                    Case 500 To 699
                                        lAudioBitRate = 96
                                        lVideoBitRate = 350
                                        lScalePercent = 50
                                    Case 200 To 499
                                        lAudioBitRate = 64
                                        lVideoBitRate = 100
                                        lScalePercent = 50
                                    Case 100 To 199
                                        lAudioBitRate = 48
                                        lVideoBitRate = 50
                                        lScalePercent = 25
                                    Case 50 To 99
                                        lAudioBitRate = 24
                                        lVideoBitRate = 25
                                        lScalePercent = 25
                                    Case 0 To 49
                                        Exit Try
                                End Select
                            End If

                            ' in case width and height are 0, this might happen if file is being copied
                            ' and width and height have not been computed yet, we set some default values
                            If lMediaWidth = 0 Or lMediaHeight = 0 Then
                                ' Only the qualities 100, 75 and 50 have defaults. Any other value
                                ' leaves the zero dimension in place, which yields a zero frame
                                ' and canvas below.
                                Select Case sBitRateQuality
                                    Case "100"
                                        lMediaWidth = 640
                                        lMediaHeight = 480
                                    Case "75"
                                        lMediaWidth = 480
                                        lMediaHeight = 320
                                    Case "50"
                                        lMediaWidth = 320
                                        lMediaHeight = 240
                                End Select
                            End If

                            lMediaWidthScaled = lMediaWidth
                            lMediaHeightScaled = lMediaHeight
                            ' Applies the scale, then rounds each side down to a multiple of 16,
                            ' which also makes it even. At 100, 320 by 180 becomes 320 by 176. At
                            ' 75, 640 by 480 becomes 480 by 360 and then 480 by 352.
                            lMediaWidth = Math.Floor(lMediaWidth * (lScalePercent / 100))

                            If lMediaWidth Mod 2 = 1 Then
                                lMediaWidth = lMediaWidth - 1
                            End If

                            lMediaHeight = Math.Floor(lMediaHeight * (lScalePercent / 100))

                            If lMediaHeight Mod 2 = 1 Then
                                lMediaHeight = lMediaHeight - 1
                            End If

                            lMediaWidth = Math.Floor(lMediaWidth / 16) * 16
                            lMediaHeight = Math.Floor(lMediaHeight / 16) * 16

                            ' The canvas is a 16:9 box with even sides that holds the encoded
                            ' frame. The height is first derived from the width; if that height is
                            ' shorter than the frame, the width is derived from the frame height
                            ' instead. For 320 by 176 the canvas is 320 by 180. For 640 by 480 the
                            ' first height of 360 is too short, so the height becomes 480 and
                            ' Int(853.33) gives 853, which is bumped to 854.
                            lMediaAspectX = 16
                            lMediaAspectY = 9

                            lVLCCanvasWidth = lMediaWidth

                            lVLCCanvasHeight = Int(lVLCCanvasWidth / lMediaAspectX * lMediaAspectY)
                            If lVLCCanvasHeight Mod 2 > 0 Then
                                lVLCCanvasHeight = lVLCCanvasHeight + 1
                            End If
                            If lVLCCanvasHeight < lMediaHeight Then
                                lVLCCanvasHeight = lMediaHeight
                                lVLCCanvasWidth = Int(lVLCCanvasHeight / lMediaAspectY * lMediaAspectX)
                                If lVLCCanvasWidth Mod 2 > 0 Then
                                    lVLCCanvasWidth = lVLCCanvasWidth + 1
                                End If

                            End If

                            ' Each Replace changes every occurrence and does nothing if the chosen
                            ' template lacks that placeholder. The client address comes from the
                            ' queued arg, and the VIDEOSOURCE and VLCSTREAMINGPORT settings and
                            ' sServerIP fill their matching placeholders.
                            sVLCArgs = sVLCArgs.Replace("<VLC CLIENT IP PLACEHOLDER>", oArg.sClientIPAddress)
                            sVLCArgs = sVLCArgs.Replace("<VIDEO SOURCE PLACEHOLDER>", oSettings.GetSettings("VIDEOSOURCE"))

                            sVLCArgs = sVLCArgs.Replace("<VLC PORT PLACEHOLDER>", oSettings.GetSettings("VLCSTREAMINGPORT"))
                            sVLCArgs = sVLCArgs.Replace("<VLC IP PLACEHOLDER>", sServerIP)

                            ' Str reserves a leading space for the sign of positive numbers, hence
                            ' the Trim. The bit rates below are converted implicitly and get no
                            ' such space.
                            sVLCArgs = sVLCArgs.Replace("<VLC WIDTH PLACEHOLDER>", Str(lMediaWidth).Trim)
                            sVLCArgs = sVLCArgs.Replace("<VLC HEIGHT PLACEHOLDER>", Str(lMediaHeight).Trim)

                            sVLCArgs = sVLCArgs.Replace("<VLC CANVAS WIDTH PLACEHOLDER>", Str(lVLCCanvasWidth).Trim)
                            sVLCArgs = sVLCArgs.Replace("<VLC CANVAS HEIGHT PLACEHOLDER>", Str(lVLCCanvasHeight).Trim)
                            sVLCArgs = sVLCArgs.Replace("<VLC CANVAS ASPECT PLACEHOLDER>", Str(lMediaAspectX).Trim & ":" & Str(lMediaAspectY).Trim)
                            sVLCArgs = sVLCArgs.Replace("<VLC AB PLACEHOLDER>", lAudioBitRate)
                            sVLCArgs = sVLCArgs.Replace("<VLC VB PLACEHOLDER>", lVideoBitRate)

                            sVLCArgs = sVLCArgs.Replace("<VIDEO FILE PLACEHOLDER>", sFilename)
                            ' Ensures the folder ends in a backslash before it is handed to Shell.
                            sVLCDirectory = oSettings.GetSettings("VLCDIRECTORY")
                            If sVLCDirectory.EndsWith("\") = False Then
                                sVLCDirectory = sVLCDirectory & "\"
                            End If

                            ' The returned process replaces oVLCProcess, so the next StopStreaming
                            ' targets this stream.
                            oVLCProcess = Shell(sVLCDirectory, "VLC", " " & sVLCArgs, False, True, True)

                        Catch ex As Exception

                        End Try

                    ' Starts an audio-only stream. The value is split on _ into a media key and a
                    ' template name, so only the text up to a second underscore selects the
                    ' template. The current stream is stopped, and the GetVLCArgs template is
                    ' filled with the streaming port, the server IP and the file path found by
                    ' key. The new process then becomes oVLCProcess. No bandwidth or size fitting
                    ' is done here.
                    Case "streamaudio"
                        ' argument uses following format
                        ' streamaudio=4F397DA7D2435CAEA4B62B06F7BF8C47_--audio-codec mp4a --acodec mp4a --ab 96 --channels 2 --samplerate 44100"
                        Dim saValueParts() As String
                        Dim sAudioFileKey As String
                        Dim sVLCArgsFilename As String = ""
                        Dim sAudioFilename As String
                        Dim sVLCDirectory As String
                        Dim sVLCArgs As String
                        Try
                            saValueParts = saArgParts(1).Split("_")
                            sAudioFileKey = saValueParts(0)
                            sVLCArgsFilename = saValueParts(1)

                            ' stop any currently running audio stream process
                            StopStreaming()

                            ' get args needed to start VLC based on media type
                            sVLCDirectory = oSettings.GetSettings("VLCDIRECTORY")
                            If sVLCDirectory.EndsWith("\") = False Then
                                sVLCDirectory = sVLCDirectory & "\"
                            End If

                            sVLCArgs = GetVLCArgs(sVLCArgsFilename)
                            sVLCArgs = sVLCArgs.Replace("<VLC PORT PLACEHOLDER>", oSettings.GetSettings("VLCSTREAMINGPORT"))
                            sVLCArgs = sVLCArgs.Replace("<VLC IP PLACEHOLDER>", sServerIP)

                            ' get audio file name based on audio file key
                            sAudioFilename = ""
                            sAudioFilename = oMediaCollection.GetFilespecByKey(sAudioFileKey)
                            sVLCArgs = sVLCArgs.Replace("<AUDIO FILE PLACEHOLDER>", sAudioFilename)
                            oVLCProcess = Shell(sVLCDirectory, "VLC", " " & sVLCArgs, False, False, True)

                        Catch ex As Exception
                        End Try

                    ' Sends pl_pause to an HTTP endpoint on the loopback address and discards the
                    ' response. resumestreaming below sends the same request.
                    Case "pausestreaming"
                        Try
                            Dim oGetHTMLFromURL As New GetHTMLFromURL
                            Dim sResponse As String

                            sResponse = oGetHTMLFromURL.GetURL("http://127.0.0.1:46875/requests/status.xml?command=pl_pause", 5000, 1, 1000)
                        Catch ex As Exception

                        End Try

                    Case "resumestreaming"
                        Try
                            Dim oGetHTMLFromURL As New GetHTMLFromURL
                            Dim sResponse As String

                            sResponse = oGetHTMLFromURL.GetURL("http://127.0.0.1:46875/requests/status.xml?command=pl_pause", 5000, 1, 1000)
                        Catch ex As Exception

                        End Try

                    ' The raw value goes into the query unescaped, followed by an encoded percent
                    ' sign and a trailing space, so a value of 50 is sent as val=50%25.
                    Case "streamseek"
                        Try
                            Dim oGetHTMLFromURL As GetHTMLFromURL
                            Dim sResponse As String
                            Dim sPosition As String

                            sPosition = saArgParts(1)

                            oGetHTMLFromURL = New GetHTMLFromURL
                            sResponse = oGetHTMLFromURL.GetURL("http://127.0.0.1:46875/requests/status.xml?command=seek&val=" & sPosition & "%25 ", 5000, 1, 1000)
                        Catch ex As Exception

                        End Try

                    ' Ends the current stream and clears the now-playing title. Unlike the stream
                    ' commands, it starts nothing new.
                    Case "stopstreaming"
                        StopStreaming()
                        gsNowPlayingTitle = ""

                    ' Updates a video item's metadata. The value is URL-decoded only here, after
                    ' the & and = split, so encoded separators inside it survive that split. It
                    ' must split on <DELIM>, matched case-insensitively, into exactly three parts,
                    ' of which the key and the raw option XML are read. optionXMLToArray fills
                    ' parallel tag and value lists, and a repeated tag overwrites its earlier
                    ' value.
                    Case "savevideomediainfo"
                        Try

                            Dim sInfoDecoded As String
                            Dim sKey As String
                            Dim sRawMetadata As String
                            Dim sParams() As String
                            Dim colTags As ArrayList
                            Dim colTagValues As ArrayList
                            Dim lTag As Long
                            Dim oMediaItem As MediaItem

                            sInfoDecoded = HttpUtility.UrlDecode(saArgParts(1))
                            sKey = ""
                            sRawMetadata = ""
                            sParams = Split(sInfoDecoded, "<DELIM>", , CompareMethod.Text)

                            If sParams.Length = 3 Then
                                sKey = sParams(0)
                                sRawMetadata = sParams(1)

                                colTagValues = New ArrayList
                                colTags = New ArrayList

                                optionXMLToArray(sRawMetadata, colTags, colTagValues)

                                Dim sSetTitle, sSetDirector, sSetYear, sSetComments As String
                                sSetTitle = ""
                                sSetDirector = ""
                                sSetYear = ""
                                sSetComments = ""

                                For lTag = 0 To colTags.Count - 1
                                    If colTags(lTag) = "Title" Then
                                        sSetTitle = colTagValues(lTag)
                                    End If
                                    If colTags(lTag) = "Director" Then
                                        sSetDirector = colTagValues(lTag)
                                    End If
                                    If colTags(lTag) = "Year" Then
                                        sSetYear = colTagValues(lTag)
                                    End If
                                    If colTags(lTag) = "Comments" Then
                                        sSetComments = colTagValues(lTag)
                                    End If
                                Next
                                ' A non-empty title is the condition for writing anything. The
                                ' other fields are overwritten even when their tags were absent,
                                ' so they become empty strings. Pending art is applied only when
                                ' its source is URL and a raw ID is present, and then the
                                ' collection is marked dirty.
                                If sSetTitle <> "" Then
                                    oMediaItem = oMediaCollection.GetMediaItemByKey(sKey)
                                    oMediaItem.Title = sSetTitle
                                    oMediaItem.Director = sSetDirector
                                    oMediaItem.Year = sSetYear
                                    oMediaItem.Comments = sSetComments

                                    If oMediaItem.PendingAlbumArtSource = "URL" Then
                                        If oMediaItem.PendingAlbumArtRawID <> "" Then
                                            oMediaCollection.SetVideoArtFromURL(sKey, oMediaItem.PendingAlbumArtRawID)
                                        End If
                                    End If
                                    oMediaCollection.bCollectionDirty = True
                                End If
                            End If

                        Catch ex As Exception

                        End Try

                    ' Uses the same decoding, three-part check and tag scan as the video branch,
                    ' for eight audio tags including Track Number and Track Count. Pending album
                    ' art is applied before the tags are written through WriteV2TagProperties.
                    ' This branch does not set bCollectionDirty itself.
                    Case "saveaudiomediainfo"

                        Try

                            Dim sInfoDecoded As String
                            Dim sKey As String
                            Dim sRawMetadata As String
                            Dim sParams() As String
                            Dim colTags As ArrayList
                            Dim colTagValues As ArrayList
                            Dim lTag As Long
                            Dim oMediaItem As MediaItem

                            sInfoDecoded = HttpUtility.UrlDecode(saArgParts(1))
                            sKey = ""
                            sRawMetadata = ""
                            sParams = Split(sInfoDecoded, "<DELIM>", , CompareMethod.Text)

                            If sParams.Length = 3 Then
                                sKey = sParams(0)
                                sRawMetadata = sParams(1)

                                colTagValues = New ArrayList
                                colTags = New ArrayList

                                optionXMLToArray(sRawMetadata, colTags, colTagValues)

                                Dim sSetTitle, sSetArtist, sSetAlbum, sSetGenre, sSetYear, sSetTrackNumber, sSetTrackCount, sSetComments As String
                                sSetTitle = ""
                                sSetArtist = ""
                                sSetAlbum = ""
                                sSetGenre = ""
                                sSetYear = ""
                                sSetTrackNumber = ""
                                sSetTrackCount = ""
                                sSetComments = ""
                                For lTag = 0 To colTags.Count - 1
                                    If colTags(lTag) = "Title" Then
                                        sSetTitle = colTagValues(lTag)
                                    End If
                                    If colTags(lTag) = "Artist" Then
                                        sSetArtist = colTagValues(lTag)
                                    End If
                                    If colTags(lTag) = "Album" Then
                                        sSetAlbum = colTagValues(lTag)
                                    End If
                                    If colTags(lTag) = "Genre" Then
                                        sSetGenre = colTagValues(lTag)
                                    End If
                                    If colTags(lTag) = "Year" Then
                                        sSetYear = colTagValues(lTag)
                                    End If
                                    If colTags(lTag) = "Track Number" Then
                                        sSetTrackNumber = colTagValues(lTag)
                                    End If
                                    If colTags(lTag) = "Track Count" Then
                                        sSetTrackCount = colTagValues(lTag)
                                    End If
                                    If colTags(lTag) = "Comments" Then
                                        sSetComments = colTagValues(lTag)
                                    End If
                                Next

                                If sSetTitle <> "" Then

                                    oMediaItem = oMediaCollection.GetMediaItemByKey(sKey)

                                    If oMediaItem.PendingAlbumArtSource = "URL" Then
                                        If oMediaItem.PendingAlbumArtRawID <> "" Then
                                            oMediaCollection.SetAlbumArtFromURL(sKey, oMediaItem.PendingAlbumArtRawID)
                                        End If
                                    End If

                                    oMediaCollection.WriteV2TagProperties(sKey, sSetTitle, sSetArtist, sSetAlbum, sSetGenre, sSetYear, sSetTrackNumber, sSetTrackCount, sSetComments)

                                End If

                            End If

                        Catch ex As Exception

                        End Try

                    ' Records pending album art details for a media item. The decoded value must
                    ' split on <DELIM> into at least a key, an encoded ID and a source; otherwise
                    ' indexing throws and nothing changes. The source is upper-cased and trimmed,
                    ' so a value of url matches the URL test in both save branches.
                    Case "setpendingalbumart"

                        Dim sKey As String = ""
                        Dim sInfoEncoded As String = ""
                        Dim sInfoPlain As String = ""

                        Try

                            Dim sInfoArray() As String

                            sInfoArray = Split(HttpUtility.UrlDecode(saArgParts(1)), "<DELIM>", , CompareMethod.Text)
                            sKey = sInfoArray(0)
                            sInfoEncoded = sInfoArray(1)
                            sInfoPlain = sInfoArray(2)

                            Dim oMediaItem As MediaItem
                            oMediaItem = oMediaCollection.GetMediaItemByKey(sKey)
                            oMediaItem.PendingAlbumArtSource = sInfoPlain.ToUpper.Trim
                            oMediaItem.PendingAlbumArtRawID = sInfoEncoded.Trim

                        Catch ex As Exception

                        End Try


                    ' Clears both pending art fields. Here the value is used as the key without
                    ' URL decoding.
                    Case "clearpendingalbumart"

                        Dim sMediaKey As String = ""

                        Try

                            sMediaKey = saArgParts(1)

                            Dim oMediaItem As MediaItem
                            oMediaItem = oMediaCollection.GetMediaItemByKey(sMediaKey)
                            oMediaItem.PendingAlbumArtSource = ""
                            oMediaItem.PendingAlbumArtRawID = ""

                        Catch ex As Exception

                        End Try

                End Select
            Next

        Catch ex As Exception

        End Try

        ' Sits outside the main Try so it runs even when parsing failed. It wakes ProcessArgs from
        ' its 60-second wait so the next queued command can start at once.
        Try
            thrdProcessArgs.Interrupt()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Quotes one value following the usual Windows argument-parsing rules. Backslashes are counted
    ''' and written unchanged unless a quote follows them; before a quote they are doubled and one
    ''' more escapes the quote. A trailing run is doubled so it cannot escape the closing quote. For
    ''' example a"b becomes "a\"b", and a path ending in one backslash ends in two before the
    ''' closing quote.
    ''' </summary>
    Private Shared Function QuoteArgument(ByVal sValue As String) As String
        Dim sb As New System.Text.StringBuilder("""")
        Dim iBackslashes As Integer = 0
        For Each c As Char In sValue
            If c = "\"c Then
                iBackslashes += 1
            ElseIf c = """"c Then
                sb.Append("\"c, iBackslashes * 2 + 1)
                sb.Append(c)
                iBackslashes = 0
            Else
                sb.Append("\"c, iBackslashes)
                sb.Append(c)
                iBackslashes = 0
            End If
        Next
        sb.Append("\"c, iBackslashes * 2)
        sb.Append(""""c)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Kills the tracked process, waits for it to end and releases its handle. If no stream has
    ''' started, oVLCProcess is Nothing; after an earlier stop the object is already closed. In
    ''' those cases Kill throws and the Catch turns the call into a quiet no-op.
    ''' </summary>
    Public Sub StopStreaming()

        Try
            oVLCProcess.Kill()
            oVLCProcess.WaitForExit()
            oVLCProcess.Close()
        Catch ex As Exception

        End Try

    End Sub

End Class
