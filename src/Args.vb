''' <summary>
''' The queue of args that HTTPSession takes from requests and WebServer.ProcessArgs runs in turn.
''' </summary>
Module Args
    Public colArgsQueue As New Collection
End Module

''' <summary>
''' One queued arg ("name=value") and the address of the client that sent it.
''' </summary>
Public Class arg
    Public sArg As String = ""
    Public sClientIPAddress As String = ""

    Public Sub New(ByVal sArg As String, ByVal sClientIPAddress As String)
        Me.sArg = sArg
        Me.sClientIPAddress = sClientIPAddress
    End Sub
End Class
