''' <summary>
''' Holds application-wide state and helpers: a settings object and media collection created when
''' the module is first used, a log queue filled by LogAdd, flags, Win32 named-pipe declarations,
''' and functions for hashing, file text I/O, XML option lists, size and bitrate formatting, and
''' starting processes. DoWebSearch reads numbered search definitions from searches.txt, fetches
''' each page through GetHTMLFromURL and cuts candidate strings out between start and end markers,
''' then filters them by prefix, exclusion list and RegexMatch. The update path pairs
''' CreateManifestFileName, which names a file by its MD5 and relative folder, with
''' CreateManifestFile, which parses such a name, downloads the file when the local copy's name
''' differs, and recomputes the name to check the download. Most helpers swallow exceptions and
''' report failure as an empty string, an empty or partial list, or False.
''' </summary>
Module GlobalVariables

    Public gsAboutText As String
    Public goCurrentlyProcessingArg As arg

    ''' <summary>
    ''' Win32 named-pipe and file I/O entry points; handles are passed as 32-bit Integer values, and
    ''' the A-suffixed aliases take ANSI strings.
    ''' </summary>
    Public Declare Function CreateNamedPipe Lib "kernel32" Alias "CreateNamedPipeA" (ByVal lpName As String, ByVal dwOpenMode As Integer, ByVal dwPipeMode As Integer, ByVal nMaxInstances As Integer, ByVal nOutBufferSize As Integer, ByVal nInBufferSize As Integer, ByVal nDefaultTimeOut As Integer, ByVal lpSecurityAttributes As IntPtr) As Integer
    Public Declare Function ConnectNamedPipe Lib "kernel32" (ByVal hNamedPipe As Integer, ByVal lpOverlapped As Integer) As Integer
    Public Declare Function DisconnectNamedPipe Lib "kernel32" (ByVal hNamedPipe As Integer) As Integer
    Public Declare Function WriteFile Lib "kernel32" (ByVal hFile As Integer, ByRef lpBuffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer
    Public Declare Function ReadFile Lib "kernel32" (ByVal hFile As Integer, ByRef lpBuffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As Integer) As Integer
    Public Declare Function FlushFileBuffers Lib "kernel32" (ByVal hFile As Integer) As Integer
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Public Declare Function CallNamedPipe Lib "kernel32" Alias "CallNamedPipeA" (ByVal lpNamedPipeName As String, ByRef lpInBuffer As Integer, ByVal nInBufferSize As Integer, ByRef lpOutBuffer As Byte, ByVal nOutBufferSize As Integer, ByRef lpBytesRead As Integer, ByVal nTimeOut As Integer) As Integer

    Public Const FILE_ATTRIBUTE_NORMAL As Short = &H80S
    ''' <summary>
    ''' As a 32-bit Integer, FILE_FLAG_WRITE_THROUGH has its top bit set, so its value is
    ''' -2147483648.
    ''' </summary>
    Public Const FILE_FLAG_NO_BUFFERING As Integer = &H20000000
    Public Const FILE_FLAG_WRITE_THROUGH As Integer = &H80000000
    Public Const PIPE_ACCESS_DUPLEX As Short = &H3S
    Public Const PIPE_READMODE_MESSAGE As Short = &H2S
    Public Const PIPE_TYPE_MESSAGE As Short = &H4S
    Public Const PIPE_WAIT As Short = &H0S
    Public Const INVALID_HANDLE_VALUE As Short = -1
    ''' <summary>
    ''' Declared without a type, so it is an Object; its text becomes part of the update download
    ''' address built in CreateManifestFile.
    ''' </summary>
    Public gsVersion

    ''' <summary>
    ''' Created when the module is first used, so settings.txt is resolved against the current
    ''' directory at that moment, which need not be the startup folder.
    ''' </summary>
    Public oSettings As New Settings(System.IO.Directory.GetCurrentDirectory & "\settings.txt")
    Public oMediaCollection As New MediaCollection

    Public gbKillThisApplication As Boolean = False
    ''' <summary>
    ''' Pending log lines in call order, filled by LogAdd.
    ''' </summary>
    Public garrLogAddQueue As New ArrayList

    Public gcolSessions As New Collection

    Public gbUseLocalMachineCertStore As Boolean = False

    Public gsNowPlayingTitle As String = ""

    Public gbNewerVersionAvailable As Boolean = False

    ''' <summary>
    ''' Builds a new Regex on each call. Returns False both when the text does not match and when
    ''' the pattern fails to parse, because the exception is swallowed and the function value keeps
    ''' its default.
    ''' </summary>
    Public Function RegexMatch(ByVal sText As String, ByVal sRegex As String) As Boolean
        Try
            Dim oRegex As New Text.RegularExpressions.Regex(sRegex)
            If oRegex.IsMatch(sText) Then
                RegexMatch = True
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Appends a fixed suffix to the source, takes its UTF-16 bytes, hashes them with MD5 and
    ''' returns the digest as hex; returns "" if anything throws.
    ''' </summary>
    Public Function CreateHash(ByVal sSource As String) As String
        Dim iC As Long

        Dim oMD5CSP As Security.Cryptography.MD5CryptoServiceProvider
        Dim bHash() As Byte
        Dim oUnicode As System.Text.UnicodeEncoding
        Dim bInput() As Byte

        CreateHash = ""
        Try
            oUnicode = New System.Text.UnicodeEncoding
            bInput = oUnicode.GetBytes(sSource & "ACD74F")

            oMD5CSP = New Security.Cryptography.MD5CryptoServiceProvider()

            bHash = oMD5CSP.ComputeHash(bInput)
            CreateHash = ""
            ' Hex adds no leading zero, so each byte gives one or two digits (10 gives A, 171
            ' gives AB) and the result is 16 to 32 characters long; any stored value compared
            ' against it must use this same form.
            For iC = 0 To bHash.Length - 1
                CreateHash = CreateHash & Hex(bHash(iC))
            Next

            oMD5CSP.Clear()
            oMD5CSP = Nothing
            oUnicode = Nothing
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Pairs vTexts(i) with vValues(i) as option elements, so vValues needs at least as many
    ''' entries as vTexts. Nothing entries are replaced with "" inside the caller's own lists.
    ''' Values pass through RemoveNonPrintable; texts are not escaped. Example: ("A", "1") gives
    ''' &lt;option value='1'&gt;A&lt;/option&gt;.
    ''' </summary>
    Public Function optionArrayToXML(ByVal vTexts As ArrayList, ByVal vValues As ArrayList) As String
        Dim iC As Long

        optionArrayToXML = ""

        For iC = 0 To vTexts.Count - 1
            If vValues(iC) = Nothing Then
                vValues(iC) = ""
            End If
            If vTexts(iC) = Nothing Then
                vTexts(iC) = ""
            End If
            optionArrayToXML = optionArrayToXML & "<option value='" & RemoveNonPrintable(vValues(iC).ToString) & "'>" & vTexts(iC).ToString & "</option>"
        Next
        ' Every double quote, in texts as well as values, becomes a single quote; e.g. a text of
        ' 5" Screen becomes 5' Screen.
        optionArrayToXML = optionArrayToXML.Replace("""", "'")
    End Function


    ''' <summary>
    ''' Replaces each control character (codes 0 to 31, including tab, CR and LF) with a space, then
    ''' trims both ends; e.g. "a", tab, "b", CR, LF becomes "a b".
    ''' </summary>
    Public Function RemoveNonPrintable(ByVal sText As String) As String
        Dim iC As Long
        For iC = 0 To 31
            If 0 < InStr(sText, Chr(iC)) Then
                sText = sText.Replace(Chr(iC), " ")
            End If
        Next
        Return sText.Trim()
    End Function

    ''' <summary>
    ''' Reverse of optionArrayToXML: clears both lists and refills them from the string. On a parse
    ''' error the loop stops, and the lists keep only the options read before it.
    ''' </summary>
    Public Sub optionXMLToArray(ByVal sXML As String, ByRef vTexts As ArrayList, ByRef vValues As ArrayList)
        Dim iC As Long
        Dim aOptions() As String
        vTexts.Clear()
        vValues.Clear()
        sXML = sXML.Trim()
        Try
            aOptions = Split(sXML, "</option>", , CompareMethod.Text)
            ' Length - 2 skips the piece after the last closing tag. For <option value='5'>Five,
            ' splitting on > gives <option value='5' and Five; splitting the first at its first =
            ' leaves '5', whose outer quotes Substring strips. The text ends at its first >.
            For iC = 0 To aOptions.Length - 2
                Dim aTemp As String() = aOptions(iC).Split(">")
                Dim aTemp2 As String() = aTemp(0).Split("=".ToCharArray(), 2)
                Dim sValue As String = aTemp2(1)
                sValue = sValue.Trim()
                sValue = sValue.Substring(1, sValue.Length - 2)
                Dim sText As String = aTemp(1)
                sText = sText.Trim()
                vTexts.Add(sText)
                vValues.Add(sValue)
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Escapes &amp;, double quote, &lt; and &gt;, but leaves apostrophes alone, unlike EncodeXML.
    ''' &amp; is replaced first so the ampersands of the new entities are not escaped again.
    ''' </summary>
    Public Function EncodeXMLForXspfPlayer(ByVal sTemp As String) As String
        sTemp = sTemp.Replace("&", "&amp;")
        sTemp = sTemp.Replace("""", "&quot;")
        sTemp = sTemp.Replace("<", "&lt;")
        sTemp = sTemp.Replace(">", "&gt;")
        Return sTemp
    End Function

    ''' <summary>
    ''' Also escapes apostrophes, with &amp; first for the same reason; e.g. a&lt;b &amp; 'c'
    ''' becomes a&amp;lt;b &amp;amp; &amp;apos;c&amp;apos;.
    ''' </summary>
    Public Function EncodeXML(ByVal sTemp As String) As String
        sTemp = sTemp.Replace("&", "&amp;")
        sTemp = sTemp.Replace("""", "&quot;")
        sTemp = sTemp.Replace("'", "&apos;")
        sTemp = sTemp.Replace("<", "&lt;")
        sTemp = sTemp.Replace(">", "&gt;")
        Return sTemp
    End Function

    ''' <summary>
    ''' The file is deleted first because FileMode.CreateNew throws if the file still exists. A
    ''' failed delete is ignored and then shows up as False from the write. StreamWriter writes
    ''' UTF-8.
    ''' </summary>
    Public Function SaveFile(ByVal sFilespec As String, ByVal sText As String) As Boolean
        Dim bRetVal As Boolean = True
        Try
            Kill(sFilespec)
        Catch ex As Exception

        End Try
        Try
            Dim oFileStream As New IO.FileStream(sFilespec, IO.FileMode.CreateNew, IO.FileAccess.Write)
            Dim oStreamWriter As New IO.StreamWriter(oFileStream)
            oStreamWriter.Write(sText)
            oStreamWriter.Close()
            oFileStream.Close()
        Catch ex As Exception
            bRetVal = False
        End Try
        Return bRetVal
    End Function


    ''' <summary>
    ''' Returns the whole file, or "" when it cannot be opened or read, so a missing file and an
    ''' empty file look the same; GetTextFile below behaves identically.
    ''' </summary>
    Public Function ReadFile(ByVal sFilespec As String) As String
        Dim sRetVal As String = ""
        Try
            Dim oFileStream As New IO.FileStream(sFilespec, IO.FileMode.Open, IO.FileAccess.Read)
            Dim oFileReader As New IO.StreamReader(oFileStream)
            sRetVal = oFileReader.ReadToEnd()
            oFileReader.Close()
            oFileStream.Close()
        Catch ex As Exception

        End Try
        Return sRetVal
    End Function


    Public Function GetTextFile(ByVal sFilename As String) As String
        Dim sRetVal As String = ""
        Try
            Dim oFileStream As New System.IO.FileStream(sFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Dim oFileReader As New System.IO.StreamReader(oFileStream)
            sRetVal = oFileReader.ReadToEnd()
            oFileReader.Close()
            oFileStream.Close()
        Catch ex As Exception

        End Try
        Return sRetVal
    End Function

    ''' <summary>
    ''' Reads lines while Peek reports more data; on an error it returns the lines gathered before
    ''' it.
    ''' </summary>
    Public Function GetTextFileLines(ByVal sFilename As String) As ArrayList
        Dim arrRetVal As New ArrayList
        Try
            Dim oFileStream As New System.IO.FileStream(sFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Dim oFileReader As New System.IO.StreamReader(oFileStream)
            While oFileReader.Peek >= 0
                arrRetVal.Add(oFileReader.ReadLine)
            End While
            oFileReader.Close()
            oFileStream.Close()
        Catch ex As Exception

        End Try
        Return arrRetVal
    End Function

    ''' <summary>
    ''' Tries the numbered search definitions for sSearchType from searches.txt in order (keys such
    ''' as COVER_1 and COVER_RESULTS_PARSE_START_1, then COVER_2) and returns the candidates from
    ''' the first definition that yields any accepted candidate. It stops with what it has when a
    ''' definition's URL is empty or an exception escapes, so an empty list means nothing matched.
    ''' </summary>
    Public Function DoWebSearch(ByVal sSearchType As String, ByRef oMediaItem As MediaItem) As ArrayList

        Dim arrRetVal As New ArrayList
        Dim iItem As Long = 0
        Dim bGoodMatchFound As Boolean = False
        Dim bAbort As Boolean = False
        Dim oSearches As New Settings(System.IO.Directory.GetCurrentDirectory() & "\searches.txt")
        Dim sRawURL As String = ""
        Dim sExcludeIfContains As String = ""
        Dim oGetHTMLFromURL As New GetHTMLFromURL
        Dim sSearchStartParse As String = ""
        Dim sSearchEndParse As String = ""
        Dim bStartIsOK As Boolean = False
        Dim sResultsStartWith As String = ""
        Dim sResultsMatchRegex As String = ""
        Dim sCandidate As String

        Try
            oSearches.LoadSettings()

            Do
                iItem = iItem + 1
                sRawURL = oSearches.GetSettings(sSearchType & "_" & iItem).ToString()
                sSearchStartParse = oSearches.GetSettings(sSearchType & "_RESULTS_PARSE_START_" & iItem)
                sSearchEndParse = oSearches.GetSettings(sSearchType & "_RESULTS_PARSE_END_" & iItem)
                sResultsStartWith = oSearches.GetSettings(sSearchType & "_RESULTS_STARTS_WITH_" & iItem)
                sResultsMatchRegex = oSearches.GetSettings(sSearchType & "_RESULTS_REGEX_" & iItem)
                ' The inclusive flags re-attach the start or end marker to each candidate; only a
                ' setting equal to 1 turns them on.
                Dim bStartInclusive As Boolean = (oSearches.GetSettings(sSearchType & "_START_PARSE_INCLUSIVE_" & iItem) = 1)
                Dim bEndInclusive As Boolean = (oSearches.GetSettings(sSearchType & "_END_PARSE_INCLUSIVE_" & iItem) = 1)

                sExcludeIfContains = oSearches.GetSettings(sSearchType & "_RESULTS_EXCLUDE_IF_CONTAINS_" & iItem)
                ' Exclusion substrings are separated by <DELIM>; blank pieces are skipped when
                ' filtering.
                Dim aExcludeIfContains() As String = Split(sExcludeIfContains, "<DELIM>")

                ' Placeholders are replaced with URL-encoded media fields, so a Title of Hey Jude
                ' becomes Hey+Jude. An empty URL marks the end of the numbered definitions.
                If sRawURL <> "" Then
                    sRawURL = sRawURL.Replace("<ALBUM>", System.Web.HttpUtility.UrlEncode(oMediaItem.Album))
                    sRawURL = sRawURL.Replace("<ARTIST>", System.Web.HttpUtility.UrlEncode(oMediaItem.Artist))
                    sRawURL = sRawURL.Replace("<GENRE>", System.Web.HttpUtility.UrlEncode(oMediaItem.Genre))
                    sRawURL = sRawURL.Replace("<TITLE>", System.Web.HttpUtility.UrlEncode(oMediaItem.Title))
                    sRawURL = sRawURL.Replace("<YEAR>", System.Web.HttpUtility.UrlEncode(oMediaItem.Year))
                Else
                    bAbort = True
                    Exit Do
                End If

                Dim sHTMLSource As String = oGetHTMLFromURL.GetURL(sRawURL, 5000, 1, 1000)

                bStartIsOK = False
                ' True when the end-marker text occurs within the start-marker text, or when the
                ' end marker is empty and the start marker is not. This decides which marker
                ' splits the page first.
                If InStr(sSearchStartParse, sSearchEndParse, CompareMethod.Text) > 0 Then
                    bStartIsOK = True
                End If

                Dim aSections() As String
                Dim lStartIndex As Long
                ' Splitting on the start marker: piece 0 is the text before the first marker and
                ' is skipped, and the candidate is each later piece up to the end marker.
                ' Otherwise the page is split on the end marker from piece 0, and the candidate is
                ' the part of each piece after the start marker.
                If bStartIsOK = True Then
                    aSections = Split(sHTMLSource, sSearchStartParse, , CompareMethod.Text)
                    lStartIndex = 1
                Else
                    aSections = Split(sHTMLSource, sSearchEndParse, , CompareMethod.Text)
                    lStartIndex = 0
                End If

                Dim iSubItem As Long
                For iSubItem = lStartIndex To aSections.Length - 1
                    Dim aSectionParts() As String
                    If bStartIsOK = True Then
                        aSectionParts = Split(aSections(iSubItem), sSearchEndParse, , CompareMethod.Text)
                    Else
                        aSectionParts = Split(aSections(iSubItem), sSearchStartParse, , CompareMethod.Text)
                    End If
                    Try
                        sCandidate = ""
                        If bStartIsOK = True Then
                            Try
                                sCandidate = aSectionParts(0)
                            Catch ex As Exception

                            End Try
                        Else
                            ' With an empty end marker the first part is taken. An index past the
                            ' end leaves the candidate empty instead of skipping the section.
                            If sSearchEndParse = "" Then
                                Try
                                    sCandidate = aSectionParts(0)
                                Catch ex As Exception

                                End Try
                            Else
                                Try
                                    sCandidate = aSectionParts(1)
                                Catch ex As Exception

                                End Try
                            End If
                        End If

                        sCandidate = sCandidate.Trim()

                        If bStartInclusive = True Then
                            sCandidate = sSearchStartParse & sCandidate
                        End If

                        If bEndInclusive = True Then
                            sCandidate = sCandidate & sSearchEndParse
                        End If

                        Dim bAccepted As Boolean = True

                        If sResultsStartWith <> "" Then
                            Dim lPos As Long = InStr(sCandidate.ToLower, sResultsStartWith.ToLower, CompareMethod.Text)
                            If lPos > 0 Then
                                sCandidate = sCandidate.Substring(lPos - 1)
                            End If
                            If Not sCandidate.ToLower.StartsWith(sResultsStartWith.ToLower) Then
                                bAccepted = False
                            End If
                        End If

                        ' A candidate containing any listed substring, ignoring case, is rejected.
                        For Each sPattern As String In aExcludeIfContains
                            sPattern = sPattern.Trim()
                            If Not sPattern = "" Then
                                If InStr(sCandidate.ToLower, sPattern.ToLower) > 0 Then
                                    bAccepted = False
                                End If
                            End If
                        Next

                        ' The pattern must match somewhere in the candidate. Matching is
                        ' case-sensitive unless the pattern says otherwise, and an invalid pattern
                        ' rejects every candidate.
                        If Not sResultsMatchRegex = "" Then
                            If Not RegexMatch(sCandidate, sResultsMatchRegex) Then
                                bAccepted = False
                            End If
                        End If

                        ' All accepted candidates from this definition are kept. One acceptance
                        ' ends the outer loop once this page is finished, so later definitions are
                        ' not fetched.
                        If bAccepted Then

                            arrRetVal.Add(sCandidate)
                            bGoodMatchFound = True
                        End If

                    Catch ex As Exception

                    End Try
                Next
            Loop Until bGoodMatchFound Or bAbort
        Catch ex As Exception

        End Try
        Return arrRetVal
    End Function

    ''' <summary>
    ''' Runs a program and blocks the calling thread until it exits. Any failure, including a
    ''' missing program, is swallowed with no sign to the caller. A trailing backslash on the
    ''' working directory is removed first.
    ''' </summary>
    Public Sub ShellandWait(ByVal sWorkingDirectory As String, ByVal sProgram As String, ByVal sArgs As String, ByVal bHidden As Boolean)
        Try
            Dim oProcess As New Process

            oProcess.StartInfo.WorkingDirectory = sWorkingDirectory.TrimEnd("\"c)
            oProcess.StartInfo.FileName = sProgram
            oProcess.StartInfo.Arguments = sArgs
            If bHidden Then
                oProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                oProcess.StartInfo.CreateNoWindow = True
            Else
                oProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            End If
            oProcess.Start()
            oProcess.WaitForExit()
            oProcess.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts the program and returns its Process without waiting. Hidden wins over minimized.
    ''' Priority is raised only after Start, once the process exists. On any exception the function
    ''' falls off its end and returns Nothing.
    ''' </summary>
    Public Function Shell(ByVal sWorkingDirectory As String, ByVal sProgram As String, ByVal sArgs As String, ByVal bHidden As Boolean, ByVal bBoostPriority As Boolean, ByVal bMinimized As Boolean) As Process
        Try
            Dim oProcess As New Process

            oProcess.StartInfo.WorkingDirectory = sWorkingDirectory.TrimEnd("\"c)
            oProcess.StartInfo.FileName = sProgram
            oProcess.StartInfo.Arguments = sArgs
            If bHidden Then
                oProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                oProcess.StartInfo.CreateNoWindow = True
            ElseIf bMinimized Then
                oProcess.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
            Else
                oProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            End If
            oProcess.Start()
            If bBoostPriority Then
                oProcess.PriorityClass = ProcessPriorityClass.AboveNormal
            End If
            Return oProcess
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Looks up sConfig in the commands text file under Tools in the startup folder, where each
    ''' line is a name, a space and its arguments. Returns the arguments of the first line whose
    ''' trimmed text starts with that name and a space, or "" when none does. File errors are not
    ''' caught and reach the caller.
    ''' </summary>
    Public Function GetVLCArgs(ByVal sConfig As String) As String
        Dim sRetVal As String = ""
        Dim oFileStream As New IO.FileStream(Application.StartupPath & "\Tools\vlccommands.txt", IO.FileMode.Open, IO.FileAccess.Read)
        Dim oFileReader As New IO.StreamReader(oFileStream)
        Dim sText As String = oFileReader.ReadToEnd()
        oFileReader.Close()
        oFileStream.Close()
        ' Splitting on CR alone leaves each later line starting with LF; Trim removes it both for
        ' the prefix test and from the result. Replace removes every occurrence of the name and
        ' space, not only the leading one; e.g. the line fast -x 1 with sConfig fast gives -x 1.
        Dim aLines() As String = sText.Split(Chr(13))
        Dim iC As Long
        For iC = 0 To aLines.Length - 1
            sText = aLines(iC)
            If InStr(sText.Trim(), sConfig & " ") = 1 Then
                sText = sText.Replace(sConfig & " ", "")
                sRetVal = sText.Trim()
                Exit For
            End If
        Next

        Return sRetVal
    End Function


    ''' <summary>
    ''' Steps by 1024: 1536 gives 1.50 KB and 5242880 gives 5.00 MB; zero or negative gives 0 Bytes.
    ''' Format uses the current culture's decimal separator.
    ''' </summary>
    Public Function ConvertBytesToString(ByVal Bytes As Long) As String

        If Bytes >= 1073741824 Then
            Return Format(Bytes / 1024 / 1024 / 1024, "#0.00") & " GB"
        ElseIf Bytes >= 1048576 Then
            Return Format(Bytes / 1024 / 1024, "#0.00") & " MB"
        ElseIf Bytes >= 1024 Then
            Return Format(Bytes / 1024, "#0.00") & " KB"
        ElseIf Bytes > 0 And Bytes < 1024 Then
            Return Fix(Bytes) & " Bytes"
        Else
            Return "0 Bytes"
        End If

    End Function

    ''' <summary>
    ''' Uses the same 1024-based thresholds as ConvertBytesToString, so 128000 gives 125.00 kbit/s;
    ''' zero or negative returns "" rather than 0 bit/s.
    ''' </summary>
    Public Function ConvertBitrateToString(ByVal Bitrate As Long) As String

        If Bitrate >= 1073741824 Then
            Return Format(Bitrate / 1024 / 1024 / 1024, "#0.00") & " Gbit/s"
        ElseIf Bitrate >= 1048576 Then
            Return Format(Bitrate / 1024 / 1024, "#0.00") & " Mbit/s"
        ElseIf Bitrate >= 1024 Then
            Return Format(Bitrate / 1024, "#0.00") & " kbit/s"
        ElseIf Bitrate > 0 And Bitrate < 1024 Then
            Return Fix(Bitrate) & " bit/s"
        Else
            Return ""
        End If


    End Function

    ''' <summary>
    ''' Compares the stored checksum with CreateHash of the stored user name plus a fixed phrase, so
    ''' both settings must be written with that same formula. The Boolean result is converted to the
    ''' String return type, so callers get True or False as text; a missing setting or an error
    ''' gives False.
    ''' </summary>
    Public Function CheckRegisteredUser() As String
        Dim bRegistered As Boolean = False
        Try
            Dim sRegisteredUser As String = ""
            Dim sRegisteredUserChecksum As String = ""
            sRegisteredUser = oSettings.GetSettings("REGISTEREDUSER")
            sRegisteredUserChecksum = oSettings.GetSettings("REGISTEREDUSERCHECKSUM")
            If CreateHash(sRegisteredUser & "Enter video type extension") = sRegisteredUserChecksum Then
                bRegistered = True
            End If

        Catch ex As Exception

        End Try
        Return bRegistered
    End Function

    Public Sub LogAdd(ByVal sText As String)
        garrLogAddQueue.Add(sText)
    End Sub

    ''' <summary>
    ''' Replaces each of the nine characters &lt; &gt; " ? * \ / | : with an underscore, e.g.
    ''' a:b?.txt becomes a_b_.txt; all other characters are kept.
    ''' </summary>
    Public Function GetSafeFileName(ByVal Filename As String) As String
        Dim replaceChar As Char = "_"
        Filename = Filename.Replace("<", replaceChar)
        Filename = Filename.Replace(">", replaceChar)
        Filename = Filename.Replace("""", replaceChar)
        Filename = Filename.Replace("?", replaceChar)
        Filename = Filename.Replace("*", replaceChar)
        Filename = Filename.Replace("\", replaceChar)
        Filename = Filename.Replace("/", replaceChar)
        Filename = Filename.Replace("|", replaceChar)
        Filename = Filename.Replace(":", replaceChar)
        GetSafeFileName = Filename
    End Function

    ''' <summary>
    ''' Builds a manifest name of the form hash^path^name.bin. The hash is the MD5 of the file's
    ''' bytes in CreateHash's unpadded hex form, and the path is the folder with the
    ''' current-directory text removed and each backslash turned into ~. With current directory
    ''' C:\App, C:\App\Tools\x.dll gives HASH^~Tools^x.dll.bin and C:\App\x.dll gives
    ''' HASH^^x.dll.bin. Returns "" if the file is missing or anything fails.
    ''' </summary>
    Public Function CreateManifestFileName(ByVal sSourceFileSpec As String) As String
        Dim iC As Long

        Dim oFileInfo As System.IO.FileInfo
        Dim oFileStream As System.IO.FileStream = Nothing
        Dim oBinaryReader As System.IO.BinaryReader = Nothing
        Dim bData() As Byte
        Dim oMD5CSP As Security.Cryptography.MD5CryptoServiceProvider
        Dim bHash() As Byte
        Dim sFileHash As String = ""
        Dim sPath As String = ""
        Dim sResult As String = ""

        Try
            oFileInfo = New System.IO.FileInfo(sSourceFileSpec)
            If oFileInfo.Exists Then
                oFileStream = New System.IO.FileStream(sSourceFileSpec, IO.FileMode.Open, IO.FileAccess.Read)
                oBinaryReader = New System.IO.BinaryReader(oFileStream)
                ' The whole file is read into memory before hashing.
                bData = oBinaryReader.ReadBytes(oFileStream.Length)
                oBinaryReader.Close()
                oFileStream.Close()
                oMD5CSP = New Security.Cryptography.MD5CryptoServiceProvider()
                bHash = oMD5CSP.ComputeHash(bData)
                sFileHash = ""
                For iC = 0 To bHash.Length - 1
                    sFileHash = sFileHash & Hex(bHash(iC))
                Next
                oMD5CSP.Clear()
                oMD5CSP = Nothing
                sPath = oFileInfo.Directory.ToString()
                ' Replace removes the current-directory text wherever it appears. The leading
                ' backslash it leaves becomes the leading ~ that CreateManifestFile turns back
                ' into a separator when it appends the path to the current directory.
                sPath = sPath.Replace(System.IO.Directory.GetCurrentDirectory(), "")
                sResult = sFileHash & "^" & sPath.Replace("\", "~") & "^" & oFileInfo.Name & ".bin"
            Else
                CreateManifestFileName = ""
                Exit Function
            End If
            oFileInfo = Nothing
        Catch ex As Exception
            Try
                oBinaryReader.Close()
                oFileStream.Close()
                oFileInfo = Nothing
            Catch ex2 As Exception
            End Try
            CreateManifestFileName = ""
            Exit Function
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Brings one local file in line with a name made by CreateManifestFileName. Returns False only
    ''' for a name not ending in .bin, a target outside the current directory, or an exception; a
    ''' failed or corrupt download still returns True and is reported only through LogAdd.
    ''' </summary>
    Public Function CreateManifestFile(ByVal sManifestFilespec As String) As Boolean
        Dim bRetVal As Boolean = True
        Dim oFileInfo As System.IO.FileInfo
        Dim oFileStream As System.IO.FileStream
        Dim arrManifestParts() As String
        Dim oGetHTMLFromURL As New GetHTMLFromURL
        Dim sFilename As String = ""
        Dim sPath As String = ""
        Dim bData() As Byte = Nothing

        Try
            ' Part 1 is the ~-encoded folder and part 2 is the file name with .bin. The hash in
            ' part 0 is checked only by recomputing the whole name after writing.
            arrManifestParts = sManifestFilespec.Split("^")
            sPath = arrManifestParts(1)
            sPath = sPath.Replace("~", "\")
            sFilename = arrManifestParts(2)
            If sFilename.ToLower().EndsWith(".bin") Then
                sFilename = sFilename.Substring(0, sFilename.Length - 4)
                ' GetFullPath resolves .. segments, so a folder part that climbs above the current
                ' directory is refused. The trailing separator stops a sibling folder that shares
                ' the same prefix from passing.
                Dim sBaseDir As String = System.IO.Path.GetFullPath(System.IO.Directory.GetCurrentDirectory()).TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
                Dim sTargetFile As String = System.IO.Path.GetFullPath(System.IO.Directory.GetCurrentDirectory() & sPath & "\" & sFilename)
                If Not sTargetFile.StartsWith(sBaseDir, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
                oFileInfo = New System.IO.FileInfo(System.IO.Directory.GetCurrentDirectory() & sPath & "\" & sFilename)
                If oFileInfo.Exists Then
                    Dim sLocalManifest As String = ""
                    sLocalManifest = CreateManifestFileName(System.IO.Directory.GetCurrentDirectory() & sPath & "\" & sFilename)
                    ' Equal names mean the same content hash, folder and file name, so no download
                    ' is needed.
                    If sLocalManifest = sManifestFilespec Then
                        'everything matches, just leave this file alone!
                    Else
                        'local file exists and a newer version is available, this may need to be downloaded
                        'delete old backup, if exists, but don't error if it doesn't.
                        LogAdd("Newer version exists, downloading: " & sPath & "\" & sFilename)
                        ' Any old .bak is deleted, then the current file is copied to .bak so it
                        ' can be restored if the downloaded bytes do not reproduce the manifest
                        ' name.
                        Try
                            Kill(System.IO.Directory.GetCurrentDirectory() & sPath & "\" & sFilename & ".bak")
                        Catch ex As Exception
                        End Try
                        'create a backup of the current file
                        Try
                            System.IO.File.Copy(System.IO.Directory.GetCurrentDirectory() & sPath & "\" & sFilename, System.IO.Directory.GetCurrentDirectory() & sPath & "\" & sFilename & ".bak", True)
                        Catch ex As Exception
                        End Try
                        ' The download address combines gsVersion with the full manifest name, and
                        ' bData is used only when GetBinaryURL returns True. On False the old file
                        ' stays in place beside its .bak copy.
                        If oGetHTMLFromURL.GetBinaryURL("http://updates.example/clientresources/version" & gsVersion & "/download/" & sManifestFilespec, 60000, 2, 15000, bData) Then
                            oFileStream = New System.IO.FileStream(System.IO.Directory.GetCurrentDirectory() & sPath & "\" & sFilename, IO.FileMode.Create, IO.FileAccess.Write)
                            oFileStream.Write(bData, 0, bData.Length)
                            oFileStream.Flush()
                            oFileStream.Close()
                            oFileStream = Nothing
                            sLocalManifest = ""
                            ' Recomputing the name from the written file checks hash, folder and
                            ' file name in one comparison.
                            sLocalManifest = CreateManifestFileName(System.IO.Directory.GetCurrentDirectory() & sPath & "\" & sFilename)
                            If sLocalManifest = sManifestFilespec Then
                                LogAdd("Download OK: " & sPath & "\" & sFilename)
                            Else
                                LogAdd("Download corrupt, deleting: " & sPath & "\" & sFilename)
                                Try
                                    Kill(System.IO.Directory.GetCurrentDirectory() & sPath & "\" & sFilename)
                                Catch ex As Exception
                                End Try
                                'restore backup
                                LogAdd("Restoring backup: " & sPath & "\" & sFilename)
                                Try
                                    System.IO.File.Copy(System.IO.Directory.GetCurrentDirectory() & sPath & "\" & sFilename & ".bak", System.IO.Directory.GetCurrentDirectory() & sPath & "\" & sFilename, True)
                                Catch ex As Exception
                                End Try
                            End If
                        End If

                    End If
                Else
                    ' With no local copy the file is downloaded and checked the same way, but on a
                    ' mismatch it is only deleted, since there is no backup to restore.
                    If oGetHTMLFromURL.GetBinaryURL("http://updates.example/clientresources/version" & gsVersion & "/download/" & sManifestFilespec, 60000, 2, 15000, bData) Then
                        oFileStream = New System.IO.FileStream(System.IO.Directory.GetCurrentDirectory() & sPath & "\" & sFilename, IO.FileMode.Create, IO.FileAccess.Write)
                        oFileStream.Write(bData, 0, bData.Length)
                        oFileStream.Flush()
                        oFileStream.Close()
                        oFileStream = Nothing
                        Dim sLocalManifest As String = ""
                        sLocalManifest = CreateManifestFileName(System.IO.Directory.GetCurrentDirectory() & sPath & "\" & sFilename)
                        If sLocalManifest = sManifestFilespec Then
                            LogAdd("Download OK: " & sPath & "\" & sFilename)
                        Else
                            LogAdd("Download corrupt, deleting: " & sPath & "\" & sFilename)
                            Try
                                Kill(System.IO.Directory.GetCurrentDirectory() & sPath & "\" & sFilename)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            bRetVal = False
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Recursively collects the full paths of folders whose name contains sSearchString, ignoring
    ''' case. A matching folder is added but not searched inside; a non-matching one is searched
    ''' inside only when bCheckSubDirectories is set. Results build up in the caller's list, so with
    ''' bFindMultiple False a non-empty list on entry returns at once.
    ''' </summary>
    Public Sub FindDirectoryByName(ByVal path As String, ByVal sSearchString As String, ByVal bFindMultiple As Boolean, ByVal bCheckSubDirectories As Boolean, ByRef alRetDirectories As ArrayList)
        Dim folder As New System.IO.DirectoryInfo(path)
        ' An exception such as an unreadable folder silently ends the scan at this level; paths
        ' already added stay in the list.
        Try
            For Each subfolder As System.IO.DirectoryInfo In folder.GetDirectories()
                ' Checked at the top of each pass so that a match found by a recursive call also
                ' stops the loops of its callers.
                If Not bFindMultiple AndAlso alRetDirectories.Count >= 1 Then Exit Sub
                If InStr(subfolder.Name.ToLower, sSearchString.ToLower) > 0 Then
                    alRetDirectories.Add(subfolder.FullName)
                    If bFindMultiple = False Then
                        If alRetDirectories.Count >= 1 Then
                            Exit Sub
                        End If
                    End If
                Else
                    If bCheckSubDirectories Then
                        FindDirectoryByName(subfolder.FullName, sSearchString, bFindMultiple, bCheckSubDirectories, alRetDirectories)
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

End Module
