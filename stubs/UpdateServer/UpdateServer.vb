''' <summary>
''' UpdateServer: stand-in for the resource update server that CreateManifestFile downloads from
''' (http://updates.example/clientresources/version<gsVersion>/download/<manifest>). Usage:
''' UpdateServer.exe PORT FOLDER. It listens on 127.0.0.1:PORT and is reached as an HTTP proxy
''' (http_proxy=http://127.0.0.1:PORT): a GET of that absolute URL answers the bytes of the file
''' named <manifest> in FOLDER (a "/" or "\" in the manifest's path part is taken as its "~"
''' separator), 404 otherwise.
''' </summary>
Module UpdateServer

    Sub Main(ByVal args() As String)
        Dim iPort As Integer = Integer.Parse(args(0))
        Dim sFolder As String = Path.GetFullPath(args(1))
        Dim oListener As New TcpListener(IPAddress.Loopback, iPort)
        oListener.Start()
        Console.WriteLine("UpdateServer listening on 127.0.0.1:" & iPort & ", serving " & sFolder)
        While True
            Dim oClient As TcpClient = oListener.AcceptTcpClient()
            Dim thrdClient As New Threading.Thread(Sub() ProcessClient(oClient, sFolder))
            thrdClient.IsBackground = True
            thrdClient.Start()
        End While
    End Sub

    Private Sub ProcessClient(ByVal oClient As TcpClient, ByVal sFolder As String)
        Try
            Using oClient
                Dim oStream As NetworkStream = oClient.GetStream()
                Dim oReader As New StreamReader(oStream, Encoding.ASCII)
                Dim aRequest() As String = oReader.ReadLine().Split(" "c)
                While oReader.ReadLine() <> ""
                End While
                Console.WriteLine(aRequest(0) & " " & aRequest(1))

                Dim oMatch As Match = Regex.Match(aRequest(1), "^http://updates\.example/clientresources/version[^/]*/download/(.+)$", RegexOptions.IgnoreCase)
                Dim sFile As String = ""
                If aRequest(0) = "GET" And oMatch.Success Then
                    Dim sManifest As String = Uri.UnescapeDataString(oMatch.Groups(1).Value).Replace("/", "~").Replace("\", "~")
                    sFile = Path.Combine(sFolder, sManifest)
                End If
                If sFile <> "" AndAlso File.Exists(sFile) Then
                    SendAnswer(oStream, "200 OK", File.ReadAllBytes(sFile))
                Else
                    SendAnswer(oStream, "404 Not Found", Encoding.ASCII.GetBytes("Not found"))
                End If
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    Private Sub SendAnswer(ByVal oStream As Stream, ByVal sStatus As String, ByVal bBody() As Byte)
        Dim sHeader As String = "HTTP/1.1 " & sStatus & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & "Content-Length: " & bBody.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
        Dim bHeader() As Byte = Encoding.ASCII.GetBytes(sHeader)
        oStream.Write(bHeader, 0, bHeader.Length)
        oStream.Write(bBody, 0, bBody.Length)
        oStream.Flush()
    End Sub

End Module
