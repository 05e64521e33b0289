''' <summary>
''' SearchSite: stand-in for the web search site that DoWebSearch (searches.txt) queries for album
''' art, video art and item info links. Usage: SearchSite.exe PORT. On 127.0.0.1:PORT it answers
''' /search?q=WORDS with a result page whose links (/info/...) and pictures (/image/....jpg) are
''' made from the query's words and point back at itself, /image/NAME.jpg with a JPEG drawn with
''' System.Drawing, /info/NAME with a small page, and 404 otherwise.
''' </summary>
Module SearchSite

    Private sBaseURL As String

    Sub Main(ByVal args() As String)
        Dim iPort As Integer = Integer.Parse(args(0))
        sBaseURL = "http://127.0.0.1:" & iPort
        Dim oListener As New TcpListener(IPAddress.Loopback, iPort)
        oListener.Start()
        Console.WriteLine("SearchSite listening on " & sBaseURL)
        While True
            Dim oClient As TcpClient = oListener.AcceptTcpClient()
            Dim thrdClient As New Threading.Thread(Sub() ProcessClient(oClient))
            thrdClient.IsBackground = True
            thrdClient.Start()
        End While
    End Sub

    Private Sub ProcessClient(ByVal oClient As TcpClient)
        Try
            Using oClient
                Dim oStream As NetworkStream = oClient.GetStream()
                Dim oReader As New StreamReader(oStream, Encoding.ASCII)
                Dim aRequest() As String = oReader.ReadLine().Split(" "c)
                While oReader.ReadLine() <> ""
                End While
                Dim sTarget As String = aRequest(1)
                If sTarget.StartsWith("http://") Then sTarget = New Uri(sTarget).PathAndQuery
                Dim sPath As String = sTarget.Split("?"c)(0)
                Dim sQuery As String = If(sTarget.Contains("?"), sTarget.Substring(sTarget.IndexOf("?") + 1), "")
                Console.WriteLine(aRequest(0) & " " & sTarget)

                If sPath = "/search" Then
                    Dim sWords As String = ""
                    For Each sPair As String In sQuery.Split("&"c)
                        If sPair.StartsWith("q=") Then sWords = Uri.UnescapeDataString(sPair.Substring(2).Replace("+", " "))
                    Next
                    SendAnswer(oStream, 200, "text/html", Encoding.UTF8.GetBytes(ResultPage(sWords)))
                ElseIf sPath.StartsWith("/image/") And sPath.EndsWith(".jpg") Then
                    SendAnswer(oStream, 200, "image/jpeg", Picture(Uri.UnescapeDataString(sPath.Substring(7, sPath.Length - 11))))
                ElseIf sPath.StartsWith("/info/") Then
                    Dim sName As String = Net.WebUtility.HtmlEncode(Uri.UnescapeDataString(sPath.Substring(6)).Replace("-", " "))
                    SendAnswer(oStream, 200, "text/html", Encoding.UTF8.GetBytes("<html><body><h1>" & sName & "</h1><p>About " & sName & ".</p></body></html>"))
                Else
                    SendAnswer(oStream, 404, "text/html", Encoding.UTF8.GetBytes("<html><body>Not found</body></html>"))
                End If
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    ' One result for the whole query, then one for each word; the site's own logo comes first.
    Private Function ResultPage(ByVal sWords As String) As String
        Dim aWords() As String = sWords.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim colNames As New List(Of String)
        If aWords.Length > 0 Then colNames.Add(String.Join("-", aWords))
        If aWords.Length > 1 Then colNames.AddRange(aWords)
        Dim sPage As String = "<html><head><title>" & Net.WebUtility.HtmlEncode(sWords) & " - Search</title></head><body>" & vbCrLf
        sPage &= "<img src=""" & sBaseURL & "/image/logo.jpg"" alt=""Search"" />" & vbCrLf
        For Each sName As String In colNames
            Dim sEscaped As String = Uri.EscapeDataString(sName)
            sPage &= "<div class=""result""><a href=""" & sBaseURL & "/info/" & sEscaped & """><img src=""" & sBaseURL & "/image/" & sEscaped & ".jpg"" alt="""" />" & Net.WebUtility.HtmlEncode(sName.Replace("-", " ")) & "</a></div>" & vbCrLf
        Next
        Return sPage & "</body></html>"
    End Function

    ' A 200x200 JPEG: a colour taken from the name, with the name written on it.
    Private Function Picture(ByVal sName As String) As Byte()
        Dim iHash As Integer = 0
        For Each c As Char In sName
            iHash = (iHash * 31 + AscW(c)) And &HFFFFFF
        Next
        Using oBitmap As New Bitmap(200, 200)
            Using oGraphics As Graphics = Graphics.FromImage(oBitmap)
                oGraphics.Clear(Color.FromArgb(255, iHash >> 16 And 255, iHash >> 8 And 255, iHash And 255))
                Try
                    oGraphics.DrawString(sName, New Font(FontFamily.GenericSansSerif, 14), Brushes.White, New RectangleF(8, 8, 184, 184))
                Catch ex As Exception
                End Try
            End Using
            Using oMemory As New MemoryStream
                oBitmap.Save(oMemory, Imaging.ImageFormat.Jpeg)
                Return oMemory.ToArray()
            End Using
        End Using
    End Function

    Private Sub SendAnswer(ByVal oStream As Stream, ByVal iStatus As Integer, ByVal sContentType As String, ByVal bBody() As Byte)
        Dim sHeader As String = "HTTP/1.1 " & iStatus & If(iStatus = 200, " OK", " Not Found") & vbCrLf & "Content-Type: " & sContentType & vbCrLf & "Content-Length: " & bBody.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
        Dim bHeader() As Byte = Encoding.ASCII.GetBytes(sHeader)
        oStream.Write(bHeader, 0, bHeader.Length)
        oStream.Write(bBody, 0, bBody.Length)
        oStream.Flush()
    End Sub

End Module
