''' <summary>
''' Per-address record of failure and success counts, lockout state, last access, stored values.
''' </summary>
Public Class session
    Public sIPAddress As String = ""
    Public lFailureCount As Long = 0
    Public bLockout As Boolean
    Public dtLockoutUntil As DateTime
    Public dtLastAccess As DateTime
    Public gcolSessionstate As New Collection
    Public lSuccessCount As Long = 0
End Class
