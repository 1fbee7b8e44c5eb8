' Stand-in for the paid Rebex.Net FTP client (not to be had here): only the members that
' pelritoFTP calls, written from those calls, handing the real work on to FluentFTP.
Imports System.Collections.Generic
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports FluentFTP
Imports FluentFTP.Proxy.SyncProxy

Public Enum FtpState
    Disconnected
    Connected
End Enum

Public Enum FtpTransferType
    Binary
End Enum

''' <summary>The README lists these numbers as the PROXYTYPE setting.</summary>
Public Enum FtpProxyType
    None = 0
    Socks4 = 1
    Socks4a = 2
    Socks5 = 3
    HttpConnect = 4
    FtpUserAtHost = 5
    BlueCoat = 6
End Enum

Public Enum FtpProxyAuthentication
    Basic = 0
    None = 1
End Enum

Public Class FtpProxy
    Public ProxyType As FtpProxyType
    Public Host As String
    Public Port As Integer
    Public Credentials As NetworkCredential
    Public AuthenticationMethod As FtpProxyAuthentication = FtpProxyAuthentication.Basic

    Public Sub New(ByVal eType As FtpProxyType, ByVal sHost As String, ByVal iPort As Integer, ByVal oCredentials As NetworkCredential)
        ProxyType = eType
        Host = sHost
        Port = iPort
        Credentials = oCredentials
    End Sub
End Class

Public Class FtpItem
    Public Name As String
    Public IsDirectory As Boolean
    Public IsFile As Boolean
    Public Size As Long
End Class

Public Class FtpList
    Inherits List(Of FtpItem)
End Class

Public Class Ftp
    Private _client As FtpClient
    Private _encoding As Encoding = Encoding.UTF8
    Public Proxy As FtpProxy

    ''' <summary>
    ''' Backslashes become slashes and doubled separators one, so "\\Forms\a.JSN" is "/Forms/a.JSN".
    ''' A relative name stays relative and resolves against the folder ChangeDirectory set.
    ''' </summary>
    Private Shared Function RemotePath(ByVal sPath As String) As String
        Return Regex.Replace(sPath.Replace("\", "/"), "/{2,}", "/")
    End Function

    Public ReadOnly Property State As FtpState
        Get
            If _client IsNot Nothing AndAlso _client.IsConnected Then Return FtpState.Connected
            Return FtpState.Disconnected
        End Get
    End Property

    Public Property Encoding As Encoding
        Get
            Return _encoding
        End Get
        Set(ByVal value As Encoding)
            _encoding = value
            If _client IsNot Nothing Then _client.Encoding = value
        End Set
    End Property

    ''' <summary>Opens the connection (through Proxy when one is set) without logging in; throws when the server can't be reached.</summary>
    Public Sub Connect(ByVal sHost As String, ByVal iPort As Integer)
        If Proxy Is Nothing OrElse Proxy.ProxyType = FtpProxyType.None Then
            _client = New FtpClient(sHost, iPort)
        Else
            Dim oProfile As New FtpProxyProfile With {.ProxyHost = Proxy.Host, .ProxyPort = Proxy.Port, .FtpHost = sHost, .FtpPort = iPort}
            If Proxy.AuthenticationMethod <> FtpProxyAuthentication.None Then oProfile.ProxyCredentials = Proxy.Credentials
            Select Case Proxy.ProxyType
                Case FtpProxyType.Socks4 : _client = New FtpClientSocks4Proxy(oProfile)
                Case FtpProxyType.Socks4a : _client = New FtpClientSocks4aProxy(oProfile)
                Case FtpProxyType.Socks5 : _client = New FtpClientSocks5Proxy(oProfile)
                Case FtpProxyType.HttpConnect : _client = New FtpClientHttp11Proxy(oProfile)
                Case FtpProxyType.FtpUserAtHost : _client = New FtpClientUserAtHostProxy(oProfile)
                Case FtpProxyType.BlueCoat : _client = New FtpClientBlueCoatProxy(oProfile)
                Case Else : Throw New ArgumentException("Unknown proxy type " & CInt(Proxy.ProxyType))
            End Select
        End If
        _client.Encoding = _encoding
        _client.Credentials = Nothing
        Try
            _client.Connect()
        Catch ex As Exceptions.FtpCommandException When ex.CompletionCode = "530"
            ' The server answered and asks for a login, which is Login's step.
        End Try
    End Sub

    ''' <summary>Connects again with the credentials, so FluentFTP logs in; throws when they are refused.</summary>
    Public Sub Login(ByVal sUser As String, ByVal sPassword As String)
        _client.Credentials = New NetworkCredential(sUser, sPassword)
        _client.Connect()
    End Sub

    Public Sub Disconnect()
        If _client IsNot Nothing Then _client.Disconnect()
    End Sub

    Public Sub SetTransferType(ByVal eType As FtpTransferType)
        _client.Config.UploadDataType = FtpDataType.Binary
        _client.Config.DownloadDataType = FtpDataType.Binary
    End Sub

    Public Sub CreateDirectory(ByVal sPath As String)
        _client.CreateDirectory(RemotePath(sPath))
    End Sub

    Public Sub PutFile(ByVal sLocalPath As String, ByVal sRemotePath As String)
        If _client.UploadFile(sLocalPath, RemotePath(sRemotePath)) = FtpStatus.Failed Then Throw New IO.IOException("Upload failed: " & sRemotePath)
    End Sub

    Public Sub GetFile(ByVal sRemotePath As String, ByVal sLocalPath As String)
        If _client.DownloadFile(sLocalPath, RemotePath(sRemotePath)) = FtpStatus.Failed Then Throw New IO.IOException("Download failed: " & sRemotePath)
    End Sub

    Public Function GetFileLength(ByVal sRemotePath As String) As Long
        Return _client.GetFileSize(RemotePath(sRemotePath))
    End Function

    Public Sub DeleteFile(ByVal sRemotePath As String)
        _client.DeleteFile(RemotePath(sRemotePath))
    End Sub

    Public Sub Rename(ByVal sFrom As String, ByVal sTo As String)
        _client.Rename(RemotePath(sFrom), RemotePath(sTo))
    End Sub

    Public Sub ChangeDirectory(ByVal sPath As String)
        _client.SetWorkingDirectory(RemotePath(sPath))
    End Sub

    Public Function GetCurrentDirectory() As String
        Return _client.GetWorkingDirectory()
    End Function

    ''' <summary>Lists the current folder: its folders and files.</summary>
    Public Function GetList() As FtpList
        Dim oList As New FtpList
        For Each oItem As FtpListItem In _client.GetListing()
            oList.Add(New FtpItem With {.Name = oItem.Name, .IsDirectory = oItem.Type = FtpObjectType.Directory, .IsFile = oItem.Type = FtpObjectType.File, .Size = oItem.Size})
        Next
        Return oList
    End Function
End Class
