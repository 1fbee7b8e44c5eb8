' pelritoFTP's public calls against the test run's pyftpdlib server.
<Collection("ftp")>
Public Class FtpTests
    Private ReadOnly _ftp As FtpServer

    Public Sub New(oFtp As FtpServer)
        _ftp = oFtp
    End Sub

    <Fact>
    Public Sub PublicCallsActOnTheServer()
        ' NewDataFolder writes the fixture's host, port, user and password into K-Config.txt,
        ' which ReadConfigFromSettings then reads.
        Dim sData As String = NewDataFolder(_ftp)
        Dim oFtp As New pelritoFTP
        Dim lstErrors As New List(Of String)
        Dim lstProgress As New List(Of String)
        AddHandler oFtp.eErrorMessage, Sub(s) lstErrors.Add(s)
        AddHandler oFtp.eProgressMessage, Sub(s) lstProgress.Add(s)
        oFtp.ReadConfigFromSettings()
        Assert.True(oFtp.connect(True))
        Assert.True(oFtp.isConnected)
        Assert.Equal({"Connecting...", "Checking Credentials...", "Credentials OK"}, lstProgress)

        Dim sLocal As String = Path.Combine(sData, "a.txt")
        File.WriteAllText(sLocal, "hello")
        ' With True the upload also removes the local file once it is sent.
        Assert.True(oFtp.RetryedSend(sLocal, "/In/a.txt", True))
        Assert.False(File.Exists(sLocal))
        _ftp.Put("In/Sub/b.txt", "bb")
        ' A relative folder: its subfolder is entered from where the listing began.
        Dim lstAll As New List(Of String)
        Assert.True(oFtp.GetRecursiveFileList("In", lstAll))
        ' Each entry is a backslash path and its size after "=": bb is 2 bytes, hello is 5.
        Assert.Equal({"In\Sub\b.txt=2", "In\a.txt=5"}, lstAll.OrderBy(Function(s) s, StringComparer.Ordinal))
        ' GetFileList lists files and subfolders alike, each prefixed with the folder given and a
        ' backslash, so the leading backslash doubles.
        Assert.Equal({"\\In\Sub", "\\In\a.txt"}, oFtp.GetFileList("\In").OrderBy(Function(s) s, StringComparer.Ordinal))

        Assert.True(oFtp.RetryedRetrieve("\In\Sub\b.txt", Path.Combine(sData, "b.txt"), True))
        Assert.Equal("bb", File.ReadAllText(Path.Combine(sData, "b.txt")))
        Assert.False(_ftp.Has("In/Sub/b.txt"))
        ' The flag decides whether the server copy goes: True above deleted it, False keeps it.
        Assert.True(oFtp.RetrieveFromFTP("\In\a.txt", Path.Combine(sData, "a.txt"), False))
        Assert.True(_ftp.Has("In/a.txt"))

        Assert.True(oFtp.RenameFolder("\In", "\Out"))
        Assert.True(_ftp.Has("Out/a.txt"))
        Assert.True(oFtp.DeleteFromFTP("\Out\a.txt"))
        Assert.False(_ftp.Has("Out/a.txt"))

        Assert.Null(oFtp.GetFileList("\Missing"))
        Assert.False(oFtp.GetRecursiveFileList("\Missing", lstAll))
        Assert.False(oFtp.RenameFolder("\Missing", "\Other"))
        ' Each listing failure reports ErrFileList with the path as given; the failed rename
        ' reports SendErr with the folder name, its backslash gone.
        Assert.Equal({"ErrFileList:\Missing", "ErrFileList:\Missing", "SendErr:Missing"}, lstErrors)

        Assert.False(oFtp.connect(False))
        Assert.False(oFtp.isConnected)

        ' A refused login leaves no connection open.
        oFtp.Configure("", "", "wrong", 0)
        Assert.False(oFtp.connect(True))
        Assert.False(oFtp.isConnected)
    End Sub

    <Fact>
    Public Sub NoLoginWithoutConfiguredCredentials()
        ' A server that would take the user and password the class once had built in.
        Using oServer As New FtpServer("DemoCompany", "<ftp-password>")
            Dim oFtp As New pelritoFTP
            Dim lstErrors As New List(Of String)
            AddHandler oFtp.eErrorMessage, Sub(s) lstErrors.Add(s)
            ' With user and password left empty, connect fails with the one login message and no
            ' other error.
            oFtp.Configure("127.0.0.1", "", "", oServer.Port)
            Assert.False(oFtp.connect(True))
            Assert.Equal({"Company Login Failed"}, lstErrors)
        End Using
    End Sub
End Class
