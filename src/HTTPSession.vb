Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text


''' <summary>
''' Handles one accepted TCP connection as a small HTTP/1.1 server. The constructor picks a plain or
''' TLS stream and classifies the client as local or remote. ProcessRequest then loops: it reads a
''' request, parses the headers, enforces Basic authentication and a browser check, and hands off to
''' sendHTMLResponse. That method branches on the requested name to render a template page, theme a
''' stylesheet, answer an XML call, relay a live stream or send a file. Failure counts and pending
''' playlist data are kept in gcolSessions under the client IP, so all connections from one address
''' share them.
''' </summary>
Public Class HTTPSession
    ''' <summary>
    ''' Socket behind the accepted TcpClient. ProcessRequest checks its Connected flag at the top of
    ''' each pass, and the file and relay loops check it between chunks, so closing it at the end of
    ''' a response is what ends those loops.
    ''' </summary>
    Public clientSocket As Socket
    ''' <summary>
    ''' The server's LAN address as dotted text. The constructor compares its first three parts with
    ''' the client's to set bClientIsLocal, and pages sent to local clients get it in place of the
    ''' IP ADDRESS placeholder.
    ''' </summary>
    Private sLocalIPAddress As String
    ''' <summary>
    ''' Taken from the socket's remote endpoint. It keys the lockout and session entries in
    ''' gcolSessions and prefixes every log line, so all connections from one address share one
    ''' failure count and one pending playlist.
    ''' </summary>
    Private sClientIPAddress As String
    ''' <summary>
    ''' Port of the client end, kept as text only to tell apart log lines from several connections
    ''' of the same address.
    ''' </summary>
    Private sClientPort As String
    ''' <summary>
    ''' True when the client shares the first three address parts with the server or is 127.0.0.1.
    ''' It decides whether pages carry sLocalIPAddress or sPublicIPAddress for the IP ADDRESS
    ''' placeholder.
    ''' </summary>
    Private bClientIsLocal As Boolean
    ''' <summary>
    ''' Address given to remote clients in page placeholders and used to build the payment notify
    ''' and return URLs. It starts empty and is set by the constructor or by the PublicIPAddress
    ''' property.
    ''' </summary>
    Private sPublicIPAddress As String = ""
    ''' <summary>
    ''' Chooses between the two payment endpoints in both the notification check and the donation
    ''' forms, so the form that starts a payment and the verification of its notice point at the
    ''' same environment.
    ''' </summary>
    Private bUsePaypalSandbox As Boolean = False
    ''' <summary>
    ''' Fixed by the constructor. Every read and write branches on it to pick oSSLStream or oStream,
    ''' and only the matching one of the two is ever assigned.
    ''' </summary>
    Private bSSL As Boolean
    ''' <summary>
    ''' Assigned only in TLS mode, while oStream is assigned only in plain mode. Code that closes
    ''' both wraps each Close in its own Try, so the call on the unassigned one is absorbed.
    ''' </summary>
    Private oSSLStream As SslStream
    Private oStream As Stream

    ''' <summary>
    ''' Lets the owner change the public address after construction. The new value takes effect for
    ''' the next page rendered for a remote client and for the next donation form built.
    ''' </summary>
    Public Property PublicIPAddress() As String
        Get
            PublicIPAddress = sPublicIPAddress
        End Get
        Set(ByVal Value As String)
            sPublicIPAddress = Value
        End Set
    End Property

    ''' <summary>
    ''' Records one failed Basic authentication for an address, creating its session entry on first
    ''' sight. The failure count grows only here and returns to zero through AuthenticationSuccess,
    ''' or through AuthenticationCheckLockout once a lockout has expired. Example: after 24
    ''' failures, the 25th sets bLockout and a release time 15 minutes from now, and ProcessRequest
    ''' refuses that address until then.
    ''' </summary>
    Private Sub AuthenticationFailure(ByVal sIPAddress As String)
        Dim oSession As session
        ' The Contains check comes first because Collection.Add throws when the key already
        ' exists. Both branches leave oSession pointing at the single entry for this address.
        If gcolSessions.Contains(sIPAddress) Then
            oSession = gcolSessions.Item(sIPAddress)
        Else
            oSession = New session
            oSession.sIPAddress = sIPAddress
            gcolSessions.Add(oSession, sIPAddress)
        End If
        oSession.dtLastAccess = Now
        oSession.lFailureCount = oSession.lFailureCount + 1
        LogAdd(sIPAddress & " authentication failures: " & oSession.lFailureCount)
        ' With >=, every failure from the 25th on sets the lockout again and moves its end to 15
        ' minutes after that failure.
        If oSession.lFailureCount >= 25 Then
            oSession.bLockout = True
            oSession.dtLockoutUntil = Now.AddMinutes(15)
            LogAdd(sIPAddress & " locked out for 15 minutes")
        End If
    End Sub

    ''' <summary>
    ''' Records a successful login for an address. Zeroing lFailureCount means the 25-failure
    ''' threshold counts only consecutive failures: 20 failures, one success, then 20 more failures
    ''' leaves the count at 20 and no lockout.
    ''' </summary>
    Private Sub AuthenticationSuccess(ByVal sIPAddress As String)
        Dim oSession As session
        If gcolSessions.Contains(sIPAddress) Then
            oSession = gcolSessions.Item(sIPAddress)
        Else
            oSession = New session
            oSession.sIPAddress = sIPAddress
            gcolSessions.Add(oSession, sIPAddress)
        End If
        oSession.dtLastAccess = Now
        oSession.lFailureCount = 0
        oSession.lSuccessCount = oSession.lSuccessCount + 1
    End Sub

    ''' <summary>
    ''' Answers whether an address is currently locked out. Unknown addresses and entries without
    ''' bLockout return False. An expired lockout is cleared here rather than by a timer, so the
    ''' expiry takes effect only when the address next connects or sends a request.
    ''' </summary>
    Private Function AuthenticationCheckLockout(ByVal sIPAddress As String) As Boolean
        If gcolSessions.Contains(sIPAddress) Then
            Dim oSession As session
            oSession = gcolSessions.Item(sIPAddress)
            If oSession.bLockout = False Then
                AuthenticationCheckLockout = False
            ElseIf oSession.dtLockoutUntil > Now Then
                AuthenticationCheckLockout = True
            Else
                AuthenticationCheckLockout = False
                ' Clearing both the flag and the count gives the address a full 25 attempts again.
                ' If the count stayed at 25, the next failure would raise it to 26 and relock the
                ' address at once.
                oSession.bLockout = False
                oSession.lFailureCount = 0
            End If
        Else
            AuthenticationCheckLockout = False
        End If
    End Function

    ''' <summary>
    ''' Prepares one connection for ProcessRequest: it selects the stream, performs the TLS
    ''' handshake when bSSL is True, stores the addresses and reads the client's endpoint. It must
    ''' finish before ProcessRequest runs, since every later read and write depends on the stream
    ''' and flags set here.
    ''' </summary>
    Public Sub New(ByVal bSSL As Boolean, ByVal oTCPClient As TcpClient, ByVal SSLCert As X509Certificate2, ByVal sLocalIPAddress As String, ByVal sPublicIPAddress As String)
        Dim oClientEndPoint As IPEndPoint
        Dim saLocalIP() As String
        Dim saClientIP() As String
        Me.bSSL = bSSL

        If bSSL Then
            clientSocket = oTCPClient.Client

            ' With leaveInnerStreamOpen set to False, closing oSSLStream also closes the
            ' TcpClient's network stream, so the later close paths need only the SSL stream and
            ' the socket.
            oSSLStream = New SslStream(oTCPClient.GetStream, False)

            ' A failed handshake is swallowed, leaving oSSLStream unauthenticated. The first Read
            ' in ProcessRequest then throws, its Catch closes the streams and socket, and the next
            ' pass leaves the loop because the socket is no longer connected.
            Try
                ' Server-side handshake with the given certificate. The client is not asked for a
                ' certificate, TLS 1.0, 1.1 and 1.2 are accepted, and the revocation check is off.
                oSSLStream.AuthenticateAsServer(SSLCert, False, System.Security.Authentication.SslProtocols.Tls Or System.Security.Authentication.SslProtocols.Tls11 Or System.Security.Authentication.SslProtocols.Tls12, False)
                ' Caps each write on the TLS stream at 5000 ms, so a client that stops reading
                ' makes the write throw instead of blocking indefinitely.
                oSSLStream.WriteTimeout = 5000
            Catch ex As Exception
            End Try
        Else
            clientSocket = oTCPClient.Client
            oStream = oTCPClient.GetStream()
        End If

        Me.sLocalIPAddress = sLocalIPAddress
        Me.sPublicIPAddress = sPublicIPAddress

        ' RemoteEndPoint is typed as EndPoint. The assignment relies on it being an IPEndPoint,
        ' which is what a connected TCP socket reports.
        oClientEndPoint = clientSocket.RemoteEndPoint
        sClientIPAddress = oClientEndPoint.Address.ToString
        sClientPort = oClientEndPoint.Port.ToString

        saLocalIP = Me.sLocalIPAddress.Split(".")
        saClientIP = sClientIPAddress.Split(".")
        If saLocalIP(0) = saClientIP(0) And saLocalIP(1) = saClientIP(1) And saLocalIP(2) = saClientIP(2) Then
            bClientIsLocal = True
        ElseIf sClientIPAddress = "127.0.0.1" Then
            bClientIsLocal = True
        Else
            bClientIsLocal = False
        End If

    End Sub

    ''' <summary>
    ''' Serves every request that arrives on this connection. Each pass resets the per-request state
    ''' and stops if the socket is gone or the address is locked out. It then reads until a complete
    ''' request is buffered and splits it into parts. For each GET or POST part it parses the
    ''' headers, checks Basic authentication and the browser, sets cookies and calls
    ''' sendHTMLResponse. Any exception in a pass lands in the outer Catch, which closes the
    ''' connection, and the next pass then exits the loop.
    ''' </summary>
    Public Sub ProcessRequest()
        Dim iRecCount As Long
        Dim iRetval As Integer
        ' Declared with upper bound 5000, so it holds 5001 bytes; each read asks for at most 5000.
        Dim bBuffer(5000) As Byte
        Dim sReceive As String = ""
        Dim sHTTPRequest As String = ""
        Dim sMainPage As String = "default.htm"
        Dim sArgs As String = ""
        Dim sBrowsername As String = ""
        Dim colCookies As New Collection
        Dim sReferer As String = ""
        Dim sHost As String = ""
        Dim bkeepalive As Boolean = True
        Dim lConnectionCount As Long = 0
        Dim bRemoteConnectionIsClosed As Boolean = False
        Dim saRequestParts() As String
        Dim saParts() As String
        Dim saRequestParts2() As String
        Dim saArgParts() As String
        Dim saCookieParts() As String
        Dim saDecodedNamePass() As String
        Dim bCloseRequested As Boolean
        Dim bIsRange As Boolean
        Dim lRangeStart As Long
        Dim lRangeEnd As Long
        Dim lContentLength As Long
        Dim bContentLengthOK As Boolean
        Dim bHeadrequest As Boolean
        Dim lIEVersion As Long
        Dim lMozillaVersion As Long
        Dim lOperaVersion As Long
        Dim lOperaBuild As Long
        Dim sBrowserFamily As String
        Dim bValidBrowser As Boolean
        Dim lPos As Long
        Dim lTemp As Long
        Dim sWorkFileSpec As String
        Dim bSaveToLog As Boolean
        Dim sAuthorization As String
        Dim sDecodedUserName As String
        Dim sDecodedPassword As String

        ' Starts as two empty strings so that, if the read loop gives up before any request is
        ' complete, the For Each below finds nothing to serve.
        ReDim saRequestParts(1)
        saRequestParts(0) = ""
        saRequestParts(1) = ""

        Dim sAdditionalHTTPHeader As String = ""
        Dim colHeaders As New Collection
        Dim sHTTPHeader As String = ""
        Dim sTemp As String = ""
        Dim sTemp1 As String = ""
        Dim sUserAgent As String = ""
        Dim sPlatform As String = ""
        Dim sRequestMethod As String = ""

        ' One pass per request. The loop ends only through Exit While, after a disconnect or a
        ' lockout. Responses that close the connection end it indirectly, because the next pass
        ' sees Connected as False.
        While True
            ' These variables are declared once outside the loop, so every per-request value is
            ' reset here. Otherwise a value left from the previous request, such as a Range or
            ' HEAD flag, would leak into the next response.
            sReceive = ""
            sHTTPRequest = ""
            sMainPage = "default.htm"
            sArgs = ""
            sBrowsername = ""
            colCookies.Clear()
            colHeaders.Clear()
            sReferer = ""
            sHost = ""
            bkeepalive = True
            bRemoteConnectionIsClosed = False
            sAdditionalHTTPHeader = ""
            sHTTPHeader = ""
            sTemp = ""
            sTemp1 = ""
            sUserAgent = ""
            sPlatform = ""
            bIsRange = False
            lRangeStart = 0
            lRangeEnd = 0
            bCloseRequested = False
            sRequestMethod = ""
            bHeadrequest = False

            Try
                lConnectionCount = lConnectionCount + 1
                ' Checked before reading because a previous response may have closed the socket.
                ' Each Close sits in its own Try, so the unassigned stream of the unused mode, or
                ' an object that is already closed, does not stop the socket from being closed.
                If clientSocket.Connected = False Then
                    Try
                        oSSLStream.Close()
                    Catch ex As Exception
                    End Try
                    Try
                        oStream.Close()
                    Catch ex As Exception
                    End Try
                    Try
                        clientSocket.Close()
                    Catch ex As Exception
                    End Try
                    Exit While
                End If

                ' A locked-out address gets no response at all: the loop ends before anything is
                ' read from the connection.
                If AuthenticationCheckLockout(sClientIPAddress) Then
                    Exit While
                End If

                iRecCount = 0
                sReceive = ""
                bValidBrowser = False
                ' Accumulates reads until a request is complete. Completion depends on the method:
                ' GET and HEAD need the blank line after the headers, POST also needs the
                ' announced body length, and any other text is accepted after the first data. The
                ' loop gives up after about 30,000 reads.
                Do
                    iRetval = 0
                    iRecCount = iRecCount + 1
                    'do this until the full package has arrived
                    If bSSL Then
                        ' Read returns up to 5000 bytes; a return of 0 means the peer has closed
                        ' its side.
                        iRetval = oSSLStream.Read(bBuffer, 0, 5000)
                    Else
                        iRetval = oStream.Read(bBuffer, 0, 5000)
                    End If
                    If iRetval > 0 Then
                        ' ASCII decoding maps each byte to one character, so the character counts
                        ' below equal byte counts; bytes above 127 become question marks.
                        sReceive = sReceive & System.Text.ASCIIEncoding.ASCII.GetString(bBuffer, 0, iRetval)
                    End If
                    ' Nothing has arrived yet, so the loop waits 10 ms before the next read
                    ' attempt, which still counts toward the read limit.
                    If sReceive = "" Then
                        bRemoteConnectionIsClosed = True
                        Thread.Sleep(10)
                    Else
                        If sReceive.StartsWith("GET") Then
                            'The request is complete when the string ends with a double CRLF
                            If InStr(sReceive, vbCrLf & vbCrLf) > 0 Then
                                ' Splitting on the blank line separates the header block from
                                ' whatever follows it. Two pipelined requests in one read become
                                ' two parts that the For Each below serves in turn, and a GET with
                                ' nothing after the blank line gives a header part and an empty
                                ' part.
                                saRequestParts = Split(sReceive, vbCrLf & vbCrLf)
                                bValidBrowser = True
                            End If
                        ElseIf sReceive.StartsWith("HEAD") Then
                            'The request is complete when the string ends with a double CRLF
                            If InStr(sReceive, vbCrLf & vbCrLf) > 0 Then
                                ' A HEAD is served as a GET with bHeadrequest set, so the response
                                ' writers send headers only. Example: "HEAD /songs.htm HTTP/1.1"
                                ' becomes "GET /songs.htm HTTP/1.1", because Substring(4) keeps
                                ' the text from the space after HEAD.
                                sReceive = "GET" & sReceive.Substring(4)
                                bHeadrequest = True
                                saRequestParts = Split(sReceive, vbCrLf & vbCrLf)
                                bValidBrowser = True
                            End If
                        ElseIf sReceive.StartsWith("POST") Then
                            ' The request is split on CR only, so each line after the first still
                            ' begins with LF, which the Trim before StartsWith removes. The first
                            ' Content-Length line found is read through Val, so "Content-Length:
                            ' 42" gives 42.
                            saParts = sReceive.Split(vbCr)
                            For lPos = 0 To saParts.Length - 1
                                If saParts(lPos).ToLower.Trim.StartsWith("content-length: ") Then
                                    saParts = saParts(lPos).Split(":")
                                    lContentLength = Val(saParts(1).Trim)
                                    Exit For
                                End If
                            Next
                            'The request is complete when the content after the double CRLF has the announced length
                            saParts = Split(sReceive, vbCrLf & vbCrLf)
                            Try
                                ' The request is complete when the text after the first blank line
                                ' is at least the announced length. Example: with Content-Length
                                ' 42 and 30 body characters read, the loop keeps reading; at 42 or
                                ' more the request is accepted. Before the blank line arrives,
                                ' saParts has one element, saParts(1) throws, and the empty Catch
                                ' keeps the loop reading.
                                If saParts(1).Length >= (lContentLength) Then
                                    ' The whole buffer becomes the first part, so header and body
                                    ' stay together; the body is split off again when the part is
                                    ' parsed below.
                                    Array.Resize(saRequestParts, 2)
                                    saRequestParts(0) = sReceive
                                    bValidBrowser = True
                                End If
                            Catch
                            End Try
                        Else
                            ' Any other leading text ends the read loop after its first data.
                            bValidBrowser = True
                        End If
                    End If
                Loop While ((bValidBrowser = False) And (iRecCount <= 30000))
                ' Reuses sReceive as the loop variable over the parts of the completed request, so
                ' from here on it holds one part, not the raw buffer.
                For Each sReceive In saRequestParts
                    bContentLengthOK = True
                    'if for some reason is null terminated, remove it
                    While sReceive.EndsWith(Chr(0)) = True
                        sReceive = sReceive.Substring(0, sReceive.Length - 1)
                    End While

                    ' Only parts that start with GET or POST are served; a HEAD was already
                    ' rewritten to GET above. Empty or leftover parts, such as the empty tail
                    ' after a lone GET, fall through without a response.
                    If sReceive.StartsWith("GET") = False And sReceive.StartsWith("POST") = False Then
                        'Ignore weird string i.e. just do nothing
                        sReceive = ""
                    End If
                    If sReceive <> "" Then
                        ' Files are served from WWWRoot under the process's current directory, so
                        ' the working directory at the time of the request decides the web root.
                        sWorkFileSpec = Directory.GetCurrentDirectory() & "\WWWRoot\"

                        'Split header and content
                        sHTTPHeader = ""
                        colHeaders.Clear()
                        ' The first CR-separated line is the request line, and each later line is
                        ' split at its first colon into a name and a value. Example: in the line
                        ' "\nHost: media:8080" the colon is at position 6 (InStr counts from 1 and
                        ' the LF is position 1), so the name is "Host" and the value "media:8080".
                        ' Both are trimmed, which removes the LF, and only the first colon splits.
                        saParts = sReceive.Split(vbCr)
                        sHTTPHeader = saParts(0).Trim
                        For lPos = 1 To saParts.Length - 1
                            lTemp = InStr(saParts(lPos), ":", CompareMethod.Text)
                            If lTemp > 0 Then
                                sTemp = ""
                                sTemp1 = ""
                                sTemp = saParts(lPos).Substring(0, lTemp - 1).Trim
                                sTemp1 = saParts(lPos).Substring(lTemp).Trim
                                ' A line that starts with a colon gives an empty name and ends
                                ' header parsing; lines without any colon, such as the blank
                                ' separator, are skipped.
                                If sTemp = "" Then
                                    Exit For
                                End If
                                ' Names are lower-cased so later lookups such as "host" or "range"
                                ' match any casing. A name sent twice makes Add throw, which
                                ' reaches the outer Catch and closes the connection.
                                colHeaders.Add(sTemp1, sTemp.ToLower)
                            End If
                        Next

                        ' The request line is split on single spaces: "GET
                        ' /songs.htm?genrefilter=Rock HTTP/1.1" gives the method, the target and
                        ' the protocol.
                        saRequestParts2 = sHTTPHeader.Split(" ")
                        If saRequestParts2(0).Trim.ToUpper.Equals("GET") Then
                            sRequestMethod = "GET"
                            Try
                                ' A request line without a target leaves sHTTPRequest empty, which
                                ' the next step turns into the main page.
                                sHTTPRequest = saRequestParts2(1).Trim
                            Catch
                            End Try
                            ' The root and an empty target map to default.htm. Any other target
                            ' loses its leading slash so it can be appended to the root folder
                            ' path, e.g. "/songs.htm" becomes "songs.htm".
                            If sHTTPRequest = "/" Or sHTTPRequest.Equals("") Then
                                sHTTPRequest = sMainPage
                            ElseIf sHTTPRequest.StartsWith("/") Then
                                sHTTPRequest = sHTTPRequest.Substring(1)
                            End If
                            LogAdd(sClientIPAddress & ":" & sClientPort & " GET " & sHTTPRequest)
                        ElseIf saRequestParts2(0).Trim.ToUpper.Equals("POST") Then
                            sRequestMethod = "POST"
                            Try
                                sHTTPRequest = saRequestParts2(1).Trim
                            Catch
                            End Try

                            'Add post data to end of url
                            saParts = Split(sReceive, vbCrLf & vbCrLf)
                            ' The POST body is folded into the target as a query string with CR
                            ' and LF removed, so POST and GET arguments are handled by the same
                            ' code below. Example: target "/paypalnotify.htm" with body "a=1&b=2"
                            ' becomes "/paypalnotify.htm?a=1&b=2".
                            If saParts.Length > 1 Then
                                sTemp = ""
                                sTemp = saParts(1)
                                sTemp = sTemp.Replace(vbCr, "")
                                sTemp = sTemp.Replace(vbLf, "")
                                sTemp = sTemp.Trim
                                sHTTPRequest = sHTTPRequest & "?" & sTemp
                            End If

                            If sHTTPRequest = "/" Or sHTTPRequest.Equals("") Then
                                sHTTPRequest = sMainPage
                            ElseIf sHTTPRequest.StartsWith("/") Then
                                sHTTPRequest = sHTTPRequest.Substring(1)
                            End If
                            LogAdd(sClientIPAddress & ":" & sClientPort & " POST " & sHTTPRequest)
                        Else
                            LogAdd(sClientIPAddress & ":" & sClientPort & " neither GET or POST request")
                            ' Reached by a part that starts with GET or POST but whose first word
                            ' is neither, such as "GETX /", which is answered with the 501 page.
                            sHTTPRequest = "error\501.htm"
                        End If

                        If bContentLengthOK Then
                            ' Everything after the first question mark is the argument string.
                            ' Example: "songs.htm?artistfilter=A&yearfilter=1999" leaves
                            ' "songs.htm" as the path and queues "artistfilter=A" and
                            ' "yearfilter=1999", each with the client address, on
                            ' Args.colArgsQueue. sArgs keeps the raw encoded text for
                            ' sendHTMLResponse.
                            If InStr(sHTTPRequest, "?") Then
                                saParts = sHTTPRequest.Split("?")
                                sHTTPRequest = saParts(0)
                                sArgs = saParts(1)
                                saArgParts = sArgs.Split("&")
                                For lPos = 0 To saArgParts.Length - 1
                                    Args.colArgsQueue.Add(New arg(saArgParts(lPos), sClientIPAddress))
                                Next
                            End If

                            ' Decoding happens after the query split, so an encoded question mark
                            ' in a file name stays part of the path instead of starting the
                            ' arguments.
                            sHTTPRequest = Web.HttpUtility.UrlDecode(sHTTPRequest)

                            ' Despite its name, bSaveToLog decides whether Basic authentication is
                            ' required. Paths containing paypalnotify.htm and paths starting with
                            ' nowplaying, test or robots.txt are exempt. All other paths must
                            ' carry credentials that match the WEBSERVERUSER and WEBSERVERPASSWORD
                            ' settings.
                            bSaveToLog = True
                            If InStr(sHTTPRequest.ToLower, "paypalnotify.htm", CompareMethod.Text) > 0 Then
                                bSaveToLog = False
                            End If
                            If sHTTPRequest.ToLower.StartsWith("nowplaying") Then
                                bSaveToLog = False
                            End If
                            If sHTTPRequest.ToLower.StartsWith("test") Then
                                bSaveToLog = False
                            End If
                            If sHTTPRequest.ToLower.StartsWith("robots.txt") Then
                                bSaveToLog = False
                            End If
                            If bSaveToLog Then
                                sAuthorization = ""
                                sDecodedUserName = ""
                                sDecodedPassword = ""
                                Try
                                    sTemp = ""
                                    ' The header is expected as "Basic " followed by base64 of
                                    ' "user:password". Any decoding or splitting error is
                                    ' swallowed, leaving the name and password empty for the
                                    ' comparison below.
                                    If colHeaders.Contains("authorization") Then
                                        sTemp = colHeaders.Item("authorization")
                                        sAuthorization = sTemp.Replace("Basic ", "")
                                        sAuthorization = System.Text.Encoding.ASCII.GetString(System.Convert.FromBase64String(sAuthorization))
                                        saDecodedNamePass = sAuthorization.Split(":")
                                        sDecodedUserName = saDecodedNamePass(0)
                                        sDecodedPassword = saDecodedNamePass(1)
                                    End If

                                Catch ex As Exception
                                End Try
                                ' A mismatch counts toward the address's lockout and is answered
                                ' with 401 and a WWW-Authenticate challenge, so the browser
                                ' prompts for credentials; that response closes the connection. A
                                ' match resets the failure count.
                                If Not (sDecodedUserName = oSettings.GetSettings("WEBSERVERUSER") And sDecodedPassword = oSettings.GetSettings("WEBSERVERPASSWORD")) Then
                                    LogAdd(sClientIPAddress & " authentication failed " & sDecodedUserName)
                                    AuthenticationFailure(sClientIPAddress)
                                    sendHTMLResponse(sWorkFileSpec, "error\401.htm", bClientIsLocal, "401 UNAUTHORIZED", "WWW-Authenticate: Basic realm=""Secure Area""" & vbCrLf, "", "", sBrowsername, sPlatform, colCookies, sHost, False, 0, 0, True, colHeaders, bHeadrequest)
                                    ' Skips the rest of this part, so no cookies are set and the
                                    ' requested page is not sent.
                                    Continue For
                                Else
                                    AuthenticationSuccess(sClientIPAddress)
                                End If
                            End If

                            sReferer = ""
                            If colHeaders.Contains("referer") Then
                                saParts = colHeaders.Item("referer").ToString.Split("/")
                                sReferer = saParts(saParts.Length - 1).Trim
                            End If

                            'The host header can contain a host:port combination
                            'The port-stuff needs to be removed 
                            sHost = ""
                            ' The port is cut off at the first colon, so "media.local:8080"
                            ' becomes "media.local"; the host is later written into playlist and
                            ' script templates.
                            If colHeaders.Contains("host") Then
                                saParts = colHeaders.Item("host").ToString.Split(":")
                                sHost = saParts(0).Trim
                            End If

                            bIsRange = False
                            ' Parses a single byte range. "bytes=100-199" splits at the dash into
                            ' "bytes=100" and "199", then at the equals sign, giving start 100 and
                            ' end 199. An open range "bytes=100-" sets the end to Long.MaxValue,
                            ' which the file branch of sendHTMLResponse clamps to the last byte.
                            If colHeaders.Contains("range") Then
                                saParts = colHeaders.Item("range").ToString.Split("-")
                                bIsRange = True
                                lRangeEnd = If(saParts(1).Trim = "", Long.MaxValue, CLng(Val(saParts(1).Trim)))
                                saParts = saParts(0).Split("=")
                                lRangeStart = Val(saParts(1).Trim)
                            End If

                            ' Passed on to sendHTMLResponse, where it matters for file downloads;
                            ' page, stylesheet and XML responses close the connection regardless.
                            If colHeaders.Contains("connection") Then
                                If colHeaders.Item("connection").ToString.ToLower.Trim = "close" Then
                                    bCloseRequested = True
                                End If
                            End If

                            colCookies.Clear()
                            ' Each "name=value" pair is stored under its trimmed name with the
                            ' value URL-decoded and lower-cased, e.g. "themename=Dark%20Blue"
                            ' gives "dark blue". Pairs without an equals sign, or that repeat a
                            ' name, are dropped by the empty Catch.
                            If colHeaders.Contains("cookie") Then
                                saParts = colHeaders.Item("cookie").ToString.Split(";")
                                For lTemp = 0 To saParts.Length - 1
                                    saCookieParts = saParts(lTemp).Split("=")
                                    Try
                                        colCookies.Add(Web.HttpUtility.UrlDecode(saCookieParts(1).Trim.ToLower), saCookieParts(0).Trim)
                                    Catch ex As Exception
                                    End Try
                                Next
                            End If

                            sBrowserFamily = ""
                            sUserAgent = ""
                            If colHeaders.Contains("user-agent") Then
                                sUserAgent = colHeaders.Item("user-agent")
                            End If
                            lIEVersion = 0
                            Try
                                sTemp = ""
                                ' Takes the digits after "msie" up to the first dot. For
                                ' "mozilla/4.0 (compatible; msie 8.0; windows nt 6.1)" the text
                                ' after the split is "8.0; windows nt 6.1)", then "8", so
                                ' lIEVersion is 8. Without "msie" the version stays 0.
                                saParts = Split(sUserAgent.ToLower, "msie", , CompareMethod.Text)
                                If saParts.Length > 1 Then
                                    sTemp = saParts(1).Trim
                                    saParts = sTemp.Split(".")
                                    lIEVersion = Val(saParts(0))
                                Else
                                    lIEVersion = 0
                                End If
                            Catch ex As Exception
                            End Try
                            Try
                                ' For user agents containing firefox, the major number after
                                ' "mozilla/" is taken, e.g. "mozilla/5.0 (...) firefox/3.6" gives
                                ' 5.
                                If InStr(sUserAgent.ToLower, "firefox", CompareMethod.Text) > 0 Then
                                    lMozillaVersion = 0
                                    sBrowserFamily = "firefox"
                                    sTemp = ""
                                    saParts = Split(sUserAgent.ToLower, "mozilla/", , CompareMethod.Text)
                                    If saParts.Length > 1 Then
                                        sTemp = saParts(1).Trim
                                        saParts = sTemp.Split(".")
                                        lMozillaVersion = Val(saParts(0))
                                    Else
                                        lMozillaVersion = 0
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                            Try
                                ' Runs after the Firefox check, so a user agent containing both
                                ' words ends up in the safari family; it reads lMozillaVersion the
                                ' same way.
                                If InStr(sUserAgent.ToLower, "safari", CompareMethod.Text) > 0 Then
                                    lMozillaVersion = 0
                                    sBrowserFamily = "safari"
                                    sTemp = ""
                                    saParts = Split(sUserAgent.ToLower, "mozilla/", , CompareMethod.Text)
                                    If saParts.Length > 1 Then
                                        sTemp = saParts(1).Trim
                                        saParts = sTemp.Split(".")
                                        lMozillaVersion = Val(saParts(0))
                                    Else
                                        lMozillaVersion = 0
                                    End If
                                End If
                            Catch ex As Exception
                            End Try

                            lOperaVersion = 0
                            lOperaBuild = 0

                            Try
                                sTemp = ""
                                ' Opera's version and build come from text such as "opera/9.80
                                ' (...)": version 9 comes from before the first dot, and build 80
                                ' from the text after it up to the first space. When nothing
                                ' follows a dot, indexing saParts(1) throws into the empty Catch,
                                ' with the version set and the build left at 0.
                                saParts = Split(sUserAgent.ToLower, "opera/", , CompareMethod.Text)
                                If saParts.Length > 1 Then
                                    sTemp = saParts(1).Trim
                                    saParts = sTemp.Split(".")
                                    lOperaVersion = Val(saParts(0))
                                    saParts = saParts(1).Split(" ")
                                    lOperaBuild = Val(saParts(0))
                                Else
                                    lOperaVersion = 0
                                    lOperaBuild = 0
                                End If
                            Catch ex As Exception
                            End Try

                            ' The checks run in sequence and each match overwrites sBrowsername,
                            ' so the last match wins: a user agent that mentions both msie 8 and
                            ' Opera 9.80 is named OPERA. The Opera test needs both a version of at
                            ' least 9 and a build of at least 27.
                            bValidBrowser = False
                            If lIEVersion >= 7 Then
                                bValidBrowser = True
                                sBrowsername = "IE"
                            End If
                            If sBrowserFamily = "firefox" AndAlso lMozillaVersion >= 5 Then
                                bValidBrowser = True
                                sBrowsername = "FIREFOX"
                            End If
                            If sBrowserFamily = "safari" AndAlso lMozillaVersion >= 5 Then
                                bValidBrowser = True
                                sBrowsername = "SAFARI"
                            End If
                            If lOperaVersion >= 9 And lOperaBuild >= 27 Then
                                bValidBrowser = True
                                sBrowsername = "OPERA"
                            End If

                            ' Media-player user agents containing coremedia, quicktime or pvcore
                            ' are accepted regardless of the version checks above and are named
                            ' QUICKTIME or ANDROID_MEDIA.
                            If InStr(sUserAgent.ToLower, "coremedia", CompareMethod.Binary) > 0 Or InStr(sUserAgent.ToLower, "quicktime", CompareMethod.Binary) > 0 Then
                                bValidBrowser = True
                                sBrowsername = "QUICKTIME"
                            End If
                            If InStr(sUserAgent.ToLower, "pvcore", CompareMethod.Binary) > 0 Then
                                bValidBrowser = True
                                sBrowsername = "ANDROID_MEDIA"
                            End If

                            If InStr(sHTTPRequest.ToLower, "paypalnotify.htm", CompareMethod.Text) > 0 Then
                                'skip the header check since we cannot control how paypal handles the http-header
                                'this is save since the paypalnotify makes use of server-to-server validation and so is not exploitable
                                bValidBrowser = True
                            End If
                            ' nowplaying and robots.txt bypass the browser check just as they
                            ' bypass authentication; test paths skip authentication but still need
                            ' a recognised browser.
                            If sHTTPRequest.ToLower.StartsWith("nowplaying") Then
                                bValidBrowser = True
                            End If
                            If sHTTPRequest.ToLower.StartsWith("robots.txt") Then
                                bValidBrowser = True
                            End If

                            If bValidBrowser = False Then
                                ' Unrecognised clients receive the unsupported-browser page with
                                ' status 200 and the connection closed, and Continue For drops the
                                ' requested page.
                                sendHTMLResponse(sWorkFileSpec, "unsupportedbrowser.htm", bClientIsLocal, "200 OK", "", sArgs, sReferer, sBrowsername, sPlatform, colCookies, sHost, False, 0, 0, True, colHeaders, bHeadrequest)
                                Continue For
                            End If

                            'add cookies
                            sAdditionalHTTPHeader = sAdditionalHTTPHeader & "Set-Cookie: " & CreateCookie("browsername", sBrowsername.ToLower, 31536000, "/") & vbCrLf

                            ' Detects the platform from the lower-cased user agent. Later matches
                            ' overwrite earlier ones, so the order decides the result. Example: an
                            ' iPhone agent containing "AppleWebKit" first matches "apple"
                            ' (macintosh) and then "iphone". An Android agent matches "linux" and
                            ' then "android", and a Windows CE agent matches "windows" and then
                            ' "windows ce".
                            sPlatform = ""
                            sTemp = ""
                            If colHeaders.Contains("user-agent") Then
                                sTemp = CStr(colHeaders.Item("user-agent"))
                            End If
                            If sTemp <> "" Then
                                sTemp = sTemp.ToLower
                                If InStr(sTemp, "macintosh", CompareMethod.Text) > 0 Then
                                    sPlatform = "macintosh"
                                End If
                                If InStr(sTemp, "apple", CompareMethod.Text) > 0 Then
                                    sPlatform = "macintosh"
                                End If
                                If InStr(sTemp, "linux", CompareMethod.Text) > 0 Then
                                    sPlatform = "linux"
                                End If
                                If InStr(sTemp, "windows", CompareMethod.Text) > 0 Then
                                    sPlatform = "windows"
                                End If
                                If InStr(sTemp, "blackberry", CompareMethod.Text) > 0 Then
                                    sPlatform = "blackberry"
                                End If
                                If InStr(sTemp, "iphone", CompareMethod.Text) > 0 Then
                                    sPlatform = "iphone"
                                End If
                                If InStr(sTemp, "windows ce", CompareMethod.Text) > 0 Then
                                    sPlatform = "windowsce"
                                End If
                                If InStr(sTemp, "symbian", CompareMethod.Text) > 0 Then
                                    sPlatform = "symbian"
                                End If
                                If InStr(sTemp, "android", CompareMethod.Text) > 0 Or InStr(sTemp, "pvcore", CompareMethod.Text) > 0 Then
                                    sPlatform = "android"
                                End If
                                sPlatform = sPlatform.Replace(" ", "")
                                ' A user agent matching none of the names is recorded as unknown;
                                ' a request without a user agent leaves sPlatform empty and sets
                                ' no platform cookie.
                                If sPlatform = "" Then
                                    sPlatform = "unknown"
                                End If
                                ' 31536000 seconds is 365 days, the same lifetime as the
                                ' browsername cookie.
                                sAdditionalHTTPHeader = sAdditionalHTTPHeader & "Set-Cookie: " & CreateCookie("platform", sPlatform.ToLower, 31536000, "/") & vbCrLf
                            End If

                            'get the file
                            Try
                                ' Status 200 is passed in, but sendHTMLResponse substitutes 404 or
                                ' 206 where the file or the range calls for it. Exceptions here
                                ' are swallowed, so the loop moves on to the next part.
                                sendHTMLResponse(sWorkFileSpec, sHTTPRequest, bClientIsLocal, "200 OK", sAdditionalHTTPHeader, sArgs, sReferer, sBrowsername, sPlatform, colCookies, sHost, bIsRange, lRangeStart, lRangeEnd, bCloseRequested, colHeaders, bHeadrequest)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Next
            Catch ex As Exception
                ' Any failure in the pass, including a failed read, closes the stream for the
                ' current mode and the socket; the loop then exits at its next check of
                ' clientSocket.Connected.
                If bSSL Then
                    Try
                        oSSLStream.Close()
                    Catch eex As Exception
                    End Try
                Else
                    Try
                        oStream.Close()
                    Catch eex As Exception
                    End Try
                End If
                Try
                    clientSocket.Close()
                Catch eex As Exception
                End Try
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Builds and writes one HTTP response. It first decodes the arguments, resolves the theme and
    ''' confines the path to sRootPath, then branches by name. Files ending in .htm or .asx, and
    ''' openplayer_common.js, are templates with placeholders filled in; .css files are themed with
    ''' generated colours; top-level .xml names are calls answered as XML. Everything else is
    ''' streamed from disk or relayed from the live stream. Headers go out as ASCII and bodies as
    ''' UTF-8 or raw bytes, and HEAD requests get headers only.
    ''' </summary>
    Private Sub sendHTMLResponse(ByVal sRootPath As String, ByVal httpRequest As String, ByVal bClientIsOnLocalNetwork As Boolean, ByVal sResultCode As String, ByVal sAdditionalHeaders As String, ByVal sArgs As String, ByVal sReferer As String, ByVal sBrowserName As String, ByVal sPlatform As String, ByVal colCookies As Collection, ByVal sHost As String, ByVal bRange As Boolean, ByVal lRangeStart As Long, ByVal lRangeEnd As Long, ByVal bConnectionClose As Boolean, ByVal colHeaders As Collection, ByVal bHeadrequest As Boolean)
        Dim lPos As Long
        Dim lTemp As Long
        Dim saArgs() As String
        Dim saParts() As String
        Dim sPair() As String
        Dim colArgs As New Collection
        Dim sHTTPResponse As String = ""
        Dim abHTTPResponse() As Byte
        Dim lMaxMenuItemCount As Long = 20
        Dim bCheckSumOK As Boolean = False
        ' Evaluated on every call, including file downloads, though only the template branch reads
        ' it, to decide whether the donation placeholders are filled or removed.
        Dim objRegisteredUsers As Object = CheckRegisteredUser()
        Dim sHTMLPage As String = ""

        Try
            ' sArgs arrives still URL-encoded. Each "name=value" piece is stored under its raw
            ' name with the value decoded, e.g. "albumfilter=Abbey%20Road" gives albumfilter =
            ' "Abbey Road". Pieces without an equals sign, or that repeat a name, are dropped by
            ' the inner Catch.
            saArgs = sArgs.Split("&")
            For lPos = 0 To saArgs.Length - 1
                sPair = saArgs(lPos).Split("=")
                Try
                    ' Collection keys compare without regard to case, which is why later lookups
                    ' such as "DATA" and "NAME" find arguments sent as "data" and "name".
                    colArgs.Add(Web.HttpUtility.UrlDecode(sPair(1)), sPair(0))
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try

        ' The theme comes from the themename cookie; without it the default theme is used. It
        ' names the stylesheet folder and the background image.
        Dim sThemeName As String = "default"
        Try
            sThemeName = colCookies.Item("themename")
        Catch ex As Exception
        End Try
        Try
            ' GetFullPath resolves any ".." before the prefix test, so a request such as
            ' "..\settings.xml" resolves outside WWWRoot. It is replaced by the 404 page, which
            ' then takes the .htm branch below.
            If Not IsPathInsideFolder(sRootPath, sRootPath & httpRequest) Then
                httpRequest = "error\404.htm"
                sResultCode = "404 NOT FOUND"
            End If
            ' Template branch: the file is read as text, checked, and filled in by replacing
            ' comment placeholders.
            If httpRequest.ToLower.EndsWith(".htm") Or httpRequest.ToLower.EndsWith(".asx") Or httpRequest.ToLower = "openplayer_common.js" Then
                ' The payment notification page is not read from disk; its body is built further
                ' down.
                If InStr(httpRequest.ToLower, "paypalnotify.htm", CompareMethod.Text) = 0 Then
                    Dim oHTMLStreamReader As StreamReader
                    Try
                        ' A missing template falls back to error\404.htm with a 404 status. If
                        ' that page cannot be opened either, the exception reaches the method's
                        ' outer Catch and nothing is written.
                        oHTMLStreamReader = New StreamReader(sRootPath & httpRequest)
                    Catch ex As Exception
                        httpRequest = "error\404.htm"
                        sResultCode = "404 NOT FOUND"
                        oHTMLStreamReader = New StreamReader(sRootPath & httpRequest)
                    End Try
                    sHTMLPage = oHTMLStreamReader.ReadToEnd
                    oHTMLStreamReader.Close()
                    oHTMLStreamReader = Nothing
                End If
                ' Three templates are compared with a fixed hash through CreateHash; the
                ' musicplayer check also applies to any page whose text contains "playlist_url".
                ' When the computed hash differs from the stored value, bCheckSumOK is set and the
                ' page is replaced below by error\404_1.htm with a 404 status.
                If httpRequest.ToLower = "default.htm" Then
                    Dim sVerifyHash As String = CreateHash(sHTMLPage)
                    If sVerifyHash <> "CE708A33FEA18CD8E3639651B77DAA" Then
                        bCheckSumOK = True
                    End If
                End If
                If httpRequest.ToLower = "default_themeload.htm" Then
                    Dim sVerifyHash As String = CreateHash(sHTMLPage)
                    If sVerifyHash <> "B42527DB60A628831AB650DDD92B7CF" Then
                        bCheckSumOK = True
                    End If
                End If
                If httpRequest.ToLower = "musicplayer.htm" Or InStr(sHTMLPage, "playlist_url", CompareMethod.Text) > 0 Then
                    Dim sVerifyHash As String = CreateHash(sHTMLPage)
                    If sVerifyHash <> "64B9F52C495659FFD1311019BBF3A81B" Then
                        bCheckSumOK = True
                    End If
                End If
                If bCheckSumOK Then
                    httpRequest = "error\404_1.htm"
                    sResultCode = "404 NOT FOUND"
                    Dim oHTMLStreamReader As New StreamReader(sRootPath & httpRequest)
                    sHTMLPage = oHTMLStreamReader.ReadToEnd
                    oHTMLStreamReader.Close()
                    oHTMLStreamReader = Nothing
                End If
                ' For the payment notification, the received arguments are posted back to the
                ' payment service with cmd=_notify-validate appended, and the reply text is
                ' compared with VERIFIED and INVALID.
                If InStr(httpRequest.ToLower, "paypalnotify.htm") > 0 Then
                    Try
                        Dim sEnvLive As String = "https://www.sandbox.paypal.com/cgi-bin/webscr"
                        Dim sEnvLiveBranded As String = "https://www.paypal.com/cgi-bin/webscr"
                        Dim oRequest As HttpWebRequest
                        ' When bUsePaypalSandbox is set the first URL is used, otherwise the
                        ' second.
                        If bUsePaypalSandbox Then
                            oRequest = WebRequest.Create(sEnvLive)
                        Else
                            oRequest = WebRequest.Create(sEnvLiveBranded)
                        End If
                        oRequest.Method = "POST"
                        oRequest.ContentType = "application/x-www-form-urlencoded"
                        ' The raw, still-encoded sArgs is sent back unchanged, followed by
                        ' "&cmd=_notify-validate". ContentLength uses the character count, which
                        ' equals the byte count because the writer encodes ASCII.
                        Dim strRequest As String = sArgs
                        strRequest += "&cmd=_notify-validate"
                        oRequest.ContentLength = strRequest.Length
                        Dim oStreamOut As New StreamWriter(oRequest.GetRequestStream(), System.Text.Encoding.ASCII)
                        oStreamOut.Write(strRequest)
                        oStreamOut.Close()
                        Dim oStreamIn As New StreamReader(oRequest.GetResponse().GetResponseStream())
                        Dim strResponse As String = oStreamIn.ReadToEnd()
                        oStreamIn.Close()

                        Dim bValidTransaction = False
                        If strResponse = "VERIFIED" Then
                            'check that Payment_status=Completed
                            'check that Receiver_email is your Primary PayPal email
                            'check that amount is >= $5.00 
                            'check that currency_code=USD
                            Try
                                ' All conditions must hold for bValidTransaction: the status is
                                ' completed, the currency is USD, and the gross amount read by Val
                                ' is at least 5 ("5.00" passes, "4.99" fails). The receiver
                                ' address must also match the one for the selected environment. A
                                ' missing field makes Item throw, and the Catch leaves the
                                ' transaction invalid.
                                If colArgs.Item("payment_status").toLower() = "completed" Then
                                    If colArgs.Item("mc_currency").toLower = "usd" Then
                                        Dim sAmount = colArgs.Item("mc_gross")
                                        If Val(sAmount.trim()) >= 5 Then
                                            If bUsePaypalSandbox Then
                                                If colArgs.Item("receiver_email").toLower() = "sandbox_seller@merchant.example" Then
                                                    bValidTransaction = True
                                                End If
                                            Else
                                                If colArgs.Item("receiver_email").toLower() = "donations@merchant.example" Then
                                                    bValidTransaction = True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        ElseIf strResponse = "INVALID" Then
                            'check for illegal transactions	
                        End If

                        ' A verified payment stores the payer's address as the registered user,
                        ' together with a hash of that address plus fixed text, and then saves the
                        ' settings; an empty payer address changes nothing.
                        If bValidTransaction Then
                            'update current email address
                            Dim sNewEmail As String = ""
                            Try
                                sNewEmail = Web.HttpUtility.UrlDecode(colArgs.Item("payer_email"))
                            Catch ex As Exception
                            End Try
                            If sNewEmail <> "" Then
                                oSettings.AddSettings("REGISTEREDUSER", sNewEmail)
                                oSettings.AddSettings("REGISTEREDUSERCHECKSUM", CreateHash(sNewEmail & "Enter video type extension"))
                                oSettings.SaveSettings()
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    ' Whatever the outcome of the verification, the response body is a page that
                    ' immediately redirects the browser to default.htm.
                    sHTMLPage = sHTMLPage & "<html><head><META http-equiv=""refresh"" content=""0;URL=default.htm""></head><body></body></html>"
                End If

                ' Common placeholders are filled in for every template. The menu depends on the
                ' page, browser and platform. The theme stylesheet path follows the pattern
                ' theme/<name>/mc_<name>.css, e.g. "theme/dark/mc_dark.css" for the theme dark.
                sHTMLPage = sHTMLPage.Replace("<!--MENU PLACEHOLDER-->", AddMenu(httpRequest, sBrowserName, sPlatform))
                sHTMLPage = sHTMLPage.Replace("<!--SELF URL REFERENCE PLACEHOLDER-->", httpRequest)
                sHTMLPage = sHTMLPage.Replace("<!--THEME CSS PLACEHOLDER-->", "theme/" & sThemeName & "/mc_" & sThemeName & ".css")
                ' Local clients get the LAN address and others the public one, so links built from
                ' this placeholder reach the server from where the client is.
                If bClientIsOnLocalNetwork Then
                    sHTMLPage = sHTMLPage.Replace("<!--IP ADDRESS PLACEHOLDER-->", sLocalIPAddress)
                Else
                    sHTMLPage = sHTMLPage.Replace("<!--IP ADDRESS PLACEHOLDER-->", sPublicIPAddress)
                End If

                ' Playlist (.asx) files and openplayer_common.js also receive the request's host,
                ' the VLCSTREAMINGPORT setting and the current title, plain and with an (SSL)
                ' prefix.
                If httpRequest.EndsWith("asx") Or httpRequest.ToLower = "openplayer_common.js" Then
                    sHTMLPage = sHTMLPage.Replace("<!--SSL IP ADDRESS PLACEHOLDER-->", sHost)
                    sHTMLPage = sHTMLPage.Replace("<!--VLC PORT PLACEHOLDER-->", oSettings.GetSettings("VLCSTREAMINGPORT"))
                    sHTMLPage = sHTMLPage.Replace("<!--NOW PLAYING PLACEHOLDER-->", gsNowPlayingTitle)
                    sHTMLPage = sHTMLPage.Replace("<!--NOW PLAYING SSL PLACEHOLDER-->", "(SSL) " & gsNowPlayingTitle)
                End If

                ' The page-specific sections form one ElseIf chain tested in this order, so a
                ' template gets content for the first placeholder found in it and later ones stay
                ' unreplaced.
                If InStr(sHTMLPage, "<!--SONGS PLACEHOLDER-->", CompareMethod.Binary) > 0 Then
                    Dim sReturn As String = ""
                    Dim sTitle As String = ""
                    Dim oMediaItem As MediaItem
                    Dim colItems As ArrayList
                    Dim sYearFilter As String = ""
                    Dim sGenreFilter As String = ""
                    Dim sArtistFilter As String = ""
                    Dim sAlbumFilter As String = ""
                    Dim sSearchFilter As String = ""
                    Dim sFirstTitleFilter As String = ""

                    Try
                        ' Each filter argument is optional; a missing one makes Item throw and the
                        ' filter stays empty. Present filters are joined into a heading, e.g.
                        ' genrefilter Rock and yearfilter 1999 give "(Rock 1999)", and search x
                        ' adds "Search for 'x'".
                        sGenreFilter = colArgs.Item("genrefilter").ToString
                    Catch ex As Exception
                    End Try
                    If sGenreFilter <> "" Then
                        sTitle = sTitle & sGenreFilter & " "
                    End If
                    Try
                        sArtistFilter = colArgs.Item("artistfilter").ToString
                    Catch ex As Exception
                    End Try
                    If sArtistFilter <> "" Then
                        sTitle = sTitle & sArtistFilter & " "
                    End If
                    Try
                        sAlbumFilter = colArgs.Item("albumfilter").ToString
                    Catch ex As Exception
                    End Try
                    If sAlbumFilter <> "" Then
                        sTitle = sTitle & sAlbumFilter & " "
                    End If
                    Try
                        sYearFilter = colArgs.Item("yearfilter").ToString
                    Catch ex As Exception
                    End Try
                    If sYearFilter <> "" Then
                        sTitle = sTitle & sYearFilter & " "
                    End If
                    Try
                        sSearchFilter = colArgs.Item("search").ToString
                    Catch ex As Exception
                    End Try
                    If sSearchFilter <> "" Then
                        sTitle = sTitle & "Search for '" & sSearchFilter & "' "
                    End If
                    If sTitle <> "" Then
                        sTitle = "(" & sTitle.Trim & ")"
                    End If
                    Try
                        sFirstTitleFilter = colArgs.Item("titlestartswithfilter").ToString
                    Catch ex As Exception
                    End Try
                    ' AddFilterMenu builds the A-Z bar from the starting characters of audio
                    ' titles and returns, by reference, the first letter found. When no filter and
                    ' no titlestartswithfilter were given, that letter becomes the filter, so the
                    ' plain songs page lists the titles under one letter instead of every title.
                    colItems = oMediaCollection.GetTitleStartsWithCharacters("AUDIO")
                    Dim sFirstTitleStartsWithFilter As String = ""
                    sReturn = sReturn & AddFilterMenu(colItems, "songs.htm?titlestartswithfilter=", sFirstTitleStartsWithFilter)
                    If sTitle = "" And sFirstTitleFilter = "" Then
                        sFirstTitleFilter = sFirstTitleStartsWithFilter
                    End If
                    sReturn = sReturn & "<a id=""slideshowlink"" style=""visibility:hidden;"" href="""" rel=""gallery.1"" rev=""fb.noCacheImages=false preloadImages=true doSlideshow:true showItemNumber:true endTask:loop autoResize:true showThis:false"">View as Slideshow</a>" & vbCrLf
                    sReturn = sReturn & "<div style=""height:8px""></div>"
                    ' GetTitles applies every filter at once. Each matching item is rendered by
                    ' ItemHTMLSong, whose title link plays the song through the single-track XML
                    ' playlist.
                    colItems = oMediaCollection.GetTitles("AUDIO", sGenreFilter, sArtistFilter, sAlbumFilter, sFirstTitleFilter, sSearchFilter, sYearFilter)
                    For Each oMediaItem In colItems
                        sReturn = sReturn & ItemHTMLSong(httpRequest, oMediaItem)
                    Next

                    Dim sRefererHTML As String = ""
                    ' A breadcrumb is added only when the user came from the artists, genres or
                    ' albums page: referer "artists.htm" gives a link labelled "Artists" through
                    ' ProperCase.
                    If sReferer.ToLower = "artists.htm" Or sReferer.ToLower = "genres.htm" Or sReferer.ToLower = "albums.htm" Then
                        Dim sRefererName As String = ""
                        saParts = sReferer.Split(".")
                        sRefererName = saParts(0)
                        sRefererHTML = "<a href=""/" & sReferer & """>" & StrConv(sRefererName, VbStrConv.ProperCase) & "</a> > "
                    End If

                    sHTMLPage = sHTMLPage.Replace("<!--REFERER PLACEHOLDER-->", sRefererHTML)
                    ' The heading is HTML-encoded because it echoes argument values, while the
                    ' breadcrumb and the list are inserted as markup.
                    sHTMLPage = sHTMLPage.Replace("<!--SONGS FILTER PLACEHOLDER-->", Web.HttpUtility.HtmlEncode(sTitle))
                    sHTMLPage = sHTMLPage.Replace("<!--SONGS PLACEHOLDER-->", sReturn)

                ElseIf InStr(sHTMLPage, "<!--PHOTOS PLACEHOLDER-->", CompareMethod.Binary) > 0 Then
                    ' Photos use only the album filter and the title-start letter; the slideshow
                    ' link differs from the songs one only in its gallery options.
                    Dim sTitle As String = ""
                    Dim sReturn As String = ""
                    Dim sAlbumFilter As String = ""
                    Dim oMediaItem As MediaItem
                    Dim colItems As ArrayList
                    Dim sFirstTitleFilter As String = ""

                    Try
                        sAlbumFilter = colArgs.Item("albumfilter").ToString
                    Catch ex As Exception
                    End Try
                    If sAlbumFilter <> "" Then
                        sTitle = sTitle & sAlbumFilter & " "
                    End If
                    If sTitle <> "" Then
                        sTitle = "(" & sTitle.Trim & ")"
                    End If
                    Try
                        sFirstTitleFilter = colArgs.Item("titlestartswithfilter").ToString
                    Catch ex As Exception
                    End Try
                    ' Same first-letter default as the songs page: without an album or letter
                    ' argument, the photos under the first available letter are shown.
                    colItems = oMediaCollection.GetTitleStartsWithCharacters("PHOTO")
                    Dim sFirstPhotoStartsWithFilter As String = ""
                    sReturn = sReturn & AddFilterMenu(colItems, "photos.htm?titlestartswithfilter=", sFirstPhotoStartsWithFilter)
                    If sTitle = "" And sFirstTitleFilter = "" Then
                        sFirstTitleFilter = sFirstPhotoStartsWithFilter
                    End If
                    sReturn = sReturn & "<a id=""slideshowlink"" style=""visibility:hidden;"" href="""" rel=""gallery.1"" rev=""doSlideshow:true showItemNumber:true endTask:loop autoResize:true navType:both showThis:false"">View as Slideshow</a>" & vbCrLf
                    sReturn = sReturn & "<div style=""height:8px""></div>"
                    colItems = oMediaCollection.GetTitles("PHOTO", "", "", sAlbumFilter, sFirstTitleFilter, "", "")
                    For Each oMediaItem In colItems
                        sReturn = sReturn & ItemHTMLPhoto(httpRequest, oMediaItem)
                    Next
                    sHTMLPage = sHTMLPage.Replace("<!--PHOTO FILTER PLACEHOLDER-->", Web.HttpUtility.HtmlEncode(sTitle))
                    sHTMLPage = sHTMLPage.Replace("<!--PHOTOS PLACEHOLDER-->", sReturn)

                ElseIf InStr(sHTMLPage, "<!--VIDEOS PLACEHOLDER-->", CompareMethod.Binary) > 0 Then
                    ' Videos mirror the photos section, with the items rendered by ItemHTMLVideo,
                    ' which adds an edit button when the page is videos.htm.
                    Dim sTitle As String = ""
                    Dim sReturn As String = ""
                    Dim sAlbumFilter As String = ""
                    Dim oMediaItem As MediaItem
                    Dim colItems As ArrayList
                    Dim sFirstTitleFilter As String = ""

                    Try
                        sAlbumFilter = colArgs.Item("albumfilter").ToString
                    Catch ex As Exception
                    End Try
                    If sAlbumFilter <> "" Then
                        sTitle = sTitle & sAlbumFilter & " "
                    End If
                    If sTitle <> "" Then
                        sTitle = "(" & sTitle.Trim & ")"
                    End If
                    Try
                        sFirstTitleFilter = colArgs.Item("titlestartswithfilter").ToString
                    Catch ex As Exception
                    End Try
                    colItems = oMediaCollection.GetTitleStartsWithCharacters("VIDEO")
                    Dim sFirstVideoStartsWithFilter As String = ""
                    sReturn = sReturn & AddFilterMenu(colItems, "videos.htm?titlestartswithfilter=", sFirstVideoStartsWithFilter)
                    If sTitle = "" And sFirstTitleFilter = "" Then
                        sFirstTitleFilter = sFirstVideoStartsWithFilter
                    End If
                    sReturn = sReturn & "<a id=""slideshowlink"" style=""visibility:hidden;"" href="""" rel=""gallery.1"" rev=""fb.noCacheImages=false preloadImages=true doSlideshow:true showItemNumber:true endTask:loop autoResize:true showThis:false"">View as Slideshow</a>" & vbCrLf
                    sReturn = sReturn & "<div style=""height:8px""></div>"
                    colItems = oMediaCollection.GetTitles("VIDEO", "", "", sAlbumFilter, sFirstTitleFilter, "", "")
                    For Each oMediaItem In colItems
                        sReturn = sReturn & ItemHTMLVideo(httpRequest, oMediaItem)
                    Next
                    sHTMLPage = sHTMLPage.Replace("<!--VIDEO FILTER PLACEHOLDER-->", Web.HttpUtility.HtmlEncode(sTitle))
                    sHTMLPage = sHTMLPage.Replace("<!--VIDEOS PLACEHOLDER-->", sReturn)

                ElseIf InStr(sHTMLPage, "<!--GENRES PLACEHOLDER-->", CompareMethod.Binary) > 0 Then
                    ' Genre list filtered by the genrestartswithfilter argument, defaulting to the
                    ' first letter offered by the bar when that argument is absent.
                    Dim sReturn As String = ""
                    Dim sAlbumFilter As String = ""
                    Dim sTemp As String = ""
                    Dim colItems As ArrayList

                    Try
                        sTemp = colArgs.Item("genrestartswithfilter").ToString
                    Catch ex As Exception
                    End Try
                    colItems = oMediaCollection.GetGenreStartsWithCharacters("AUDIO")
                    Dim sFirstGenreStartsWithFilter As String = ""
                    sReturn = sReturn & AddFilterMenu(colItems, "genres.htm?genrestartswithfilter=", sFirstGenreStartsWithFilter)
                    If sAlbumFilter = "" And sTemp = "" Then
                        sTemp = sFirstGenreStartsWithFilter
                    End If
                    colItems = oMediaCollection.GetGenres("AUDIO", sTemp)
                    For Each sGenre As String In colItems
                        ' Each genre string is split on "<DELIM>", and only the part before it is
                        ' shown and URL-encoded into a link to songs.htm filtered by that genre.
                        saParts = Split(sGenre, "<DELIM>", , CompareMethod.Text)
                        sReturn = sReturn & "<a href=""songs.htm?genrefilter=" & Web.HttpUtility.UrlEncode(saParts(0)) & """> " & saParts(0) & "</a><br />" & vbCrLf
                    Next
                    sHTMLPage = sHTMLPage.Replace("<!--GENRES PLACEHOLDER-->", sReturn)

                ElseIf InStr(sHTMLPage, "<!--ABOUT PLACEHOLDER-->", CompareMethod.Binary) > 0 Then
                    ' gsAboutText is split on CR and each line is HTML-encoded before a <br />, so
                    ' its text is displayed literally and keeps its line breaks.
                    Dim sReturn As String = ""
                    Dim sTemp As String
                    For Each sTemp In gsAboutText.Split(vbCr)
                        sReturn += Web.HttpUtility.HtmlEncode(sTemp) & "<br />"
                    Next
                    sHTMLPage = sHTMLPage.Replace("<!--ABOUT PLACEHOLDER-->", sReturn)

                ElseIf InStr(sHTMLPage, "<!--ALBUMS PLACEHOLDER-->", CompareMethod.Binary) > 0 Then
                    ' Album list for audio with the same letter-bar behaviour:
                    ' albumstartswithfilter picks the letter, otherwise the first letter offered
                    ' is used.
                    Dim sReturn As String = ""
                    Dim sStartsWithFilter As String = ""
                    Dim sTemp As String = ""
                    Dim oMediaItem As MediaItem
                    Dim colItems As ArrayList

                    Try
                        sTemp = colArgs.Item("albumstartswithfilter").ToString
                    Catch ex As Exception
                    End Try
                    colItems = oMediaCollection.GetAlbumStartsWithCharacters("AUDIO")
                    Dim sFirstAlbumStartsWithFilter As String = ""
                    sReturn = sReturn & AddFilterMenu(colItems, "albums.htm?albumstartswithfilter=", sFirstAlbumStartsWithFilter)
                    If sStartsWithFilter = "" And sTemp = "" Then
                        sTemp = sFirstAlbumStartsWithFilter
                    End If
                    colItems = oMediaCollection.GetAlbums("AUDIO", sTemp)
                    For Each oMediaItem In colItems
                        sReturn = sReturn & ItemHTMLAlbum(httpRequest, oMediaItem)
                    Next
                    sHTMLPage = sHTMLPage.Replace("<!--ALBUMS PLACEHOLDER-->", sReturn)

                ElseIf InStr(sHTMLPage, "<!--PHOTO ALBUMS PLACEHOLDER-->", CompareMethod.Binary) > 0 Then
                    ' Photo albums follow the audio album section, with links pointing at
                    ' photo_albums.htm and the items rendered by ItemHTMLPhotoAlbum.
                    Dim sReturn As String = ""
                    Dim sStartsWithFilter As String = ""
                    Dim sTemp As String = ""
                    Dim oMediaItem As MediaItem
                    Dim colItems As ArrayList

                    Try
                        sTemp = colArgs.Item("albumstartswithfilter").ToString
                    Catch ex As Exception
                    End Try
                    colItems = oMediaCollection.GetAlbumStartsWithCharacters("PHOTO")
                    Dim sFirstPhotoAlbumStartsWithFilter As String = ""
                    sReturn = sReturn & AddFilterMenu(colItems, "photo_albums.htm?albumstartswithfilter=", sFirstPhotoAlbumStartsWithFilter)
                    If sStartsWithFilter = "" And sTemp = "" Then
                        sTemp = sFirstPhotoAlbumStartsWithFilter
                    End If
                    colItems = oMediaCollection.GetAlbums("PHOTO", sTemp)
                    For Each oMediaItem In colItems
                        sReturn = sReturn & ItemHTMLPhotoAlbum(httpRequest, oMediaItem)
                    Next
                    sHTMLPage = sHTMLPage.Replace("<!--PHOTO ALBUMS PLACEHOLDER-->", sReturn)

                ElseIf InStr(sHTMLPage, "<!--VIDEO ALBUMS PLACEHOLDER-->", CompareMethod.Binary) > 0 Then
                    ' Video albums follow the same pattern for VIDEO items, with the letter bar
                    ' linking to video_albums.htm.
                    Dim sReturn As String = ""
                    Dim sStartsWithFilter As String = ""
                    Dim sTemp As String = ""
                    Dim oMediaItem As MediaItem
                    Dim colItems As ArrayList

                    Try
                        sTemp = colArgs.Item("albumstartswithfilter").ToString
                    Catch ex As Exception
                    End Try
                    colItems = oMediaCollection.GetAlbumStartsWithCharacters("VIDEO")
                    Dim sFirstVideoAlbumStartsWithFilter As String = ""
                    sReturn = sReturn & AddFilterMenu(colItems, "video_albums.htm?albumstartswithfilter=", sFirstVideoAlbumStartsWithFilter)
                    If sStartsWithFilter = "" And sTemp = "" Then
                        sTemp = sFirstVideoAlbumStartsWithFilter
                    End If
                    colItems = oMediaCollection.GetAlbums("VIDEO", sTemp)
                    For Each oMediaItem In colItems
                        sReturn = sReturn & ItemHTMLVideoAlbum(httpRequest, oMediaItem)
                    Next
                    sHTMLPage = sHTMLPage.Replace("<!--VIDEO ALBUMS PLACEHOLDER-->", sReturn)

                ElseIf InStr(sHTMLPage, "<!--ARTISTS PLACEHOLDER-->", CompareMethod.Binary) > 0 Then
                    ' Artist list for audio; each entry links to the songs page filtered by that
                    ' artist and shows the artist's track count.
                    Dim sReturn As String = ""
                    Dim sStartsWithFilter As String = ""
                    Dim sTemp As String = ""
                    Dim oMediaItem As MediaItem
                    Dim colItems As ArrayList

                    Try
                        sTemp = colArgs.Item("artiststartswithfilter").ToString
                    Catch ex As Exception
                    End Try
                    colItems = oMediaCollection.GetArtistStartsWithCharacters("AUDIO")
                    Dim sFirstArtistStartsWithFilter As String = ""
                    sReturn = sReturn & AddFilterMenu(colItems, "artists.htm?artiststartswithfilter=", sFirstArtistStartsWithFilter)
                    If sStartsWithFilter = "" And sTemp = "" Then
                        sTemp = sFirstArtistStartsWithFilter
                    End If
                    colItems = oMediaCollection.GetArtists("AUDIO", sTemp)
                    For Each oMediaItem In colItems
                        sReturn = sReturn & ItemHTMLArtist(httpRequest, oMediaItem)
                    Next
                    sHTMLPage = sHTMLPage.Replace("<!--ARTISTS PLACEHOLDER-->", sReturn)

                ElseIf InStr(sHTMLPage, "<!--VIDEO DETAIL PLACEHOLDER-->", CompareMethod.Binary) > 0 Then
                    ' Video detail page: the videokey argument selects the item, and the play
                    ' options offered depend on the detected platform and the file extension.
                    Dim sVideoKey As String = ""
                    Dim oMediaItem As MediaItem
                    Try
                        sVideoKey = colArgs.Item("videokey").ToString
                    Catch ex As Exception
                    End Try
                    ' The item is looked up before any output; its extension, dimensions and title
                    ' fill the rest of the page.
                    oMediaItem = oMediaCollection.GetMediaItemByKey(sVideoKey)

                    Dim sPlayOptions As String = ""
                    Dim bAtLeastOnePlayMethod As Boolean = False
                    ' Windows and Windows CE clients get a Windows Media option unless the file is
                    ' FLV.
                    Select Case sPlatform.ToUpper
                        Case "WINDOWS"
                            If oMediaItem.Extension.ToUpper.EndsWith("FLV") = False Then
                                sPlayOptions &= "<a id=""WM100"" class=""menulink"" href=""#"" onclick=""openplayer('<!--VIDEO KEY PLACEHOLDER-->', '100', '<!--VIDEO WIDTH PLACEHOLDER-->', '<!--VIDEO HEIGHT PLACEHOLDER-->', false, bandwidthkbps); return false;""><small>Windows Media</small></a><br />" & vbCrLf
                                bAtLeastOnePlayMethod = True
                            End If
                        Case "WINDOWSCE"
                            If oMediaItem.Extension.ToUpper.EndsWith("FLV") = False Then
                                sPlayOptions &= "<a id=""WM100"" class=""menulink"" href=""#"" onclick=""openplayer('<!--VIDEO KEY PLACEHOLDER-->', '100', '<!--VIDEO WIDTH PLACEHOLDER-->', '<!--VIDEO HEIGHT PLACEHOLDER-->', false, bandwidthkbps); return false;""><small>Windows Media</small></a><br />" & vbCrLf
                                bAtLeastOnePlayMethod = True
                            End If
                    End Select

                    ' FLV files get a direct Flash link, labelled (SSL) on TLS connections, which
                    ' does not set bAtLeastOnePlayMethod; other files get a streamed Flash option
                    ' that does. Example: an AVI on Windows gets Windows Media and Flash plus the
                    ' control buttons, while an FLV gets only the direct link, without controls.
                    If oMediaItem.Extension.ToUpper.EndsWith("FLV") Then
                        If bSSL Then
                            sPlayOptions &= "<a id=""FLASHDIRECT"" class=""menulink"" href=""#"" onclick=""openflashplayerdirect(); return false;""><small>Flash Video (SSL)</small></a><br />" & vbCrLf
                        Else
                            sPlayOptions &= "<a id=""FLASHDIRECT"" class=""menulink"" href=""#"" onclick=""openflashplayerdirect(); return false;""><small>Flash Video</small></a><br />" & vbCrLf
                        End If
                    Else
                        If bSSL Then
                            sPlayOptions &= "<a id=""FLASH100"" class=""menulink"" href=""#"" onclick=""openplayer('<!--VIDEO KEY PLACEHOLDER-->', '100', '<!--VIDEO WIDTH PLACEHOLDER-->', '<!--VIDEO HEIGHT PLACEHOLDER-->', true, bandwidthkbps); return false;""><small>Flash Video (SSL)</small></a><br />" & vbCrLf
                        Else
                            sPlayOptions &= "<a id=""FLASH100"" class=""menulink"" href=""#"" onclick=""openplayer('<!--VIDEO KEY PLACEHOLDER-->', '100', '<!--VIDEO WIDTH PLACEHOLDER-->', '<!--VIDEO HEIGHT PLACEHOLDER-->', true, bandwidthkbps); return false;""><small>Flash Video</small></a><br />" & vbCrLf
                        End If
                        bAtLeastOnePlayMethod = True
                    End If

                    ' The play, pause and stop buttons and the slider are added only when a
                    ' Windows Media or non-FLV Flash option was added.
                    If bAtLeastOnePlayMethod Then
                        sPlayOptions &= "<div style=""height:4px""></div>" & vbCrLf
                        sPlayOptions &= "<button class=""smallbutton"" id=""playbutton"" onclick=""sendplaytostreamer(); return false;"">Play</button>" & vbCrLf
                        sPlayOptions &= "<button class=""smallbutton"" id=""pausebutton"" onclick=""sendpausetostreamer(); return false;"">Pause</button>" & vbCrLf
                        sPlayOptions &= "<button class=""smallbutton"" id=""stopbutton"" onclick=""sendstoptostreamer(); return false;"">Stop</button>" & vbCrLf
                        sPlayOptions &= "<div style=""height:4px""></div>" & vbCrLf
                        sPlayOptions &= "<div class=""slider"" id=""slider-1"" style=""width:165px"">" & vbCrLf
                        sPlayOptions &= "    <input class=""slider-input"" id=""slider-input-1""/>" & vbCrLf
                        sPlayOptions &= "</div>" & vbCrLf
                    End If
                    If sPlayOptions = "" Then
                        sPlayOptions = "<small>No play options available</small><br />"
                    End If

                    sPlayOptions &= "<div style=""height:4px""></div>" & vbCrLf
                    sPlayOptions &= "<small><span id=""loadingtext""></span></small>" & vbCrLf
                    sPlayOptions &= "<div style=""height:4px""></div>" & vbCrLf

                    ' Order matters here: the inserted options contain the VIDEO KEY, WIDTH and
                    ' HEIGHT placeholders, so they must be in the page before those placeholders
                    ' are replaced.
                    sHTMLPage = sHTMLPage.Replace("<!--PLAYOPTIONS PLACEHOLDER-->", sPlayOptions)
                    sHTMLPage = sHTMLPage.Replace("<!--VIDEO KEY PLACEHOLDER-->", sVideoKey)

                    If oMediaItem.Extension.ToUpper.EndsWith("FLV") Then
                        ' Direct FLV playback uses the item key plus .flv, which the file branch
                        ' maps back to the media file by key.
                        sHTMLPage = sHTMLPage.Replace("<!--FLASH PLAYER DIRECT MOVIE PLACEHOLDER-->", oMediaItem.Key & ".flv")
                    Else
                        ' The inserted stream URL contains the IP ADDRESS placeholder, which the
                        ' earlier page-wide replacement has already passed, so it is replaced
                        ' again here with the same local-or-public choice.
                        sHTMLPage = sHTMLPage.Replace("<!--FLASH PLAYER MOVIE PLACEHOLDER-->", "rtmp://<!--IP ADDRESS PLACEHOLDER-->/rtplive/mystream.sdp")
                        If bClientIsOnLocalNetwork Then
                            sHTMLPage = sHTMLPage.Replace("<!--IP ADDRESS PLACEHOLDER-->", sLocalIPAddress)
                        Else
                            sHTMLPage = sHTMLPage.Replace("<!--IP ADDRESS PLACEHOLDER-->", sPublicIPAddress)
                        End If
                    End If

                    sHTMLPage = sHTMLPage.Replace("<!--VIDEO NAME PLACEHOLDER-->", oMediaItem.Title)

                    sHTMLPage = sHTMLPage.Replace("<!--VIDEO WIDTH PLACEHOLDER-->", CStr(oMediaItem.DimensionWidth))
                    sHTMLPage = sHTMLPage.Replace("<!--VIDEO HEIGHT PLACEHOLDER-->", CStr(oMediaItem.DimensionHeight))
                    sHTMLPage = sHTMLPage.Replace("<!--VIDEO ITEM PLACEHOLDER-->", ItemHTMLVideo(httpRequest, oMediaItem))
                    sHTMLPage = sHTMLPage.Replace("<!--VIDEO DETAILS PLACEHOLDER-->", "")

                ElseIf InStr(sHTMLPage, "<!--LIVE VIDEO DETAIL PLACEHOLDER-->", CompareMethod.Binary) > 0 Then
                    ' Live video shows the source size from the LIVEVIDEOWIDTH and LIVEVIDEOHEIGHT
                    ' settings and fills the player size with the same values.
                    sHTMLPage = sHTMLPage.Replace("<!--LIVE VIDEO DETAIL PLACEHOLDER-->", "<small>Source: " & oSettings.GetSettings("LIVEVIDEOWIDTH") & "x" & oSettings.GetSettings("LIVEVIDEOHEIGHT") & "</small><p></p>")
                    sHTMLPage = sHTMLPage.Replace("<!--LIVE VIDEO WIDTH PLACEHOLDER-->", oSettings.GetSettings("LIVEVIDEOWIDTH"))
                    sHTMLPage = sHTMLPage.Replace("<!--LIVE VIDEO HEIGHT PLACEHOLDER-->", oSettings.GetSettings("LIVEVIDEOHEIGHT"))

                ElseIf InStr(sHTMLPage, "<!--AUDIO ART SELECT PLACEHOLDER-->", CompareMethod.Binary) > 0 Then
                    ' Art selection: the key argument selects the item and DoWebSearch returns
                    ' candidate image URLs. Each URL becomes a clickable image and a text link
                    ' that call savependingart with the key and the URL-encoded address. Without a
                    ' key the list stays empty; with no results a short notice is shown.
                    Dim sReturn As String = ""
                    Dim sKey As String = ""

                    Try
                        sKey = colArgs.Item("key").ToString
                    Catch ex As Exception
                    End Try
                    If sKey <> "" Then
                        Dim oMediaItem As MediaItem
                        oMediaItem = oMediaCollection.GetMediaItemByKey(sKey)
                        ' DoWebSearch receives the search type and the item, and each entry of its
                        ' result is used directly as an image source.
                        Dim colResults As ArrayList = DoWebSearch("ALBUMARTSEARCH", oMediaItem)
                        If colResults.Count > 0 Then
                            For Each sTemp As String In colResults
                                sReturn &= "<div style=""height:8px""></div>"
                                sReturn &= "<a href=""#"" onclick=""savependingart('" & sKey & "', '" & Web.HttpUtility.UrlEncode(sTemp) & "', 'URL'); return false;"" ><img src=""" & sTemp & """ alt="""" /></a><br />"
                                sReturn &= "<a href=""#"" class=""tempclass"" onclick=""savependingart('" & sKey & "', '" & Web.HttpUtility.UrlEncode(sTemp) & "', 'URL'); return false;"">Use this image</a>"
                                sReturn &= "<br /><div style=""height:12px""></div>" & vbCrLf
                            Next
                        Else
                            sReturn = "Sorry, no suggestions are available at this time."
                        End If
                    End If

                    sHTMLPage = sHTMLPage.Replace("<!--ART SELECT KEY PLACEHOLDER-->", sKey)
                    sHTMLPage = sHTMLPage.Replace("<!--AUDIO ART SELECT PLACEHOLDER-->", sReturn)

                ElseIf InStr(sHTMLPage, "<!--VIDEO ART SELECT PLACEHOLDER-->", CompareMethod.Binary) > 0 Then
                    ' Video art selection works like the audio one but runs the VIDEOARTSEARCH
                    ' search.
                    Dim sReturn As String = ""
                    Dim sKey As String = ""

                    Try
                        sKey = colArgs.Item("key").ToString
                    Catch ex As Exception
                    End Try
                    If sKey <> "" Then
                        Dim oMediaItem As MediaItem
                        oMediaItem = oMediaCollection.GetMediaItemByKey(sKey)
                        Dim colResults As ArrayList = DoWebSearch("VIDEOARTSEARCH", oMediaItem)
                        If colResults.Count > 0 Then
                            For Each sTemp As String In colResults
                                sReturn &= "<div style=""height:8px""></div>"
                                sReturn &= "<a href=""#"" onclick=""savependingart('" & sKey & "', '" & Web.HttpUtility.UrlEncode(sTemp) & "', 'URL'); return false;"" ><img src=""" & sTemp & """ alt="""" /></a><br />"
                                sReturn &= "<a href=""#"" class=""tempclass"" onclick=""savependingart('" & sKey & "', '" & Web.HttpUtility.UrlEncode(sTemp) & "', 'URL'); return false;"">Use this image</a>"
                                sReturn &= "<br /><div style=""height:12px""></div>" & vbCrLf
                            Next
                        Else
                            sReturn = "Sorry, no suggestions are available at this time."
                        End If
                    End If

                    sHTMLPage = sHTMLPage.Replace("<!--ART SELECT KEY PLACEHOLDER-->", sKey)
                    sHTMLPage = sHTMLPage.Replace("<!--VIDEO ART SELECT PLACEHOLDER-->", sReturn)

                ElseIf InStr(sHTMLPage, "<!--THEMES PLACEHOLDER-->", CompareMethod.Binary) > 0 Then
                    Dim sReturn As String = ""
                    Dim saDirs() As String
                    Dim sTemp As String
                    Dim sTemp1 As String
                    ' Each folder under WWWRoot\theme is one theme. Its name is the last path
                    ' segment, found by splitting on both the backslash and the platform
                    ' separator.
                    saDirs = Directory.GetDirectories(Directory.GetCurrentDirectory() & "\WWWRoot\theme")
                    sTemp1 = ""
                    sReturn &= "<a id=""slideshowlink"" style=""visibility:hidden;"" href="""" rel=""gallery.1"" rev=""fb.noCacheImages=false preloadImages=true doSlideshow:true showItemNumber:true endTask:loop autoResize:true showThis:false"">View as Slideshow</a>" & vbCrLf
                    sReturn = sReturn & "<div style=""height:8px""></div>"
                    Try
                        For lTemp = 0 To saDirs.Length - 1
                            sTemp = saDirs(lTemp)
                            saParts = sTemp.Split("\"c, Path.DirectorySeparatorChar)
                            sTemp1 = saParts(saParts.Length - 1)
                            sReturn = sReturn & ItemHTMLTheme(httpRequest, sTemp1)
                        Next
                    Catch ex As Exception
                    End Try

                    sHTMLPage = sHTMLPage.Replace("<!--THEMES PLACEHOLDER-->", sReturn)
                End If

                ' objRegisteredUsers holds the result of CheckRegisteredUser. When it is truthy
                ' the donation placeholders are removed; otherwise they are filled with a donation
                ' button and, where the template asks for them, five amount options from 5.00 to
                ' 25.00.
                If objRegisteredUsers Then
                    'remove place holders for paypal donate
                    sHTMLPage = sHTMLPage.Replace("<!--PAYPAL DONATE PLACEHOLDER-->", "")
                    sHTMLPage = sHTMLPage.Replace("<!--PAYPAL DONATE OPTIONS PLACEHOLDER-->", "")
                Else
                    'fill it in
                    sHTMLPage = sHTMLPage.Replace("<!--PAYPAL DONATE PLACEHOLDER-->", ItemHTMLPaypalDonate(httpRequest, sHost))
                    If InStr(sHTMLPage, "<!--PAYPAL DONATE OPTIONS PLACEHOLDER-->", CompareMethod.Text) > 0 Then
                        Dim sReturn As String = ""
                        sReturn &= ItemHTMLPaypalDonateOptions("5.00", httpRequest, sHost)
                        sReturn &= ItemHTMLPaypalDonateOptions("10.00", httpRequest, sHost)
                        sReturn &= ItemHTMLPaypalDonateOptions("15.00", httpRequest, sHost)
                        sReturn &= ItemHTMLPaypalDonateOptions("20.00", httpRequest, sHost)
                        sReturn &= ItemHTMLPaypalDonateOptions("25.00", httpRequest, sHost)
                        sHTMLPage = sHTMLPage.Replace("<!--PAYPAL DONATE OPTIONS PLACEHOLDER-->", sReturn)
                    End If
                End If

                ' The body is UTF-8, and Content-Length is taken from the byte array, not the
                ' string: a page containing "é" is one byte longer than its character count.
                Dim abContent() As Byte = System.Text.Encoding.UTF8.GetBytes(sHTMLPage)

                'The ContentLength header is mandatory if you intend to turn off the ConnectionClose flag
                bConnectionClose = True

                ' bConnectionClose was forced True just above, so this writes Connection: close,
                ' and the end of the method closes the stream and the socket; ProcessRequest then
                ' leaves its loop on the next pass. Template responses may be cached for one
                ' second.
                sHTTPResponse = "HTTP/1.1 " & sResultCode & vbCrLf
                sHTTPResponse &= "Date: " & Now.ToString("r") & vbCrLf
                If bConnectionClose Then
                    sHTTPResponse &= "Connection: close" & vbCrLf
                Else
                    sHTTPResponse &= "Keep-Alive: timeout=15, max=100" & vbCrLf
                    sHTTPResponse &= "Connection: Keep-Alive" & vbCrLf
                End If
                sHTTPResponse &= "Server: SpiffCast WebServer 1.0" & vbCrLf
                sHTTPResponse &= sAdditionalHeaders
                sHTTPResponse &= "Cache-Control: max-age=1" & vbCrLf
                sHTTPResponse &= "Content-Length: " & abContent.Length & vbCrLf
                sHTTPResponse &= "Content-Type: " & getContentType(httpRequest, sPlatform) & vbCrLf
                'Add empty line to indiciate end of HTTP headers
                sHTTPResponse &= vbCrLf
                abHTTPResponse = System.Text.ASCIIEncoding.ASCII.GetBytes(sHTTPResponse)

                ' Headers and body are written separately; for HEAD only the headers go out, still
                ' announcing the full Content-Length.
                If bSSL Then
                    oSSLStream.Write(abHTTPResponse, 0, abHTTPResponse.Length)
                    If bHeadrequest = False Then
                        oSSLStream.Write(abContent, 0, abContent.Length)
                    End If
                Else
                    oStream.Write(abHTTPResponse, 0, abHTTPResponse.Length)
                    If bHeadrequest = False Then
                        oStream.Write(abContent, 0, abContent.Length)
                    End If
                End If

            ElseIf httpRequest.ToLower.EndsWith(".css") Then
                ' Stylesheet branch: the file is read, with the 404 page as fallback, and colours
                ' are then generated from settings embedded in its text.
                Dim oHTMLStreamReader As StreamReader
                Try
                    oHTMLStreamReader = New StreamReader(sRootPath & httpRequest)
                Catch ex As Exception
                    httpRequest = "error\404.htm"
                    sResultCode = "404 NOT FOUND"
                    oHTMLStreamReader = New StreamReader(sRootPath & httpRequest)
                End Try
                sHTMLPage = oHTMLStreamReader.ReadToEnd
                oHTMLStreamReader.Close()
                oHTMLStreamReader = Nothing

                Dim sPrimarycolor As String = ""
                Dim sColorScheme As String = "analog"
                Dim sVariation As String = "default"
                Dim sSpreadAngle As String = "80"
                Dim dSpreadAngle As Double = 0
                Dim sSwapcolor2and3 As String = "0"
                Try
                    ' Each setting sits between a pair of tags in the CSS text and is read only
                    ' when its closing tag occurs exactly once. Splitting on "</primarycolor>"
                    ' must give two pieces, and the text after "<primarycolor>" in the first piece
                    ' is the value. Missing tags keep the defaults: no primary colour, analog,
                    ' default, 80 and 0.
                    saParts = Split(sHTMLPage, "</primarycolor>", , CompareMethod.Text)
                    If saParts.Length = 2 Then
                        saParts = Split(saParts(0), "<primarycolor>", , CompareMethod.Text)
                        sPrimarycolor = saParts(1)
                    End If
                    saParts = Split(sHTMLPage, "</colorscheme>", , CompareMethod.Text)
                    If saParts.Length = 2 Then
                        saParts = Split(saParts(0), "<colorscheme>", , CompareMethod.Text)
                        sColorScheme = saParts(1)
                    End If
                    saParts = Split(sHTMLPage, "</variation>", , CompareMethod.Text)
                    If saParts.Length = 2 Then
                        saParts = Split(saParts(0), "<variation>", , CompareMethod.Text)
                        sVariation = saParts(1)
                    End If
                    saParts = Split(sHTMLPage, "</spreadangle>", , CompareMethod.Text)
                    If saParts.Length = 2 Then
                        saParts = Split(saParts(0), "<spreadangle>", , CompareMethod.Text)
                        sSpreadAngle = saParts(1)
                    End If
                    ' The spread angle in degrees becomes a fraction of a full turn: 80 gives 80 /
                    ' 360, about 0.222.
                    dSpreadAngle = Val(sSpreadAngle)
                    dSpreadAngle = dSpreadAngle / 360
                    saParts = Split(sHTMLPage, "</swapcolor2and3>", , CompareMethod.Text)
                    If saParts.Length = 2 Then
                        saParts = Split(saParts(0), "<swapcolor2and3>", , CompareMethod.Text)
                        sSwapcolor2and3 = saParts(1)
                    End If
                    Dim bSwapcolor2and3 As Boolean = (sSwapcolor2and3 = "1")

                    If sPrimarycolor <> "" Then
                        Dim oColorTheme As New RYBColor(sPrimarycolor, sColorScheme, sVariation, True, dSpreadAngle, False)
                        Dim iColor As Integer
                        Dim iColorNumber As Integer
                        For iColor = 0 To oColorTheme.col.Length - 1
                            iColorNumber = iColor + 1
                            ' With swapcolor2and3 set to 1, the second palette entry fills the
                            ' COLOR3 placeholders and the third fills COLOR2; other entries keep
                            ' their numbers.
                            If bSwapcolor2and3 = True Then
                                If iColorNumber = 2 Then
                                    iColorNumber = 3
                                ElseIf iColorNumber = 3 Then
                                    iColorNumber = 2
                                End If
                            End If
                            sHTMLPage = sHTMLPage.Replace("#000000/*COLOR" & iColorNumber & " PLACEHOLDER*/", oColorTheme.col(iColor).sColorHex(0))
                            sHTMLPage = sHTMLPage.Replace("#000000/*COLOR" & iColorNumber & "DARK PLACEHOLDER*/", oColorTheme.col(iColor).sColorHex(1))
                            sHTMLPage = sHTMLPage.Replace("#000000/*COLOR" & iColorNumber & "LIGHT PLACEHOLDER*/", oColorTheme.col(iColor).sColorHex(2))
                            sHTMLPage = sHTMLPage.Replace("#000000/*COLOR" & iColorNumber & "MID PLACEHOLDER*/", oColorTheme.col(iColor).sColorHex(3))
                        Next
                    End If
                Catch ex As Exception
                End Try
                ' The background image name follows the theme from the cookie, e.g.
                ' background_dark.jpg.
                sHTMLPage = sHTMLPage.Replace("/*BACKGROUND IMAGE PLACEHOLDER*/", "background_" & sThemeName & ".jpg")

                Dim abContent() As Byte = System.Text.Encoding.UTF8.GetBytes(sHTMLPage)

                'The ContentLength header is mandatory if you intend to turn off the ConnectionClose flag
                bConnectionClose = True

                sHTTPResponse = "HTTP/1.1 " & sResultCode & vbCrLf
                sHTTPResponse &= "Date: " & Now.ToString("r") & vbCrLf
                If bConnectionClose Then
                    sHTTPResponse &= "Connection: close" & vbCrLf
                Else
                    sHTTPResponse &= "Keep-Alive: timeout=15, max=100" & vbCrLf
                    sHTTPResponse &= "Connection: Keep-Alive" & vbCrLf
                End If
                sHTTPResponse &= "Server: SpiffCast WebServer 1.0" & vbCrLf
                sHTTPResponse &= sAdditionalHeaders
                ' Stylesheets may be cached for 100000 seconds, roughly 28 hours, unlike pages and
                ' XML replies, which use one second.
                sHTTPResponse &= "Cache-Control: max-age=100000" & vbCrLf
                sHTTPResponse &= "Content-Length: " & abContent.Length & vbCrLf
                sHTTPResponse &= "Content-Type: " & getContentType(httpRequest, sPlatform) & vbCrLf
                'Add empty line to indiciate end of HTTP headers
                sHTTPResponse &= vbCrLf
                abHTTPResponse = System.Text.ASCIIEncoding.ASCII.GetBytes(sHTTPResponse)

                If bSSL Then
                    oSSLStream.Write(abHTTPResponse, 0, abHTTPResponse.Length)
                    If bHeadrequest = False Then
                        oSSLStream.Write(abContent, 0, abContent.Length)
                    End If
                Else
                    oStream.Write(abHTTPResponse, 0, abHTTPResponse.Length)
                    If bHeadrequest = False Then
                        oStream.Write(abContent, 0, abContent.Length)
                    End If
                End If

            ElseIf httpRequest.ToLower.EndsWith(".xml") And InStr(2, httpRequest, "/", CompareMethod.Text) = 0 Then
                ' XML branch: only names that end in .xml and have no slash after the first
                ' character, so "playlists/mix.xml" is served as a file instead. The part before
                ' the first dot selects the call, e.g. "saveplaylistaddsongs.xml" selects
                ' SAVEPLAYLISTADDSONGS, and any other name is treated as a media key.
                Dim saFilename() As String
                saFilename = httpRequest.Split(".")
                Select Case saFilename(0).ToUpper
                    ' Saving a playlist takes three calls in order: SAVEPLAYLISTSTART clears any
                    ' pending data, SAVEPLAYLISTADDSONGS appends DATA chunks, and
                    ' SAVEPLAYLISTCOMPLETE writes the file. The pending text is kept in the
                    ' session entry for the client address, which must already exist; otherwise
                    ' Item throws, no Result is added and the reply has no values.
                    Case "SAVEPLAYLISTSTART"
                        Dim colNames As New ArrayList
                        Dim colValues As New ArrayList
                        Dim oSession As session
                        Try
                            oSession = gcolSessions.Item(sClientIPAddress)
                            If oSession.gcolSessionstate.Contains("PENDING_PLAYLIST_SAVE") Then
                                oSession.gcolSessionstate.Remove("PENDING_PLAYLIST_SAVE")
                            End If
                            colNames.Add("Result")
                            colValues.Add("TRUE")
                        Catch ex As Exception
                        End Try
                        sHTMLPage = optionArrayToXML(colNames, colValues)
                    ' Appends this call's DATA argument, empty when absent, to whatever is pending
                    ' for the address.
                    Case "SAVEPLAYLISTADDSONGS"
                        Dim colNames As New ArrayList
                        Dim colValues As New ArrayList
                        Dim sTemp As String
                        Dim oSession As session
                        Try
                            sTemp = ""
                            oSession = gcolSessions.Item(sClientIPAddress)
                            If oSession.gcolSessionstate.Contains("PENDING_PLAYLIST_SAVE") Then
                                sTemp = oSession.gcolSessionstate.Item("PENDING_PLAYLIST_SAVE")
                                oSession.gcolSessionstate.Remove("PENDING_PLAYLIST_SAVE")
                            End If
                            Dim sData As String = ""
                            If colArgs.Contains("DATA") Then
                                sData = colArgs.Item("DATA")
                            End If
                            sTemp &= sData
                            ' Collection items cannot be replaced in place, so the pending text is
                            ' removed and added back with the new chunk appended. Example: chunks
                            ' "k1,k2," and "k3" leave "k1,k2,k3" pending.
                            oSession.gcolSessionstate.Add(sTemp, "PENDING_PLAYLIST_SAVE")
                            colNames.Add("Result")
                            colValues.Add("TRUE")
                        Catch ex As Exception
                        End Try
                        sHTMLPage = optionArrayToXML(colNames, colValues)
                    ' Takes and removes the pending text, so a second COMPLETE without new START
                    ' and ADDSONGS calls finds nothing and writes no file.
                    Case "SAVEPLAYLISTCOMPLETE"
                        Dim colNames As New ArrayList
                        Dim colValues As New ArrayList
                        Dim sTemp As String
                        Dim oSession As session
                        Dim bResult As Boolean = True
                        Try
                            sTemp = ""
                            oSession = gcolSessions.Item(sClientIPAddress)
                            If oSession.gcolSessionstate.Contains("PENDING_PLAYLIST_SAVE") Then
                                sTemp = oSession.gcolSessionstate.Item("PENDING_PLAYLIST_SAVE")
                                oSession.gcolSessionstate.Remove("PENDING_PLAYLIST_SAVE")
                            End If
                            Dim colKeys As New ArrayList
                            Dim saKeys() As String
                            Dim sKey As String
                            ' Keys are separated by commas and blanks are dropped, so "k1,,k2 "
                            ' yields k1 and k2. With no keys no file is written and the result
                            ' stays TRUE.
                            saKeys = sTemp.Split(",")
                            For lTemp = 0 To saKeys.Length - 1
                                sKey = saKeys(lTemp).Trim
                                If sKey <> "" Then
                                    colKeys.Add(sKey)
                                End If
                            Next
                            Dim sPlaylistName As String = ""
                            If colArgs.Contains("NAME") Then
                                sPlaylistName = colArgs.Item("NAME")
                            End If
                            ' The NAME argument is decoded again here, and GetSafeFileName turns
                            ' it into the file name under WWWRoot\playlists.
                            sPlaylistName = Web.HttpUtility.UrlDecode(sPlaylistName)
                            'build xml file
                            If colKeys.Count > 0 Then
                                Dim sXSPF As String
                                Dim oMediaItem As MediaItem
                                sXSPF = ""
                                sXSPF &= "<?xml version=""1.0"" encoding=""UTF-8""?>"
                                sXSPF &= "<playlist version=""0"" xmlns=""http://xspf.org/ns/0/"">"
                                sXSPF &= "<trackList>"
                                For lTemp = 0 To colKeys.Count - 1
                                    Try
                                        ' A key whose lookup or fields fail is skipped by this
                                        ' inner Catch, so the playlist keeps the remaining tracks.
                                        ' Each track points at key.mp3, which the file branch maps
                                        ' back to the media file.
                                        oMediaItem = oMediaCollection.GetMediaItemByKey(colKeys.Item(lTemp))
                                        sXSPF &= "<track>"
                                        sXSPF &= "<location>" & EncodeXMLForXspfPlayer(colKeys.Item(lTemp) & ".mp3") & "</location>"
                                        sXSPF &= "<creator>" & EncodeXMLForXspfPlayer(oMediaItem.Artist) & "</creator>"
                                        sXSPF &= "<album>" & EncodeXMLForXspfPlayer(oMediaItem.Album) & "</album>"
                                        If oMediaItem.HasImage Then
                                            sXSPF &= "<image>" & EncodeXMLForXspfPlayer("/mediaimages/" & oMediaItem.Key & "_big.jpg") & "</image>"
                                        End If
                                        sXSPF &= "<title>" & EncodeXMLForXspfPlayer(oMediaItem.Title) & "</title>"
                                        sXSPF &= "<meta rel=""" & """>audio</meta>"
                                        sXSPF &= "</track>"
                                    Catch ex As Exception
                                    End Try
                                Next
                                sXSPF &= "</trackList>"
                                sXSPF &= "</playlist>"

                                ' A failed save, or any earlier exception in this case, reports
                                ' Result FALSE.
                                If SaveFile(Directory.GetCurrentDirectory & "\WWWRoot\playlists\" & GetSafeFileName(sPlaylistName) & ".xml", sXSPF) = False Then
                                    bResult = False
                                End If
                            End If
                        Catch ex As Exception
                            bResult = False
                        End Try
                        If bResult Then
                            colNames.Add("Result")
                            colValues.Add("TRUE")
                        Else
                            colNames.Add("Result")
                            colValues.Add("FALSE")
                        End If
                        sHTMLPage = optionArrayToXML(colNames, colValues)
                    ' Deletes WWWRoot\playlists\<NAME>.xml when the decoded name is not empty and
                    ' the path stays inside that folder, so a NAME such as "..\x" is refused.
                    ' Result is TRUE whether or not a file was removed.
                    Case "DELETEPLAYLIST"
                        Dim colNames As New ArrayList
                        Dim colValues As New ArrayList
                        Dim sTemp As String
                        Try
                            sTemp = ""
                            If colArgs.Contains("NAME") Then
                                sTemp = colArgs.Item("NAME")
                            End If
                            sTemp = Web.HttpUtility.UrlDecode(sTemp)
                            If sTemp <> "" AndAlso IsPathInsideFolder(Directory.GetCurrentDirectory & "\WWWRoot\playlists\", Directory.GetCurrentDirectory & "\WWWRoot\playlists\" & sTemp & ".xml") Then
                                Try
                                    Kill(Directory.GetCurrentDirectory & "\WWWRoot\playlists\" & sTemp & ".xml")
                                Catch ex As Exception
                                    'ignore missing file
                                End Try
                            End If
                            colNames.Add("Result")
                            colValues.Add("TRUE")
                        Catch ex As Exception
                        End Try
                        sHTMLPage = optionArrayToXML(colNames, colValues)
                    ' Fetches the local player's status XML and returns the text between
                    ' <position> and </position>. If the request fails or the tag is absent, the
                    ' reply has no values.
                    Case "STREAMERPOSITION"
                        Dim colNames As New ArrayList
                        Dim colValues As New ArrayList
                        Dim sTemp As String
                        Try
                            Dim oGetHTMLFromURL As GetHTMLFromURL = New GetHTMLFromURL
                            sTemp = oGetHTMLFromURL.GetURL("http://127.0.0.1:46875/requests/status.xml", 5000, 1, 1000)
                            saParts = Split(sTemp, "</position>", , CompareMethod.Text)
                            saParts = Split(saParts(0), "<position>", , CompareMethod.Text)
                            sTemp = saParts(1).Trim
                            colNames.Add("Position")
                            colValues.Add(sTemp)
                        Catch ex As Exception
                        End Try
                        sHTMLPage = optionArrayToXML(colNames, colValues)

                    ' Reads a saved playlist and returns each track's title as the name and its
                    ' location without .mp3, the media key, as the value. The text is split on
                    ' </track>. The piece after the last </track> has no <track>, so indexing it
                    ' throws, and the Catch ends the loop, keeping the tracks already collected.
                    Case "PLAYLISTTRACKS"
                        Dim colNames As New ArrayList
                        Dim colValues As New ArrayList
                        Dim sTemp As String = ""
                        Try
                            sTemp = ""
                            sTemp = colArgs.Item("playlist").ToString
                            If sTemp <> "" AndAlso IsPathInsideFolder(Directory.GetCurrentDirectory & "\WWWRoot\playlists\", Directory.GetCurrentDirectory & "\WWWRoot\playlists\" & sTemp & ".xml") Then
                                Dim xmlIn As String = ""
                                Dim xmlIn2 As String = ""
                                Dim sLocation As String
                                Dim sTitle As String
                                Dim saLines As String()
                                xmlIn = ReadFile(Directory.GetCurrentDirectory & "\WWWRoot\playlists\" & sTemp & ".xml")
                                If xmlIn <> "" Then
                                    saLines = Split(xmlIn, "</track>", , CompareMethod.Text)
                                    For lTemp = 0 To saLines.Length - 1
                                        xmlIn = saLines(lTemp)
                                        saParts = Split(xmlIn, "<track>", , CompareMethod.Text)
                                        xmlIn2 = saParts(1)
                                        sTitle = ""
                                        saParts = Split(xmlIn2, "</title>", , CompareMethod.Text)
                                        xmlIn = saParts(0)
                                        saParts = Split(xmlIn, "<title>", , CompareMethod.Text)
                                        xmlIn = saParts(1)
                                        sTitle = xmlIn
                                        sLocation = ""
                                        saParts = Split(xmlIn2, "</location>", , CompareMethod.Text)
                                        xmlIn = saParts(0)
                                        saParts = Split(xmlIn, "<location>", , CompareMethod.Text)
                                        xmlIn = saParts(1)
                                        xmlIn = xmlIn.Replace(".mp3", "")
                                        sLocation = xmlIn
                                        colNames.Add(sTitle)
                                        colValues.Add(sLocation)
                                    Next
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                        sHTMLPage = optionArrayToXML(colNames, colValues)

                    ' Returns the title, director, year and comments for the key, but only when
                    ' the item is a video; any other type gives an empty reply.
                    Case "VIDEOMEDIAINFO"
                        Dim colNames As New ArrayList
                        Dim colValues As New ArrayList
                        Dim sTemp As String = ""
                        Try
                            sTemp = ""
                            sTemp = colArgs.Item("key").ToString
                            If sTemp <> "" Then
                                Dim sResult As String = ""
                                Dim oMediaItem As MediaItem
                                oMediaItem = oMediaCollection.GetMediaItemByKey(sTemp)
                                If oMediaItem.Type = "VIDEO" Then
                                    colNames.Add("Title")
                                    colValues.Add(oMediaItem.Title)
                                    colNames.Add("Director")
                                    colValues.Add(oMediaItem.Director)
                                    colNames.Add("Year")
                                    colValues.Add(oMediaItem.Year)
                                    colNames.Add("Comments")
                                    colValues.Add(oMediaItem.Comments)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                        sHTMLPage = optionArrayToXML(colNames, colValues)

                    ' Audio counterpart returning the artist, album, genre, year, track number and
                    ' count, and comments; nothing is returned unless the item's type is AUDIO.
                    Case "AUDIOMEDIAINFO"
                        Dim colNames As New ArrayList
                        Dim colValues As New ArrayList
                        Dim sTemp As String = ""
                        Try
                            sTemp = ""
                            sTemp = colArgs.Item("key").ToString
                            If sTemp <> "" Then
                                Dim sResult As String = ""
                                Dim oMediaItem As MediaItem
                                oMediaItem = oMediaCollection.GetMediaItemByKey(sTemp)
                                If oMediaItem.Type = "AUDIO" Then
                                    colNames.Add("Title")
                                    colValues.Add(oMediaItem.Title)
                                    colNames.Add("Artist")
                                    colValues.Add(oMediaItem.Artist)
                                    colNames.Add("Album")
                                    colValues.Add(oMediaItem.Album)
                                    colNames.Add("Genre")
                                    colValues.Add(oMediaItem.Genre)
                                    colNames.Add("Year")
                                    colValues.Add(oMediaItem.Year)
                                    colNames.Add("Track Number")
                                    colValues.Add(oMediaItem.TrackNum)
                                    colNames.Add("Track Count")
                                    colValues.Add(oMediaItem.TrackCount)
                                    colNames.Add("Comments")
                                    colValues.Add(oMediaItem.Comments)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                        sHTMLPage = optionArrayToXML(colNames, colValues)

                    ' Builds the genre choices in three groups, each introduced by a divider row
                    ' whose name and value are the same text. The groups are the standard genres,
                    ' the collection genres not already listed, and the non-empty lines of
                    ' custom_genres.txt that do not start with #.
                    Case "MUSICGENRES"
                        Dim colNames As New ArrayList
                        Dim colValues As New ArrayList
                        Dim sTemp As String = ""
                        Dim colItems As ArrayList
                        Dim colTemp As ArrayList
                        Try
                            colItems = oMediaCollection.GetStandardMusicGenres()
                            colNames.Add("-------Standard Genres-------")
                            colValues.Add("-------Standard Genres-------")
                            For Each sTemp In colItems
                                colNames.Add(sTemp)
                                colValues.Add(sTemp)
                            Next
                            colTemp = oMediaCollection.GetGenres("AUDIO", "")
                            colNames.Add("----Additional Collection Genres----")
                            colValues.Add("----Additional Collection Genres----")
                            For Each sTemp In colTemp
                                ' ArrayList.Contains compares exact strings, so a collection genre
                                ' that differs from a standard one only in case is listed again.
                                If Not colNames.Contains(sTemp) Then
                                    colNames.Add(sTemp)
                                    colValues.Add(sTemp)
                                End If
                            Next
                            colTemp = New ArrayList
                            Dim bIsFirst As Boolean = True
                            colTemp = GetTextFileLines(Directory.GetCurrentDirectory() & "\custom_genres.txt")
                            For Each sTemp In colTemp
                                sTemp = sTemp.Trim()
                                If sTemp <> "" AndAlso (Not sTemp.StartsWith("#")) Then
                                    ' The custom divider is added only before the first usable
                                    ' line, so a file containing only comments or blanks adds
                                    ' nothing.
                                    If bIsFirst Then
                                        bIsFirst = False
                                        colNames.Add("----Custom Collection Genres----")
                                        colValues.Add("----Custom Collection Genres----")
                                    End If
                                    colNames.Add(sTemp)
                                    colValues.Add(sTemp)
                                End If
                            Next
                        Catch ex As Exception
                        End Try
                        sHTMLPage = optionArrayToXML(colNames, colValues)

                    ' Returns the first URL from an ITEMINFOURLSEARCH web search for the item as
                    ' INFOURL, or no value when the search is empty.
                    Case "GETITEMINFOURL"
                        Dim colNames As New ArrayList
                        Dim colValues As New ArrayList
                        Dim sKey As String = ""
                        Try
                            sKey = ""
                            sKey = colArgs.Item("key").ToString
                            If sKey <> "" Then
                                Dim sResult As String = ""
                                Dim oMediaItem As MediaItem
                                oMediaItem = oMediaCollection.GetMediaItemByKey(sKey)
                                Dim colResults As ArrayList = DoWebSearch("ITEMINFOURLSEARCH", oMediaItem)
                                If colResults.Count > 0 Then
                                    colNames.Add("INFOURL")
                                    colValues.Add(colResults.Item(0))
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                        sHTMLPage = optionArrayToXML(colNames, colValues)

                    Case "PLAYLISTS"
                        Dim oDirInfo As DirectoryInfo = New DirectoryInfo(Directory.GetCurrentDirectory & "\WWWRoot\playlists\")
                        Dim oDirEntryInfo As FileSystemInfo
                        Dim colNames As New ArrayList
                        Dim colValues As New ArrayList
                        Try
                            For Each oDirEntryInfo In oDirInfo.GetFileSystemInfos
                                If oDirEntryInfo.Attributes <> FileAttributes.Directory Then
                                    If oDirEntryInfo.Extension.ToLower = ".xml" Then
                                        saParts = oDirEntryInfo.Name.Split(".")
                                        colNames.Add(Path.GetFileNameWithoutExtension(oDirEntryInfo.Name))
                                        colValues.Add("/playlists/" & oDirEntryInfo.Name)
                                    End If
                                End If
                            Next
                        Catch ex As Exception
                        End Try
                        sHTMLPage = optionArrayToXML(colNames, colValues)

                    ' Any other name is a media key: "abc.xml" returns an XSPF playlist with the
                    ' single track abc.mp3, plus the artist, album, image and title from the
                    ' collection. This is what a song's play link requests, and a failed lookup
                    ' yields an empty track list.
                    Case Else
                        'Dynamic playlist request
                        sHTMLPage = sHTMLPage & "<?xml version=""1.0"" encoding=""UTF-8""?>"
                        sHTMLPage = sHTMLPage & "<playlist version=""0"" xmlns=""http://xspf.org/ns/0/"">"
                        sHTMLPage = sHTMLPage & "<trackList>"
                        Try
                            Dim oMediaItem As MediaItem
                            oMediaItem = oMediaCollection.GetMediaItemByKey(saFilename(0))
                            sHTMLPage = sHTMLPage & "<track>"
                            sHTMLPage = sHTMLPage & "<location>" & EncodeXMLForXspfPlayer(saFilename(0) & ".mp3") & "</location>"
                            sHTMLPage = sHTMLPage & "<creator>" & EncodeXMLForXspfPlayer(oMediaItem.Artist) & "</creator>"
                            sHTMLPage = sHTMLPage & "<album>" & EncodeXMLForXspfPlayer(oMediaItem.Album) & "</album>"
                            If oMediaItem.HasImage Then
                                sHTMLPage = sHTMLPage & "<image>" & EncodeXMLForXspfPlayer("/mediaimages/" & oMediaItem.Key & "_big.jpg") & "</image>"
                            End If
                            sHTMLPage = sHTMLPage & "<title>" & EncodeXMLForXspfPlayer(oMediaItem.Title) & "</title>"
                            sHTMLPage = sHTMLPage & "<meta rel=""" & """>audio</meta>"
                            sHTMLPage = sHTMLPage & "</track>"
                        Catch ex As Exception
                        End Try
                        sHTMLPage = sHTMLPage & "</trackList>"
                        sHTMLPage = sHTMLPage & "</playlist>"
                End Select

                ' With a callback argument, the XML is wrapped in an HTML page whose script calls
                ' that function with the XML as a JavaScript string.
                If colArgs.Contains("callback") Then

                    ' The function name keeps only word characters, dollar signs and dots:
                    ' "cb(1);x" becomes "cb1x".
                    Dim sCallback As String = RegularExpressions.Regex.Replace(colArgs.Item("callback"), "[^\w$.]", "")
                    Dim sCallbackPage As String = ""
                    sCallbackPage &= "<html>" & vbCrLf
                    sCallbackPage &= "<head>" & vbCrLf
                    sCallbackPage &= "<script type=""text/javascript"">" & vbCrLf
                    sCallbackPage &= sCallback & "(""" & Web.HttpUtility.JavaScriptStringEncode(sHTMLPage) & """);" & vbCrLf
                    sCallbackPage &= "</script>" & vbCrLf
                    sCallbackPage &= "</head>" & vbCrLf
                    sCallbackPage &= "<body>" & vbCrLf
                    sCallbackPage &= "</body>" & vbCrLf
                    sCallbackPage &= "</html>" & vbCrLf

                    Dim abContent() As Byte = System.Text.Encoding.UTF8.GetBytes(sCallbackPage)

                    'The ContentLength header is mandatory if you intend to turn off the ConnectionClose flag
                    bConnectionClose = True

                    sHTTPResponse = "HTTP/1.1 " & sResultCode & vbCrLf
                    sHTTPResponse &= "Date: " & Now.ToString("r") & vbCrLf
                    If bConnectionClose Then
                        sHTTPResponse &= "Connection: close" & vbCrLf
                    Else
                        sHTTPResponse &= "Keep-Alive: timeout=15, max=100" & vbCrLf
                        sHTTPResponse &= "Connection: Keep-Alive" & vbCrLf
                    End If
                    sHTTPResponse &= "Server: SpiffCast WebServer 1.0" & vbCrLf
                    sHTTPResponse &= sAdditionalHeaders
                    sHTTPResponse &= "Cache-Control: max-age=1" & vbCrLf
                    sHTTPResponse &= "Content-Length: " & abContent.Length & vbCrLf
                    ' The content type is taken from a .htm name, giving text/html; charset=utf-8,
                    ' because the wrapper is an HTML page whatever the name requested.
                    sHTTPResponse &= "Content-Type: " & getContentType("dummy.htm", sPlatform) & vbCrLf
                    'Add empty line to indiciate end of HTTP headers
                    sHTTPResponse &= vbCrLf
                    abHTTPResponse = System.Text.ASCIIEncoding.ASCII.GetBytes(sHTTPResponse)

                    If bSSL Then
                        oSSLStream.Write(abHTTPResponse, 0, abHTTPResponse.Length)
                        If bHeadrequest = False Then
                            oSSLStream.Write(abContent, 0, abContent.Length)
                        End If
                    Else
                        oStream.Write(abHTTPResponse, 0, abHTTPResponse.Length)
                        If bHeadrequest = False Then
                            oStream.Write(abContent, 0, abContent.Length)
                        End If
                    End If

                Else
                    ' Without a callback the XML goes out directly, and getContentType maps the
                    ' .xml name to application/xml.
                    Dim abContent() As Byte = System.Text.Encoding.UTF8.GetBytes(sHTMLPage)

                    'The ContentLength header is mandatory if you intend to turn off the ConnectionClose flag
                    bConnectionClose = True

                    sHTTPResponse = "HTTP/1.1 " & sResultCode & vbCrLf
                    sHTTPResponse &= "Date: " & Now.ToString("r") & vbCrLf
                    If bConnectionClose Then
                        sHTTPResponse &= "Connection: close" & vbCrLf
                    Else
                        sHTTPResponse &= "Keep-Alive: timeout=15, max=100" & vbCrLf
                        sHTTPResponse &= "Connection: Keep-Alive" & vbCrLf
                    End If
                    sHTTPResponse &= "Server: SpiffCast WebServer 1.0" & vbCrLf
                    sHTTPResponse &= sAdditionalHeaders
                    sHTTPResponse &= "Cache-Control: max-age=1" & vbCrLf
                    sHTTPResponse &= "Content-Length: " & abContent.Length & vbCrLf
                    sHTTPResponse &= "Content-Type: " & getContentType(httpRequest, sPlatform) & vbCrLf
                    'Add empty line to indiciate end of HTTP headers
                    sHTTPResponse &= vbCrLf
                    abHTTPResponse = System.Text.ASCIIEncoding.ASCII.GetBytes(sHTTPResponse)

                    If bSSL Then
                        oSSLStream.Write(abHTTPResponse, 0, abHTTPResponse.Length)
                        If bHeadrequest = False Then
                            oSSLStream.Write(abContent, 0, abContent.Length)
                        End If
                    Else
                        oStream.Write(abHTTPResponse, 0, abHTTPResponse.Length)
                        If bHeadrequest = False Then
                            oStream.Write(abContent, 0, abContent.Length)
                        End If
                    End If
                End If

            Else
                'The file is an asset file (or binary or another file)
                Dim sSourceFilename As String
                Dim sExtension As String
                Dim sMediaFilespec As String
                ' File branch. The default source is the path under the web root; audio and photo
                ' extensions are then looked up by key, so "abc.mp3" serves the media file
                ' registered for key abc wherever it lives on disk.
                sSourceFilename = sRootPath & httpRequest
                saParts = httpRequest.Split(".")
                sExtension = ""
                ' The extension is the text after the last dot, and the key used for lookups is
                ' the text before the first dot.
                sExtension = saParts(saParts.Length - 1)
                If oMediaCollection.colAudioMediaTypes.Contains("." & sExtension) Then
                    sMediaFilespec = oMediaCollection.GetFilespecByKey(saParts(0))
                    If sMediaFilespec <> "" Then
                        sSourceFilename = sMediaFilespec
                    End If
                End If

                ' Photo lookups apply only when the key has no slash, so "mediaimages/abc_big.jpg"
                ' is read from the web root while "abc.jpg" resolves through the collection.
                If InStr(saParts(0), "/") = 0 Then
                    If oMediaCollection.colPhotoTypes.Contains("." & sExtension) Then
                        sMediaFilespec = oMediaCollection.GetFilespecByKey(saParts(0))
                        If sMediaFilespec <> "" Then
                            sSourceFilename = sMediaFilespec
                        End If
                    End If
                End If

                ' DYNAMICFLASH.FLV is not a file: the live stream is fetched from a local HTTP
                ' endpoint and relayed to the client.
                If InStr(sSourceFilename.ToUpper, "DYNAMICFLASH.FLV") > 0 Then
                    Dim bBuffer(1499) As Byte
                    Dim lTotalSent As Long = 0
                    Try
                        ' The relay runs at raised thread priority, and a failure to change the
                        ' priority is ignored.
                        System.Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.AboveNormal
                    Catch ex As Exception
                    End Try
                    Dim oVLCRequest As HttpWebRequest = WebRequest.Create("http://127.0.0.1:54759/stream.flv")

                    ' The client's user agent and accept headers are forwarded, with fixed
                    ' browser-like values used when a header is absent.
                    If colHeaders.Contains("user-agent") Then
                        oVLCRequest.UserAgent = colHeaders.Item("user-agent")
                    Else
                        oVLCRequest.UserAgent = "Mozilla/4.8 [en] (Windows NT 6.0; U) Win32 Netscape 4.8 (Windows Vista)"
                    End If
                    If colHeaders.Contains("accept") Then
                        oVLCRequest.Accept = colHeaders.Item("accept")
                    Else
                        oVLCRequest.Accept = "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8"
                    End If
                    If colHeaders.Contains("accept-language") Then
                        oVLCRequest.Headers.Add(Net.HttpRequestHeader.AcceptLanguage, colHeaders.Item("accept-language"))
                    Else
                        oVLCRequest.Headers.Add(Net.HttpRequestHeader.AcceptLanguage, "en-us,en;q=0.5")
                    End If
                    If colHeaders.Contains("accept-encoding") Then
                        oVLCRequest.Headers.Add(Net.HttpRequestHeader.AcceptEncoding, colHeaders.Item("accept-encoding"))
                    Else
                        oVLCRequest.Headers.Add(Net.HttpRequestHeader.AcceptEncoding, "gzip, deflate")
                    End If
                    If colHeaders.Contains("accept-charset") Then
                        oVLCRequest.Headers.Add(Net.HttpRequestHeader.AcceptCharset, colHeaders.Item("accept-charset"))
                    Else
                        oVLCRequest.Headers.Add(Net.HttpRequestHeader.AcceptCharset, "ISO-8859-1,utf-8;q=0.7,*;q=0.7")
                    End If
                    ' Both the request timeout and the read-write timeout are 30 s, so a stalled
                    ' upstream ends the relay with an exception that the method's outer Catch
                    ' absorbs.
                    oVLCRequest.Timeout = 30000
                    oVLCRequest.ReadWriteTimeout = 30000

                    ' Send a request to VLC and  read a reply.
                    Using oVLCResponse As WebResponse = oVLCRequest.GetResponse()

                    Dim sHTTPHead As String = ""
                    ' The response header keeps the connection alive and copies Cache-Control and
                    ' Content-Type from the upstream response.
                    sHTTPHead = "HTTP/1.1 " & sResultCode & vbCrLf
                    sHTTPHead = sHTTPHead & "Date: " & Now.ToString("r") & vbCrLf
                    sHTTPHead = sHTTPHead & "Keep-Alive: timeout=300, max=300" & vbCrLf
                    sHTTPHead = sHTTPHead & "Connection: Keep-Alive" & vbCrLf
                    sHTTPHead = sHTTPHead & "Server: SpiffCast WebServer 1.0" & vbCrLf
                    sHTTPHead = sHTTPHead & "Cache-Control:" & oVLCResponse.Headers.Item("Cache-Control") & vbCrLf
                    sHTTPHead = sHTTPHead & "Content-Length: -1" & vbCrLf
                    sHTTPHead = sHTTPHead & "Content-Type: " & oVLCResponse.ContentType & vbCrLf
                    'Add empty line to indiciate end of HTTP headers
                    sHTTPHead = sHTTPHead & vbCrLf

                    Dim bHTTPHead() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(sHTTPHead)

                    Dim osVLCStream As Stream = oVLCResponse.GetResponseStream()

                    Dim lNrOfBytesReceived As Long = 0

                    If bSSL Then
                        oSSLStream.Write(bHTTPHead, 0, bHTTPHead.Length)
                        oSSLStream.Flush()
                        ' Copies 1500-byte chunks until the upstream returns 0 bytes or the client
                        ' socket is no longer connected; lTotalSent counts the bytes relayed.
                        While clientSocket.Connected
                            lNrOfBytesReceived = osVLCStream.Read(bBuffer, 0, 1500)
                            If lNrOfBytesReceived = 0 Then Exit While
                            lTotalSent = lTotalSent + lNrOfBytesReceived
                            oSSLStream.Write(bBuffer, 0, lNrOfBytesReceived)
                        End While
                    Else
                        oStream.Write(bHTTPHead, 0, bHTTPHead.Length)
                        oStream.Flush()
                        While clientSocket.Connected
                            lNrOfBytesReceived = osVLCStream.Read(bBuffer, 0, 1500)
                            If lNrOfBytesReceived = 0 Then Exit While
                            lTotalSent = lTotalSent + lNrOfBytesReceived
                            oStream.Write(bBuffer, 0, lNrOfBytesReceived)
                        End While
                    End If
                    End Using
                Else
                    Dim sHTTPHead As String
                    Dim lNrOfBytesSent As Long = 0
                    Dim bHTTPHead() As Byte
                    Dim oFSourceFileStream As FileStream
                    Dim oBinaryReader As BinaryReader

                    ' FLV files requested by key, such as "abc.flv", are resolved through the
                    ' collection in the same way as the audio and photo files above.
                    If InStr(saParts(0), "/") = 0 Then
                        If sExtension.ToUpper.EndsWith("FLV") Then
                            sMediaFilespec = oMediaCollection.GetFilespecByKey(saParts(0))
                            If sMediaFilespec <> "" Then
                                sSourceFilename = sMediaFilespec
                            End If
                        End If
                    End If

                    Try
                        ' The file is opened read-only with read sharing, so other readers are not
                        ' blocked. If opening fails, the 404 page is sent by calling this method
                        ' again, and this call returns.
                        oFSourceFileStream = New FileStream(sSourceFilename, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Catch ex As Exception
                        sendHTMLResponse(sRootPath, "error\404.htm", bClientIsOnLocalNetwork, "404 NOT FOUND", sAdditionalHeaders, sArgs, sReferer, sBrowserName, sPlatform, colCookies, sHost, False, 0, 0, bConnectionClose, colHeaders, bHeadrequest)
                        Exit Sub
                    End Try
                    oBinaryReader = New BinaryReader(oFSourceFileStream)
                    lNrOfBytesSent = 0
                    Dim abContent() As Byte
                    Dim bSeekAvailable As Boolean

                    ' For a range, the end is clamped to the last byte and the file is positioned
                    ' at the start. Example: a 1000-byte file with "bytes=100-" gets end 999, then
                    ' status 206, Content-Range "bytes 100-999/1000" and Content-Length 900.
                    If bRange Then
                        If lRangeEnd >= oFSourceFileStream.Length Then lRangeEnd = oFSourceFileStream.Length - 1
                        'Seek head request
                        If oFSourceFileStream.CanSeek Then
                            'Reset the original offset
                            If lRangeStart < oFSourceFileStream.Length Then
                                oFSourceFileStream.Seek(lRangeStart, SeekOrigin.Begin)
                            End If
                            bSeekAvailable = True
                        Else
                            If oFSourceFileStream.Length < 500000 Then
                                abContent = oBinaryReader.ReadBytes(oFSourceFileStream.Length)
                            End If
                        End If
                    End If
                    sHTTPHead = ""
                    If bRange Then
                        ' A ranged reply uses 206, replacing the result code passed in.
                        sHTTPHead = "HTTP/1.1 206 Partial content" & vbCrLf
                    Else
                        sHTTPHead = "HTTP/1.1 " & sResultCode & vbCrLf
                    End If
                    sHTTPHead &= "Date: " & Now.ToString("r") & vbCrLf
                    If bConnectionClose Then
                        sHTTPHead &= "Connection: close" & vbCrLf
                    Else
                        sHTTPHead &= "Keep-Alive: timeout=15, max=100" & vbCrLf
                        sHTTPHead &= "Connection: Keep-Alive" & vbCrLf
                    End If
                    sHTTPHead &= "Server: SpiffCast WebServer 1.0" & vbCrLf
                    sHTTPHead &= sAdditionalHeaders
                    ' File responses may be cached for 1209600 seconds, which is 14 days.
                    sHTTPHead &= "Cache-Control: max-age=1209600" & vbCrLf
                    If bRange Then
                        sHTTPHead &= "Content-Range: bytes " & lRangeStart & "-" & lRangeEnd & "/" & oFSourceFileStream.Length & vbCrLf
                        sHTTPHead &= "Content-Length: " & (lRangeEnd - lRangeStart + 1) & vbCrLf
                    Else
                        sHTTPHead &= "Content-Length: " & oFSourceFileStream.Length & vbCrLf
                    End If
                    sHTTPHead &= "Content-Type: " & getContentType(httpRequest, sPlatform) & vbCrLf
                    'Add empty line to indiciate end of HTTP headers
                    sHTTPHead &= vbCrLf
                    bHTTPHead = System.Text.ASCIIEncoding.ASCII.GetBytes(sHTTPHead)

                    If bRange Then
                        If bSSL Then
                            oSSLStream.Write(bHTTPHead, 0, bHTTPHead.Length)
                            If bHeadrequest = False Then
                                If bSeekAvailable Then
                                    ' Sends the range in chunks of at most 8000 bytes, so a range
                                    ' of 20000 bytes goes out as 8000, 8000 and 4000. The loop
                                    ' also stops when the client disconnects.
                                    While lNrOfBytesSent < (lRangeEnd - lRangeStart + 1) And clientSocket.Connected
                                        abContent = oBinaryReader.ReadBytes(Math.Min(8000, lRangeEnd - lRangeStart + 1 - lNrOfBytesSent))
                                        lNrOfBytesSent = lNrOfBytesSent + abContent.Length
                                        oSSLStream.Write(abContent, 0, abContent.Length)
                                    End While
                                Else
                                    oSSLStream.Write(abContent, lRangeStart, (lRangeEnd - lRangeStart + 1))
                                End If
                            End If
                        Else
                            oStream.Write(bHTTPHead, 0, bHTTPHead.Length)
                            If bHeadrequest = False Then
                                If bSeekAvailable Then
                                    While lNrOfBytesSent < (lRangeEnd - lRangeStart + 1) And clientSocket.Connected
                                        abContent = oBinaryReader.ReadBytes(Math.Min(8000, lRangeEnd - lRangeStart + 1 - lNrOfBytesSent))
                                        lNrOfBytesSent = lNrOfBytesSent + abContent.Length
                                        oStream.Write(abContent, 0, abContent.Length)
                                    End While
                                Else
                                    oStream.Write(abContent, lRangeStart, (lRangeEnd - lRangeStart + 1))
                                End If
                            End If
                        End If
                    Else
                        If bSSL Then
                            oSSLStream.Write(bHTTPHead, 0, bHTTPHead.Length)
                            If bHeadrequest = False Then
                                ' Whole-file transfer in 8000-byte chunks until the file length
                                ' has been sent or the client disconnects; HEAD requests skip the
                                ' body.
                                While lNrOfBytesSent < oFSourceFileStream.Length And clientSocket.Connected
                                    abContent = oBinaryReader.ReadBytes(8000)
                                    lNrOfBytesSent = lNrOfBytesSent + abContent.Length
                                    oSSLStream.Write(abContent, 0, abContent.Length)
                                End While
                            End If
                        Else
                            oStream.Write(bHTTPHead, 0, bHTTPHead.Length)
                            If bHeadrequest = False Then
                                While lNrOfBytesSent < oFSourceFileStream.Length And clientSocket.Connected
                                    abContent = oBinaryReader.ReadBytes(8000)
                                    lNrOfBytesSent = lNrOfBytesSent + abContent.Length
                                    oStream.Write(abContent, 0, abContent.Length)
                                End While
                            End If
                        End If
                    End If
                    ' Releases the reader and the file, ignoring any exception raised while
                    ' closing.
                    Try
                        abContent = Nothing
                        oBinaryReader.Close()
                        oFSourceFileStream.Close()
                    Catch ex As Exception
                    End Try
                End If
            End If

            ' When the response asked for Connection: close, the stream and socket are shut down
            ' here, and the next pass of ProcessRequest sees the socket disconnected and ends.
            ' File downloads without that request leave the connection open for the next request.
            If bConnectionClose Then
                If bSSL Then
                    Try
                        oSSLStream.Close()
                    Catch ex As Exception

                    End Try
                Else
                    Try
                        oStream.Close()
                    Catch ex As Exception

                    End Try
                End If
                Try
                    clientSocket.Shutdown(SocketShutdown.Both)
                    clientSocket.Close()
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when sPath resolves to a location inside sBaseFolder. Both paths are made
    ''' absolute with GetFullPath, so ".." segments are resolved before the comparison; any
    ''' exception from an invalid path gives False.
    ''' </summary>
    Private Function IsPathInsideFolder(ByVal sBaseFolder As String, ByVal sPath As String) As Boolean
        Try
            Dim sBase As String = Path.GetFullPath(sBaseFolder)
            ' The trailing separator stops sibling folders from passing as children: without it,
            ' "C:\web\WWWRoot2\a.htm" would start with "C:\web\WWWRoot".
            If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString) Then
                sBase &= Path.DirectorySeparatorChar
            End If
            Dim sFull As String = Path.GetFullPath(sPath)
            ' The prefix test ignores case, matching how Windows compares paths.
            Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps a request name to a Content-Type by its ending. The tests run in order and the first
    ''' match wins, and they check the bare suffix without a dot. So "page.html" gives text/html
    ''' while "page.htm" gives text/html with charset utf-8, and names that match nothing are sent
    ''' as text/plain.
    ''' </summary>
    Private Function getContentType(ByVal httpRequest As String, ByVal sPlatform As String) As String
        sPlatform = sPlatform.ToLower

        If httpRequest.ToLower.EndsWith("html") Then
            Return "text/html"
        ElseIf httpRequest.ToLower.EndsWith("js") Then
            Return "text/javascript"
        ElseIf httpRequest.ToLower.EndsWith("css") Then
            Return "text/css"
        ElseIf httpRequest.ToLower.EndsWith("htm") Then
            Return "text/html; charset=utf-8"
        ElseIf httpRequest.ToLower.EndsWith("txt") Then
            Return "text/plain"
        ElseIf httpRequest.ToLower.EndsWith("gif") Then
            Return "image/gif"
        ElseIf httpRequest.ToLower.EndsWith("jpg") Then
            Return "image/jpeg"
        ElseIf httpRequest.ToLower.EndsWith("jpeg") Then
            Return "image/jpeg"
        ElseIf httpRequest.ToLower.EndsWith("png") Then
            Return "image/png"
        ElseIf httpRequest.ToLower.EndsWith("pdf") Then
            Return "application/pdf"
        ElseIf httpRequest.ToLower.EndsWith("doc") Then
            Return "application/msword"
        ElseIf httpRequest.ToLower.EndsWith("xls") Then
            Return "application/vnd.ms-excel"
        ElseIf httpRequest.ToLower.EndsWith("ppt") Then
            Return "application/vnd.ms-powerpoint"
        ElseIf httpRequest.ToLower.EndsWith("mp3") Then
            Return "audio/mpeg"
        ElseIf httpRequest.ToLower.EndsWith("wav") Then
            Return "audio/x-wav"
        ElseIf httpRequest.ToLower.EndsWith("wma") Then
            Return "audio/x-ms-wma"
        ElseIf httpRequest.ToLower.EndsWith("swf") Then
            Return "application/x-Shockwave-Flash"
        ElseIf httpRequest.ToLower.EndsWith("fla") Then
            Return ".fla application/octet-stream"
        ElseIf httpRequest.ToLower.EndsWith("asx") Then
            ' Playlist files get a type that depends on the platform: macintosh clients receive
            ' video/asx, all others video/x-ms-asf.
            Select Case sPlatform
                Case "macintosh"
                    Return "video/asx"
                Case Else
                    Return "video/x-ms-asf"
            End Select
        ElseIf httpRequest.ToLower.EndsWith("qtl") Then
            Return "application/x-quicktime-media-link"
        ElseIf httpRequest.ToLower.EndsWith("sdp") Then
            Return "application/sdp"
        ElseIf httpRequest.ToLower.EndsWith("wmv") Then
            Return "audio/x-ms-wmv"
        ElseIf httpRequest.ToLower.EndsWith("wvx") Then
            Return "video/x-ms-wvx"
        ElseIf httpRequest.ToLower.EndsWith("xml") Then
            Return "application/xml"
        ElseIf httpRequest.ToLower.EndsWith("ico") Then
            Return "image/vnd.microsoft.icon"
        ElseIf httpRequest.ToLower.EndsWith("m4v") Then
            'from the look of it this is the conventional extension for quick-time files
            Return "video/x-m4v"
        ElseIf httpRequest.ToLower.EndsWith("mp4") Then
            Return "video/mp4"
        ElseIf httpRequest.ToLower.EndsWith("mov") Then
            Return "video/quicktime"
        Else
            Return "text/plain"
        End If
    End Function

    ''' <summary>
    ''' Renders one album row: an optional thumbnail linking to the large image, the album linking
    ''' to songs filtered by album, the artist linking to songs by that artist, and the track count.
    ''' The singular is used only for exactly one, so a count of 0 gives "0 tracks".
    ''' </summary>
    Function ItemHTMLAlbum(ByVal sPage As String, ByRef oMediaItem As MediaItem) As String
        Dim sReturn As String = ""
        Dim lTotalSongs As Long

        sPage = sPage.ToUpper

        sReturn &= "<div class=""itemouter"">" & vbCrLf
        sReturn &= "<div class=""itempic"">" & vbCrLf
        If oMediaItem.HasThumbImage Then
            sReturn &= "<a href=""/mediaimages/" & oMediaItem.Key & "_big.jpg"" rel=""gallery.1"" title=""" & oMediaItem.Album & """><img id=""" & oMediaItem.Key & "_thumb"" src=""/mediaimages/" & oMediaItem.Key & "_small.jpg"" alt="""" /></a> "
        End If
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemtext"">" & vbCrLf
        sReturn &= "<div class=""itemcaption"">" & vbCrLf
        sReturn &= "<a href=""songs.htm?albumfilter=" & Web.HttpUtility.UrlEncode(oMediaItem.Album) & """> " & oMediaItem.Album & "</a><br />" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemdetail"">" & vbCrLf
        sReturn &= "<a href=""songs.htm?artistfilter=" & Web.HttpUtility.UrlEncode(oMediaItem.Artist) & """> " & oMediaItem.Artist & "</a><br />" & vbCrLf
        ' The count comes from the collection for the item's album name, not from the item itself.
        lTotalSongs = oMediaCollection.GetAlbumItemCount("AUDIO", oMediaItem.Album)
        sReturn &= lTotalSongs & " track"
        If lTotalSongs <> 1 Then
            sReturn &= "s"
        End If
        sReturn &= "<br />" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<br style=""clear:both""/>" & vbCrLf
        sReturn &= "</div>" & vbCrLf

        ItemHTMLAlbum = sReturn
    End Function

    ''' <summary>
    ''' Renders one artist row with the thumbnail of the given item, a link to songs by that artist
    ''' and the artist's track count.
    ''' </summary>
    Function ItemHTMLArtist(ByVal sPage As String, ByRef oMediaItem As MediaItem) As String
        Dim lTotalSongs As Long
        Dim sReturn As String = ""

        sPage = sPage.ToUpper

        sReturn &= "<div class=""itemouter"">" & vbCrLf
        sReturn &= "<div class=""itempic"">" & vbCrLf
        If oMediaItem.HasThumbImage Then
            sReturn &= "<a href=""/mediaimages/" & oMediaItem.Key & "_big.jpg"" rel=""gallery.1"" title=""" & oMediaItem.Album & """><img id=""" & oMediaItem.Key & "_thumb"" src=""/mediaimages/" & oMediaItem.Key & "_small.jpg"" alt="""" /></a> "
        End If
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemtext"">" & vbCrLf
        sReturn &= "<div class=""itemcaption"">" & vbCrLf
        sReturn &= "<a href=""songs.htm?artistfilter=" & Web.HttpUtility.UrlEncode(oMediaItem.Artist) & """> " & oMediaItem.Artist & "</a><br />" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemdetail"">" & vbCrLf
        lTotalSongs = oMediaCollection.GetArtistItemCount("AUDIO", oMediaItem.Artist)
        sReturn &= lTotalSongs & " track"
        If lTotalSongs <> 1 Then
            sReturn &= "s"
        End If
        sReturn &= "<br />" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<br style=""clear:both""/>" & vbCrLf
        sReturn &= "</div>" & vbCrLf

        ItemHTMLArtist = sReturn
    End Function

    ''' <summary>
    ''' Renders one photo row. The thumbnail links to the key plus extension, e.g. "abc.jpg", which
    ''' the file branch of sendHTMLResponse resolves through the collection; the dimensions and size
    ''' lines appear only when they are not empty.
    ''' </summary>
    Function ItemHTMLPhoto(ByVal sPage As String, ByRef oMediaItem As MediaItem) As String
        Dim sReturn As String = ""

        sPage = sPage.ToUpper

        sReturn &= "<div class=""itemouter"">" & vbCrLf
        sReturn &= "<div class=""itempic"">" & vbCrLf
        If oMediaItem.HasThumbImage Then
            sReturn &= "<a href=""" & oMediaItem.Key & oMediaItem.Extension & """ rel=""gallery.1"" title=""" & oMediaItem.Title & """><img src=""/mediaimages/" & oMediaItem.Key & "_small.jpg"" alt="""" /></a><br />" & vbCrLf
            sReturn &= "<div style=""height:8px""></div>" & vbCrLf
            sReturn &= "<br style=""clear:both""/>" & vbCrLf
        End If
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemtext"">" & vbCrLf
        sReturn &= "<div class=""itemcaption"">" & vbCrLf
        sReturn &= oMediaItem.Title & "<br />" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemdetail"">" & vbCrLf
        If oMediaItem.Dimensions <> "" Then
            sReturn &= oMediaItem.Dimensions & "<br  />" & vbCrLf
        End If
        If oMediaItem.SizeBytes <> "" Then
            sReturn &= oMediaItem.SizeBytes & "<br  />" & vbCrLf
        End If
        sReturn &= "</div>" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<br style=""clear:both""/>" & vbCrLf
        sReturn &= "</div>" & vbCrLf

        ItemHTMLPhoto = sReturn
    End Function

    ''' <summary>
    ''' Renders one photo album row linking to photos.htm filtered by album, with the image count
    ''' from GetAlbumItemCount ("1 image", "3 images").
    ''' </summary>
    Function ItemHTMLPhotoAlbum(ByVal sPage As String, ByRef oMediaItem As MediaItem) As String
        Dim lTotalImages As Long
        Dim sReturn As String = ""

        sPage = sPage.ToUpper

        sReturn &= "<div class=""itemouter"">" & vbCrLf
        sReturn &= "<div class=""itempic"">" & vbCrLf
        If oMediaItem.HasThumbImage Then
            sReturn &= "<a href=""" & oMediaItem.Key & oMediaItem.Extension & """ rel=""gallery.1"" title=""" & oMediaItem.Title & """><img src=""/mediaimages/" & oMediaItem.Key & "_small.jpg"" alt="""" /></a><br />" & vbCrLf
        End If
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemtext"">" & vbCrLf
        sReturn &= "<div class=""itemcaption"">" & vbCrLf
        sReturn &= "<a href=""photos.htm?albumfilter=" & Web.HttpUtility.UrlEncode(oMediaItem.Album) & """> " & oMediaItem.Album & "</a><br />" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemdetail"">" & vbCrLf
        lTotalImages = oMediaCollection.GetAlbumItemCount("PHOTO", oMediaItem.Album)
        sReturn &= lTotalImages & " image"
        If lTotalImages <> 1 Then
            sReturn &= "s"
        End If
        sReturn &= "<br />" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<br style=""clear:both""/>" & vbCrLf
        sReturn &= "</div>" & vbCrLf

        ItemHTMLPhotoAlbum = sReturn
    End Function

    ''' <summary>
    ''' Renders one song row. The title calls play with "&lt;key&gt;.xml", which the dynamic
    ''' playlist case of the XML branch answers. The artist, album, year and genre each link to
    ''' songs.htm filtered by that value, and the edit button passes the key to edititem.
    ''' </summary>
    Function ItemHTMLSong(ByVal sPage As String, ByRef oMediaItem As MediaItem) As String
        Dim sReturn As String = ""

        sPage = sPage.ToUpper

        sReturn &= "<div class=""itemouter"">" & vbCrLf
        sReturn &= "<div class=""itempic"">" & vbCrLf
        sReturn &= "<div style=""height:5px""></div>" & vbCrLf
        If oMediaItem.HasThumbImage Then
            sReturn &= "<a href=""/mediaimages/" & oMediaItem.Key & "_big.jpg"" rel=""gallery.1"" title=""" & oMediaItem.Album & """><img id=""" & oMediaItem.Key & "_thumb"" src=""/mediaimages/" & oMediaItem.Key & "_small.jpg"" alt="""" /></a> " & vbCrLf
        End If
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemtext"">" & vbCrLf
        sReturn &= "<div class=""itemcaption"">" & vbCrLf
        sReturn &= "<a href=""#"" class=""makedrag"" id=""" & oMediaItem.Key & """ onclick=""play('" & oMediaItem.Key & ".xml'); return false;"">" & oMediaItem.Title & "</a><br />" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemdetail"">" & vbCrLf
        sReturn &= "<a href=""songs.htm?artistfilter=" & Web.HttpUtility.UrlEncode(oMediaItem.Artist) & """> " & oMediaItem.Artist & "</a> - " & vbCrLf
        sReturn &= "<a href=""songs.htm?albumfilter=" & Web.HttpUtility.UrlEncode(oMediaItem.Album) & """> " & oMediaItem.Album & "</a><br />" & vbCrLf
        sReturn &= "<a href=""songs.htm?yearfilter=" & Web.HttpUtility.UrlEncode(oMediaItem.Year) & """> " & oMediaItem.Year & "</a> - " & vbCrLf
        sReturn &= "<a href=""songs.htm?genrefilter=" & Web.HttpUtility.UrlEncode(oMediaItem.Genre) & """> " & oMediaItem.Genre & "</a><br />" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<input type=""button"" id=""edit_" & oMediaItem.Key & """ class=""editbutton"" value=""Edit"" onclick=""edititem('" & oMediaItem.Key & "');"" onmouseover=""editGoLite(this);"" onmouseout=""editGoDim(this);"" />" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<br style=""clear:both""/>" & vbCrLf
        sReturn &= "</div>" & vbCrLf

        ItemHTMLSong = sReturn
    End Function

    ''' <summary>
    ''' Renders one theme row. A missing _small.jpg thumbnail is created from _big.jpg through
    ''' SaveThumbnail; if that fails or throws, the row has no image. The caption calls settheme
    ''' with the URL-encoded name.
    ''' </summary>
    Function ItemHTMLTheme(ByVal sPage As String, ByRef sThemeName As String) As String
        Dim bThumbOK As Boolean
        Dim sReturn As String = ""

        sPage = sPage.ToUpper

        sReturn &= "<div class=""itemouter"">" & vbCrLf
        sReturn &= "<div class=""itempic"">" & vbCrLf
        Try
            Dim oFileInfo As FileInfo
            Dim imgBig As System.Drawing.Image
            oFileInfo = New FileInfo(Directory.GetCurrentDirectory() & "\WWWRoot\theme\" & sThemeName & "\" & sThemeName & "_small.jpg")
            If oFileInfo.Exists Then
                bThumbOK = True
            Else
                imgBig = System.Drawing.Image.FromFile((Directory.GetCurrentDirectory() & "\WWWRoot\theme\" & sThemeName & "\" & sThemeName & "_big.jpg").Replace("\"c, Path.DirectorySeparatorChar))
                If oMediaCollection.SaveThumbnail(imgBig, Directory.GetCurrentDirectory() & "\WWWRoot\theme\" & sThemeName & "\" & sThemeName & "_small.jpg", 64) Then
                    bThumbOK = True
                End If
                imgBig.Dispose()
                imgBig = Nothing
            End If
        Catch ex As Exception
        End Try
        If bThumbOK Then
            ' Spaces in the theme name become underscores in the element id, e.g. "Dark Blue"
            ' gives "Dark_Blue_thumb".
            sReturn &= "<a href=""/theme/" & sThemeName & "/" & sThemeName & "_big.jpg"" rel=""gallery.1"" title=""" & sThemeName & """><img id=""" & sThemeName.Replace(" ", "_") & "_thumb"" src=""/theme/" & sThemeName & "/" & sThemeName & "_small.jpg"" alt="""" /></a> " & vbCrLf
        End If
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemtext"">" & vbCrLf
        sReturn &= "<div class=""itemcaption"">" & vbCrLf
        sReturn &= "<a href=""#"" onclick=""settheme('" & Web.HttpUtility.UrlEncode(sThemeName) & "'); return false;"" >" & sThemeName & "</a><br />"
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemdetail"">" & vbCrLf
        sReturn &= "</div>" & vbCrLf

        sReturn &= "</div>" & vbCrLf
        sReturn &= "<br style=""clear:both""/>" & vbCrLf
        sReturn &= "</div>" & vbCrLf

        ItemHTMLTheme = sReturn
    End Function

    ''' <summary>
    ''' Renders one video row linking to videodetail.htm with the key. The size line is followed by
    ''' codec text when either codec is known, e.g. "Type: h264/aac".
    ''' </summary>
    Function ItemHTMLVideo(ByVal sPage As String, ByRef oMediaItem As MediaItem) As String
        Dim sReturn As String = ""

        sPage = sPage.ToUpper

        sReturn &= "<div class=""itemouter"">" & vbCrLf
        sReturn &= "<div class=""itempic"">" & vbCrLf
        If oMediaItem.HasThumbImage Then
            sReturn &= "<a href=""/mediaimages/" & oMediaItem.Key & "_big.jpg"" rel=""gallery.1"" title=""" & oMediaItem.Title & """><img id=""" & oMediaItem.Key & "_thumb"" src=""/mediaimages/" & oMediaItem.Key & "_small.jpg"" alt="""" /></a> " & vbCrLf
        End If
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemtext"">" & vbCrLf
        sReturn &= "<div class=""itemcaption"">" & vbCrLf
        sReturn &= "<a href=""videodetail.htm?videokey=" & oMediaItem.Key & """>" & oMediaItem.Title & "</a><br />" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemdetail"">" & vbCrLf
        If oMediaItem.Dimensions <> "" Then
            sReturn &= oMediaItem.Dimensions & "<br  />" & vbCrLf
        End If
        If oMediaItem.SizeBytes <> "" Then
            sReturn &= oMediaItem.SizeBytes
        End If
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemdetailsmaller"">" & vbCrLf
        If oMediaItem.VideoCodec <> "" Or oMediaItem.AudioCodec <> "" Then
            sReturn &= "Type: " & oMediaItem.VideoCodec
            If oMediaItem.AudioCodec <> "" Then
                sReturn &= "/" & oMediaItem.AudioCodec
            End If
            sReturn &= "<br  />" & vbCrLf
        End If
        sReturn &= "</div>" & vbCrLf

        ' The edit button is shown only on the videos list; sPage was upper-cased above, so the
        ' comparison ignores the case of the request.
        If sPage = "VIDEOS.HTM" Then
            sReturn &= "<input type=""button"" id=""edit_" & oMediaItem.Key & """ class=""editbutton"" value=""Edit"" onclick=""edititem('" & oMediaItem.Key & "');"" onmouseover=""editGoLite(this);"" onmouseout=""editGoDim(this);"" />" & vbCrLf
        End If

        sReturn &= "</div>" & vbCrLf
        sReturn &= "<br style=""clear:both""/>" & vbCrLf
        sReturn &= "</div>" & vbCrLf

        ItemHTMLVideo = sReturn
    End Function

    ''' <summary>
    ''' Renders one video album row linking to videos.htm filtered by album, with the video count.
    ''' </summary>
    Function ItemHTMLVideoAlbum(ByVal sPage As String, ByRef oMediaItem As MediaItem) As String
        Dim lTotalVideos As Long
        Dim sReturn As String = ""

        sPage = sPage.ToUpper

        sReturn &= "<div class=""itemouter"">" & vbCrLf
        sReturn &= "<div class=""itempic"">" & vbCrLf
        If oMediaItem.HasThumbImage Then
            sReturn &= "<a href=""/mediaimages/" & oMediaItem.Key & "_big.jpg"" rel=""gallery.1"" title=""" & oMediaItem.Album & """><img id=""" & oMediaItem.Key & "_thumb"" src=""/mediaimages/" & oMediaItem.Key & "_small.jpg"" alt="""" /></a> " & vbCrLf
        End If
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemtext"">" & vbCrLf
        sReturn &= "<div class=""itemcaption"">" & vbCrLf
        sReturn &= "<a href=""videos.htm?albumfilter=" & Web.HttpUtility.UrlEncode(oMediaItem.Album) & """> " & oMediaItem.Album & "</a><br />" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemdetail"">" & vbCrLf
        lTotalVideos = oMediaCollection.GetAlbumItemCount("VIDEO", oMediaItem.Album)
        sReturn &= lTotalVideos & " video"
        If lTotalVideos <> 1 Then
            sReturn &= "s"
        End If
        sReturn &= "<br />" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<br style=""clear:both""/>" & vbCrLf
        sReturn &= "</div>" & vbCrLf

        ItemHTMLVideoAlbum = sReturn
    End Function

    ''' <summary>
    ''' Builds one donation form for a fixed amount in USD. The notify and return URLs point to
    ''' paypalnotify.htm on the public address and on the port setting for the current protocol, the
    ''' path that ProcessRequest exempts from authentication and from the browser check.
    ''' </summary>
    Function ItemHTMLPaypalDonateOptions(ByVal sAmount As String, ByVal sPage As String, ByVal sHost As String) As String
        Dim sReturn As String = ""

        sPage = sPage.ToUpper

        sReturn &= "<div class=""itemouter"">" & vbCrLf

        ' bUsePaypalSandbox switches both the form target and the business field, matching the
        ' endpoint and the receiver checked when the notification comes back.
        If bUsePaypalSandbox Then
            sReturn &= "<form name=""_xclick"" target=""_top"" action=""https://www.sandbox.paypal.com/us/cgi-bin/webscr"" method=""post"">" & vbCrLf
        Else
            sReturn &= "<form name=""_xclick"" target=""_top"" action=""https://www.paypal.com/us/cgi-bin/webscr"" method=""post"">" & vbCrLf
        End If

        sReturn &= "<input type=""hidden"" name=""cmd"" value=""_xclick"">" & vbCrLf
        If bUsePaypalSandbox Then
            sReturn &= "<input type=""hidden"" name=""business"" value=""sandbox_seller@merchant.example"">" & vbCrLf
        Else
            sReturn &= "<input type=""hidden"" name=""business"" value=""donations@merchant.example"">" & vbCrLf
        End If
        sReturn &= "<input type=""hidden"" name=""item_name"" value=""SpiffCast Donation"">" & vbCrLf
        sReturn &= "<input type=""hidden"" name=""currency_code"" value=""USD"">" & vbCrLf
        sReturn &= "<input type=""hidden"" name=""amount"" value=""" & sAmount & """> " & vbCrLf
        If bSSL Then
            sReturn &= "<input type=""hidden"" name=""notify_url"" value=""https://" & sPublicIPAddress & ":" & oSettings.GetSettings("SSLWEBSERVERPORT") & "/paypalnotify.htm"">" & vbCrLf
            sReturn &= "<input type=""hidden"" name=""return"" value=""https://" & sPublicIPAddress & ":" & oSettings.GetSettings("SSLWEBSERVERPORT") & "/paypalnotify.htm"">" & vbCrLf
        Else
            sReturn &= "<input type=""hidden"" name=""notify_url"" value=""http://" & sPublicIPAddress & ":" & oSettings.GetSettings("WEBSERVERPORT") & "/paypalnotify.htm"">" & vbCrLf
            sReturn &= "<input type=""hidden"" name=""return"" value=""http://" & sPublicIPAddress & ":" & oSettings.GetSettings("WEBSERVERPORT") & "/paypalnotify.htm"">" & vbCrLf
        End If
        sReturn &= "<input type=""hidden"" name=""cbt"" value=""Return to SpiffCast"">" & vbCrLf
        sReturn &= "<input type=""hidden"" name=""rm"" value=""1"">" & vbCrLf

        sReturn &= "<div class=""itempic"">" & vbCrLf
        sReturn &= "<input type=""image"" src=""paypaldonate.gif"" border=""0"" name=""submit"" alt="""">" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemtext"">" & vbCrLf
        sReturn &= "<div class=""itemcaption"">" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<div class=""itemdetail"">" & vbCrLf
        sReturn &= "A Donation of $" & sAmount & "<br />" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "</div>" & vbCrLf
        sReturn &= "<br style=""clear:both""/>" & vbCrLf
        sReturn &= "</div>" & vbCrLf

        sReturn &= "</form>"
        sReturn &= "</div>" & vbCrLf

        ItemHTMLPaypalDonateOptions = sReturn
    End Function

    ''' <summary>
    ''' Renders the donate image; clicking it loads paypaldonate.htm into the menu frame of the top
    ''' window.
    ''' </summary>
    Function ItemHTMLPaypalDonate(ByVal sPage As String, ByVal sHost As String) As String
        Dim sReturn As String = ""
        sPage = sPage.ToUpper

        sReturn &= "<div style=""margin-left:70px;"">" & vbCrLf
        sReturn &= "<img onclick=""top.menu.location='paypaldonate.htm';"" src=""paypaldonate.gif"" border=""0""  >" & vbCrLf
        sReturn &= "</div>" & vbCrLf

        ItemHTMLPaypalDonate = sReturn
    End Function


    ''' <summary>
    ''' Builds the A-Z filter bar from the starting characters of a collection. Letters present in
    ''' the list become links to sURLBase plus the letter, and absent letters are shown as inactive
    ''' entries. An Other link appears if any entry is outside A-Z. sRetFirstFilter receives the
    ''' first A-Z entry in list order, which callers use as the default filter.
    ''' </summary>
    Function AddFilterMenu(ByVal arrListStartsWith As ArrayList, ByVal sURLBase As String, ByRef sRetFirstFilter As String) As String
        Dim sRet As String = ""
        Dim lTemp As Long
        Dim bFoundOther As Boolean = False
        Dim bFoundFirst As Boolean = False
        Dim sStartCharacter As String

        For Each sStartCharacter In arrListStartsWith
            ' Asc compares character codes, so only upper-case A to Z count as letters: the list
            ' "B", "D", "7" sets the first filter to B and adds the Other link, and a lower-case
            ' "b" would count as Other.
            If Asc(sStartCharacter) >= Asc("A") And Asc(sStartCharacter) <= Asc("Z") Then
                If Not bFoundFirst Then
                    sRetFirstFilter = sStartCharacter
                    bFoundFirst = True
                End If
            Else
                bFoundOther = True
            End If
        Next

        For lTemp = Asc("A") To Asc("Z")
            ' Contains is an exact string match on the single letter, so an entry "B" enables the
            ' B link.
            If arrListStartsWith.Contains(CStr(Chr(lTemp))) Then
                sRet = sRet & "<a class=""filtermenu"" href=""" & sURLBase & Web.HttpUtility.UrlEncode(CStr(Chr(lTemp))) & """>" & Chr(lTemp) & "</a> "
            Else
                sRet = sRet & "<a class=""filtermenuunavailable"" href=""#"" onclick=""return false;"">" & Chr(lTemp) & "</a> "
            End If
        Next lTemp
        If bFoundOther Then
            sRet = sRet & "<a class=""filtermenu"" href=""" & sURLBase & "other"">Other</a> "
        End If
        sRet = sRet & "<br /><div style=""height:12px""></div>" & vbCrLf
        AddFilterMenu = sRet
    End Function

    ''' <summary>
    ''' Builds the tab bar and drop-down menus for every template. The Songs tab and its menu appear
    ''' only on songs.htm, the refresh entry names a keyboard shortcut for Firefox and Opera, and
    ''' videodetail.htm gets a media player help entry. The closing script initialises the
    ''' drop-downs.
    ''' </summary>
    Function AddMenu(ByVal sPage As String, ByVal sBrowserName As String, ByVal sPlatform As String) As String
        Dim sRet As String = ""

        sPage = sPage.ToUpper
        sBrowserName = sBrowserName.ToUpper
        sPlatform = sPlatform.ToUpper

        sRet &= "<div id=""colortab"" class=""ddcolortabs"">" & vbCrLf
        sRet = sRet & "<ul>"
        sRet &= "<li><a href=""#"" rel=""dropmenu1_a""><span>Music</span></a></li>" & vbCrLf
        sRet &= "<li><a href=""#"" rel=""dropmenu1_b""><span>Photos</span></a></li>" & vbCrLf
        sRet &= "<li><a href=""#"" rel=""dropmenu1_c""><span>Video</span></a></li>" & vbCrLf
        sRet &= "<li><a href=""themes.htm""><span>Themes</span></a></li>" & vbCrLf
        If sPage = "SONGS.HTM" Then
            sRet &= "<li><a href=""#"" rel=""dropmenu1_songs""><span>Songs</span></a></li>" & vbCrLf
        End If
        sRet &= "<li><a href=""#"" rel=""dropmenu1_help""><span>Help</span></a></li>" & vbCrLf
        sRet &= "<li><a href=""#"" onClick=""history.go(-1); return false;"" ><span>Back</span></a></li>" & vbCrLf
        sRet = sRet & "</ul>"
        sRet &= "</div>"
        sRet &= "<div style=""height:3px; clear:both;""></div>" & vbCrLf
        sRet &= "<div class=""ddcolortabsline"">&nbsp;</div>" & vbCrLf
        sRet &= "<div style=""height:8px;""></div>" & vbCrLf

        sRet = sRet & "<div id=""dropmenu1_a"" class=""dropmenudiv_a"">" & vbCrLf
        sRet &= "<a href=""albums.htm"">Albums</a>" & vbCrLf
        sRet &= "<a href=""artists.htm"">Artists</a>" & vbCrLf
        sRet &= "<a href=""genres.htm"">Genres</a>" & vbCrLf
        sRet &= "<a href=""songs.htm"">Songs</a>" & vbCrLf
        sRet = sRet & "</div>" & vbCrLf
        sRet = sRet & "<div id=""dropmenu1_b"" class=""dropmenudiv_a"">" & vbCrLf
        sRet &= "<a href=""photo_albums.htm"">Albums</a>" & vbCrLf
        sRet &= "<a href=""photos.htm"">Photos</a>" & vbCrLf
        sRet = sRet & "</div>" & vbCrLf
        sRet = sRet & "<div id=""dropmenu1_c"" class=""dropmenudiv_a"">" & vbCrLf
        sRet &= "<a href=""video_albums.htm"">Albums</a>" & vbCrLf
        sRet &= "<a href=""videos.htm"">Videos</a>" & vbCrLf
        sRet = sRet & "</div>" & vbCrLf
        sRet = sRet & "<div id=""dropmenu1_help"" class=""dropmenudiv_a"">" & vbCrLf
        sRet &= "<a href=""about.htm"">About</a>" & vbCrLf
        ' sBrowserName was upper-cased above, so the cases match the FIREFOX and OPERA names set
        ' in ProcessRequest.
        Select Case sBrowserName
            Case "FIREFOX"
                sRet &= "<a href=""#"" accesskey=""R"" onclick=""location.reload(false); return false;"">Refresh this page [shift-alt-r]</a>" & vbCrLf
            Case "OPERA"
                sRet &= "<a href=""#"" accesskey=""R"" onclick=""location.reload(false); return false;"">Refresh this page [shift-esc] - r</a>" & vbCrLf
            Case Else
                sRet &= "<a href=""#"" accesskey=""R"" onclick=""location.reload(false); return false;"">Refresh this page</a>" & vbCrLf
        End Select
        Select Case sPage.ToUpper
            Case "VIDEODETAIL.HTM"
                sRet &= "<a href=""#"" onclick=""top.helpshowtopic('mediaplayer');"">Media Player - buffering</a>" & vbCrLf
        End Select
        sRet &= "</div>" & vbCrLf
        If sPage = "SONGS.HTM" Then
            sRet = sRet & "<div id=""dropmenu1_songs"" class=""dropmenudiv_a"">" & vbCrLf
            sRet &= "<a href=""#"" onclick=""addalltoplaylist();"">Add all songs on page to playlist</a>" & vbCrLf
            sRet &= "<a href=""#"" onclick=""songsearch();"">Search...</a>" & vbCrLf
            sRet = sRet & "</div>" & vbCrLf
        End If
        sRet &= "<script type=""text/javascript"">" & vbCrLf
        sRet &= "tabdropdown.init(""colortab"", null)" & vbCrLf
        sRet &= "</script>" & vbCrLf

        AddMenu = sRet
    End Function

    ''' <summary>
    ''' Formats one Set-Cookie value as name=value, followed by expires and path when they are
    ''' given. Example: ("platform", "windows", 31536000, "/") gives "platform=windows;
    ''' expires=&lt;now plus 365 days in RFC 1123 form&gt;; path=/". An expiration of 0 or less
    ''' omits expires, which makes it a session cookie.
    ''' </summary>
    Function CreateCookie(ByVal sName As String, ByVal sValue As String, ByVal lExpirationInSeconds As Long, ByVal sPath As String) As String
        Dim dtExpiration As Date
        Dim sRet As String = ""

        dtExpiration = Now().AddSeconds(lExpirationInSeconds)
        sRet = sName & "=" & sValue
        If lExpirationInSeconds > 0 Then
            sRet = sRet & "; expires=" & dtExpiration.ToString("r")
        End If
        If sPath <> "" Then
            sRet = sRet & "; path=" & sPath
        End If

        CreateCookie = sRet
    End Function

End Class
