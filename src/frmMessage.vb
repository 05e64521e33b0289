''' <summary>
''' Adds no code of its own to the message form class.
''' </summary>
Public Class frmMessage

End Class
