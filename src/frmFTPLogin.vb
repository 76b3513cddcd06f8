''' <summary>
''' Declares the login form class; its body adds no members or handlers.
''' </summary>
Public Class frmFTPLogin

End Class
