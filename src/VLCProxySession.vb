Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography.X509Certificates


Public Class VLCProxySession

  Private oSSLStream As System.Net.Security.SslStream
  Public clientSocket As Socket 'Trans-Proxy
  Private sClientIPAddress As String

  Sub New(ByVal oTCPClient As TcpClient, ByVal SSLCert As X509Certificate2)

    clientSocket = oTCPClient.Client

    oSSLStream = New System.Net.Security.SslStream(oTCPClient.GetStream(), False)

    Try
      oSSLStream.AuthenticateAsServer(SSLCert, False, System.Security.Authentication.SslProtocols.Tls Or System.Security.Authentication.SslProtocols.Tls11 Or System.Security.Authentication.SslProtocols.Tls12, False)
      oSSLStream.ReadTimeout = 500
      oSSLStream.WriteTimeout = 5000
    Catch ex As Exception

    End Try

    Dim remoteIPEndPoint As IPEndPoint = clientSocket.RemoteEndPoint
    sClientIPAddress = remoteIPEndPoint.Address.ToString

    GlobalVariables.LogAdd("MMSH Proxy Connection from " & sClientIPAddress)

  End Sub

  Public Sub ProcessRequest()

    Dim vlcSocket As Socket
    Dim iClientBytes, iVLCBytes As Integer

    Dim bClientBuffer(0) As Byte : bClientBuffer(0) = 1
    Dim bVLCBuffer(0) As Byte : bVLCBuffer(0) = 1


    Dim iBufferLen As Integer = 8000
    Dim bIsFirstPass As Boolean = True

    Dim index As Long

    Dim sEncoderPort As String = "15697"


    Dim lConsecutiveRcvFailures As Long = 0

    ' The constructor swallows handshake failures, so an unauthenticated stream means the TLS
    ' handshake failed. Close both ends and return before any encoder connection is opened.
    If oSSLStream.IsAuthenticated = False Then
      Try : oSSLStream.Close() : Catch ex As Exception : End Try
      Try : clientSocket.Close() : Catch ex As Exception : End Try
      Exit Sub
    End If

    Do

      ' Only a Receive from the encoder that returns bytes resets this. So 1000 receives in a row
      ' that throw or find the encoder closed (0 bytes) end the session.
      lConsecutiveRcvFailures += 1 '' reset the counter below when we 
      '' receive something.  If we get 1000 consecutive timeouts,
      '' assume the socket isn't connected anymore.
      Try

        Try


          If lConsecutiveRcvFailures >= 1000 Then  '' client socket isn't connected?

            Try : vlcSocket.Close() : Catch ex As Exception : End Try
            Try : oSSLStream.Close() : Catch ex As Exception : End Try
            Try : clientSocket.Close() : Catch ex As Exception : End Try
            Exit Do

          ElseIf clientSocket.Connected = False Then

            Try : vlcSocket.Close() : Catch ex As Exception : End Try
            Try : oSSLStream.Close() : Catch ex As Exception : End Try
            Try : clientSocket.Close() : Catch ex As Exception : End Try
            Exit Do

          ElseIf vlcSocket.Connected = False Then

            Try : vlcSocket.Close() : Catch ex As Exception : End Try
            Try : oSSLStream.Close() : Catch ex As Exception : End Try
            Try : clientSocket.Close() : Catch ex As Exception : End Try
            Exit Do

          End If


        Catch ex As Exception

        End Try


        ' The encoder connection and the request rewrite happen only on the first pass. Later
        ' passes only relay encoder output to the client.
        If bIsFirstPass = True Then
          vlcSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

          ' Val turns the port text into a number, so the encoder is reached on local port 15697.
          vlcSocket.Connect("127.0.0.1", Val(sEncoderPort))

        End If

        If bIsFirstPass = True Then

          clientSocket.ReceiveTimeout = 500
          If bClientBuffer.Length < iBufferLen Then
            Array.Resize(bClientBuffer, iBufferLen)
          End If

          Try

            ' The stream's 500 ms ReadTimeout bounds this single request read. On a timeout
            ' iClientBytes stays 0 and nothing is forwarded.
            iClientBytes = oSSLStream.Read(bClientBuffer, 0, iBufferLen)

          Catch ex As Exception
            ' accept timeouts and treat it like "no data".
          End Try

          If iClientBytes > 0 Then


            Dim sClientText As String = Encoding.ASCII.GetString(bClientBuffer, 0, iClientBytes)


            '' need to fix the http request to read the vlc encoding port and change the host: port
            '' to see if it fixes the echo-ing client
            If sClientText.StartsWith("GET") = True Then

              Dim request As String = ""
              ' Splitting on CR leaves the LF at the start of each following line. Trim strips it
              ' before the Host check, and every line is rejoined with CRLF.
              Dim lines() As String = sClientText.Split(vbCr)

              For index = 0 To lines.Length - 1
                lines(index) = lines(index).Trim

                If lines(index).StartsWith("Host:") = True Then
                  request &= "Host: 127.0.0.1:" & sEncoderPort & vbCrLf
                Else
                  request &= lines(index) & vbCrLf
                End If

              Next

              bClientBuffer = Encoding.ASCII.GetBytes(request)
              ' ASCII is one byte per character, so the string length equals the byte count.
              iClientBytes = request.Length

            End If

          End If

          If bIsFirstPass = True Then
            Try
              vlcSocket.Send(bClientBuffer, 0, iClientBytes, SocketFlags.None)
            Catch ex As Exception

            End Try


            Try


            Catch ex As Exception

            End Try

          End If


        End If


        If bVLCBuffer.Length < iBufferLen Then
          Array.Resize(bVLCBuffer, iBufferLen)
        End If
        Try
          iVLCBytes = vlcSocket.Receive(bVLCBuffer, 0, iBufferLen, SocketFlags.None)
          If iVLCBytes > 0 Then lConsecutiveRcvFailures = 0
        Catch ex As Exception
          'accept timeouts and treat it like "no data"
        End Try


        If iVLCBytes > 0 Then

          Try
            oSSLStream.Write(bVLCBuffer, 0, iVLCBytes)
            oSSLStream.Flush()
          Catch ex As Exception

          End Try


          Try


          Catch ex As Exception

          End Try


        Else

          ' Pausing when the encoder sent nothing keeps the loop from spinning at full CPU.
          System.Threading.Thread.Sleep(5)

        End If

        bIsFirstPass = False

      Catch ex As Exception

      End Try
    Loop

  End Sub

End Class
