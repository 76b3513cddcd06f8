<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFTPLogin
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblFtpServer = New System.Windows.Forms.Label()
        Me.txtFtpServer = New System.Windows.Forms.TextBox()
        Me.lblFtpPort = New System.Windows.Forms.Label()
        Me.txtFtpPort = New System.Windows.Forms.TextBox()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.lblPWD = New System.Windows.Forms.Label()
        Me.txtPWD = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblFtpServer
        '
        Me.lblFtpServer.Location = New System.Drawing.Point(20, 23)
        Me.lblFtpServer.Name = "lblFtpServer"
        Me.lblFtpServer.Size = New System.Drawing.Size(70, 20)
        Me.lblFtpServer.TabIndex = 0
        Me.lblFtpServer.Text = "服务器："
        '
        'txtFtpServer
        '
        Me.txtFtpServer.Location = New System.Drawing.Point(95, 20)
        Me.txtFtpServer.Name = "txtFtpServer"
        Me.txtFtpServer.Size = New System.Drawing.Size(200, 21)
        Me.txtFtpServer.TabIndex = 1
        '
        'lblFtpPort
        '
        Me.lblFtpPort.Location = New System.Drawing.Point(20, 55)
        Me.lblFtpPort.Name = "lblFtpPort"
        Me.lblFtpPort.Size = New System.Drawing.Size(70, 20)
        Me.lblFtpPort.TabIndex = 2
        Me.lblFtpPort.Text = "端口："
        '
        'txtFtpPort
        '
        Me.txtFtpPort.Location = New System.Drawing.Point(95, 52)
        Me.txtFtpPort.Name = "txtFtpPort"
        Me.txtFtpPort.Size = New System.Drawing.Size(200, 21)
        Me.txtFtpPort.TabIndex = 3
        '
        'lblUser
        '
        Me.lblUser.Location = New System.Drawing.Point(20, 87)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(70, 20)
        Me.lblUser.TabIndex = 4
        Me.lblUser.Text = "用户名："
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(95, 84)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(200, 21)
        Me.txtUser.TabIndex = 5
        '
        'lblPWD
        '
        Me.lblPWD.Location = New System.Drawing.Point(20, 119)
        Me.lblPWD.Name = "lblPWD"
        Me.lblPWD.Size = New System.Drawing.Size(70, 20)
        Me.lblPWD.TabIndex = 6
        Me.lblPWD.Text = "密码："
        '
        'txtPWD
        '
        Me.txtPWD.Location = New System.Drawing.Point(95, 116)
        Me.txtPWD.Name = "txtPWD"
        Me.txtPWD.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPWD.Size = New System.Drawing.Size(200, 21)
        Me.txtPWD.TabIndex = 7
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(120, 150)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(80, 26)
        Me.btnOK.TabIndex = 8
        Me.btnOK.Text = "确定"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(215, 150)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 26)
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "取消"
        '
        'frmFTPLogin
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(320, 195)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtPWD)
        Me.Controls.Add(Me.lblPWD)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.txtFtpPort)
        Me.Controls.Add(Me.lblFtpPort)
        Me.Controls.Add(Me.txtFtpServer)
        Me.Controls.Add(Me.lblFtpServer)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFTPLogin"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "升级服务器设置"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblFtpServer As System.Windows.Forms.Label
    Friend WithEvents txtFtpServer As System.Windows.Forms.TextBox
    Friend WithEvents lblFtpPort As System.Windows.Forms.Label
    Friend WithEvents txtFtpPort As System.Windows.Forms.TextBox
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents lblPWD As System.Windows.Forms.Label
    Friend WithEvents txtPWD As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
