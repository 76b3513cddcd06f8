Public Class frmProgress

End Class
