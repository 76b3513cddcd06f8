Imports Easy.FtpSupport
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Security.Cryptography

Module ModMain
    ''' <summary>
    ''' Describes one server file to download. Path is the folder under the update root, written
    ''' with "/" separators and either empty or starting with "/". LastWriteTime is compared with
    ''' the local copy to the minute, and after a download it is stamped onto the local file.
    ''' </summary>
    Public Structure FtpFile
        Dim FileName As String   '文件全名称
        Dim Path As String      '文件路径
        Dim LastWriteTime As Date   '文件更新时间
    End Structure
    ''' <summary>
    ''' Filled by GetServerUpdateFiles or GetServerUpdateFiles2 and grown one slot per accepted file
    ''' with ReDim Preserve. Nothing means no list has been built, and Main uses that state to
    ''' switch to the FtpWebRequest listing.
    ''' </summary>
    Dim ServerUpdateFiles() As FtpFile  '需要更新的文件
    Dim ftpurl As String
    ''' <summary>
    ''' Set in Main before any FtpWebRequest is issued, and reused by GetServerUpdateFiles2 for
    ''' every listing and timestamp request.
    ''' </summary>
    Dim Credentials As NetworkCredential
    ''' <summary>
    ''' Holds the Encoding= value from the server's Update.ini. Within this module the field hides
    ''' the .NET type of the same name, so the code writes System.Text.Encoding in full wherever it
    ''' needs the type.
    ''' </summary>
    Dim Encoding As String
    ''' <summary>
    ''' Chooses a mode from the arguments. A lone "Delete" removes Version.ini. "Server host user
    ''' [pwd] [dir]" downloads the update into UpdateTemp. Any other arguments read Start.ini and
    ''' then update either from the FTP server or from the local UpdateTemp folder before launching
    ''' StartFileName.
    ''' </summary>
    Sub Main(ByVal arg() As String)
        Dim ServerVersion As String, FtpDir As String, FtpPort As String, FtpFailureStart As Boolean, FtpLoginPwd As String, FtpLoginUser As String, StartFileName As String, Server As String, UpdateMode As String, LocalVersion As String, UpdateFailureStart As Boolean
        ' With Version.ini gone, the next run leaves LocalVersion as Nothing, which compares as an
        ' empty string and so is lower than any non-empty server version.
        If arg.Length = 1 AndAlso arg(0) = "Delete" Then    '删除版本文件Version.ini
            Dim sVersionFileName As String = Application.StartupPath & "\Version.ini"
            Dim oVersionConfig As FileInfo = New FileInfo(sVersionFileName)
            If oVersionConfig.Exists Then
                oVersionConfig.Delete()
            End If
            oVersionConfig = Nothing
        Else
            Dim AppPath As String
            '将Start.exe拷入UpdateTemp的Start.update、将FtpSupport.dll拷入UpdateTemp的FtpSupport.update，并由升级程序进行版本比较，只有新版本发布的情况下才进行更新

            UpdateMode = "remote"   '升级模式： run:本地更新 remote:远程升级

            ' Start.ini holds Key=Value lines read in the default ANSI code page. A missing or
            ' unreadable file stops the program before anything is launched.
            Dim InfoFileName As String = Application.StartupPath & "\Start.ini"  ' 获取连接信息的配置文件
            Dim oConfig As FileInfo = New FileInfo(InfoFileName)
            If oConfig.Exists Then
                Try
                    ' Clears read-only and similar attributes, because the login-dialog path may
                    ' later overwrite this same file.
                    oConfig.Attributes = FileAttributes.Normal
                    Dim ConfigInfoStream As StreamReader = New StreamReader(InfoFileName, System.Text.Encoding.Default)
                    Dim LineStr As String = ConfigInfoStream.ReadLine()
                    Dim separate As Integer
                    While Not LineStr Is Nothing
                        ' The key is the text before the first "=" and is matched
                        ' case-insensitively. For "FtpPort=2121", separate is 8, the key is
                        ' "ftpport" and the value is "2121". A line without "=" yields an empty
                        ' key and matches no case. Only UpdateMode is trimmed; every other value
                        ' is kept exactly as written.
                        separate = InStr(LineStr, "=")
                        Select Case LCase(Left(LineStr, IIf(separate > 0, separate - 1, 0)))
                            Case "updatemode"
                                UpdateMode = LCase(Trim(Mid(LineStr, separate + 1)))
                            Case "ftpserver", "server"
                                Server = Mid(LineStr, separate + 1)
                            Case "ftpport"
                                FtpPort = Mid(LineStr, separate + 1)
                            Case "ftpdir"
                                FtpDir = Mid(LineStr, separate + 1)
                            Case "ftploginuser"
                                FtpLoginUser = Mid(LineStr, separate + 1)
                            Case "ftploginpwd"
                                ' A value that fails to decrypt is ignored, leaving the password
                                ' unset, so the remaining keys are still read.
                                Try
                                    FtpLoginPwd = Decrypt(Mid(LineStr, separate + 1), "sdfxcvdg", "9tgcv8wf")
                                Catch ex As Exception

                                End Try
                            Case "ftpfailurestart"
                                ' Only the exact text "1" enables launching the client after an
                                ' FTP failure; "true" or " 1" leave it off.
                                FtpFailureStart = IIf(Mid(LineStr, separate + 1) = "1", True, False)
                            Case "startfilename"
                                StartFileName = Mid(LineStr, separate + 1)
                        End Select

                        LineStr = ConfigInfoStream.ReadLine()
                    End While
                    ConfigInfoStream.Close()
                    ConfigInfoStream = Nothing

                Catch ex As Exception
                    ' Any read error ends the program without starting the client application.
                    MsgBox("配置文件Start.ini无效！", MsgBoxStyle.Exclamation, "提示")
                    Exit Sub
                End Try
            Else
                MsgBox("缺少配置文件Start.ini！", MsgBoxStyle.Exclamation, "提示")
                Exit Sub
            End If
            oConfig = Nothing

            AppPath = Application.StartupPath
            ' Server mode needs at least three arguments. Host, user, password and folder come
            ' from the command line, the password as plain text with no decryption, while the port
            ' still comes from Start.ini. With only one or two arguments, the later Server checks
            ' still apply, but the Start.ini values are used and files go to the startup folder.
            If arg.Length > 2 AndAlso arg(0) = "Server" Then    '服务器端升级
                AppPath = Application.StartupPath & "\UpdateTemp"
                If Not Directory.Exists(AppPath) Then
                    Directory.CreateDirectory(AppPath)
                End If
                Server = arg(1)
                FtpLoginUser = arg(2)
                FtpLoginPwd = If(arg.Length > 3, arg(3), "")
                FtpDir = If(arg.Length > 4, arg(4), "")
            End If

            '检测本地版本号
            Dim VersionFileName As String = AppPath & "\Version.ini"  '当前版本
            Dim oVersionConfig As FileInfo = New FileInfo(VersionFileName)
            If oVersionConfig.Exists Then
                oVersionConfig.Attributes = FileAttributes.Normal
                Dim VersionInfoStream As StreamReader = New StreamReader(VersionFileName, System.Text.Encoding.Default)
                LocalVersion = VersionInfoStream.ReadLine()
                VersionInfoStream.Close()
                VersionInfoStream = Nothing
            End If
            oVersionConfig = Nothing

            '远程升级模式或服务器端升级时，连服务器下载Update.ini并检测新版本
            If UpdateMode = "remote" Or (arg.Length > 0 AndAlso arg(0) = "Server") Then
                ' The splash stays visible while connecting and reading Update.ini. Every exit
                ' path on this branch closes it.
                Dim Splash As New frmSplash
                Splash.Show()
                Splash.Refresh()
                Dim ftp As FtpConnection
                Dim ftpres As FtpWebResponse
                Try
                    ' Both branches build the FtpConnection the same way. When a port is given,
                    ' Val turns its text into a number, so "2121" gives 2121.
                    If arg.Length > 0 AndAlso arg(0) = "Server" Then
                        If FtpPort = "" Then
                            ftp = New FtpConnection(Server, FtpLoginUser, FtpLoginPwd)
                        Else
                            ftp = New FtpConnection(Server, Val(FtpPort), FtpLoginUser, FtpLoginPwd)
                        End If
                    Else
                        If FtpPort = "" Then
                            ftp = New FtpConnection(Server, FtpLoginUser, FtpLoginPwd)
                        Else
                            ftp = New FtpConnection(Server, Val(FtpPort), FtpLoginUser, FtpLoginPwd)
                        End If
                    End If
                Catch ex As Exception
                    ftpurl = "ftp://" & Server & IIf((FtpPort = "" OrElse FtpPort = "21"), "", ":" & FtpPort) & "/" & IIf(FtpDir = "", "", FtpDir & "/")
                    Dim ftp2 As FtpWebRequest = WebRequest.Create(ftpurl & "Update.ini")
                    ftp2.Method = "RETR"
                    ftp2.UseBinary = True
                    ftp2.KeepAlive = False
                    Credentials = New NetworkCredential(FtpLoginUser, FtpLoginPwd)
                    ftp2.Credentials = Credentials
                    Try
                        Splash.ShowInTaskbar = False
                        Splash.Refresh()
                        ftpres = ftp2.GetResponse
                    Catch ex2 As Exception
                        Splash.Close()
                        Splash.Dispose()
                        Splash = Nothing
                        If arg.Length > 0 AndAlso arg(0) = "Server" Then
                            MsgBox("无法连接远程升级服务器，请正确配置远程升级服务器或者从开发商网站下载最新补丁，谢谢！", MsgBoxStyle.Information, "提示")
                            Exit Sub
                        End If
                        MsgBox("指定的服务器资源不存在或无法访问，这将导致无法检测最新的应用程序版本，请检查服务器设置或网络！", MsgBoxStyle.Information, "提示")
                        Dim FailureForm As New frmFTPLogin
                        FailureForm.txtFtpServer.Text = Server
                        If FtpPort = "" Then
                            ' The dialog shows 21 when no port is configured. On OK, a port of
                            ' "21" is stored back as "" so the URL leaves it out.
                            FailureForm.txtFtpPort.Text = 21
                        Else
                            FailureForm.txtFtpPort.Text = FtpPort
                        End If
                        FailureForm.txtUser.Text = FtpLoginUser
                        FailureForm.txtPWD.Text = FtpLoginPwd
                        If FailureForm.ShowDialog = Windows.Forms.DialogResult.OK Then
                            Server = FailureForm.txtFtpServer.Text
                            If FailureForm.txtFtpPort.Text <> "21" Then
                                FtpPort = Trim(FailureForm.txtFtpPort.Text)
                            Else
                                FtpPort = ""
                            End If
                            FtpLoginUser = FailureForm.txtUser.Text
                            FtpLoginPwd = FailureForm.txtPWD.Text

                            ' The retry uses FtpConnection only. On success, Start.ini is
                            ' rewritten with the corrected values and the password encrypted. No
                            ' UpdateMode line is written, so the next run falls back to "remote".
                            Try
                                Splash = New frmSplash
                                Splash.Show()
                                Splash.Refresh()
                                If FtpPort = "" Then
                                    ftp = New FtpConnection(Server, FtpLoginUser, FtpLoginPwd)
                                Else
                                    ftp = New FtpConnection(Server, Val(FtpPort), FtpLoginUser, FtpLoginPwd)
                                End If
                                Dim StartIni As StreamWriter = New StreamWriter(AppPath & "\Start.ini", False, System.Text.Encoding.Default)
                                StartIni.WriteLine("FtpServer=" & Server)
                                If FtpPort <> "" Then StartIni.WriteLine("FtpPort=" & FtpPort)
                                StartIni.WriteLine("FtpDir=" & FtpDir)
                                StartIni.WriteLine("FtpLoginUser=" & FtpLoginUser)
                                StartIni.WriteLine("FtpLoginPwd=" & Encrypt(FtpLoginPwd, "sdfxcvdg", "9tgcv8wf"))
                                StartIni.WriteLine("FtpFailureStart=" & IIf(FtpFailureStart = True, "1", "0"))
                                StartIni.WriteLine("StartFileName=" & StartFileName)
                                StartIni.Close()
                                StartIni = Nothing
                            Catch ex3 As Exception
                                Splash.Close()
                                Splash.Dispose()
                                Splash = Nothing
                                MsgBox("指定的服务器资源不存在或无法访问，这将导致无法检测最新的应用程序版本，请检查服务器设置或网络！", MsgBoxStyle.Information, "提示")
                                If FtpFailureStart = True Then
                                    Try
                                        Shell(StartFileName, AppWinStyle.NormalFocus)   '启动客户端应用程序
                                    Catch ex4 As Exception
                                        MsgBox("未找到文件：" & StartFileName & "。", MsgBoxStyle.Exclamation, "提示")
                                    End Try
                                End If
                                Exit Sub
                            End Try

                        Else
                            ' A cancelled dialog starts the client only if FtpFailureStart is set,
                            ' then ends.
                            If FtpFailureStart = True Then
                                Try
                                    Shell(StartFileName, AppWinStyle.NormalFocus)   '启动客户端应用程序
                                Catch ex4 As Exception
                                    MsgBox("未找到文件：" & StartFileName & "。", MsgBoxStyle.Exclamation, "提示")
                                End Try
                            End If
                            Exit Sub
                        End If
                    End Try
                End Try
                ' Built again here because the path where FtpConnection succeeded never ran the
                ' Catch block. Credentials are also needed later by the listing and download
                ' fallbacks.
                ftpurl = "ftp://" & Server & IIf((FtpPort = "" OrElse FtpPort = "21"), "", ":" & FtpPort) & "/" & IIf(FtpDir = "", "", FtpDir & "/")
                Credentials = New NetworkCredential(FtpLoginUser, FtpLoginPwd)
                ' On failure the connection is closed. Server mode ends silently, while the normal
                ' mode shows a message and may start the client.
                If FtpDir <> "" AndAlso Not ftp Is Nothing Then    '经FtpWebRequest时Update.ini已从FtpDir读出
                    Try
                        ftp.SetCurrentDirectory(FtpDir)
                    Catch ex As Exception
                        ftp.Close()
                        If arg.Length > 0 AndAlso arg(0) = "Server" Then
                            Exit Sub
                        Else
                            MsgBox("无效的Ftp文件夹！", MsgBoxStyle.Exclamation, "提示")
                            If FtpFailureStart = True Then
                                Try
                                    Shell(StartFileName, AppWinStyle.NormalFocus)   '启动客户端应用程序
                                Catch ex2 As Exception
                                    MsgBox("未找到文件：" & StartFileName & "。", MsgBoxStyle.Exclamation, "提示")
                                End Try
                            End If
                            Exit Sub
                        End If

                    End Try

                End If

                ' Update.ini is read from the first source that works: the response already
                ' fetched in the fallback path, the file seen through FtpConnection, or a new
                ' FtpWebRequest. If all of these fail, File stays Nothing and the branch for a
                ' missing server configuration runs. ftp.FileExist is reached only when ftpres is
                ' Nothing, and then ftp was created.
                Dim File As Stream
                If Not ftpres Is Nothing Then
                    File = ftpres.GetResponseStream
                ElseIf ftp.FileExist("Update.ini") Then
                    File = ftp.OpenFile("Update.ini", GenericRights.GenericRead, FtpTransferType.AsciiTransfer)
                Else
                    Dim ftp2 As FtpWebRequest = WebRequest.Create(ftpurl & "Update.ini")
                    ftp2.Method = "RETR"
                    ftp2.UseBinary = True
                    ftp2.KeepAlive = False
                    ftp2.Credentials = Credentials
                    Try
                        ftpres = ftp2.GetResponse
                        File = ftpres.GetResponseStream
                    Catch ex3 As Exception

                    End Try
                End If
                If Not File Is Nothing Then

                    Try
                        Dim UpdateInfo As String, b As Integer, i As Integer
                        ' Reads one byte at a time until ReadByte returns -1, turning each byte
                        ' into a character with Chr. This is enough for the ASCII keys and values
                        ' checked below.
                        b = File.ReadByte
                        While (Not b = -1)              '读入整个服务器中的Update.ini
                            UpdateInfo = UpdateInfo & Chr(b)
                            b = File.ReadByte
                        End While
                        File.Close()
                        File = Nothing
                        If Not ftpres Is Nothing Then
                            ftpres.Close()
                            ftpres = Nothing
                        End If



                        Dim SeparateStr() As String, Separate As Integer
                        ' The text is split on LF, and trailing CRs are stripped from recognised
                        ' lines, so both CRLF and LF files work. For example, "Version=1.2"
                        ' followed by CR gives ServerVersion "1.2". Unknown keys are ignored.
                        SeparateStr = Split(UpdateInfo, Chr(10))        '按行分隔
                        For i = 0 To SeparateStr.Length - 1
                            Separate = InStr(SeparateStr(i), "=")
                            If Separate > 0 Then
                                Select Case LCase(Left(SeparateStr(i), (Separate - 1)))
                                    Case "version"
                                        While Right(SeparateStr(i), 1) = vbCr
                                            SeparateStr(i) = Left(SeparateStr(i), Len(SeparateStr(i)) - 1)
                                        End While
                                        ServerVersion = Mid(SeparateStr(i), Separate + 1)    '最新版本号
                                    Case "updatefailurestart"
                                        While Right(SeparateStr(i), 1) = vbCr
                                            SeparateStr(i) = Left(SeparateStr(i), Len(SeparateStr(i)) - 1)
                                        End While
                                        UpdateFailureStart = IIf(Mid(SeparateStr(i), Separate + 1) = "1", True, False)
                                    Case "encoding"
                                        While Right(SeparateStr(i), 1) = vbCr
                                            SeparateStr(i) = Left(SeparateStr(i), Len(SeparateStr(i)) - 1)
                                        End While
                                        Encoding = Mid(SeparateStr(i), Separate + 1)    '编码方式
                                End Select
                            End If
                        Next
                    Catch ex As Exception
                        If Not ftp Is Nothing Then ftp.Close()
                        MsgBox("读取服务器配置文件时出错，信息：" & ex.Message, MsgBoxStyle.Exclamation, "升级失败")
                        Exit Sub
                    End Try

                    ' The splash is closed before the update prompt appears.
                    Splash.Close()
                    Splash.Dispose()
                    Splash = Nothing
                    ' Compares the two version strings as text, for example "1.0.2" < "1.0.3". A
                    ' missing local version counts as empty, so an update is offered whenever the
                    ' server states a version. A missing server version never triggers one.
                    If LocalVersion < ServerVersion Then    '需要更新
                        Dim IsUpdate As New frmUpdate
                        If arg.Length > 0 AndAlso arg(0) = "Server" Then
                            IsUpdate.Label1.Text = "    检测到了最新的应用程序版本，点击【确定】下载最新的版本。"
                        End If
                        IsUpdate.lblServerVersion.Text = "最新版本：" & ServerVersion
                        IsUpdate.lblClientVersion.Text = "本地版本：" & LocalVersion
                        ' Cancelling ends the program without starting the client application.
                        If IsUpdate.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                            If Not ftp Is Nothing Then ftp.Close()
                            Exit Sub
                        Else
                            IsUpdate.Dispose()
                            IsUpdate = Nothing
                            Dim updateform As New frmProgress
                            updateform.Show()
                            updateform.Refresh()
                            Try
                                Dim i As Integer
                                ' Lists the files through FtpConnection first. When ftp is
                                ' Nothing, the call throws inside GetServerUpdateFiles and the
                                ' list is reset to Nothing. An empty list also stays Nothing. In
                                ' both cases the FtpWebRequest listing runs instead.
                                GetServerUpdateFiles(ftp, FtpDir, "")      '获取所有需要更新的文件
                                If ServerUpdateFiles Is Nothing Then GetServerUpdateFiles2("")  '通过FtpWebRequest获取需要更新的文件
                                If Not ServerUpdateFiles Is Nothing Then
                                    updateform.ProgressBar1.Maximum = ServerUpdateFiles.Length
                                    For i = 0 To ServerUpdateFiles.Length - 1   '循环下载文件
                                        ' The local target is AppPath plus the server folder plus
                                        ' the name. For example, AppPath & "/bin" & "\a.dll".
                                        ' GetFullPath in IsUnderFolder resolves the mixed
                                        ' separators.
                                        InfoFileName = AppPath & IIf(ServerUpdateFiles(i).Path = "", "", ServerUpdateFiles(i).Path) & "\" & ServerUpdateFiles(i).FileName
                                        ' Entries whose full path resolves outside AppPath, for
                                        ' example names with ".." segments, are skipped. The
                                        ' progress bar still advances for them.
                                        If Not IsUnderFolder(AppPath, InfoFileName) Then
                                            updateform.ProgressBar1.Value = updateform.ProgressBar1.Value + 1
                                            Continue For
                                        End If
                                        If ServerUpdateFiles(i).Path <> "" Then
                                            Dim DirInfo As DirectoryInfo = New DirectoryInfo(AppPath & ServerUpdateFiles(i).Path)
                                            If Not DirInfo.Exists Then  '创建客户端上的文件夹
                                                DirInfo.Create()
                                            End If
                                            DirInfo = Nothing
                                        End If
                                        Dim DownUpdateFile As New FileInfo(InfoFileName)
                                        ' Times are compared only to the minute. A local time of
                                        ' 10:15:59 and a server time of 10:15:02 count as equal,
                                        ' so the file is not downloaded again.
                                        If Not DownUpdateFile.Exists OrElse (DownUpdateFile.Exists AndAlso Format(DownUpdateFile.LastWriteTime, "yyyy-MM-dd HH:mm") <> Format(ServerUpdateFiles(i).LastWriteTime, "yyyy-MM-dd HH:mm")) Then
                                            Dim ActionUpdate As Boolean = False
                                            Select Case LCase(ServerUpdateFiles(i).FileName)
                                                ' For Start.update, the decisive time is that of the
                                                ' installed Start.exe, not of any local
                                                ' Start.update. The same holds for FtpSupport.update
                                                ' against FtpSupport.dll.
                                                Case "start.update"     '更新客户端应用程序
                                                    If Format(IO.File.GetLastWriteTime(AppPath & "\Start.exe"), "yyyy-MM-dd HH:mm") <> Format(ServerUpdateFiles(i).LastWriteTime, "yyyy-MM-dd HH:mm") Then
                                                        ActionUpdate = True
                                                    End If
                                                Case "ftpsupport.update"    '更新FtpSupport
                                                    If Format(IO.File.GetLastWriteTime(AppPath & "\FtpSupport.dll"), "yyyy-MM-dd HH:mm") <> Format(ServerUpdateFiles(i).LastWriteTime, "yyyy-MM-dd HH:mm") Then
                                                        ActionUpdate = True
                                                    End If
                                                Case Else
                                                    ActionUpdate = True
                                            End Select

                                            If ActionUpdate Then
                                                updateform.lblCopyMsg.Text = "正在下载" & IIf(ServerUpdateFiles(i).Path = "", "", ServerUpdateFiles(i).Path & "/") & ServerUpdateFiles(i).FileName & "..."
                                                updateform.ShowInTaskbar = False
                                                updateform.Refresh()
                                                Try
                                                    ' Downloads from an absolute server path. For
                                                    ' example, FtpDir "app", Path "/bin" and file
                                                    ' "a.dll" give "/app/bin/a.dll".
                                                    ftp.GetFile("/" & FtpDir & IIf(ServerUpdateFiles(i).Path = "", "", ServerUpdateFiles(i).Path) & "/" & ServerUpdateFiles(i).FileName, InfoFileName, False, FileAttributes.Normal, FtpTransferType.BinaryTransfer)
                                                Catch ex As Exception   '若连接中断则转换为FTPWebRequest
                                                    Dim ftpreq As FtpWebRequest = WebRequest.Create(ftpurl & IIf(ServerUpdateFiles(i).Path = "", "", ServerUpdateFiles(i).Path & "/") & ServerUpdateFiles(i).FileName)
                                                    ftpreq.Credentials = Credentials
                                                    ftpreq.KeepAlive = False
                                                    ftpreq.Method = "RETR"
                                                    ftpreq.UseBinary = True
                                                    ftpres = ftpreq.GetResponse
                                                    Dim streamres As Stream = ftpres.GetResponseStream
                                                    Dim stread As FileStream = New FileStream(InfoFileName, FileMode.Create)
                                                    Dim buffersize As Integer = 2048
                                                    ' The array has upper bound 2048, so it holds 2049
                                                    ' bytes. Each Read asks for at most 2048, and only
                                                    ' receivesize bytes are written.
                                                    Dim buffer(buffersize) As Byte
                                                    Dim receivesize As Integer = streamres.Read(buffer, 0, buffersize)
                                                    While receivesize > 0
                                                        stread.Write(buffer, 0, receivesize)
                                                        receivesize = streamres.Read(buffer, 0, buffersize)
                                                    End While
                                                    streamres.Close()
                                                    streamres.Dispose()
                                                    streamres = Nothing
                                                    stread.Close()
                                                    stread.Dispose()
                                                    stread = Nothing
                                                    ftpres.Close()
                                                    ftpres = Nothing
                                                End Try

                                                ' Stamping the local file with the server time makes
                                                ' the next run's minute comparison match, so the
                                                ' file is skipped.
                                                DownUpdateFile.LastWriteTime = ServerUpdateFiles(i).LastWriteTime
                                            End If

                                        End If
                                        DownUpdateFile = Nothing
                                        updateform.ProgressBar1.Value = updateform.ProgressBar1.Value + 1
                                    Next
                                    updateform.Dispose()
                                End If
                                If Not ftp Is Nothing Then ftp.Close()
                                ' Version.ini is written only after every file has gone through
                                ' without an exception. After a failure it stays old, and the next
                                ' run offers the update again.
                                Dim VersionIni As StreamWriter = New StreamWriter(AppPath & "\Version.ini", False, System.Text.Encoding.Default)    '保存更新后的版本号到Version.ini
                                VersionIni.WriteLine(ServerVersion)
                                VersionIni.Close()
                                VersionIni = Nothing
                                If arg.Length > 0 AndAlso arg(0) = "Server" Then
                                    ' In Server mode this writes a single "Version=" line to
                                    ' UpdateTemp\Update.ini. The local-update branch reads exactly
                                    ' that first line on a later run.
                                    VersionIni = New StreamWriter(AppPath & "\Update.ini", False, System.Text.Encoding.Default)    '保存更新后的版本号到Update.ini
                                    VersionIni.WriteLine("Version=" & ServerVersion)
                                    VersionIni.Close()
                                    VersionIni = Nothing
                                    MsgBox("下载升级包成功，请重新启动应用程序以使用最新更新！", MsgBoxStyle.Information, "提示")
                                    Exit Sub
                                Else
                                    MsgBox("升级成功，欢迎您使用最新的应用程序，点击【确定】后将启动最新的应用程序！", MsgBoxStyle.Information, "升级成功")
                                End If

                            Catch ex As Exception
                                If Not ftp Is Nothing Then ftp.Close()
                                updateform.Dispose()
                                MsgBox("应用程序升级失败！请查看您是否正在使用本应用程序，若是，则请将其关闭后重试！错误信息：" & ex.Message, MsgBoxStyle.Exclamation, "升级失败")
                                If Not UpdateFailureStart Then
                                    Exit Sub
                                ElseIf arg.Length > 0 AndAlso arg(0) = "Server" Then
                                    Exit Sub
                                End If

                            End Try

                        End If
                    Else '无需更新
                        ' When already up to date, Server mode reports it and stops. The normal
                        ' mode falls through and starts the client application.
                        If Not ftp Is Nothing Then ftp.Close()
                        ftp = Nothing
                        If arg.Length > 0 AndAlso arg(0) = "Server" Then
                            MsgBox("当前应用程序已经是最新版本！", MsgBoxStyle.Information, "提示")
                            Exit Sub
                        End If
                    End If
                Else
                    ftp.Close()
                    If arg.Length > 0 AndAlso arg(0) = "Server" Then
                        Exit Sub
                    End If
                    MsgBox("服务器缺少配置文件，这将导致无法检测最新的应用程序版本，请检查服务器设置！", MsgBoxStyle.Information, "提示")
                    ' Without Update.ini on the server, the client is started only if
                    ' FtpFailureStart allows it.
                    If Not FtpFailureStart Then
                        Exit Sub
                    End If
                End If
            Else    '基于本地更新
                ' Only the first line of UpdateTemp\Update.ini is checked, and it must be
                ' "Version=...". If the file is missing, ServerVersion equals LocalVersion and
                ' nothing is copied.
                InfoFileName = Application.StartupPath & "\UpdateTemp\Update.ini"  '更新目录下的Update.ini
                oConfig = New FileInfo(InfoFileName)
                If oConfig.Exists Then
                    oConfig.Attributes = FileAttributes.Normal
                    Dim ConfigInfoStream As StreamReader = New StreamReader(InfoFileName, System.Text.Encoding.Default)
                    Dim LineStr As String = ConfigInfoStream.ReadLine()
                    Dim separate As Integer
                    separate = InStr(LineStr, "=")
                    If separate > 0 Then
                        Select Case LCase(Left(LineStr, (separate - 1)))
                            Case "version"
                                ServerVersion = Mid(LineStr, separate + 1)    '最新版本号
                        End Select
                    End If
                    ConfigInfoStream.Close()
                    ConfigInfoStream = Nothing
                Else
                    ServerVersion = LocalVersion
                End If
                oConfig = Nothing
                If LocalVersion < ServerVersion Then    '需要更新
                    Dim updateform As New frmProgress
                    updateform.lblCopyMsg.Text = "正在更新..."
                    updateform.Show()
                    updateform.Refresh()
                    Try
                        Dim i As Integer
                        Dim UpdateTempPath As DirectoryInfo = New DirectoryInfo(Application.StartupPath & "\UpdateTemp")
                        ' Every file under UpdateTemp, including subfolders, is a candidate. The
                        ' same eight names that the server listings exclude are skipped here.
                        Dim FileList As FileInfo() = UpdateTempPath.GetFiles("*.*", SearchOption.AllDirectories) '拷贝更新文件
                        updateform.ProgressBar1.Maximum = FileList.Length
                        For i = 0 To FileList.Length - 1
                            If LCase(FileList(i).Name) <> "start.exe" And LCase(FileList(i).Name) <> "ftpsupport.dll" And LCase(FileList(i).Name) <> "version.ini" And LCase(FileList(i).Name) <> "update.ini" And LCase(FileList(i).Name) <> "start.ini" And LCase(FileList(i).Name) <> "loginfo.ini" And LCase(FileList(i).Name) <> "user.ini" And LCase(FileList(i).Name) <> "easyconfig.inf" Then
                                ' The mapped folder drops the "UpdateTemp" part. With StartupPath
                                ' "C:\App", the subtracted length is 17, one less than the full
                                ' prefix because no "\" joins the two parts. So
                                ' "C:\App\UpdateTemp\bin" becomes "C:\App" & "\bin", and
                                ' UpdateTemp's own folder maps to "C:\App".
                                If Not Directory.Exists(Application.StartupPath & Mid(FileList(i).DirectoryName, Len(Application.StartupPath & "UpdateTemp\") + 1)) Then
                                    Directory.CreateDirectory(Application.StartupPath & Mid(FileList(i).DirectoryName, Len(Application.StartupPath & "UpdateTemp\") + 1))
                                End If
                                If Right(FileList(i).DirectoryName, 1) = "\" Then
                                    Dim DirInfo As DirectoryInfo = New DirectoryInfo(Application.StartupPath & Mid(FileList(i).FullName, Len(Application.StartupPath & "UpdateTemp\") + 1))
                                    If Not DirInfo.Exists Then  '创建客户端上的文件夹
                                        DirInfo.Create()
                                    End If
                                    DirInfo = Nothing
                                End If
                                ' Uses the same mapping, so "C:\App\UpdateTemp\bin\a.dll" becomes
                                ' "C:\App\bin\a.dll".
                                Dim toUpdateFileName As String = Application.StartupPath & Mid(FileList(i).FullName, Len(Application.StartupPath & "UpdateTemp\") + 1)
                                Dim ToUpdateFile As New FileInfo(toUpdateFileName)
                                ' Here the comparison is on exact times, unlike the minute-level
                                ' checks below and in the remote branch.
                                If Not ToUpdateFile.Exists OrElse (ToUpdateFile.Exists AndAlso ToUpdateFile.LastWriteTime <> FileList(i).LastWriteTime) Then
                                    Dim ActionUpdate As Boolean = False
                                    Select Case LCase(FileList(i).Name)
                                        ' AppPath equals StartupPath on this branch, because
                                        ' Server mode always takes the remote branch.
                                        Case "start.update"     '更新客户端应用程序
                                            If Format(File.GetLastWriteTime(AppPath & "\Start.exe"), "yyyy-MM-dd HH:mm") <> Format(FileList(i).LastWriteTime, "yyyy-MM-dd HH:mm") Then
                                                ActionUpdate = True
                                            End If
                                        Case "ftpsupport.update"    '更新FtpSupport
                                            If Format(File.GetLastWriteTime(AppPath & "\FtpSupport.dll"), "yyyy-MM-dd HH:mm") <> Format(FileList(i).LastWriteTime, "yyyy-MM-dd HH:mm") Then
                                                ActionUpdate = True
                                            End If
                                        Case Else
                                            ActionUpdate = True
                                    End Select
                                    If ActionUpdate Then
                                        updateform.lblCopyMsg.Text = "正在更新" & toUpdateFileName & "..."
                                        updateform.Refresh()
                                        ' Overwrites the existing file, then copies the source
                                        ' time onto it so the next run sees matching times.
                                        FileList(i).CopyTo(toUpdateFileName, True)
                                        ToUpdateFile.LastWriteTime = FileList(i).LastWriteTime
                                    End If
                                End If

                                ToUpdateFile = Nothing

                            End If
                            updateform.ProgressBar1.Value = updateform.ProgressBar1.Value + 1
                        Next

                    Catch ex As Exception
                        updateform.Dispose()
                        MsgBox("应用程序升级失败！请查看您是否正在使用本应用程序，若是，则请将其关闭后重试！错误信息：" & ex.Message, MsgBoxStyle.Exclamation, "升级失败")
                        If Not UpdateFailureStart Then
                            Exit Sub
                        End If

                    End Try

                    ' Recording the version keeps the same UpdateTemp content from being applied
                    ' again on the next run.
                    Dim VersionIni As StreamWriter = New StreamWriter(Application.StartupPath & "\Version.ini", False, System.Text.Encoding.Default)    '保存更新后的版本号
                    VersionIni.WriteLine(ServerVersion)
                    VersionIni.Close()
                    VersionIni = Nothing
                    updateform.Dispose()

                End If

            End If

            Try
                ' Every path that does not exit early ends here. A missing or empty StartFileName
                ' raises an exception and shows the message below.
                Shell(StartFileName, AppWinStyle.NormalFocus)   '启动客户端应用程序
            Catch ex As Exception
                MsgBox("未找到文件：" & StartFileName & "。", MsgBoxStyle.Exclamation, "提示")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Both paths are normalised with GetFullPath, and exactly one separator is added to the base.
    ''' So "C:\App" matches "C:\App\bin\a.dll" but not "C:\AppX\a.dll". The match ignores case. Any
    ''' exception from GetFullPath, such as one caused by illegal characters, returns False.
    ''' </summary>
    Private Function IsUnderFolder(ByVal BaseDir As String, ByVal FileName As String) As Boolean
        Try
            Dim Root As String = System.IO.Path.GetFullPath(BaseDir).TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            Return System.IO.Path.GetFullPath(FileName).StartsWith(Root, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Walks the server tree recursively through FtpConnection, adding each wanted file to
    ''' ServerUpdateFiles. Each nested call extends Path with "/" and the folder name. After it
    ''' returns, the parent folder is made current again, so the rest of this loop works relative to
    ''' that folder.
    ''' </summary>
    Private Sub GetServerUpdateFiles(ByVal ftp As FtpConnection, ByVal FtpDir As String, ByVal Path As String)
        Try
            ftp.SetCurrentDirectory("/" & FtpDir & IIf(FtpDir = "" OrElse Path = "", "", "/") & Path)
            For Each FileInfo As Easy.FtpSupport.Win32FindData In ftp.FindFiles()      '循环处理此文件夹中的所有文件和目录
                If Left(FileInfo.FileName, 1) <> "." Then   '排除点文件
                    ' Recursion happens only for entries whose attributes equal exactly Directory.
                    ' Any other entry is handled as a file.
                    If FileInfo.FileAttributes = FileAttributes.Directory Then  '目录，递归查找
                        GetServerUpdateFiles(ftp, FtpDir, "/" & Path & "/" & FileInfo.FileName)
                        ftp.SetCurrentDirectory("/" & FtpDir & IIf(FtpDir = "" OrElse Path = "", "", "/") & Path)
                    Else '文件
                        ' The launcher, the FTP library and the local configuration files are
                        ' never downloaded, whatever folder they are in.
                        If LCase(FileInfo.FileName) <> "start.exe" And LCase(FileInfo.FileName) <> "ftpsupport.dll" And LCase(FileInfo.FileName) <> "version.ini" And LCase(FileInfo.FileName) <> "update.ini" And LCase(FileInfo.FileName) <> "start.ini" And LCase(FileInfo.FileName) <> "loginfo.ini" And LCase(FileInfo.FileName) <> "user.ini" And LCase(FileInfo.FileName) <> "easyconfig.inf" Then
                            ' The first file creates a one-slot array; each later file adds one
                            ' slot, and the With block fills the last slot.
                            If ServerUpdateFiles Is Nothing Then
                                ReDim Preserve ServerUpdateFiles(0)
                            Else
                                ReDim Preserve ServerUpdateFiles(ServerUpdateFiles.Length)
                            End If
                            With ServerUpdateFiles(ServerUpdateFiles.Length - 1)
                                .FileName = FileInfo.FileName
                                .Path = Path
                                ' The stored time is the listed time minus eight hours. Main
                                ' compares and stamps this value.
                                .LastWriteTime = FileInfo.LastWriteTime.AddHours(-8)
                            End With
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' A failure in a subfolder is rethrown up to the root call. The root call clears the
            ' whole list, so Main never uses a partial listing and switches to
            ' GetServerUpdateFiles2.
            If Path <> "" Then Throw
            ServerUpdateFiles = Nothing     '改由FtpWebRequest获取
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same list with FtpWebRequest, recursing over folders in the listing. If LIST
    ''' fails, it is retried as ListDirectoryDetails on a URL ending in "/" in active mode. If the
    ''' retry also fails, the exception reaches Main and is reported as a failed upgrade.
    ''' </summary>
    Private Sub GetServerUpdateFiles2(ByVal Path As String)       '通过FtpWebRequest获取需要更新的文件
        Dim ftp As FtpWebRequest = WebRequest.Create(ftpurl & Path)
        ftp.Credentials = Credentials
        ftp.KeepAlive = False
        ftp.Method = "LIST"
        Dim ftpres As FtpWebResponse
        Try
            ftpres = ftp.GetResponse
        Catch ex As Exception
            ftp = WebRequest.Create(ftpurl & IIf(Path = "", "", Path & "/"))
            ftp.Credentials = Credentials
            ftp.Method = WebRequestMethods.Ftp.ListDirectoryDetails
            ftp.UsePassive = False
            ftp.KeepAlive = False
            ftpres = ftp.GetResponse
        End Try
        Dim reader As StreamReader
        Dim Encode As System.Text.Encoding
        ' Only "utf8", in any case, selects UTF-8 for reading listings. Empty, "default" and any
        ' other value use the ANSI default.
        Select Case LCase(Encoding)
            Case "", "default"
                Encode = System.Text.Encoding.Default
            Case "utf8"
                Encode = System.Text.Encoding.UTF8
            Case Else
                Encode = System.Text.Encoding.Default
        End Select
        reader = New StreamReader(ftpres.GetResponseStream(), Encode)
        Dim l As String = reader.ReadLine
        While l IsNot Nothing
            Dim flname As String
            ' Expects Unix-style listing lines, where a leading "d" marks a folder. The regex
            ' removes the first eight fields and their whitespace, so spaces inside a name
            ' survive. For example, a line with eight fields followed by "my file.dll" yields "my
            ' file.dll".
            If l.Substring(0, 1).ToLower = "d" Then
                flname = System.Text.RegularExpressions.Regex.Replace(l, "^(\S+\s+){8}", "").Trim   '跳过权限、链接数、所有者、组、大小和日期
                If flname <> "." AndAlso flname <> ".." Then
                    GetServerUpdateFiles2(Path & IIf(Path = "", "", "/") & flname)   '文件夹
                End If
            Else                       '文件
                flname = System.Text.RegularExpressions.Regex.Replace(l, "^(\S+\s+){8}", "").Trim   '跳过权限、链接数、所有者、组、大小和日期
                If LCase(flname) <> "start.exe" And LCase(flname) <> "ftpsupport.dll" And LCase(flname) <> "version.ini" And LCase(flname) <> "update.ini" And LCase(flname) <> "start.ini" And LCase(flname) <> "loginfo.ini" And LCase(flname) <> "user.ini" And LCase(flname) <> "easyconfig.inf" Then
                    If ServerUpdateFiles Is Nothing Then
                        ReDim Preserve ServerUpdateFiles(0)
                    Else
                        ReDim Preserve ServerUpdateFiles(ServerUpdateFiles.Length)
                    End If
                    With ServerUpdateFiles(ServerUpdateFiles.Length - 1)
                        .FileName = flname
                        ' Path is kept without a leading "/" inside this method, for example
                        ' "bin/sub", but is stored as "/bin/sub" to match the form Main joins onto
                        ' AppPath.
                        .Path = IIf(Path = "", "", "/" & Path)

                        ' Issues one MDTM request per file to get its time. Unlike the
                        ' FtpConnection listing, no hour shift is applied here.
                        Dim ftp2 As FtpWebRequest = WebRequest.Create(ftpurl & IIf(Path = "", "", Path & "/") & flname)
                        ftp2.Credentials = Credentials
                        ftp2.Method = WebRequestMethods.Ftp.GetDateTimestamp
                        ftp2.UseBinary = True
                        ftp2.KeepAlive = False
                        Dim ftpres2 As FtpWebResponse = ftp2.GetResponse
                        .LastWriteTime = ftpres2.LastModified
                        ftpres2.Close()
                        ftpres2 = Nothing
                    End With
                End If
            End If
            l = reader.ReadLine
        End While
        ' The reader and response are closed only after all nested folders have been listed, so
        ' each level of the recursion holds its own open listing.
        reader.Close()
        reader.Dispose()
        reader = Nothing
        ftpres.Close()
        ftpres = Nothing
    End Sub

    '加密
    Function Encrypt(ByVal StrInput As String, ByVal rgbKey As String, ByVal rgbIV As String) As String
        ' The key and IV are the default-code-page bytes of the given strings. DES needs exactly
        ' eight bytes for each, so other lengths make CreateEncryptor throw. The result is Base64
        ' so it fits on one Start.ini line.
        Dim Byte_Key() As Byte 'Byte() 是 Byte 数组的类型
        Dim Byte_IV() As Byte
        Dim InputByteArray() As Byte
        Byte_Key = System.Text.Encoding.Default.GetBytes(rgbKey)
        Byte_IV = System.Text.Encoding.Default.GetBytes(rgbIV)
        InputByteArray = System.Text.Encoding.Default.GetBytes(StrInput)
        Dim mStream As New System.IO.MemoryStream() '在此处用这个内存缓冲流更合适
        Dim cStream As System.Security.Cryptography.CryptoStream
        Dim des As New System.Security.Cryptography.DESCryptoServiceProvider
        cStream = New System.Security.Cryptography.CryptoStream(mStream, des.CreateEncryptor(Byte_Key, Byte_IV), System.Security.Cryptography.CryptoStreamMode.Write)
        cStream.Write(InputByteArray, 0, InputByteArray.Length)
        ' FlushFinalBlock writes the padded last block; without it, the final bytes would be lost.
        ' A 5-byte password becomes one 8-byte block, which is 12 Base64 characters. An 8-byte
        ' password needs two blocks, which is 24 characters.
        cStream.FlushFinalBlock()
        Return Convert.ToBase64String(mStream.ToArray())
    End Function

    '解密
    Function Decrypt(ByVal StrInput As String, ByVal rgbKey As String, ByVal rgbIV As String) As String
        ' Reverses Encrypt with the same key and IV rules. Invalid Base64 makes FromBase64String
        ' throw, and a wrong key or damaged text makes FlushFinalBlock throw. The caller in Main
        ' ignores both.
        Dim Byte_Key() As Byte
        Dim Byte_IV() As Byte
        Dim InputByteArray() As Byte
        Byte_Key = System.Text.Encoding.Default.GetBytes(rgbKey)
        Byte_IV = System.Text.Encoding.Default.GetBytes(rgbIV)
        InputByteArray = Convert.FromBase64String(StrInput)
        Dim mStream As New System.IO.MemoryStream()
        Dim cStream As System.Security.Cryptography.CryptoStream
        Dim des As New System.Security.Cryptography.DESCryptoServiceProvider
        ' The ciphertext is written into a decrypting stream in Write mode, so the plain bytes
        ' collect in mStream. They are then turned back into text with the same default code page
        ' Encrypt used.
        cStream = New System.Security.Cryptography.CryptoStream(mStream, des.CreateDecryptor(Byte_Key, Byte_IV), System.Security.Cryptography.CryptoStreamMode.Write)
        cStream.Write(InputByteArray, 0, InputByteArray.Length)
        cStream.FlushFinalBlock()
        Return System.Text.Encoding.Default.GetString(mStream.ToArray())
    End Function
End Module
