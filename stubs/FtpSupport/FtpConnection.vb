' Stands in for FtpSupport.dll, the Windows-only FTP library that ships beside Start.exe.
' It holds only the members that Start.exe calls and hands the FTP work to FluentFTP.
Imports System.IO
Imports System.Text.RegularExpressions
Imports FluentFTP

Public Enum GenericRights
    GenericRead
End Enum

Public Enum FtpTransferType
    AsciiTransfer
    BinaryTransfer
End Enum

Public Structure Win32FindData
    Public FileName As String
    Public FileAttributes As FileAttributes
    Public LastWriteTime As Date
End Structure

Public Class FtpConnection
    Private ReadOnly Client As FtpClient

    '连接并登录，失败时抛出异常
    Public Sub New(ByVal Server As String, ByVal User As String, ByVal Password As String)
        Me.New(Server, 21, User, Password)
    End Sub

    Public Sub New(ByVal Server As String, ByVal Port As Integer, ByVal User As String, ByVal Password As String)
        Client = New FtpClient(Server, User, Password, Port)
        Client.Connect()
    End Sub

    Public Sub SetCurrentDirectory(ByVal Dir As String)
        Client.SetWorkingDirectory(RemotePath(Dir))
    End Sub

    Public Function FileExist(ByVal Name As String) As Boolean
        Return Client.FileExists(RemotePath(Name))
    End Function

    Public Function OpenFile(ByVal Name As String, ByVal Rights As GenericRights, ByVal TransferType As FtpTransferType) As Stream
        Dim Content() As Byte = Nothing
        Client.Config.DownloadDataType = DataType(TransferType)
        If Not Client.DownloadBytes(Content, RemotePath(Name)) Then Throw New IOException("无法读取文件：" & Name)
        Return New MemoryStream(Content)
    End Function

    '当前文件夹中的文件和文件夹
    Public Function FindFiles() As Win32FindData()
        Dim Found As New List(Of Win32FindData)
        For Each Item As FtpListItem In Client.GetListing()
            Dim Entry As Win32FindData
            Entry.FileName = Item.Name
            Entry.FileAttributes = If(Item.Type = FtpObjectType.Directory, FileAttributes.Directory, FileAttributes.Normal)
            Entry.LastWriteTime = Item.Modified
            Found.Add(Entry)
        Next
        Return Found.ToArray()
    End Function

    Public Sub GetFile(ByVal RemoteFile As String, ByVal LocalFile As String, ByVal FailIfExists As Boolean, ByVal Attributes As FileAttributes, ByVal TransferType As FtpTransferType)
        Client.Config.DownloadDataType = DataType(TransferType)
        If Client.DownloadFile(LocalFile, RemotePath(RemoteFile), If(FailIfExists, FtpLocalExists.Skip, FtpLocalExists.Overwrite)) <> FtpStatus.Success Then
            Throw New IOException("无法下载文件：" & RemoteFile)
        End If
        File.SetAttributes(LocalFile, Attributes)
    End Sub

    Public Sub Close()
        Client.Dispose()
    End Sub

    'Start.exe 拼出的路径中会有连续的斜杠，如 "//sub"
    Private Shared Function RemotePath(ByVal Path As String) As String
        Return Regex.Replace(Path, "/{2,}", "/")
    End Function

    Private Shared Function DataType(ByVal TransferType As FtpTransferType) As FtpDataType
        Return If(TransferType = FtpTransferType.AsciiTransfer, FtpDataType.ASCII, FtpDataType.Binary)
    End Function
End Class
