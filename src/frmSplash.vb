''' <summary>
''' Splash form that, like the progress form, pumps queued messages after each repaint.
''' </summary>
Public Class frmSplash

    '检测和下载都在界面线程中进行：刷新时先处理挂起的消息，窗口才能在 Mono 下画出来
    Public Overrides Sub Refresh()
        MyBase.Refresh()
        Application.DoEvents()
    End Sub
End Class
