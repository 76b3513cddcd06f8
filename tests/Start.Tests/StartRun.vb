Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' One run of Start.exe as a user starts it: its own folder, a real pyftpdlib server on 127.0.0.1,
''' and its windows answered with keystrokes through xdotool.
''' </summary>
Public Class StartRun
    Implements IDisposable

    ''' <summary>
    ''' ServeFtp gives pyftpdlib this login, WriteStartIni writes the user and the encrypted
    ''' password, and the server-mode tests pass both on Start.exe's command line.
    ''' </summary>
    Public Const User As String = "update"
    Public Const Password As String = "update123"
    Public Const EncryptedPassword As String = "jOopTLsSDtqufpmv6bxVlW=="   'Password, as Start.exe encrypts it

    ''' <summary>
    ''' A GUID in "N" form (32 hex digits, no dashes) gives each run its own folder, and Dispose
    ''' deletes the whole tree.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "start-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly AppDir As String = Path.Combine(Root, "app")          'Start.exe's folder
    Public ReadOnly ServerDir As String = Path.Combine(Root, "server")    'the FTP server's root
    Public ReadOnly ClientMarker As String = Path.Combine(AppDir, "launched")    'written by the client when launched
    ''' <summary>
    ''' Chosen once in the constructor; tests may still write a different port into Start.ini to
    ''' point Start.exe at a port where nothing listens.
    ''' </summary>
    Public FtpPort As Integer
    Private FtpServer As Process
    Private Program As Process
    ''' <summary>
    ''' Ids of windows already handled, so a dialog that is still visible after its keystrokes is
    ''' not matched again by the next Answer with the same title.
    ''' </summary>
    Private ReadOnly Answered As New List(Of String)

    ''' <summary>
    ''' The three binaries come from the test's output folder, and File.Copy does not overwrite,
    ''' which only works because the folder is new.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(AppDir)
        Directory.CreateDirectory(ServerDir)
        For Each Name As String In {"Start.exe", "FtpSupport.dll", "FluentFTP.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Name), Path.Combine(AppDir, Name))
        Next
        ' The doubled quotes put the marker path in shell quotes, so a temp path with spaces still
        ' reaches touch as one argument.
        WriteFile("app/client.sh", "#!/bin/sh" & vbLf & "touch """ & ClientMarker & """" & vbLf)
        ' WriteAllText leaves the script without execute permission. The constructor waits for
        ' chmod so the script can run before any Start.
        Run("/bin/chmod", "+x client.sh").WaitForExit()
        FtpPort = FreePort()
    End Sub

    'Names are relative to Root, as "app/Version.ini" or "server/pkg/Update.ini".
    Public Sub WriteFile(ByVal Name As String, ByVal Text As String)
        Dim FullName As String = Path.Combine(Root, Name)
        Directory.CreateDirectory(Path.GetDirectoryName(FullName))
        File.WriteAllText(FullName, Text)
    End Sub

    ''' <summary>
    ''' The text is trimmed, so "1.0\r\n" reads back as "1.0". A missing file gives Nothing, which
    ''' is what the tests' Assert.Null checks for "never written".
    ''' </summary>
    Public Function ReadFile(ByVal Name As String) As String
        Dim FullName As String = Path.Combine(Root, Name)
        Return If(File.Exists(FullName), File.ReadAllText(FullName).Trim(), Nothing)
    End Function

    ''' <summary>
    ''' Every line ends in CRLF and More goes after the last one. For example, More = vbCrLf makes
    ''' the file end in a blank line. FtpFailureStart=1 is always written.
    ''' </summary>
    Public Sub WriteStartIni(ByVal Port As Integer, ByVal FtpDir As String, Optional ByVal More As String = "")
        WriteFile("app/Start.ini", "FtpServer=127.0.0.1" & vbCrLf & "FtpPort=" & Port & vbCrLf & "FtpDir=" & FtpDir & vbCrLf &
                  "FtpLoginUser=" & User & vbCrLf & "FtpLoginPwd=" & EncryptedPassword & vbCrLf & "FtpFailureStart=1" & vbCrLf &
                  "StartFileName=" & Path.Combine(AppDir, "client.sh") & vbCrLf & More)
    End Sub

    ''' <summary>An update package: Update.ini, a file at its top, one in a subfolder, and files that are never downloaded.</summary>
    Public Sub WritePackage(ByVal Folder As String, ByVal Version As String)
        ' Only this Update.ini carries UpdateFailureStart. An Update.ini written by hand in a test
        ' holds just the Version line.
        WriteFile(Folder & "/Update.ini", "Version=" & Version & vbCrLf & "UpdateFailureStart=1" & vbCrLf)
        WriteFile(Folder & "/a.txt", "top " & Version)
        WriteFile(Folder & "/sub/b.txt", "sub " & Version)
        ' Start.ini and User.ini exist on the server only so the tests can check that the local
        ' copies are left alone.
        WriteFile(Folder & "/Start.ini", "server's own")
        WriteFile(Folder & "/User.ini", "server's own")
    End Sub

    Public Sub ServeFtp(Optional ByVal Anonymous As Boolean = False)
        ' Without -u and -P, pyftpdlib serves anonymous logins only, rooted at ServerDir.
        FtpServer = Run("/usr/bin/python3", String.Format("-m pyftpdlib -i 127.0.0.1 -p {0} -d ""{1}""", FtpPort, ServerDir) &
                        If(Anonymous, "", String.Format(" -u {0} -P {1}", User, Password)))
        ' Polls with a TCP connect every 200 ms and returns on the first one that succeeds. After
        ' 20 s, Throw rethrows the last SocketException unchanged.
        Dim Until As Date = Now.AddSeconds(20)
        Do
            Try
                Using Probe As New TcpClient("127.0.0.1", FtpPort)
                    Return
                End Using
            Catch ex As SocketException
                If Now > Until Then Throw
                Thread.Sleep(200)
            End Try
        Loop
    End Sub

    Public Sub Start(ParamArray Args() As String)
        Answered.Clear()    'a new process may get the window ids of the last one
        ' Each argument becomes one space-separated word of Start.exe's command line. The process
        ' runs in AppDir, with the environment that Run sets.
        Program = Run("mono", "Start.exe " & String.Join(" ", Args))
    End Sub

    ''' <summary>Waits for the window with this title, focuses it and runs each xdotool command, e.g. "key Return".</summary>
    Public Sub Answer(ByVal Title As String, ParamArray XdotoolCommands() As String)
        ' Each pass lists every visible window with a non-empty name and acts on the first
        ' unanswered one whose name equals Title. Otherwise it sleeps 300 ms. It fails once
        ' Start.exe has exited or 40 s have passed.
        Dim Until As Date = Now.AddSeconds(40)
        Do
            ' The search output ends in a line feed, and RemoveEmptyEntries drops the empty piece
            ' after it.
            For Each Id As String In Xdotool("search --onlyvisible --name .").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                ' getwindowname prints the name followed by a newline, hence the Trim before the
                ' exact comparison.
                If Not Answered.Contains(Id) AndAlso Xdotool("getwindowname " & Id).Trim() = Title Then
                    Answered.Add(Id)
                    ' --sync waits until focus has actually moved, so the keystrokes that follow
                    ' reach this window.
                    Xdotool("windowfocus --sync " & Id)
                    For Each Command As String In XdotoolCommands
                        Xdotool(Command)
                    Next
                    Return
                End If
            Next
            If Program.HasExited OrElse Now > Until Then Throw New TimeoutException("no window " & Title)
            Thread.Sleep(300)
        Loop
    End Sub

    Public Sub WaitForExit()
        ' Waits up to 60 s; this throws instead of leaving a hung Start.exe for Dispose to kill.
        If Not Program.WaitForExit(60000) Then Throw New TimeoutException("Start.exe did not exit")
    End Sub

    ''' <summary>Whether the client wrote its marker within a few seconds of Start.exe's exit.</summary>
    Public ReadOnly Property ClientLaunched As Boolean
        Get
            ' The client script may still be running when Start.exe exits, so this polls every 200
            ' ms for up to 5 s. The marker persists, so tests delete it before a later run that
            ' checks it again.
            Dim Until As Date = Now.AddSeconds(5)
            Do Until File.Exists(ClientMarker)
                If Now > Until Then Return False
                Thread.Sleep(200)
            Loop
            Return True
        End Get
    End Property

    Private Function Run(ByVal FileName As String, ByVal Arguments As String) As Process
        Dim Info As New ProcessStartInfo(FileName, Arguments) With {.WorkingDirectory = AppDir, .UseShellExecute = False}
        ' MONO_IOMAP=all makes Mono resolve file paths case-insensitively and with backslashes.
        ' Every process started through Run gets it, not only Start.exe.
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(Info)
    End Function

    Private Shared Function Xdotool(ByVal Arguments As String) As String
        Dim Info As New ProcessStartInfo("xdotool", Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using Tool As Process = Process.Start(Info)
            ' Standard output is read to the end before waiting, so a full pipe cannot stall
            ' xdotool while this code waits for it to exit.
            Dim Output As String = Tool.StandardOutput.ReadToEnd()
            Tool.WaitForExit()
            Return Output
        End Using
    End Function

    Public Shared Function FreePort() As Integer
        ' Port 0 lets the OS pick a free loopback port. The listener is then stopped, leaving the
        ' port unbound for pyftpdlib, or unused in the unreachable-server test.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
        Return Port
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Program or FtpServer is Nothing when that test never started it, and only processes
        ' still running are killed before Root is deleted.
        For Each Running As Process In {Program, FtpServer}
            If Running IsNot Nothing AndAlso Not Running.HasExited Then Running.Kill()
        Next
        Directory.Delete(Root, True)
    End Sub
End Class
