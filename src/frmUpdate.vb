''' <summary>
''' Declares the update form class; its body adds no members or handlers.
''' </summary>
Public Class frmUpdate

End Class
