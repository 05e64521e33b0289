''' <summary>
''' Stand-in for uutx, the USB-UIRT infrared transmitter's command line tool, which WebServer's
''' button arg runs in Tools\ as: uutx -fremotecodes.txt NAME. An infrared transmitter is a device,
''' so this one sends nothing: it looks NAME up in the code file (lines "NAME CODE") and appends
''' "NAME CODE", the code it would send, to uutx_sent.txt in its working folder. A name that the
''' file does not hold is refused: nothing is recorded and the exit code is 1.
''' </summary>
Module uutx

    Function Main(ByVal sArgs() As String) As Integer
        Dim sCodeFile As String = ""
        Dim sName As String = ""
        For Each sArg As String In sArgs
            If sArg.StartsWith("-f") Then
                sCodeFile = sArg.Substring(2)
            ElseIf sName = "" Then
                sName = sArg
            End If
        Next
        If sCodeFile = "" Or sName = "" Or Not File.Exists(sCodeFile) Then
            Console.Error.WriteLine("usage: uutx -f<codefile> <codename>")
            Return 2
        End If

        For Each sLine As String In File.ReadAllLines(sCodeFile)
            Dim sParts() As String = sLine.Trim.Split(New Char() {" "c, ControlChars.Tab}, 2, StringSplitOptions.RemoveEmptyEntries)
            If sParts.Length = 2 AndAlso sParts(0) = sName Then
                File.AppendAllText("uutx_sent.txt", sName & " " & sParts(1).Trim & Environment.NewLine)
                Return 0
            End If
        Next

        Console.Error.WriteLine("uutx: unknown code name '" & sName & "'")
        Return 1
    End Function

End Module
