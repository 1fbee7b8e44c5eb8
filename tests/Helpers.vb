' Test helpers: a temporary data folder that Redirect.txt beside the exe under test points at, the
' sync screen pumped until its status reads what a run ends with, and a pyftpdlib server.
Imports System.Net
Imports System.Net.Sockets

Module Sync
    Public ReadOnly AppFolder As String = Path.GetDirectoryName(GetType(frmSync).Assembly.Location)

    ''' <summary>A new data folder with OutBox and Forms; each "NAME=value" goes into its K-Config.txt.</summary>
    Function NewDataFolder(oFtp As FtpServer, ParamArray sSettings() As String) As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "ksync-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(sFolder, "OutBox"))
        Directory.CreateDirectory(Path.Combine(sFolder, "Forms"))
        File.WriteAllText(Path.Combine(AppFolder, "Redirect.txt"), sFolder)
        If oFtp IsNot Nothing Then sSettings = oFtp.Settings.Concat(sSettings).ToArray()
        For Each sSetting As String In sSettings
            Dim iEq As Integer = sSetting.IndexOf("=")
            pelritoUtils.SetConfigSetting(sSetting.Substring(0, iEq), sSetting.Substring(iEq + 1))
        Next
        Return sFolder
    End Function

    ''' <summary>Writes a job of CRLF lines, as the devices write them, at MobileData\name\name.JFL.</summary>
    Function MakeJob(sData As String, sName As String, ParamArray sLines() As String) As String
        Dim sJob As String = Path.Combine(sData, "MobileData", sName, sName & ".JFL")
        Directory.CreateDirectory(Path.GetDirectoryName(sJob))
        File.WriteAllText(sJob, String.Join(vbCrLf, sLines) & vbCrLf)
        Return sJob
    End Function

    Function Status(f As Form) As String
        Return f.Controls("lblStatus").Text
    End Function

    ''' <summary>Shows the sync screen and pumps it until lblStatus reads sFinal; every status shown goes into lstSeen.</summary>
    Function RunSync(sFinal As String, Optional lstSeen As List(Of String) = Nothing, Optional oOnShow As Action(Of frmSync) = Nothing) As frmSync
        Dim f As New frmSync
        If lstSeen IsNot Nothing Then AddHandler f.Controls("lblStatus").TextChanged, Sub(s, e) lstSeen.Add(Status(f))
        f.Show()
        If oOnShow IsNot Nothing Then oOnShow(f)
        Pump(Function() Status(f) = sFinal, "status " & sFinal & ", last " & Status(f))
        Return f
    End Function

    Sub Pump(bDone As Func(Of Boolean), sWhat As String, Optional iSeconds As Integer = 120)
        Dim dEnd As Date = Date.Now.AddSeconds(iSeconds)
        Do Until bDone()
            If Date.Now > dEnd Then Throw New TimeoutException(sWhat)
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Sub Click(oControl As Control)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oControl, {EventArgs.Empty})
    End Sub

    Function FreePort() As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function
End Module

''' <summary>A pyftpdlib server on 127.0.0.1 on a free port, user K-DemoCo or the one given, writable, on a folder of its own.</summary>
Public Class FtpServer
    Implements IDisposable
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ksync-ftp-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly Log As New List(Of String)
    Private ReadOnly _process As Process

    Public Sub New()
        Me.New("K-DemoCo", "secret")
    End Sub

    Friend Sub New(sUser As String, sPassword As String)
        Directory.CreateDirectory(Root)
        Dim oStart As New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & Port & " -w -d " & Root & " -u " & sUser & " -P """ & sPassword & """") With {.UseShellExecute = False, .RedirectStandardError = True}
        _process = Process.Start(oStart)
        AddHandler _process.ErrorDataReceived, Sub(s, e)
                                                   SyncLock Log
                                                       Log.Add(e.Data)
                                                   End SyncLock
                                               End Sub
        _process.BeginErrorReadLine()
        Pump(AddressOf Listening, "FTP server on port " & Port, 20)
    End Sub

    Private Function Listening() As Boolean
        Try
            Using oClient As New TcpClient("127.0.0.1", Port)
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>The K-Config.txt settings of a cloud sync with this server, whose files are cleared.</summary>
    Public Function Settings() As String()
        For Each sDir As String In Directory.GetDirectories(Root) : Directory.Delete(sDir, True) : Next
        For Each sFile As String In Directory.GetFiles(Root) : File.Delete(sFile) : Next
        SyncLock Log
            Log.Clear()
        End SyncLock
        Return {"SYNC=Cloud", "FTPHOST=127.0.0.1", "FTPPORT=" & Port, "FTPUSER=K-DemoCo", "FTPPASS=secret"}
    End Function

    ''' <summary>Puts a file on the server, making its folders.</summary>
    Public Sub Put(sRelative As String, sContent As String)
        Dim sPath As String = Path.Combine(Root, sRelative)
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        File.WriteAllText(sPath, sContent)
    End Sub

    Public Function Has(sRelative As String) As Boolean
        Return File.Exists(Path.Combine(Root, sRelative))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _process.Kill()
        Directory.Delete(Root, True)
    End Sub
End Class

<CollectionDefinition("ftp")>
Public Class FtpCollection
    Implements ICollectionFixture(Of FtpServer)
End Class
