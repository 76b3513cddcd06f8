Imports System.IO
Imports Xunit

''' <summary>Each job of Start.exe, run as its own process under Mono and Xvfb. One class: the runs share the display, one at a time.</summary>
Public Class StartTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new StartTests for each test, so each test gets its own StartRun, with a fresh
    ''' folder and port, and Dispose removes it afterward.
    ''' </summary>
    Private ReadOnly Run As New StartRun()

    Public Sub Dispose() Implements IDisposable.Dispose
        Run.Dispose()
    End Sub

    ''' <summary>
    ''' Both downloaded files must hold the 2.0 text, and the server's User.ini must not have been
    ''' copied. Callers check Start.ini separately, because the local one also exists.
    ''' </summary>
    Private Sub AssertUpdatedFrom(ByVal Folder As String)
        Assert.Equal("top 2.0", Run.ReadFile(Folder & "/a.txt"))
        Assert.Equal("sub 2.0", Run.ReadFile(Folder & "/sub/b.txt"))
        Assert.False(File.Exists(Path.Combine(Run.Root, Folder, "User.ini")))
    End Sub

    <Fact>
    Public Sub RemoteUpdateDownloadsTheNewFilesAndLaunchesTheClient()
        Run.WritePackage("server/pkg", "2.0")
        Run.ServeFtp()
        ' With More = vbCrLf the file ends in a blank line, and the run must still read the
        ' settings and update.
        Run.WriteStartIni(Run.FtpPort, "pkg", vbCrLf)     'ends in a blank line
        Run.WriteFile("app/Version.ini", "1.0")
        Run.Start()
        Run.Answer("发现新版本", "key Return")
        Run.Answer("升级成功", "key Return")
        Run.WaitForExit()
        AssertUpdatedFrom("app")
        ' The local Start.ini still begins with the line WriteStartIni wrote, so the server's
        ' "server's own" copy was not downloaded over it.
        Assert.StartsWith("FtpServer=127.0.0.1", Run.ReadFile("app/Start.ini"))
        Assert.Equal("2.0", Run.ReadFile("app/Version.ini"))
        Assert.True(Run.ClientLaunched)

        Run.WriteFile("server/bump/Update.ini", "Version=3.0")   'a new version and no file to download
        ' The second run reuses the same app folder, now at 2.0. Version.ini must reach 3.0 even
        ' though the folder holds no file besides Update.ini.
        Run.WriteStartIni(Run.FtpPort, "bump")
        Run.Start()
        Run.Answer("发现新版本", "key Return")
        Run.Answer("升级成功", "key Return")
        Run.WaitForExit()
        Assert.Equal("3.0", Run.ReadFile("app/Version.ini"))
    End Sub

    <Fact>
    Public Sub AnonymousServerIsUpdatedThroughFtpWebRequest()
        Run.WritePackage("server/pkg", "2.0")
        ' SetLength gives a 100,000,000-byte file of zeros without writing them, and the assertion
        ' after the run checks that every byte arrived.
        Using Big As New FileStream(Path.Combine(Run.ServerDir, "pkg", "big.bin"), FileMode.Create)
            Big.SetLength(100000000)    'its size widens the listing's columns
        End Using
        ' The server accepts only anonymous logins, and this Start.ini has an empty FtpLoginUser,
        ' no FtpLoginPwd and no FtpFailureStart.
        Run.ServeFtp(Anonymous:=True)
        Run.WriteFile("app/Start.ini", "FtpServer=127.0.0.1" & vbCrLf & "FtpPort=" & Run.FtpPort & vbCrLf & "FtpDir=pkg" & vbCrLf &
                      "FtpLoginUser=" & vbCrLf & "StartFileName=" & Path.Combine(Run.AppDir, "client.sh") & vbCrLf)
        Run.Start()
        Run.Answer("发现新版本", "key Return")
        Run.Answer("升级成功", "key Return")
        Run.WaitForExit()
        AssertUpdatedFrom("app")
        Assert.Equal(100000000, New FileInfo(Path.Combine(Run.AppDir, "big.bin")).Length)
        Assert.Equal("2.0", Run.ReadFile("app/Version.ini"))
        Assert.True(Run.ClientLaunched)
    End Sub

    <Fact>
    Public Sub UpToDateLaunchesAtOnceAndCancelLeavesAllAsItWas()
        Run.WritePackage("server/pkg", "2.0")
        Run.ServeFtp()
        Run.WriteStartIni(Run.FtpPort, "pkg")
        ' With the versions equal, no dialog is answered. Start.exe must launch the client and
        ' exit without downloading.
        Run.WriteFile("app/Version.ini", "2.0")
        Run.Start()
        Run.WaitForExit()
        Assert.True(Run.ClientLaunched)
        Assert.Null(Run.ReadFile("app/a.txt"))

        ' The marker from the first run would make ClientLaunched true regardless, so it is
        ' removed before the cancel run.
        File.Delete(Run.ClientMarker)
        Run.WriteFile("app/Version.ini", "1.0")
        Run.Start()
        ' Escape dismisses the new-version dialog. No file may be downloaded, Version.ini stays at
        ' 1.0, and the client is not launched.
        Run.Answer("发现新版本", "key Escape")
        Run.WaitForExit()
        Assert.Null(Run.ReadFile("app/a.txt"))
        Assert.Equal("1.0", Run.ReadFile("app/Version.ini"))
        Assert.False(Run.ClientLaunched)
    End Sub

    <Fact>
    Public Sub UnreachableServerAsksForTheLoginAndKeepsIt()
        Run.WritePackage("server/pkg", "2.0")
        Run.ServeFtp()
        ' A second FreePort call gives a port where nothing listens, so the first connect fails
        ' and the settings dialog is shown.
        Run.WriteStartIni(StartRun.FreePort(), "pkg")
        Run.WriteFile("app/Version.ini", "1.0")
        Run.Start()
        Run.Answer("提示", "key Return")
        Run.Answer("升级服务器设置", "key Tab", "type " & Run.FtpPort, "key Return")   'Tab selects the port
        Run.Answer("发现新版本", "key Return")
        Run.Answer("升级成功", "key Return")
        Run.WaitForExit()
        AssertUpdatedFrom("app")
        Dim StartIni As String = Run.ReadFile("app/Start.ini")
        ' The CRLF file that WriteStartIni wrote has no "FtpPort=…" followed by a bare line feed,
        ' which is Environment.NewLine on Linux. So this passes only if Start.exe rewrote
        ' Start.ini with the typed port.
        Assert.Contains("FtpPort=" & Run.FtpPort & Environment.NewLine, StartIni)
        Assert.Contains("FtpLoginPwd=" & StartRun.EncryptedPassword & Environment.NewLine, StartIni)
        Assert.DoesNotContain(StartRun.Password, StartIni)
    End Sub

    <Fact>
    Public Sub ServerModeDownloadsThePackageIntoUpdateTemp()
        Run.WritePackage("server/pkg", "2.0")
        Run.ServeFtp()
        ' FtpDir is empty, so the package folder comes only from the command line.
        Run.WriteStartIni(Run.FtpPort, "")
        ' Server mode gets the host, user, plain password and folder as arguments, and downloads
        ' into app/UpdateTemp instead of the program's folder.
        Run.Start("Server", "127.0.0.1", StartRun.User, StartRun.Password, "pkg")
        Run.Answer("发现新版本", "key Return")
        Run.Answer("提示", "key Return")
        Run.WaitForExit()
        AssertUpdatedFrom("app/UpdateTemp")
        Assert.Equal("2.0", Run.ReadFile("app/UpdateTemp/Version.ini"))
        ' The package's Update.ini also had an UpdateFailureStart line. After trimming, the saved
        ' copy must hold only "Version=2.0".
        Assert.Equal("Version=2.0", Run.ReadFile("app/UpdateTemp/Update.ini"))
        Assert.False(Run.ClientLaunched)

        Directory.Delete(Path.Combine(Run.AppDir, "UpdateTemp"), True)
        ' The package now sits at the server's top folder, so the run without a folder argument
        ' has something to fetch.
        Run.WritePackage("server", "2.0")
        Run.Start("Server", "127.0.0.1", StartRun.User, StartRun.Password)     'no folder: the server's top
        Run.Answer("发现新版本", "key Return")
        Run.Answer("提示", "key Return")
        Run.WaitForExit()
        AssertUpdatedFrom("app/UpdateTemp")
    End Sub

    <Fact>
    Public Sub RunModeCopiesUpdateTempIntoTheProgramsFolder()
        Run.WritePackage("app/UpdateTemp", "2.0")
        ' UpdateMode=run copies the prepared UpdateTemp. No FTP server is started and no dialog is
        ' answered, so the run must finish without the network.
        Run.WriteStartIni(Run.FtpPort, "", "UpdateMode=run")
        Run.WriteFile("app/Version.ini", "1.0")
        Run.Start()
        Run.WaitForExit()
        AssertUpdatedFrom("app")
        Assert.StartsWith("FtpServer=127.0.0.1", Run.ReadFile("app/Start.ini"))
        Assert.Equal("2.0", Run.ReadFile("app/Version.ini"))
        Assert.True(Run.ClientLaunched)
    End Sub

    <Fact>
    Public Sub DeleteRemovesVersionIni()
        Run.WriteFile("app/Version.ini", "1.0")
        Run.Start("Delete")
        Run.WaitForExit()
        Assert.Null(Run.ReadFile("app/Version.ini"))
    End Sub

    <Fact>
    Public Sub ErrorsAreToldAndTheClientStartsWhenFtpFailureStartAllows()
        ' Without Start.ini there is no FtpFailureStart either, so after the error prompt the
        ' client must not be launched.
        Run.Start()     'no Start.ini
        Run.Answer("提示", "key Return")
        Run.WaitForExit()
        Assert.False(Run.ClientLaunched)

        Run.WritePackage("server/pkg", "2.0")
        Run.ServeFtp()
        ' The package is under pkg and the top folder has no Update.ini. FtpFailureStart=1 makes
        ' Start.exe launch the client after the error prompt.
        Run.WriteStartIni(Run.FtpPort, "")   'the server's top folder has no Update.ini
        Run.Start()
        Run.Answer("提示", "key Return")
        Run.WaitForExit()
        Assert.True(Run.ClientLaunched)

        ' The marker is removed only here: the first run must not have written it, and the second
        ' did.
        File.Delete(Run.ClientMarker)
        Run.WriteStartIni(Run.FtpPort, "missing")
        Run.Start()
        Run.Answer("提示", "key Return")
        Run.WaitForExit()
        Assert.True(Run.ClientLaunched)
        Assert.Null(Run.ReadFile("app/a.txt"))
    End Sub
End Class
