' Keeps string settings in a Hashtable and persists them to one file as "key:value" lines.
' SaveSettings deletes the file and rewrites every entry under the table's lock. LoadSettings
' replaces the table with the file's contents, splitting each line at its first colon, and
' GetSettings returns an empty string for a missing key.
Imports System.IO

Friend Class Settings

    ''' <summary>
    ''' Settings loaded from the file
    ''' </summary>
    ''' <remarks></remarks>
    Public htSettings As New Hashtable

    Private bDirty As Boolean
    Private sFilename As String

    Public Sub New(ByVal sFilename As String)
        Me.sFilename = sFilename
    End Sub

    Public Sub AddSettings(ByVal sKey As String, ByVal sValue As String)
        htSettings(sKey) = sValue
        bDirty = True
    End Sub


    Public Function GetSettings(ByVal sKey As String) As String
        Dim sValue As String = ""

        Try
            sValue = htSettings(sKey)
        Catch ex As Exception

        End Try

        ' A missing key yields Nothing, which is turned into an empty string.
        If sValue = Nothing Then
            sValue = ""
        End If

        Return sValue
    End Function

    Public Sub SaveSettings()
        Dim sKey As String = ""

        Try
            ' Errors such as a missing file are ignored; the old file must be gone because
            ' CreateNew throws if it exists.
            Kill(sFilename)
        Catch ex As Exception

        End Try

        Dim fsCurrent As FileStream
        Dim sw As StreamWriter

        fsCurrent = New FileStream(sFilename, FileMode.CreateNew, FileAccess.Write)
        sw = New StreamWriter(fsCurrent)

        SyncLock htSettings.SyncRoot
            For Each sKey In htSettings.Keys
                ' Keys must contain no colon and neither part a line break, or LoadSettings splits
                ' the line differently.
                sw.WriteLine(sKey & ":" & htSettings(sKey))
            Next
        End SyncLock
        sw.Close()

        fsCurrent.Close()
    End Sub

    Public Sub LoadSettings()
        Dim sLine As String = ""
        Dim lLocation As Long
        Dim sKey As String
        Dim sValue As String
        Dim fs As FileStream
        Dim sr As StreamReader

        Try
            fs = New FileStream(sFilename, FileMode.Open, FileAccess.Read)
            sr = New StreamReader(fs)

            SyncLock htSettings.SyncRoot
                ' Cleared only after the file opened, so a missing file leaves the current
                ' settings in place; any other error is swallowed too.
                htSettings.Clear()

                While sr.Peek >= 0
                    sKey = ""
                    sValue = ""

                    sLine = sr.ReadLine
                    ' InStr is 1-based, so "port:80:x" gives 5, key "port" and value "80:x"; lines
                    ' without a colon or with an empty key are skipped.
                    lLocation = InStr(sLine, ":")

                    If lLocation > 0 Then
                        sKey = sLine.Substring(0, lLocation - 1)
                        sValue = sLine.Substring(lLocation)

                        If sKey <> "" Then
                            htSettings(sKey) = sValue
                        End If
                    End If
                End While
            End SyncLock

            sr.Close()
            fs.Close()
        Catch ex As Exception

        End Try
    End Sub
End Class
