' The sync screen's local jobs, each through frmSync shown on a data folder.
Imports System.IO.Compression

''' <summary>
''' These tests use SYNC=Local with no FTP server, and each run is awaited until the status reads
''' Copied to Outbox.
''' </summary>
Public Class SyncScreenTests

    <Fact>
    Public Sub OpenShowsTheCloudImagesAndTheMapSyncLinkOnlyWhenCalledFor()
        ' Without the company or MapSync settings the cloud image shows and the MapSync link stays
        ' hidden.
        NewDataFolder(Nothing, "SYNC=Local")
        Using f As frmSync = RunSync("Copied to Outbox")
            Assert.True(f.Controls("pelritoProgressBar").Controls("picFull").Visible)
            Assert.False(f.Controls("lnkMapSync").Visible)
        End Using
        ' This COMPANY value with MapSync=On shows the link as Active.
        NewDataFolder(Nothing, "SYNC=Local", "COMPANY=Lanvivan", "MapSync=On")
        Using f As frmSync = RunSync("Copied to Outbox")
            Assert.True(f.Controls("lnkMapSync").Visible)
            Assert.Equal("MapSync: Active", f.Controls("lnkMapSync").Text)
        End Using
        ' MAPSYNCFOLDER alone also shows the link, reading Off because MapSync was never set.
        NewDataFolder(Nothing, "SYNC=Local", "MAPSYNCFOLDER=North")
        Using f As frmSync = RunSync("Copied to Outbox")
            Assert.True(f.Controls("lnkMapSync").Visible)
            Assert.Equal("MapSync: Off", f.Controls("lnkMapSync").Text)
        End Using
    End Sub

    <Fact>
    Public Sub LocalSyncCopiesCurrentJobToOutbox()
        Dim sData As String = NewDataFolder(Nothing, "SYNC=Local")
        Dim sJob As String = MakeJob(sData, "A12", "{Job:""A12""},")
        pelritoUtils.SetConfigSetting("CURRENTJOB", sJob)
        Using RunSync("Copied to Outbox")
        End Using
        ' With no other option the current job is copied unchanged under its own name.
        Assert.Equal(File.ReadAllText(sJob), File.ReadAllText(Path.Combine(sData, "OutBox", "A12.JFL")))
    End Sub

    <Fact>
    Public Sub WholeJobGoesOutWithDeviceNameLogAndTheSsfFilesOfAFinishedJob()
        ' OUTBOXFORMAT Name Device puts DEVICE before the job name, so A12 goes out as D7A12.JFL
        ' with D7A12.LOG.
        Dim sData As String = NewDataFolder(Nothing, "SYNC=Local", "OUTBOXFORMAT=Name Device", "DEVICE=D7")
        Dim sJob As String = MakeJob(sData, "A12", "{Job:""A12""},")
        pelritoUtils.SetConfigSetting("CURRENTJOB", sJob)
        File.WriteAllText(Path.ChangeExtension(sJob, ".LOG"), "log")
        ' The SSF stays back while no .FIN file marks the job finished.
        File.WriteAllText(Path.ChangeExtension(sJob, ".SSF"), "ssf")
        Using RunSync("Copied to Outbox")
        End Using
        Dim sOutbox As String = Path.Combine(sData, "OutBox")
        Assert.True(File.Exists(Path.Combine(sOutbox, "D7A12.JFL")))
        Assert.Equal("log", File.ReadAllText(Path.Combine(sOutbox, "D7A12.LOG")))
        Assert.False(File.Exists(Path.Combine(sOutbox, "A12.SSF")))

        ' Once the job is finished its SSF files go too, and are kept as .backupSSF.
        File.WriteAllText(Path.ChangeExtension(sJob, ".FIN"), "")
        Using RunSync("Copied to Outbox")
        End Using
        ' Once finished, the SSF goes under the plain job name, without the device prefix, and the
        ' local file becomes .backupSSF.
        Assert.Equal("ssf", File.ReadAllText(Path.Combine(sOutbox, "A12.SSF")))
        Assert.False(File.Exists(Path.ChangeExtension(sJob, ".SSF")))
        Assert.True(File.Exists(Path.ChangeExtension(sJob, ".backupSSF")))

        ' A later SSF of the same name keeps the earlier backup.
        File.WriteAllText(Path.ChangeExtension(sJob, ".SSF"), "ssf2")
        Using RunSync("Copied to Outbox")
        End Using
        ' The first backup already exists, so the new one takes a (1) suffix.
        Assert.Equal("ssf2", File.ReadAllText(Path.Combine(Path.GetDirectoryName(sJob), "A12(1).backupSSF")))
    End Sub

    <Theory>
    <InlineData("ForceAllSend:""Yes""")>
    <InlineData("JobType:""Site Survey""")>
    Public Sub ForceAllSendOrASurveySendsTheWholeJobDespiteChangeSync(sTopField As String)
        ' Local Change would queue only edits; either field on the first record makes the whole
        ' file go instead, identical to the job.
        Dim sData As String = NewDataFolder(Nothing, "SYNC=Local Change")
        Dim sJob As String = MakeJob(sData, "A12", "{Job:""A12""," & sTopField & "},", "{_CLASS:""PLOT"",_FOID:""1""},")
        pelritoUtils.SetConfigSetting("CURRENTJOB", sJob)
        Using RunSync("Copied to Outbox")
        End Using
        Assert.Equal(File.ReadAllText(sJob), File.ReadAllText(Path.Combine(sData, "OutBox", "A12.JFL")))
    End Sub

    <Fact>
    Public Sub ChangeSyncQueuesOnlyTheEditsSinceTheLastJobSentMarker()
        Dim sData As String = NewDataFolder(Nothing, "SYNC=Local Change")
        ' The accents take two bytes each, so an offset counted in bytes would land in the edit already sent.
        Dim sHead As String = "{Job:""A12"",Name:""" & New String(ChrW(233), 20) & """},"
        ' FOID 1 is edited but precedes the Job Sent marker, so it went already; FOID 2 follows it
        ' unedited; only FOID 3 is both after the marker and edited. The partial copy holds the
        ' first record and FOID 3.
        Dim sJob As String = MakeJob(sData, "A12", sHead,
                                     "{_CLASS:""PLOT"",_FOID:""1"",_EDITTED:""Y""},",
                                     "{Comment:""Job Sent @ 01/01/2026 10:00:00"",}",
                                     "{_CLASS:""PLOT"",_FOID:""2""},",
                                     "{_CLASS:""PLOT"",_FOID:""3"",_EDITTED:""Y""},")
        pelritoUtils.SetConfigSetting("CURRENTJOB", sJob)
        Using RunSync("Copied to Outbox")
        End Using
        Dim sOutbox As String = Path.Combine(sData, "OutBox")
        Dim sPartial As String = Directory.GetFiles(sOutbox).Single()
        ' The partial copy takes the job name with four digits in brackets.
        Assert.Matches("A12\(\d{4}\)\.JFL$", sPartial)
        Assert.Equal({sHead, "{_CLASS:""PLOT"",_FOID:""3"",_EDITTED:""Y""},"}, File.ReadAllLines(sPartial))
        ' A fresh Job Sent marker is appended to the job itself.
        Assert.StartsWith("{Comment:""Job Sent @ ", File.ReadAllLines(sJob).Last())

        ' No edits after the new marker: nothing is queued.
        File.Delete(sPartial)
        Using RunSync("Copied to Outbox")
        End Using
        Assert.Empty(Directory.GetFiles(sOutbox))
    End Sub

    <Fact>
    Public Sub LinkFilesInOutboxQueueTheirJobsAndGo()
        Dim sData As String = NewDataFolder(Nothing, "SYNC=Local")
        Dim sJob As String = MakeJob(sData, "B7", "{Job:""B7""},")
        Dim sLink As String = Path.Combine(sData, "OutBox", "B7.lnk")
        ' A .lnk in OutBox holds the job's path as text; the run queues that job as B7.JFL and
        ' deletes the link.
        File.WriteAllText(sLink, sJob)
        Using RunSync("Copied to Outbox")
        End Using
        Assert.True(File.Exists(Path.Combine(sData, "OutBox", "B7.JFL")))
        Assert.False(File.Exists(sLink))
    End Sub

    <Fact>
    Public Sub LanvivanSyncZipsOutboxFoldersAndWritesTheJobAsCsv()
        ' This WORKFLOW value zips each OutBox folder and writes the current job as CSV.
        Dim sData As String = NewDataFolder(Nothing, "SYNC=Local", "WORKFLOW=LANVIVAN")
        Dim sOutbox As String = Path.Combine(sData, "OutBox")
        Directory.CreateDirectory(Path.Combine(sOutbox, "Site1"))
        For Each sName As String In {"a.jpg", "b.jpg", "c.txt"}
            File.WriteAllText(Path.Combine(sOutbox, "Site1", sName), sName)
        Next
        ' Twenty-seven files split into two zips, one of 26 entries and one of a single entry.
        Directory.CreateDirectory(Path.Combine(sOutbox, "Big"))
        For i As Integer = 1 To 27
            File.WriteAllText(Path.Combine(sOutbox, "Big", i & ".jpg"), "x")
        Next
        Dim sJob As String = MakeJob(sData, "C3",
                                     "{_CLASS:""PLOT"",_FOID:""1"",_GEOM:""POINT(100.5 200.25 3)"",_STYLE:""Yellow,1"",Name:""North""},",
                                     "{_CLASS:""PLOT"",_FOID:""2"",_GEOM:""POINT(7 8)"",_STYLE:""Yellow,1"",Name:""South""},")
        pelritoUtils.SetConfigSetting("CURRENTJOB", sJob)
        Using RunSync("Copied to Outbox")
        End Using

        ' The folder goes once zipped; its zip is named after it followed by a tilde.
        Assert.False(Directory.Exists(Path.Combine(sOutbox, "Site1")))
        Using oZip As ZipArchive = ZipFile.OpenRead(Directory.GetFiles(sOutbox, "Site1~*.zip").Single())
            Assert.Equal({"a.jpg", "b.jpg", "c.txt"}, oZip.Entries.Select(Function(e) e.Name).OrderBy(Function(s) s))
        End Using
        Dim iSizes As New List(Of Integer)
        For Each sZip As String In Directory.GetFiles(sOutbox, "Big~*.zip")
            Using oZip As ZipArchive = ZipFile.OpenRead(sZip)
                iSizes.Add(oZip.Entries.Count)
            End Using
        Next
        Assert.Equal({1, 26}, iSizes.OrderBy(Function(i) i))
        ' The CSV keeps _CLASS and _FOID, replaces _GEOM with E, N and Z to three decimals, and
        ' drops _STYLE; POINT(7 8) has no Z, so 0.000.
        Assert.Equal({"_CLASS,_FOID,E,N,Z,Name", "PLOT,1,100.500,200.250,3.000,North", "PLOT,2,7.000,8.000,0.000,South"},
                     File.ReadAllLines(Path.Combine(sOutbox, "C3.CSV")))
    End Sub
End Class
