' Moves files between local disk and an FTP server through a single Rebex Ftp client, with
' connection details taken from Configure or from application config keys. ReadConfigFromSettings
' or Configure should run before connect(True). connect(True) optionally applies a proxy, then
' connects, logs in, and switches to UTF-8 names and binary transfers. The send and retrieve
' methods compare remote and local file lengths after each transfer, and they delete the source
' only once the lengths match. The Retryed wrappers repeat a transfer, pausing between attempts
' and asking the user after repeated failures.
Imports Rebex.Net
Imports System.Net
Imports System.IO
Imports System.Text

''' <summary>
''' Wraps one Rebex Ftp client. Failures are reported through eErrorMessage and a False or Nothing
''' result rather than thrown, and steps are announced through eProgressMessage. The default host
''' and port stay in use until Configure replaces them; user and password are empty until then.
''' </summary>
Public Class pelritoFTP
    ''' <summary>
    ''' Created in New and reused by every call, so client state carries over between calls; for
    ''' example, the current remote directory set by GetFileList stays in place for later calls.
    ''' </summary>
    Private _client As Ftp
    Private _sHostname As String = "ie1.hostedftp.com"
    Private _iPort As Integer = 21
    Private _sUser As String = ""
    Private _sPassword As String = ""
    Public Event eErrorMessage(ByVal sMsg As String)
    Public Event eProgressMessage(ByVal sMsg As String)

    ''' <summary>
    ''' Any client state other than Disconnected counts as connected.
    ''' </summary>
    Public Function isConnected() As Boolean
        If _client Is Nothing Then Return False
        If _client.State = FtpState.Disconnected Then Return False
        Return True
    End Function

    Public Function connect(ByVal bConnect As Boolean) As Boolean
        ' If PROXYTYPE is empty or not above zero, the client's proxy is left untouched. Otherwise
        ' its number is cast straight to an FtpProxyType, and the other PROXY settings supply the
        ' proxy host, port and credentials.
        Dim sProxy As String = pelritoUtils.GetConfigSetting("PROXYTYPE")
        If sProxy <> "" Then
            If pelritoUtils.ToInt(sProxy) > 0 Then
                Dim eProxy_Type As FtpProxyType
                Dim sProxyUser As String
                Dim sProxyPassword As String
                Dim oNC As NetworkCredential

                eProxy_Type = CType(pelritoUtils.ToInt(sProxy), FtpProxyType)
                sProxyUser = pelritoUtils.GetConfigSetting("PROXYUSER")
                sProxyPassword = pelritoUtils.GetConfigSetting("PROXYPASS")
                oNC = New NetworkCredential(sProxyUser, sProxyPassword)

                _client.Proxy = New FtpProxy(eProxy_Type, pelritoUtils.GetConfigSetting("PROXYSERVER"), pelritoUtils.ToInt(pelritoUtils.GetConfigSetting("PROXYPORT")), oNC)
                ' An HTTP CONNECT proxy with no proxy user is used without authentication.
                If eProxy_Type = FtpProxyType.HttpConnect And sProxyUser = "" Then
                    _client.Proxy.AuthenticationMethod = FtpProxyAuthentication.None
                End If
            End If
        End If
        ' Records the last step reached so the handler can name the failure: 1 is the connect and
        ' 2 the login, while 0 or 3 fall into the generic Cerr message with the step number and
        ' host. For example, a failed login reports Company Login Failed and disconnects the
        ' half-open session.
        Dim iFailPoint As Integer = 0
        Try

            If bConnect Then
                RaiseEvent eProgressMessage("Connecting...")
                pelritoUtils.pauseForSecs(1)
                iFailPoint = 1
                _client.Connect(_sHostname, _iPort)
                RaiseEvent eProgressMessage("Checking Credentials...")
                pelritoUtils.pauseForSecs(1)
                iFailPoint = 2
                _client.Login(_sUser, _sPassword)
                RaiseEvent eProgressMessage("Credentials OK")
                pelritoUtils.pauseForSecs(1)
                iFailPoint = 3
                ' Binary mode keeps transferred bytes unchanged, which lets the length checks in
                ' the send and retrieve methods compare equal sizes.
                _client.Encoding = Encoding.UTF8
                _client.SetTransferType(FtpTransferType.Binary)
                Return True
            Else
                ' With bConnect False the call disconnects and returns False, so True only ever
                ' means a completed connect and login.
                _client.Disconnect()
                RaiseEvent eProgressMessage("Disconnecting...")
                pelritoUtils.pauseForSecs(1)
                Return False
            End If
        Catch ex As Exception
            If iFailPoint = 1 Then
                RaiseEvent eErrorMessage("Server unreachable")
                pelritoUtils.pauseForSecs(1)
            ElseIf iFailPoint = 2 Then
                RaiseEvent eErrorMessage("Company Login Failed")
                _client.Disconnect()
                pelritoUtils.pauseForSecs(1)
            Else
                RaiseEvent eErrorMessage("Cerr:" & iFailPoint & " " & _sHostname)
                pelritoUtils.pauseForSecs(1)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Any error from CreateDirectory, such as the folder already existing, is ignored, so the
    ''' result is always True and the check in SendToFTP never stops a send.
    ''' </summary>
    Private Function EnsureRemoteFolderExists(ByVal sRemoteFolder As String) As Boolean
        Try
            _client.CreateDirectory(sRemoteFolder)
        Catch
        End Try
        Return True
    End Function

    Public Function SendToFTP(ByVal sSourceName As String, ByVal sTargetName As String, ByVal bDeletLocalOnSuccess As Boolean) As Boolean
        Try
            RaiseEvent eProgressMessage("#Send " & Path.GetFileName(sSourceName))

            If Not EnsureRemoteFolderExists(Path.GetDirectoryName(sTargetName)) Then Return False
            _client.PutFile(sSourceName, sTargetName)
            ' The length check catches a partial upload; on a mismatch the local file is kept even
            ' when deletion was requested.
            If (_client.GetFileLength(sTargetName) <> pelritoUtils.GetFileLength(sSourceName)) Then
                RaiseEvent eErrorMessage(Path.GetFileName(sSourceName) & ":CheckFail")
                Return False
            End If

            If bDeletLocalOnSuccess Then
                File.Delete(sSourceName)
            End If
        Catch ex As Exception
            ' Any exception yields False, which RetryedSend counts as one failed attempt.
            RaiseEvent eErrorMessage("SendErr:" & Path.GetFileName(sSourceName))
            MessageBox.Show(sSourceName)
            MessageBox.Show(sTargetName)
            MessageBox.Show(ex.Message)
            Return False
        End Try
        Return True
    End Function

    Public Function RenameFolder(ByVal sOriginalFolder As String, ByVal sNewFolder As String) As Boolean
        Try
            _client.Rename(sOriginalFolder, sNewFolder)
            Return True
        Catch ex As Exception
            ' The message reuses the SendErr prefix with only the last segment of the original
            ' name.
            RaiseEvent eErrorMessage("SendErr:" & Path.GetFileName(sOriginalFolder))
            Return False
        End Try
    End Function

    Public Function GetFileList(ByVal sFolder As String) As List(Of String)
        Dim rValue As New List(Of String)
        Try
            _client.ChangeDirectory(sFolder)
            Dim theList As FtpList = _client.GetList()
            For Each item As FtpItem In theList
                ' Entries have the form \folder\name, so folder out with item a.txt gives
                ' \out\a.txt, and subfolder names are listed too. After success the working
                ' directory stays at sFolder; on failure the result is Nothing rather than a
                ' partial list.
                Dim sFullFileName As String = "\" & sFolder & "\" & item.Name
                rValue.Add(sFullFileName)
            Next
        Catch ex As Exception
            RaiseEvent eErrorMessage("ErrFileList:" & sFolder)
            Return Nothing
        End Try
        Return rValue
    End Function

    ''' <summary>
    ''' Appends "folder\name=size" lines to r, for example "out\a.txt=1024". Entries added before a
    ''' failure stay in r. After each listing the working directory goes back to where it was, so
    ''' a relative folder's subfolders resolve from the same place.
    ''' </summary>
    Public Function GetRecursiveFileList(ByVal sFolder As String, ByVal r As List(Of String)) As Boolean
        Try
            Dim sHome As String = _client.GetCurrentDirectory()
            _client.ChangeDirectory(sFolder)
            Dim theList As FtpList = _client.GetList()
            _client.ChangeDirectory(sHome)
            For Each item As FtpItem In theList
                ' Items reporting neither the directory nor the file flag are skipped.
                If item.IsDirectory Then
                    ' The first failing subfolder stops the walk, and its False passes up through
                    ' every level of recursion.
                    If Not GetRecursiveFileList(sFolder & "\" & item.Name, r) Then Return False
                ElseIf item.IsFile Then
                    Dim sLine As String = sFolder & "\" & item.Name & "=" & item.Size.ToString
                    r.Add(sLine)
                End If
            Next
        Catch ex As Exception
            RaiseEvent eErrorMessage("ErrFileList:" & sFolder)
            Return False
        End Try
        Return True
    End Function

    Public Function RetrieveFromFTP(ByVal sRemoteFile As String, ByVal sLocalFile As String, ByVal bDeleteafterSuccess As Boolean) As Boolean
        Try
            RaiseEvent eProgressMessage("#Retrieve " & Path.GetFileName(sRemoteFile))
            _client.GetFile(sRemoteFile, sLocalFile)
            ' The remote file is deleted only when the lengths match; a mismatch returns False and
            ' leaves the remote file in place.
            If (_client.GetFileLength(sRemoteFile) <> pelritoUtils.GetFileLength(sLocalFile)) Then
                RaiseEvent eErrorMessage(Path.GetFileName(sLocalFile) & ":CheckFail")
                Return False
            End If
            If bDeleteafterSuccess Then _client.DeleteFile(sRemoteFile)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            RaiseEvent eErrorMessage("GetErr:" & Path.GetFileName(sRemoteFile))
            Return False
        End Try
        Return True
    End Function

    Public Function RetryedRetrieve(ByVal sfile As String, ByVal sLocalFile As String, ByVal bDelAfterSucess As Boolean) As Object
        ' The first and second failures retry silently after a 3 second pause. From the third
        ' failure on, every failure asks the user, and answering No returns False. The result is a
        ' boxed True or False, and the loop only exits through those returns.
        Dim iCountFailures As Integer = 0
        While True
            Try
                If RetrieveFromFTP(sfile, sLocalFile, bDelAfterSucess) Then Return True
            Catch ex As Exception

            End Try
            iCountFailures += 1
            If iCountFailures > 2 Then
                If MessageBox.Show("Problem Retrieving, Retry?", "K-Sync", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.No Then
                    Return False
                End If
            End If
            pelritoUtils.pauseForSecs(3)
        End While
        Return Nothing
    End Function

    Public Function RetryedSend(ByVal sLocalFile As String, ByVal sRemoteFile As String, ByVal bDelLocalOnSuccess As Boolean) As Object
        ' Follows the same retry pattern as RetryedRetrieve; for example, three failed sends bring
        ' the first prompt, and answering Yes tries again after the pause.
        Dim iCountFailures As Integer = 0
        While True
            Try
                If SendToFTP(sLocalFile, sRemoteFile, bDelLocalOnSuccess) Then Return True
            Catch ex As Exception

            End Try
            iCountFailures += 1
            If iCountFailures > 2 Then
                If MessageBox.Show("Problem Sending, Retry?", "K-Sync", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.No Then
                    Return False
                End If
            End If
            pelritoUtils.pauseForSecs(3)
        End While
        Return Nothing
    End Function


    Public Sub Configure(ByVal sHostname As String, ByVal sUser As String, ByVal sPassword As String, ByVal iPort As Integer)
        ' Empty strings and a zero port keep the current value, so missing config keys fall back
        ' to the defaults or to earlier settings.
        If sHostname <> "" Then _sHostname = sHostname
        If sUser <> "" Then _sUser = sUser
        If sPassword <> "" Then _sPassword = sPassword
        If iPort <> 0 Then _iPort = iPort
    End Sub

    Private Function mkFTPLoginName(ByVal s As String) As String
        ' Spaces are removed and the prefix added, so North Yard becomes K-NorthYard.
        Dim s2 As String = s.Replace(" ", "")
        Return "K-" & s2
    End Function

    Public Sub ReadConfigFromSettings()
        Dim sHost As String = pelritoUtils.GetConfigSetting("FTPHOST")
        Dim iPort As Integer = pelritoUtils.ToInt(pelritoUtils.GetConfigSetting("FTPPORT"))
        Dim sUser As String = pelritoUtils.GetConfigSetting("FTPUSER")
        ' Without an FTPUSER setting, the login name is derived from the COMPANY setting.
        If sUser = "" Then sUser = mkFTPLoginName(pelritoUtils.GetConfigSetting("COMPANY"))
        Dim sPass As String = pelritoUtils.GetConfigSetting("FTPPASS")
        Configure(sHost, sUser, sPass, iPort)
    End Sub

    Public Sub New()
        _client = New Ftp
    End Sub

    Public Function DeleteFromFTP(ByVal sFile As String) As Boolean
        Try
            RaiseEvent eProgressMessage("#Remove " & Path.GetFileName(sFile))
            ' Success and failure both return True, so a remote file that cannot be deleted is not
            ' reported as an error.
            _client.DeleteFile(sFile)
            Return True
        Catch
            Return True
        End Try
    End Function

End Class
