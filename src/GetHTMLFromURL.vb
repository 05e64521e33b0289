Imports System.Net
Imports System.IO

''' <summary>
''' Fetches a URL through System.Net's web request (so the machine's proxy setting applies), trying
''' up to lTries times with lWaitBetweenTries ms between tries.
''' </summary>
Public Class GetHTMLFromURL

    Public Function GetURL(ByVal sURL As String, ByVal lTimeout As Long, ByVal lTries As Long, ByVal lWaitBetweenTries As Long) As String
        Dim bData() As Byte = Nothing
        If GetBinaryURL(sURL, lTimeout, lTries, lWaitBetweenTries, bData) Then
            Return System.Text.Encoding.UTF8.GetString(bData)
        End If
        Return ""
    End Function

    Public Function GetBinaryURL(ByVal sURL As String, ByVal lTimeout As Long, ByVal lTries As Long, ByVal lWaitBetweenTries As Long, ByRef bData() As Byte) As Boolean
        Dim lTry As Long
        For lTry = 1 To lTries
            Try
                Dim oRequest As HttpWebRequest = CType(WebRequest.Create(sURL.Trim), HttpWebRequest)
                oRequest.Timeout = lTimeout
                oRequest.ReadWriteTimeout = lTimeout
                Using oResponse As WebResponse = oRequest.GetResponse()
                    Using oStream As Stream = oResponse.GetResponseStream()
                        Dim oMemory As New MemoryStream
                        oStream.CopyTo(oMemory)
                        bData = oMemory.ToArray()
                    End Using
                End Using
                Return True
            Catch ex As Exception
                If lTry < lTries Then Threading.Thread.Sleep(lWaitBetweenTries)
            End Try
        Next
        Return False
    End Function

    Public Function GetJPEGURL(ByVal sURL As String, ByVal lTimeout As Long, ByVal lTries As Long, ByVal lWaitBetweenTries As Long, ByRef oImg As Image) As Boolean
        Dim bData() As Byte = Nothing
        If GetBinaryURL(sURL, lTimeout, lTries, lWaitBetweenTries, bData) Then
            Try
                oImg = New Bitmap(New MemoryStream(bData))
                Return True
            Catch ex As Exception
            End Try
        End If
        Return False
    End Function
End Class
