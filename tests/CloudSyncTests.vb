' The sync screen's cloud jobs against the test run's pyftpdlib server.
<Collection("ftp")>
Public Class CloudSyncTests
    ''' <summary>
    ''' The pyftpdlib server shared by the ftp collection; NewDataFolder calls its Settings, which
    ''' empties its folders and log, so each test sees only the files it puts there.
    ''' </summary>
    Private ReadOnly _ftp As FtpServer

    Public Sub New(oFtp As FtpServer)
        _ftp = oFtp
    End Sub

    <Fact>
    Public Sub CloudSyncSendsTheOutboxJpgAndSsfFirstThenCompletesAndCloses()
        ' No FTPUSER: the login is "K-" and COMPANY without its spaces.
        Dim sData As String = NewDataFolder(_ftp, "FTPUSER=", "COMPANY=Demo Co", "USERNAME=Field1")
        Dim sOutbox As String = Path.Combine(sData, "OutBox")
        ' The JFL is written first, yet the server log must show it stored last: the JPG and SSF
        ' files go before the job file. Each file holds its own name so its server copy can be
        ' checked.
        For Each sName As String In {"c.JFL", "a.JPG", "b.SSF"}
            File.WriteAllText(Path.Combine(sOutbox, sName), sName)
        Next
        Dim lstSeen As New List(Of String)
        Using f As frmSync = RunSync("Sync Complete", lstSeen)
            Assert.Equal("3 File(s) sent" & Environment.NewLine & "0 Job(s) retrieved", f.Controls("lblSummary").Text)
            Assert.Equal("OK", f.Controls("lnkAbort").Text)
            ' Click raises the protected OnClick by reflection; once the run is complete, the link
            ' reads OK and closes the window.
            Click(f.Controls("lnkAbort"))
            Pump(Function() f.IsDisposed, "the window closes on OK")
        End Using
        Assert.Equal({"No Assignments", "No Forms Folder"}, lstSeen.Where(Function(s) s.StartsWith("No ")))
        Assert.Empty(Directory.GetFiles(sOutbox))
        For Each sName As String In {"c.JFL", "a.JPG", "b.SSF"}
            ' The login worked only as K-DemoCo, the fixture's user: with FTPUSER empty, COMPANY
            ' Demo Co drops its space and takes the K- prefix. Uploads land in MobileSends.
            Assert.Equal(sName, File.ReadAllText(Path.Combine(_ftp.Root, "MobileSends", sName)))
        Next
        Dim lstStored As List(Of String) = _ftp.Log.Where(Function(s) s IsNot Nothing AndAlso s.Contains(" STOR ")).ToList()
        Assert.Equal(3, lstStored.Count)
        Assert.Contains("c.JFL", lstStored.Last())
    End Sub

    <Theory>
    <InlineData("FTPPORT", "Server unreachable")>
    <InlineData("PROXYPORT", "Server unreachable")>
    <InlineData("FTPPASS", "Company Login Failed")>
    Public Sub ConnectFailureHaltsTheSyncWithItsMessage(sSetting As String, sMessage As String)
        ' A closed FTP port, a closed SOCKS5 proxy in front of a live server, or a wrong password.
        Dim sValue As String = If(sSetting = "FTPPASS", "wrong", FreePort().ToString())
        ' PROXYTYPE is blank except in the proxy row, where 3 is Socks5 in FtpProxyType; the row's
        ' own setting is written after the fixture's FTPPORT or FTPPASS. FreePort gives a port
        ' nothing listens on.
        Dim sData As String = NewDataFolder(_ftp, "PROXYTYPE=" & If(sSetting = "PROXYPORT", "3", ""), "PROXYSERVER=127.0.0.1", sSetting & "=" & sValue)
        File.WriteAllText(Path.Combine(sData, "OutBox", "a.JFL"), "a")
        Using f As frmSync = RunSync(sMessage)
            pelritoUtils.pauseForSecs(3)
            Assert.Equal(sMessage, Status(f))
        End Using
        Assert.True(File.Exists(Path.Combine(sData, "OutBox", "a.JFL")))
        Assert.False(_ftp.Has("MobileSends/a.JFL"))
    End Sub

    <Fact>
    Public Sub AssignmentsLandInJobFoldersAndCsvBecomesJfl()
        Dim sData As String = NewDataFolder(_ftp, "USERNAME=Field1")
        ' Field1 is the server folder named by USERNAME; a JFL there is copied unchanged into a
        ' job folder of its own name.
        _ftp.Put("Field1/J1.JFL", "{Job:""J1""},")
        ' An unpaired CSV becomes job Plots, keeping Plots.CSV and writing each row as a PLOT
        ' record: first column as _FOID, the others under their headers, with POINT(0 0) and style
        ' Green,112.
        _ftp.Put("Field1/Plots.csv", "ID,Name,Depth" & vbCrLf & "1,North,2" & vbCrLf & "2,South,3" & vbCrLf)
        ' A burialrecords and deeds pair sharing a prefix makes job Site9. The two P1 rows merge
        ' into one record, the second adding 2nd-prefixed fields; the last row has no plot ID, so
        ' its key is B~2~3 from section, row and number.
        _ftp.Put("Field1/Site9_burialrecords.csv", String.Join(vbCrLf,
                 "PlotID,Section,Row,Number,Grave,Forename,Surname,Born,Died,Age,Notes,Buried",
                 "P1,A,1,1,G1,John,Smith,1900,1980,80,none,1980-05-01",
                 "P1,A,1,1,G1,Mary,Smith,1905,1990,85,none,1990-06-01",
                 "P2,A,1,2,G2,Tom,Jones,1910,1970,60,none,1970-01-01",
                 ",B,2,3,G3,Ann,Brown,1920,1999,79,none,1999-02-02"))
        ' Deeds join on the same key, adding D_Owner to P1 and to B~2~3, and nothing to P2.
        _ftp.Put("Field1/Site9_deeds.csv", "PlotID,Section,Row,Number,Owner" & vbCrLf & "P1,A,1,1,Alice" & vbCrLf & ",B,2,3,Bob" & vbCrLf)
        ' A second pair in the same sync gets its own job too.
        _ftp.Put("Field1/Site8_burialrecords.csv", "PlotID,Section,Row,Number,Name" & vbCrLf & "Q1,C,1,1,Quarry Plot North" & vbCrLf)
        ' A header-only deeds file still pairs with Site8's records, giving Site8 a job. Counting
        ' notes.txt, seven files sit in Field1, matching the seven the summary reports.
        _ftp.Put("Field1/Site8_deeds.csv", "PlotID" & vbCrLf)
        _ftp.Put("Field1/notes.txt", "n")
        Using f As frmSync = RunSync("Sync Complete")
            Assert.EndsWith("7 Job(s) retrieved", f.Controls("lblSummary").Text)
        End Using
        Dim sJobs As String = Path.Combine(sData, "MobileData")
        Assert.Equal("{Job:""J1""},", File.ReadAllText(Path.Combine(sJobs, "J1", "J1.JFL")))
        Assert.True(File.Exists(Path.Combine(sJobs, "Plots", "Plots.CSV")))
        Assert.Equal({"{_CLASS:""PLOT"",_FOID:""1"",_GEOM:""POINT(0 0)"",_STYLE:""Green,112"",Name:""North"",Depth:""2""},",
                      "{_CLASS:""PLOT"",_FOID:""2"",_GEOM:""POINT(0 0)"",_STYLE:""Green,112"",Name:""South"",Depth:""3""},"},
                     File.ReadAllLines(Path.Combine(sJobs, "Plots", "Plots.JFL")))
        Dim sSite As String() = File.ReadAllLines(Path.Combine(sJobs, "Site9", "Site9.JFL"))
        Assert.Equal(3, sSite.Length)
        Assert.Contains(",Forename:""John"",", sSite(0))
        Assert.Contains(",D_Owner:""Alice"",2nd Buried:""1990-06-01"",2nd Surname:""Smith"",2nd Forename:""Mary"",", sSite(0))
        Assert.DoesNotContain("D_", sSite(1))
        ' With no plot ID, both files name the plot by section, row and number.
        Assert.Contains("_FOID:""B~2~3"",", sSite(2))
        Assert.EndsWith(",D_Owner:""Bob""},", sSite(2))
        Assert.Contains("_FOID:""Q1"",", File.ReadAllText(Path.Combine(sJobs, "Site8", "Site8.JFL")))
        Assert.Equal("n", File.ReadAllText(Path.Combine(sData, "inbox", "notes.txt")))
        Assert.Empty(Directory.GetFiles(Path.Combine(_ftp.Root, "Field1")))
    End Sub

    <Fact>
    Public Sub FormsAreFetchedOnlyWhenTheServerAuditDiffers()
        Dim sData As String = NewDataFolder(_ftp, "USERNAME=Field1")
        Dim sForms As String = Path.Combine(sData, "Forms")
        ' Local audit v1 differs from the server's v2, so forms are fetched and the audit
        ' replaced; the second run finds both at v2, reports All forms OK and leaves the deleted
        ' Plot.JSN unfetched.
        File.WriteAllText(Path.Combine(sForms, "Audit.txt"), "v1")
        _ftp.Put("Forms/Audit.txt", "v2")
        _ftp.Put("Forms/Plot.JSN", "{form}")
        Using RunSync("Sync Complete")
        End Using
        Assert.Equal("{form}", File.ReadAllText(Path.Combine(sForms, "Plot.JSN")))
        Assert.Equal("v2", File.ReadAllText(Path.Combine(sForms, "Audit.txt")))

        File.Delete(Path.Combine(sForms, "Plot.JSN"))
        Dim lstSeen As New List(Of String)
        Using RunSync("Sync Complete", lstSeen)
        End Using
        Assert.Contains("All forms OK", lstSeen)
        Assert.False(File.Exists(Path.Combine(sForms, "Plot.JSN")))
    End Sub

    ''' <summary>A data folder whose mapping folder is ALTERNATIVEFOLDER in K-Overlay.txt.</summary>
    Private Function MapsFolder(sData As String) As String
        Dim sMaps As String = Path.Combine(sData, "Maps")
        Directory.CreateDirectory(sMaps)
        pelritoUtils.SetSetting("ALTERNATIVEFOLDER", sMaps, Path.Combine(sData, "K-Overlay.txt"))
        Return sMaps
    End Function

    <Fact>
    Public Sub MapSyncLinkTurnsMapsOnAndMirrorsOsData()
        Dim sData As String = NewDataFolder(_ftp, "USERNAME=Field1", "COMPANY=LANVIVAN")
        Dim sMaps As String = MapsFolder(sData)
        ' b.jpg already exists here and keeps its old content, whereas the MAPSYNCFOLDER run
        ' replaces an existing file.
        File.WriteAllText(Path.Combine(sMaps, "b.jpg"), "old-b")
        Directory.CreateDirectory(Path.Combine(sData, "temp", "Vector"))
        File.WriteAllText(Path.Combine(sData, "temp", "Vector", "old.PMM"), "")
        _ftp.Put("OS DATA/Area/a.jpg", "new-a")
        _ftp.Put("OS DATA/b.jpg", "new-b")
        ' A server file named ... is not copied, and the stale PMM under temp\Vector is removed.
        _ftp.Put("OS DATA/...", "c")
        ' The link is clicked as the window opens, switching MapSync on for this run and in the
        ' config; a second click switches it off.
        Using f As frmSync = RunSync("Sync Complete", Nothing, Sub(oForm) Click(oForm.Controls("lnkMapSync")))
            Assert.Equal("MapSync: Active", f.Controls("lnkMapSync").Text)
            Assert.Equal("On", pelritoUtils.GetConfigSetting("MapSync"))
            Click(f.Controls("lnkMapSync"))
            Assert.Equal("MapSync: Off", f.Controls("lnkMapSync").Text)
            Assert.Equal("Off", pelritoUtils.GetConfigSetting("MapSync"))
        End Using
        Assert.Equal("new-a", File.ReadAllText(Path.Combine(sMaps, "Area", "a.jpg")))
        Assert.Equal("old-b", File.ReadAllText(Path.Combine(sMaps, "b.jpg")))
        Assert.False(File.Exists(Path.Combine(sMaps, "...")))
        Assert.False(File.Exists(Path.Combine(sData, "temp", "Vector", "old.PMM")))
        Assert.True(_ftp.Has("OS DATA/Area/a.jpg"))
    End Sub

    <Fact>
    Public Sub MapSyncFolderIsAFullSyncWithoutItsOwnLevel()
        ' With MAPSYNCFOLDER North only OS DATA/North is mirrored, straight into the maps folder:
        ' North/Area/d.jpg lands at Maps\Area\d.jpg and replaces old-d, while South is left out.
        Dim sData As String = NewDataFolder(_ftp, "USERNAME=Field1", "MAPSYNCFOLDER=North", "MapSync=On")
        Dim sMaps As String = MapsFolder(sData)
        Directory.CreateDirectory(Path.Combine(sMaps, "Area"))
        File.WriteAllText(Path.Combine(sMaps, "Area", "d.jpg"), "old-d")
        _ftp.Put("OS DATA/North/Area/d.jpg", "new-d")
        _ftp.Put("OS DATA/South/e.jpg", "e")
        Using RunSync("Sync Complete")
        End Using
        Assert.Equal("new-d", File.ReadAllText(Path.Combine(sMaps, "Area", "d.jpg")))
        Assert.False(File.Exists(Path.Combine(sMaps, "e.jpg")))
    End Sub
End Class
