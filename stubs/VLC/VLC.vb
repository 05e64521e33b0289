''' <summary>
''' Stand-in for the VLC media player. SpiffCast starts it as it starts VLC, through
''' GlobalVariables.Shell(VLCDIRECTORY, "VLC", args) with a line of Tools\vlccommands.txt
''' (WebServer streamaudio/streamvideo, MediaCollection.GetVideoFrame), and reads the VLC options
''' those lines give: the input (the first argument), --http-host (its http interface), --sout with
''' dst=HOST:PORT/PATH (its stream output), --snapshot-path, --snapshot-prefix, --snapshot-format.
''' It transcodes nothing: it plays the input at a nominal bitrate (1000 kbit/s, 128 kbit/s for an
''' MP3), answers /requests/status.xml and /requests/playlist.xml, carries out command=pl_pause,
''' seek (val=N% or N seconds) and snapshot (a picture drawn from the input's bytes at the current
''' position), and serves the input's bytes at the output address as play goes on. It runs until
''' it is killed.
''' </summary>
Module VLC

    Private sInput As String = ""
    Private lSize As Long = 0
    Private dLength As Double = 0
    Private lBitrate As Long = 1000000
    Private sVideoCodec As String = ""
    Private sAudioCodec As String = ""
    Private sState As String = "playing"
    Private dTimeAtMark As Double = 0
    Private dtMark As DateTime = DateTime.UtcNow
    Private lSeeks As Long = 0
    Private sSnapshotPath As String = ""
    Private sSnapshotPrefix As String = "vlcsnap-"
    Private sSnapshotFormat As String = "png"
    Private lSnapshots As Long = 0
    Private sOutputPath As String = "/"
    Private sOutputType As String = "application/octet-stream"
    Private oLock As New Object

    Function Main(ByVal sArgs() As String) As Integer
        Dim sHttpHost As String = ""
        Dim sSout As String = ""
        Dim l As Integer = 0

        While l < sArgs.Length
            Dim sName As String = sArgs(l)
            Dim sValue As String = ""
            If sName.StartsWith("--") Then
                If sName.Contains("=") Then
                    sValue = sName.Substring(sName.IndexOf("=") + 1)
                    sName = sName.Substring(0, sName.IndexOf("="))
                ElseIf l + 1 < sArgs.Length AndAlso Not sArgs(l + 1).StartsWith("-") Then
                    l += 1
                    sValue = sArgs(l)
                End If
                Select Case sName
                    Case "--http-host"
                        sHttpHost = sValue
                    Case "--sout"
                        sSout = sValue
                    Case "--snapshot-path"
                        sSnapshotPath = LocalPath(sValue)
                    Case "--snapshot-prefix"
                        sSnapshotPrefix = sValue
                    Case "--snapshot-format"
                        sSnapshotFormat = sValue.ToLower
                End Select
            ElseIf sInput = "" Then
                sInput = LocalPath(sName)
            End If
            l += 1
        End While

        If Not File.Exists(sInput) Then
            Console.Error.WriteLine("VLC: cannot open input '" & sInput & "'")
            Return 1
        End If
        lSize = New FileInfo(sInput).Length
        Select Case Path.GetExtension(sInput).ToLower
            Case ".mp3"
                sAudioCodec = "MPEG Audio layer 1/2/3 (mpga)"
                lBitrate = 128000
            Case ".mp4", ".m4v", ".mov"
                sVideoCodec = "H264 - MPEG-4 AVC (part 10) (avc1)"
                sAudioCodec = "MPEG AAC Audio (mp4a)"
            Case ".wmv"
                sVideoCodec = "Windows Media Video 9 (WMV3)"
                sAudioCodec = "Windows Media Audio 9 (WMA2)"
            Case ".flv"
                sVideoCodec = "Flash Video (FLV1)"
                sAudioCodec = "MPEG Audio layer 1/2/3 (mpga)"
        End Select
        dLength = lSize * 8 / lBitrate

        Dim oDst As RegularExpressions.Match = RegularExpressions.Regex.Match(sSout, "dst=([^:,}]+):(\d+)([^,}]*)")
        If oDst.Success Then
            If oDst.Groups(3).Value <> "" Then sOutputPath = oDst.Groups(3).Value
            Dim oMux As RegularExpressions.Match = RegularExpressions.Regex.Match(sSout, "mux=(\w+)(\{mux=(\w+))?")
            Select Case If(oMux.Groups(3).Value <> "", oMux.Groups(3).Value, oMux.Groups(1).Value)
                Case "flv"
                    sOutputType = "video/x-flv"
                Case "asf", "asfh"
                    sOutputType = "video/x-ms-asf"
                Case "raw", "mp3"
                    sOutputType = "audio/mpeg"
                Case "ts"
                    sOutputType = "video/MP2T"
            End Select
            StartListener(oDst.Groups(2).Value, AddressOf ServeOutput)
        End If
        If sHttpHost <> "" Then
            StartListener(sHttpHost.Split(":"c)(1), AddressOf ServeControl)
        End If

        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

    Private Function LocalPath(ByVal sPath As String) As String
        If sPath.StartsWith("file:") Then sPath = New Uri(sPath).LocalPath
        Return sPath.Replace("\"c, Path.DirectorySeparatorChar)
    End Function

    Private Sub StartListener(ByVal sPort As String, ByVal oHandler As Action(Of NetworkStream, String))
        ' It listens on this machine's loopback only, whatever host the line names.
        Dim oListener As New TcpListener(IPAddress.Loopback, Integer.Parse(sPort))
        ' As VLC does, so that the next one can take the port while closed connections linger.
        oListener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        oListener.Start()
        Dim thrdAccept As New Thread(Sub()
                                         While True
                                             Dim oClient As TcpClient = oListener.AcceptTcpClient()
                                             Dim thrdClient As New Thread(Sub() Serve(oClient, oHandler))
                                             thrdClient.IsBackground = True
                                             thrdClient.Start()
                                         End While
                                     End Sub)
        thrdAccept.IsBackground = True
        thrdAccept.Start()
    End Sub

    ' Reads one request and hands its target (path and query) to the handler.
    Private Sub Serve(ByVal oClient As TcpClient, ByVal oHandler As Action(Of NetworkStream, String))
        Try
            Dim oStream As NetworkStream = oClient.GetStream()
            Dim sRequest As String = ""
            Dim b(4095) As Byte
            Do
                Dim iRead As Integer = oStream.Read(b, 0, b.Length)
                If iRead <= 0 Then Exit Do
                sRequest &= Encoding.ASCII.GetString(b, 0, iRead)
            Loop Until sRequest.Contains(vbCrLf & vbCrLf)
            oHandler(oStream, sRequest.Split(" "c)(1))
        Catch ex As Exception
        End Try
        Try
            oClient.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Reply(ByVal oStream As NetworkStream, ByVal sStatus As String, ByVal sType As String, ByVal bBody() As Byte)
        Dim bHead() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 " & sStatus & vbCrLf & "Content-Type: " & sType & vbCrLf & "Content-Length: " & bBody.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        oStream.Write(bHead, 0, bHead.Length)
        oStream.Write(bBody, 0, bBody.Length)
    End Sub

    Private Sub ServeControl(ByVal oStream As NetworkStream, ByVal sTarget As String)
        Dim sPath As String = sTarget.Split("?"c)(0)
        Dim sCommand As String = ""
        Dim sVal As String = ""
        If sTarget.Contains("?") Then
            For Each sPair As String In sTarget.Substring(sTarget.IndexOf("?") + 1).Split("&"c)
                Dim sNameValue() As String = sPair.Split("="c)
                If sNameValue.Length <> 2 Then Continue For
                If sNameValue(0) = "command" Then sCommand = Uri.UnescapeDataString(sNameValue(1)).Trim
                If sNameValue(0) = "val" Then sVal = Uri.UnescapeDataString(sNameValue(1)).Trim
            Next
        End If

        Select Case sPath
            Case "/requests/status.xml"
                Select Case sCommand
                    Case "pl_pause"
                        Pause()
                    Case "seek"
                        Seek(sVal)
                    Case "snapshot"
                        Snapshot()
                End Select
                Reply(oStream, "200 OK", "text/xml; charset=utf-8", Encoding.UTF8.GetBytes(StatusXML()))
            Case "/requests/playlist.xml"
                Reply(oStream, "200 OK", "text/xml; charset=utf-8", Encoding.UTF8.GetBytes(PlaylistXML()))
            Case Else
                Reply(oStream, "404 Not Found", "text/plain", Encoding.ASCII.GetBytes("not found"))
        End Select
    End Sub

    ' The play clock: the time moves on while playing and stops at the end of the input.
    Private Function CurrentTime() As Double
        SyncLock oLock
            If sState = "playing" Then
                Dim dTime As Double = dTimeAtMark + (DateTime.UtcNow - dtMark).TotalSeconds
                If dTime < dLength Then Return dTime
                dTimeAtMark = dLength
                sState = "stopped"
            End If
            Return dTimeAtMark
        End SyncLock
    End Function

    Private Function OffsetAt(ByVal dTime As Double) As Long
        If dLength <= 0 Then Return 0
        Return CLng(Math.Floor(lSize * dTime / dLength))
    End Function

    Private Sub Pause()
        SyncLock oLock
            Dim dTime As Double = CurrentTime()
            Select Case sState
                Case "playing"
                    sState = "paused"
                Case "paused"
                    sState = "playing"
                Case "stopped"
                    sState = "playing"
                    dTime = 0
            End Select
            dTimeAtMark = dTime
            dtMark = DateTime.UtcNow
        End SyncLock
    End Sub

    Private Sub Seek(ByVal sVal As String)
        Dim dTime As Double = Val(sVal.TrimEnd("%"c))
        If sVal.EndsWith("%") Then dTime = dLength * dTime / 100
        SyncLock oLock
            dTimeAtMark = Math.Max(0, Math.Min(dTime, dLength))
            dtMark = DateTime.UtcNow
            If sState = "stopped" Then sState = "playing"
            lSeeks += 1
        End SyncLock
    End Sub

    ' Writes a picture whose colour is taken from the input's bytes at the current position.
    Private Sub Snapshot()
        If sVideoCodec = "" Then Exit Sub
        Dim dTime As Double = CurrentTime()
        Dim bPixel(2) As Byte
        Using oFile As New FileStream(sInput, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            oFile.Seek(Math.Max(0, Math.Min(OffsetAt(dTime), lSize - 3)), SeekOrigin.Begin)
            oFile.Read(bPixel, 0, 3)
        End Using
        Dim sFile As String
        SyncLock oLock
            lSnapshots += 1
            sFile = Path.Combine(sSnapshotPath, sSnapshotPrefix & lSnapshots.ToString("00000") & "." & sSnapshotFormat)
        End SyncLock
        Using oBitmap As New Bitmap(320, 240)
            Using g As Graphics = Graphics.FromImage(oBitmap)
                g.Clear(Color.FromArgb(bPixel(0), bPixel(1), bPixel(2)))
                Try
                    g.DrawString(Path.GetFileName(sInput) & vbLf & TimeSpan.FromSeconds(Math.Floor(dTime)).ToString(), SystemFonts.DefaultFont, Brushes.White, 8, 8)
                Catch ex As Exception
                End Try
            End Using
            oBitmap.Save(sFile, If(sSnapshotFormat.StartsWith("jp"), Imaging.ImageFormat.Jpeg, Imaging.ImageFormat.Png))
        End Using
    End Sub

    Private Function StatusXML() As String
        Dim dTime As Double = CurrentTime()
        Dim oInvariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim dPosition As Double = If(dLength > 0, dTime / dLength, 0)
        Dim sb As New StringBuilder
        sb.Append("<?xml version=""1.0"" encoding=""utf-8"" standalone=""yes"" ?>" & vbLf & "<root>" & vbLf)
        sb.Append("<fullscreen>false</fullscreen>" & vbLf & "<volume>256</volume>" & vbLf)
        sb.Append("<length>" & CLng(Math.Floor(dLength)) & "</length>" & vbLf)
        sb.Append("<time>" & CLng(Math.Floor(dTime)) & "</time>" & vbLf)
        sb.Append("<state>" & sState & "</state>" & vbLf)
        sb.Append("<position>" & dPosition.ToString(oInvariant) & "</position>" & vbLf)
        sb.Append("<random>false</random>" & vbLf & "<loop>false</loop>" & vbLf & "<repeat>false</repeat>" & vbLf)
        sb.Append("<information>" & vbLf)
        sb.Append("<category name=""meta""><info name=""filename"">" & Security.SecurityElement.Escape(Path.GetFileName(sInput)) & "</info></category>" & vbLf)
        sb.Append("<category name=""General""><info name=""Duration"">" & TimeSpan.FromSeconds(Math.Floor(dLength)).ToString() & "</info></category>" & vbLf)
        If sVideoCodec <> "" Then
            sb.Append("<category name=""Stream 0""><info name=""Type"">Video</info><info name=""Codec"">" & sVideoCodec & "</info></category>" & vbLf)
        End If
        If sAudioCodec <> "" Then
            sb.Append("<category name=""Stream " & If(sVideoCodec <> "", 1, 0) & """><info name=""Type"">Audio</info><info name=""Codec"">" & sAudioCodec & "</info></category>" & vbLf)
        End If
        sb.Append("</information>" & vbLf & "<stats>" & vbLf)
        sb.Append("<demuxreadbytes>" & OffsetAt(dTime) & "</demuxreadbytes>" & vbLf)
        sb.Append("<demuxbitrate>" & (lBitrate / 1000000).ToString(oInvariant) & "</demuxbitrate>" & vbLf)
        sb.Append("</stats>" & vbLf & "</root>")
        Return sb.ToString()
    End Function

    Private Function PlaylistXML() As String
        Return "<?xml version=""1.0"" encoding=""utf-8"" standalone=""yes"" ?>" & vbLf & "<root>" & vbLf & _
            "<node id=""1"" name=""Playlist"" ro=""ro"">" & vbLf & _
            "<leaf id=""3"" current=""current"" uri=""" & Security.SecurityElement.Escape(New Uri(Path.GetFullPath(sInput)).AbsoluteUri) & _
            """ name=""" & Security.SecurityElement.Escape(Path.GetFileName(sInput)) & """ duration=""" & CLng(Math.Floor(dLength)) & _
            """ size=""" & lSize & """ ro=""rw""/>" & vbLf & "</node>" & vbLf & "</root>"
    End Function

    ' Serves the input's bytes from the current position on, as the play clock moves, until the
    ' input ends (a seek moves the place it reads from; a pause holds it).
    Private Sub ServeOutput(ByVal oStream As NetworkStream, ByVal sTarget As String)
        If sTarget.Split("?"c)(0) <> sOutputPath Then
            Reply(oStream, "404 Not Found", "text/plain", Encoding.ASCII.GetBytes("not found"))
            Exit Sub
        End If
        Dim bHead() As Byte = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: " & sOutputType & vbCrLf & "Cache-Control: no-cache" & vbCrLf & vbCrLf)
        oStream.Write(bHead, 0, bHead.Length)
        Using oFile As New FileStream(sInput, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim b(65535) As Byte
            Dim lSeen As Long = lSeeks
            Dim lSent As Long = OffsetAt(CurrentTime())
            Do
                Dim lTarget As Long = OffsetAt(CurrentTime())
                If lSeeks <> lSeen Then
                    lSeen = lSeeks
                    lSent = lTarget
                End If
                oFile.Seek(lSent, SeekOrigin.Begin)
                While lSent < lTarget
                    Dim iRead As Integer = oFile.Read(b, 0, CInt(Math.Min(b.Length, lTarget - lSent)))
                    If iRead <= 0 Then Exit Do
                    oStream.Write(b, 0, iRead)
                    lSent += iRead
                End While
                If sState = "stopped" Then Exit Do
                Thread.Sleep(100)
            Loop
        End Using
    End Sub

End Module
