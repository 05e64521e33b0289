''' <summary>
''' Holds one port mapping record: remote host, ports, protocol, client, state, description, lease.
''' </summary>
Public Class UPnPPortMapInfo
    Public RemoteHost As String
    Public ExternalPort As Long
    Public Protocol As String
    Public InternalPort As Long
    Public InternalClient As String
    Public Enabled As Boolean
    Public Description As String
    Public LeaseDuration As Long
End Class
