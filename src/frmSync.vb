' Runs one sync session as a timer-driven sequence of stages. It first queues outgoing work in the
' OutBox folder: zipped subfolders, change extracts or full copies of job .JFL files, logs and
' .SSF files. When SYNC contains "Cloud", it then connects through pelritoFTP, uploads the OutBox,
' downloads assignments and forms, and, if map sync is on, map files. TimerProgress_Tick advances
' _iStage one step per tick, and progress is reported through UpdateStatus, whose bar value is the
' sum of _iStage and the upload and download counters. The progress maximum is raised as file
' counts become known, and downloaded CSV files are turned into JFL records while LANVIVAN
' outgoing jobs are also written as CSV.
Imports System.IO 'For Directory.GetFiles
Imports C1.C1Zip


Public Class frmSync

    ''' <summary>
    ''' Current step of the TimerProgress_Tick sequence: 0 to 6 do work, 999 shows the result, and
    ''' any value above 999 closes the form on the next tick.
    ''' </summary>
    Dim _iStage As Integer = 0
    ''' <summary>
    ''' Number of files in the OutBox after the last extraction; it sizes the progress bar, and the
    ''' 50 set on load only stands until ExtractChangesFromNamedJob recounts.
    ''' </summary>
    Dim _FilesToSend As Integer

    ''' <summary>
    ''' Listed and retrieved assignment files; the retrieved count feeds the progress value in
    ''' UpdateStatus and the summary shown at stage 999.
    ''' </summary>
    Dim _FilesToDownload As Integer = 0
    Dim _iDownloadCount As Integer = 0

    ''' <summary>
    ''' Listed map files and how many have been handled; skipped files are counted too so the
    ''' progress value can reach the maximum set from _MapsToDownload.
    ''' </summary>
    Dim _MapsToDownload As Integer = 0
    Dim _iMapsDownloadCount As Integer = 0

    ''' <summary>
    ''' Files uploaded by SendOutboxToFTP, shown in the final summary.
    ''' </summary>
    Dim _iUploadCount As Integer = 0

    ''' <summary>
    ''' Set on load from SYNC; when False the FTP stages only advance _iStage and the session ends
    ''' once the OutBox is filled.
    ''' </summary>
    Dim _bViaFTP As Boolean = False
    ''' <summary>
    ''' Decides whether stage 5 moves on to the map download; set from the saved MapSync setting and
    ''' toggled by lnkMapSync.
    ''' </summary>
    Dim _bGetMaps As Boolean = False
    ''' <summary>
    ''' Set when WORKFLOW is LANVIVAN: OutBox subfolders are zipped and each extracted job is also
    ''' written as CSV.
    ''' </summary>
    Dim _bLanviVan As Boolean = False

    ''' <summary>
    ''' Created by SetupFTP at stage 1 only when _bViaFTP, so it stays Nothing for a local-only
    ''' sync; stage 999 and lnkAbort check for that.
    ''' </summary>
    Dim myFTP As pelritoFTP

    ''' <summary>
    ''' Sizes the form, reads the mode settings and starts TimerProgress, whose first tick begins
    ''' stage 0; the progress maximum of 5 covers the fixed stages until file counts are known.
    ''' </summary>
    Private Sub frmSync_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        _FilesToSend = 50				'just an initialisation
        If pelritoUtils.isPC Then
            Me.Width = 400
            Me.Height = 500
            pelritoProgressBar.Width *= 2
            pelritoProgressBar.Height *= 2
        End If

        pelritoProgressBar.SetImages(pelritoUtils.GetMyMobileResourcesFile("Cloud.png"), pelritoUtils.GetMyMobileResourcesFile("CloudOrange.png"))
        pelritoProgressBar.SetMax(5)

        ' Setting Left to the form's width places lnkDummy at the right edge, outside the visible
        ' area.
        lnkDummy.Left = Me.Width
        lblSummary.Text = ""

        ' A SYNC value containing "Cloud" turns on the FTP stages.
        If pelritoUtils.GetConfigSetting("SYNC").Contains("Cloud") Then _bViaFTP = True
        If pelritoUtils.GetConfigSetting("WORKFLOW").ToUpper = "LANVIVAN" Then _bLanviVan = True

        ResetLastMapSyncEnabled()

        TimerProgress.Enabled = True
    End Sub

    ''' <summary>
    ''' Every call also moves the progress bar to _iStage plus the three counters, e.g. stage 2 with
    ''' 7 uploads gives 9. A message starting with "#" goes to lblSummary without the "#", any other
    ''' to lblStatus, and Refresh repaints the label at once instead of waiting for the next paint.
    ''' </summary>
    Private Sub UpdateStatus(ByVal sMsg As String)
        Dim iVal As Integer = _iStage + _iUploadCount + _iDownloadCount + _iMapsDownloadCount
        pelritoProgressBar.SetVal(iVal)
        If sMsg.StartsWith("#") Then
            lblSummary.Text = sMsg.Substring(1)
            lblSummary.Refresh()
        Else
            lblStatus.Text = sMsg
            lblStatus.Refresh()
        End If
    End Sub

    Private Sub UpdateProgressBar()

    End Sub

    ''' <summary>
    ''' Gives a four-digit suffix from "0000" to "9999", e.g. NextDouble 0.1234 gives 1233.77,
    ''' formatted "1234", so repeated partial sends of one job usually get different outbox names.
    ''' </summary>
    Private Function PartialSuffix() As String

        Return ((New Random()).NextDouble() * 9999).ToString("0000")
    End Function
    ''' <summary>
    ''' Writes to sPartialJOB the job's first non-empty line followed by every line carrying an
    ''' _EDITTED field from the start point on, and returns True only when at least one such line
    ''' was written. The start point is the first edited line, replaced by the last "Job Sent"
    ''' marker when one exists, so each send carries only what changed since the previous one.
    ''' </summary>
    Private Function BuildChangesFile(ByVal sJOB As String, ByVal sPartialJOB As String) As Boolean

        Dim oSR As StreamReader = New StreamReader(sJOB)

        Dim iLinePos As Integer = 0
        Dim iTopOfChanges As Integer = -1
        Dim iChangeCount As Integer = 0
        Dim iLineCount As Integer = 0
        Dim sTopLine As String = ""

        Dim sLine As String
        Do
            sLine = oSR.ReadLine
            If sLine Is Nothing Then Exit Do
            ' The first non-empty line is kept as the header written at the top of the partial
            ' file.
            If sTopLine = "" Then sTopLine = sLine

            If iTopOfChanges = -1 Then
                If pelritoUtils.ExtractJSONfield("_EDITTED", sLine) <> "" Then iTopOfChanges = iLinePos
            End If

            'Chunk the file if a send takes place part way through a job
            If sLine.StartsWith("{Comment:""Job Sent") Then iTopOfChanges = iLinePos

            ' Counted in lines, so the encoding and the line ends don't matter.
            iLinePos += 1
        Loop
        oSR.Close()

        ' Reached only when the job has neither an edited line nor a marker.
        If iTopOfChanges = -1 Then
            MessageBox.Show("Nothing To Send")
            Return False
        End If
        oSR = New StreamReader(sJOB)
        ' The lines before iTopOfChanges are skipped, so reading starts at the start point.
        For i As Integer = 1 To iTopOfChanges : oSR.ReadLine() : Next

        Dim oSW As New StreamWriter(sPartialJOB)
        oSW.WriteLine(sTopLine)
        Do
            sLine = oSR.ReadLine
            If sLine Is Nothing Then Exit Do
            If pelritoUtils.ExtractJSONfield("_EDITTED", sLine) <> "" Then
                oSW.WriteLine(sLine)
                iChangeCount += 1
            End If
            iLineCount += 1
        Loop
        oSW.Close()
        oSR.Close()

        ' When nothing edited follows the start point, the empty partial file is removed and no
        ' marker is added, so the next send starts from the same point.
        If iChangeCount = 0 Then
            File.Delete(sPartialJOB)
            Return False
        Else
            ' The appended marker becomes the start point of the next send, and as it has no
            ' _EDITTED field it is never copied itself.
            pelritoUtils.AppendToFile(sJOB, "{Comment:""Job Sent @ " & pelritoUtils.StandardDate(Date.Now, True) & """,}")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds OutBox\[device]jobname[(suffix)].JFL, e.g. job "Job1.JFL", DEVICE "D7" with
    ''' OUTBOXFORMAT containing "Device", and suffix "0420" give "OutBox\D7Job1(0420).JFL"; an empty
    ''' suffix marks a full copy.
    ''' </summary>
    Private Function mkOutboxFileName(ByVal sOutboxFolder As String, ByVal sJob As String, ByVal sPartialSuffix As String) As Object

        Dim sOutboxPath As String = ""

        Dim sJobNoExt As String = Path.GetFileNameWithoutExtension(sJob)
        Dim sDev As String = ""
        If pelritoUtils.GetConfigSetting("OUTBOXFORMAT").Contains("Device") Then sDev = pelritoUtils.GetConfigSetting("DEVICE")

        sOutboxPath = sOutboxFolder & "\" & sDev & sJobNoExt
        If sPartialSuffix <> "" Then sOutboxPath &= "(" & sPartialSuffix & ")"
        sOutboxPath &= ".JFL"

        Return sOutboxPath
    End Function


    ''' <summary>
    ''' Reads only the job's first line: ForceAllSend "Yes" or a JobType containing "Survey" makes
    ''' the whole job go out instead of a change extract, and an empty file gives False.
    ''' </summary>
    Private Function isForceSendAll(ByVal sJob As String) As Boolean

        Dim sSR As New StreamReader(sJob)
        Dim sTopLine As String = sSR.ReadLine
        sSR.Close()
        If sTopLine Is Nothing Then Return False

        Dim sForceAllSend As String = pelritoUtils.ExtractJSONfield("ForceAllSend", sTopLine)
        If sForceAllSend = "Yes" Then Return True
        Dim sJobType As String = pelritoUtils.ExtractJSONfield("JobType", sTopLine)
        If sJobType.Contains("Survey") Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Copies a .LOG file sharing the job's base name to sit beside the outbox file under its base
    ''' name, replacing any older copy; with no log nothing is done.
    ''' </summary>
    Private Sub CopyAnyVideoLogs(ByVal sJob As String, ByVal sOutBoxFile As String)

        sJob = Path.ChangeExtension(sJob, ".LOG")
        If Not File.Exists(sJob) Then Exit Sub

        sOutBoxFile = Path.ChangeExtension(sOutBoxFile, ".LOG")

        File.Copy(sJob, sOutBoxFile, True)
    End Sub

    ''' <summary>
    ''' Every .SSF file in the job's folder, not only one named after the job, is copied into the
    ''' OutBox and then renamed in place.
    ''' </summary>
    Private Sub CopyAnySSFfiles(ByVal sJob As String, ByVal sOutBoxFolder As String)

        Dim sSSFfiles() As String = Directory.GetFiles(Path.GetDirectoryName(sJob), "*.SSF")

        For Each sSSF As String In sSSFfiles

            Dim sJobSSFFile = sOutBoxFolder & "\" & Path.GetFileName(sSSF)
            File.Copy(sSSF, sJobSSFFile, True)

            Dim sBackupSSFfile As String = Path.ChangeExtension(sSSF, ".backupSSF")
            ' The original is renamed so the next sync does not copy it again. A .backupSSF of that
            ' name from an earlier sync is kept, and this one gets a (1), (2) ... name.
            File.Move(sSSF, pelritoUtils.MkUnique(sBackupSSFfile))
        Next

    End Sub

    ''' <summary>
    ''' A .FIN file with the job's base name beside it marks the job as finished.
    ''' </summary>
    Private Function isJobFinished(ByVal sJOB As String) As Boolean
        Dim sJFLfin As String = Path.ChangeExtension(sJOB, ".FIN")
        If File.Exists(sJFLfin) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Puts one job into the OutBox, as a change extract with a random suffix when SYNC contains
    ''' "Change" and the job is not forced whole, or else as a full copy under its plain name.
    ''' </summary>
    Private Sub ExtractChangesFromNamedJob(ByVal sJob As String)
        If Not File.Exists(sJob) Then Exit Sub

        Dim bPartialSend As Boolean = False
        Dim sOutbox As String = pelritoUtils.GetMyDaldarixFolder & "\OutBox"

        Dim sOutboxTargetName As String = ""

        'Note that ForceAllSend is only effective for first time through
        If pelritoUtils.GetConfigSetting("SYNC").Contains("Change") And Not isForceSendAll(sJob) Then

            sOutboxTargetName = mkOutboxFileName(sOutbox, sJob, PartialSuffix)
            BuildChangesFile(sJob, sOutboxTargetName)	'Will only result in a file if there have been changes
            bPartialSend = True
        Else
            sOutboxTargetName = mkOutboxFileName(sOutbox, sJob, "")
            File.Copy(sJob, sOutboxTargetName, True)
            bPartialSend = False
        End If
        ' The log is copied whenever it exists, even if no change extract was written under this
        ' name.
        CopyAnyVideoLogs(sJob, sOutboxTargetName)
        'If this job is finished, then move the associated SSF files
        'I.E. will only be done at the very end of the job
        If bPartialSend Or isJobFinished(sJob) Then
            CopyAnySSFfiles(sJob, sOutbox)
        End If

        ' ConvertJFLtoCSV returns False without writing when no extract file was produced.
        If _bLanviVan Then ConvertJFLtoCSV(sOutboxTargetName)
        'Now re-set the progress max value
        _FilesToSend = pelritoUtils.GetFileCount(sOutbox, "*.*")
        ' Five slots for the fixed stages plus one per OutBox file; the count covers everything
        ' queued so far, including zips and copied logs.
        pelritoProgressBar.SetMax(5 + _FilesToSend)

    End Sub

    ''' <summary>
    ''' Takes the job path from CURRENTJOB; a blank or missing path leaves the OutBox untouched.
    ''' </summary>
    Private Sub ExtractChangesFromCurrentJob()

        Dim sJob As String = pelritoUtils.GetConfigSetting("CURRENTJOB")
        If Not File.Exists(sJob) Then Exit Sub
        ExtractChangesFromNamedJob(sJob)
    End Sub

    ''' <summary>
    ''' Each .lnk file in the OutBox holds the full path of a job to send; the job is extracted and
    ''' the .lnk deleted, even when its job no longer exists, so a link is handled in one sync only.
    ''' </summary>
    Private Sub ExtractChangesFromFinishedJobs()

        Dim sOutbox As String = pelritoUtils.GetMyDaldarixFolder & "\OutBox"

        Dim sPendingJobs As String() = Directory.GetFiles(sOutbox, "*.lnk")

        For Each sPendingJob As String In sPendingJobs

            Dim sJobPath As String = pelritoUtils.ReadCompleteFile(sPendingJob)
            ExtractChangesFromNamedJob(sJobPath)
            pelritoUtils.DeleteFile(sPendingJob)
        Next

    End Sub


    ''' <summary>
    ''' Case-insensitive: .JPG and .SSF files are uploaded in the first pass of SendOutboxToFTP, all
    ''' other files in the second.
    ''' </summary>
    Private Function isAFirstPassFile(ByVal sEXT As String) As Boolean
        sEXT = sEXT.ToUpper
        If sEXT = ".JPG" Then Return True
        If sEXT = ".SSF" Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Moves the top-level files of sFolder into zip archives of up to 25 files each, named after
    ''' the folder plus "~" and a timestamp, so they land beside the folder, e.g.
    ''' "OutBox\Site1~&lt;yyyyMMddHHmmss&gt;.zip". Each file is deleted once added. An error shows a
    ''' message and stops, leaving the files not yet added in place.
    ''' </summary>
    Private Function ZipFolder(ByVal sFolder As String) As String
        Try


            Dim sFiles() As String = Directory.GetFiles(sFolder)
            ' An empty folder returns straight away and is kept.
            If sFiles.Count <= 0 Then Return True

            Dim cZip As New C1ZipFile
            ' 999 marks that no archive is open yet, so the first file creates one without closing
            ' anything.
            Dim iCount As Integer = 999

            For Each sFile As String In sFiles
                If iCount > 25 Then
                    If iCount < 999 Then
                        cZip.Close()
                        ' The pause makes the next archive's name, which has one-second
                        ' resolution, differ from the one just closed.
                        pelritoUtils.pauseForSecs(2)
                    End If
                    Dim sZipFile As String = sFolder & Now.ToString("~yyyyMMddHHmmss") & ".zip"
                    cZip.Create(sZipFile)
                    iCount = 0
                End If
                cZip.Entries.Add(sFile)
                pelritoUtils.DeleteFile(sFile)
                iCount += 1
            Next
            cZip.Close()
            cZip = Nothing

        Catch ex As Exception
            MessageBox.Show("Problem Zip:" & ex.Message)
            Return False
        End Try
        Try
            ' Non-recursive delete; a folder still holding subfolders or files stays, and the
            ' error is ignored.
            Directory.Delete(sFolder)
        Catch ex As Exception
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Each subfolder of the OutBox becomes zip files in the OutBox itself, where SendOutboxToFTP,
    ''' which only sends top-level files, picks them up.
    ''' </summary>
    Private Sub ZipOutboxFolders()

        Dim sFolder As String = pelritoUtils.GetMyDaldarixFolder & "\OutBox"
        Dim sSubFolders As String() = Directory.GetDirectories(sFolder)
        For Each sSF As String In sSubFolders
            UpdateStatus("Zipping:" & Path.GetFileName(sSF))
            ZipFolder(sSF)
        Next

    End Sub
    ''' <summary>
    ''' Uploads each top-level OutBox file to /MobileSends, images and .SSF files before everything
    ''' else. The file list is taken once for both passes; the first failed upload returns False at
    ''' once, leaving _iUploadCount at the number already sent.
    ''' </summary>
    Private Function SendOutboxToFTP() As Boolean
        Dim sOutbox As String = pelritoUtils.GetMyDaldarixFolder & "\OutBox"
        Dim sFTPfolder As String = "/MobileSends"

        Dim sFiles() As String = Directory.GetFiles(sOutbox)

        For iPass As Integer = 1 To 2				'Proces files uploading in 1st and 2nd passes
            For Each sFile As String In sFiles
                'pass 1-> first pass files 2->2nd pass files
                If (iPass = 1 And isAFirstPassFile(Path.GetExtension(sFile))) Or _
                 (iPass = 2 And Not isAFirstPassFile(Path.GetExtension(sFile))) Then
                    If Not myFTP.RetryedSend(sFile, sFTPfolder & "/" & Path.GetFileName(sFile), True) Then
                        Return False
                    End If
                    _iUploadCount += 1
                    pelritoUtils.pauseForSecs(1)
                End If
            Next
        Next
        Return True
    End Function
    ''' <summary>
    ''' Removes dots and spaces and adds a "K-" prefix, e.g. "Site A.2" gives "K-SiteA2".
    ''' </summary>
    Private Function mkFTPSafe(ByVal s As String) As String

        Dim s1 As String = s.Replace(".", "")
        s1 = "K-" & s1.Replace(" ", "")
        Return s1
    End Function

    ''' <summary>
    ''' Refreshes the local Forms folder only when the server's Audit.txt differs from the local
    ''' copy. A missing folder, a missing audit file or a matching audit returns True with nothing
    ''' downloaded, and only a failed form download returns False.
    ''' </summary>
    Private Function RetreiveFormsFromFTP() As Boolean

        Dim sFTPfolder As String = "\Forms"
        Dim sDaldarixFolder As String = pelritoUtils.GetMyDaldarixFolder & "\Forms"

        'Check if there is a \Forms folder
        Dim lstFiles As List(Of String)
        lstFiles = myFTP.GetFileList(sFTPfolder)
        If lstFiles Is Nothing Then
            UpdateStatus("No Forms Folder")
            pelritoUtils.pauseForSecs(3)
            Return True
        End If

        'Check whether the Audit file in \Forms (pulled from the whoever user's upload).
        'is different from the one in \forms\Audit.txt
        'If the same (files already processed), then there's nothing more to do
        Dim sServerAudit As String = pelritoUtils.GetMyDaldarixFolder & "\Forms\ServerAudit.txt"

        Dim sFTPaudit As String = "\Forms\Audit.txt"
        ' The server audit is saved as ServerAudit.txt, so the local Audit.txt stays the previous
        ' one until all forms are in.
        Dim bGotFile As Boolean = myFTP.RetrieveFromFTP(sFTPaudit, sServerAudit, False)
        If Not bGotFile Then
            UpdateStatus("No Audit File")
            pelritoUtils.pauseForSecs(3)
            Return True
        End If
        Dim sServerAuditString As String = pelritoUtils.ReadCompleteFile(sServerAudit)
        Dim sDaldarixAudit As String = pelritoUtils.GetMyDaldarixFolder & "\Forms\Audit.txt"
        Dim sDaldarixAuditString As String = pelritoUtils.ReadCompleteFile(sDaldarixAudit)

        'if both identical -> nothing more to do	
        If sServerAuditString = sDaldarixAuditString Then
            UpdateStatus("All forms OK")
            pelritoUtils.pauseForSecs(3)
            Return True
        End If

        'either a new audit file is in use or this is the 1st time
        'There could be a mix of new forms or updated forms - just download the lot
        For Each sServerPath As String In lstFiles

            Dim sLocalPath As String = sDaldarixFolder & "\" & Path.GetFileName(sServerPath)
            If Not myFTP.RetryedRetrieve(sServerPath, sLocalPath, False) Then Return False
        Next
        'Complete when everyting worked, only then update the local audit
        File.Copy(sServerAudit, sDaldarixAudit, True)
        Return True

    End Function
    ''' <summary>
    ''' Turns commas inside double quotes into semicolons and then drops every quote, so a later
    ''' Split(",") keeps quoted text in one field, e.g. 1,"Smith, John",3 becomes 1,Smith; John,3.
    ''' Swapping one character for one keeps the length, so the loop index stays aligned with the
    ''' string.
    ''' </summary>
    Private Function ReplaceQuotedFields(ByVal sLine As String) As String

        'Data line	Comma inside "Data has commas, and another", found between the quotes
        Dim bInsideQuote As Boolean = False
        For iLine As Integer = 0 To sLine.Length - 1
            If sLine.Substring(iLine, 1) = """" Then
                bInsideQuote = Not bInsideQuote
            Else
                If bInsideQuote AndAlso sLine.Substring(iLine, 1) = "," Then
                    sLine = sLine.Substring(0, iLine) & ";" & sLine.Substring(iLine + 1)
                End If
            End If
        Next

        Return sLine.Replace("""", "")
    End Function


    ''' <summary>
    ''' Looks up sFindPlotID in the deeds CSV and returns the fields from column 4 on as
    ''' D_header:"value" pairs, e.g. header PlotID,A,B,C,Owner and row P7,x,y,z,Jones give
    ''' D_Owner:"Jones". Every matching row is appended, the whole file is read on each call, and a
    ''' missing file gives "".
    ''' </summary>
    Private Function GetDeedInfo(ByVal sFindPlotID As String, ByVal sDeedCSV As String) As String

        Dim sResult As String = ""

        If Not File.Exists(sDeedCSV) Then Return sResult

        Dim sSR As New StreamReader(sDeedCSV)
        Dim sHeader() As String = Nothing
        Do

            Dim sLine As String = sSR.ReadLine

            Dim sPlotID As String
            If sLine Is Nothing Then Exit Do

            'Check for anomalous CSV lines that contain embedded commas
            If sLine.Contains("""") Then sLine = ReplaceQuotedFields(sLine)

            ' The first line read is the header, after the same quote handling as data lines.
            If sHeader Is Nothing Then
                sHeader = sLine.Split(",")
            Else
                Dim sLineFields() As String = sLine.Split(",")
                sPlotID = sLineFields(0)
                ' When column 0 is empty, the plot ID is built from columns 1 to 3 joined by "~", as
                ' ConvertLANVIVANCSVtoJFL builds the burial's.
                If sPlotID = "" Then sPlotID = sLineFields(1) & "~" & sLineFields(2) & "~" & sLineFields(3)
                If sPlotID = sFindPlotID Then
                    For i As Integer = 4 To sLineFields.Length - 1
                        ' A row with more fields than the header stops at the first column beyond
                        ' it.
                        Try
                            sResult &= ",D_" & sHeader(i) & ":""" & sLineFields(i) & """"
                        Catch
                            Exit For
                        End Try
                    Next
                End If
            End If
        Loop
        sSR.Close()
        Return sResult.Trim(",")
    End Function
    ''' <summary>
    ''' Ordinal label for an extra burial on the same plot: 1 gives "2nd", 2 gives "3rd", 3 gives
    ''' "4th".
    ''' </summary>
    Private Function mkPrefixString(ByVal iExtras As Integer) As String

        If iExtras = 1 Then Return "2nd"
        If iExtras = 2 Then Return "3rd"
        Return (iExtras + 1).ToString & "th"

    End Function

    ''' <summary>
    ''' Builds FOLDER\FOLDER.JFL from FOLDER_burialrecords.CSV, one PLOT record per run of
    ''' consecutive rows with the same plot ID, adding any matching deed fields; without the burial
    ''' file nothing is written. A row sharing the plot of the row before adds its columns 11, 6, 5,
    ''' 7 and 8 as "2nd ...", "3rd ..." fields, while a plot that reappears after a different one
    ''' starts a new record.
    ''' </summary>
    Private Function ConvertLANVIVANCSVtoJFL(ByVal sFolder As String) As Boolean

        'Expects 2 files in the folder:
        'FOLDER_burialrecords.csv and FOLDER_deeds.csv downloaded from FTP
        UpdateStatus("From Lanvivan CSV")
        pelritoUtils.pauseForSecs(1)

        Dim sJFL As String = sFolder & "\" & Path.GetFileName(sFolder) & ".JFL"
        Dim sBurialCSV As String = sFolder & "\" & Path.GetFileName(sFolder) & "_burialrecords.CSV"
        Dim sDeedCSV As String = sFolder & "\" & Path.GetFileName(sFolder) & "_deeds.CSV"

        If Not File.Exists(sBurialCSV) Then Exit Function

        Dim sSR As New StreamReader(sBurialCSV)
        Dim sSW As New StreamWriter(sJFL)

        Dim sHeader() As String = Nothing
        Dim sOldFOID As String = ""
        Dim sCollection As String = ""
        Dim iCount As Integer = 0
        Do
            Dim sLine As String = sSR.ReadLine
            Dim sCurrentFOID As String

            If sLine Is Nothing Then Exit Do
            If sHeader Is Nothing Then
                sHeader = sLine.Split(",")
            Else
                ' Rows of 16 characters or fewer, or with 16 or fewer characters besides commas,
                ' are treated as empty and skipped.
                If sLine.Length > 16 And sLine.Replace(",", "").Length > 16 Then

                    'Check for anomalous CSV lines that contain embedded commas
                    If sLine.Contains("""") Then sLine = ReplaceQuotedFields(sLine)
                    'Now process the line
                    Dim sLineParts() As String = sLine.Split(",")
                    sCurrentFOID = sLineParts(0)
                    ' Example: empty column 0 with "A", "12" and "3" in columns 1 to 3 gives the
                    ' plot ID "A~12~3".
                    If sCurrentFOID = "" Then sCurrentFOID = sLineParts(1) & "~" & sLineParts(2) & "~" & sLineParts(3)
                    If sCurrentFOID = "~~" Then
                        'can happen when plot box fails to fill them in
                        Continue Do
                    End If

                    ' Example: three rows for P1 give one record with "2nd" and "3rd" fields,
                    ' iCount counting 1 then 2.
                    If sCurrentFOID = sOldFOID Then
                        'Def't a multiple burial scenario 
                        Dim sValues As String = ""
                        iCount += 1
                        Dim sPrefix As String = mkPrefixString(iCount)

                        sValues &= sPrefix & " " & sHeader(11) & ":""" & sLineParts(11) & ""","
                        sValues &= sPrefix & " " & sHeader(6) & ":""" & sLineParts(6) & ""","
                        sValues &= sPrefix & " " & sHeader(5) & ":""" & sLineParts(5) & ""","
                        sValues &= sPrefix & " " & sHeader(7) & ":""" & sLineParts(7) & ""","
                        sValues &= sPrefix & " " & sHeader(8) & ":""" & sLineParts(8) & """"

                        sCollection &= "," & sValues

                    Else
                        'nothing processing then flush
                        If sCollection <> "" Then sSW.WriteLine("{" & sCollection & "},")

                        'Check to see if the Plot FOID's been this one before
                        sCollection = "_CLASS:""PLOT"",_FOID:""" & sCurrentFOID & """,_GEOM:""POINT(0 0)"",_STYLE:""Yellow,1"""
                        ' Columns with an empty header name are left out. A row with more fields
                        ' than the header clears the record and is skipped.
                        For i As Integer = 1 To sLineParts.Length - 1
                            Try
                                If sHeader(i) <> "" Then
                                    sCollection &= "," & sHeader(i) & ":""" & sLineParts(i) & """"
                                End If
                            Catch
                                sCollection = ""
                                Continue Do
                            End Try
                        Next
                        sOldFOID = sCurrentFOID
                        ' iCount restarts so the next repeat of this plot is labelled "2nd".
                        iCount = 0
                        'If there, plug in the max deed info
                        'else just put the Plot record out.
                        Dim sDeeds As String = GetDeedInfo(sCurrentFOID, sDeedCSV)
                        If sDeeds <> "" Then sCollection &= "," & sDeeds
                    End If
                End If
            End If
        Loop
        'last line -> if there's something there -> flush
        If sCollection <> "" Then sSW.WriteLine("{" & sCollection & "},")

        sSR.Close()
        sSW.Close()

    End Function
    'Converts CSV lines of X,Y,[Attributes] into JFL format and writes again to .JFL file of the same base name on the same folder
    Private Function ConvertCSVtoJFL(ByVal sCSV As String) As Boolean
        UpdateStatus("From CSV")
        pelritoUtils.pauseForSecs(1)

        ' The JFL takes the CSV's name and folder; column 0 becomes _FOID and every other column
        ' an attribute named by the header, with a fixed POINT(0 0) geometry and style
        ' "Green,112".
        Dim sJFL As String = Path.ChangeExtension(sCSV, ".JFL")
        Dim sSR As New StreamReader(sCSV)
        Dim sSW As New StreamWriter(sJFL)

        Dim sHeader() As String = Nothing

        Do
            Dim sLine As String = sSR.ReadLine
            If sLine Is Nothing Then Exit Do
            If sHeader Is Nothing Then
                'The 1st line should have E,N,A,B,C etc
                sHeader = sLine.Split(",")
            Else
                'All other lines are data to go in JFL format
                If sLine <> "" Then
                    Dim sLineParts() As String = sLine.Split(",")
                    Dim sJFLline As String = "{_CLASS:""PLOT"",_FOID:""" & sLineParts(0) & """,_GEOM:""POINT(0 0)"",_STYLE:""Green,112"""
                    ' A row with more fields than the header raises in sHeader(i) and is dropped
                    ' whole; header columns with empty names are still written, unlike in
                    ' ConvertLANVIVANCSVtoJFL.
                    For i As Integer = 1 To sLineParts.Length - 1
                        Try
                            sJFLline &= "," & sHeader(i) & ":""" & sLineParts(i) & """"
                        Catch
                            sJFLline = ""
                            Exit For
                        End Try
                    Next
                    If sJFLline <> "" Then
                        sJFLline &= "},"
                        sSW.WriteLine(sJFLline)
                    End If
                End If
            End If
        Loop
        sSR.Close()
        sSW.Close()

    End Function
    ''' <summary>
    ''' Writes one CSV row for a JFL line, one value per header field in header order. E, N and Z
    ''' are the X, Y and Z of the _GEOM point with three decimals, and stay 0.000 when _GEOM is not
    ''' a POINT. Other fields take their JSON value, with "01/01/0001" and "dd/mm/yyyy" blanked and
    ''' values containing commas wrapped in quotes.
    ''' </summary>
    Private Sub OutputCSVline(ByVal sw As StreamWriter, ByVal sJSON As String, ByVal sHeader As String)

        Dim sCSVline As String = ""
        'NOTE sHeader may be augmeneted!!!!
        Dim sFields() As String = sHeader.Split(",")

        Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", sJSON)
        Dim dPT As New pelritoMaths.dPT3d(0, 0, 0)
        If sGEOM.StartsWith("POINT") Then dPT = pelritoMaths.WKTtoPT(sGEOM)

        ' Example: header _FOID,E,N,Z,Name with point X 10, Y 20, Z 3 and Name Smith gives
        ' F1,10.000,20.000,3.000,Smith. sHeader is passed ByVal and split before the loop, so
        ' appends to it here change neither the fields visited nor the caller's header.
        For Each sField As String In sFields
            Dim sValue As String = pelritoUtils.ExtractJSONfield(sField, sJSON)

            If sField = "E" Then
                sCSVline &= dPT.X.ToString("0.000") & ","
            ElseIf sField = "N" Then
                sCSVline &= dPT.Y.ToString("0.000") & ","
            ElseIf sField = "Z" Then
                sCSVline &= dPT.Z.ToString("0.000") & ","
            Else
                'K-Maps attributes list doesn't include Geom by rather X and Y, hence field count could differ from other file types.
                sHeader &= sField & ","
                If sValue = "01/01/0001" Or sValue = "dd/mm/yyyy" Then sValue = ""
                If sValue.Contains(",") Then sValue = """" & sValue & """"
                sCSVline &= sValue & ","
            End If

        Next
        ' Trim removes the comma left after the last value.
        sw.WriteLine(sCSVline.Trim(","))

    End Sub
    'Look at the .JFL file to find the last instance of the desired CLASS and extract its fields to create a CSV header.
    'Returns   "_FOID,Site_Name,POINT_NAME,POrder"  "" if fails.
    Private Function GenerateHeader(ByVal sNewClass As String, ByVal sJFL As String) As String
        ' Scans the whole file and keeps the last line of sNewClass, so the header follows that
        ' class's final record. Example: fields _CLASS,_FOID,_GEOM,_STYLE,Name give
        ' "_CLASS,_FOID,E,N,Z,Name".
        Dim sHeader As String = ""
        Dim sLine As String, sClass As String
        Dim sFoundLine As String = ""
        Dim sSR As New StreamReader(sJFL)
        Do
            sLine = sSR.ReadLine
            If sLine Is Nothing Then Exit Do

            sClass = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If sClass = sNewClass Then sFoundLine = sLine
        Loop
        sSR.Close()
        'if sNewClass was found then extract its Field names -> Header
        If sFoundLine = "" Then Return ""
        Dim lstFields As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sFoundLine)
        For Each sField As String In lstFields
            sHeader &= sField & ","
        Next
        ' Every name was written with a trailing comma, so "_GEOM," matches even when _GEOM is the
        ' last field.
        sHeader = sHeader.Replace("_GEOM,", "E,N,Z,")
        sHeader = sHeader.Replace("_STYLE,", "")

        Return sHeader.Trim(",")

    End Function
    ''' <summary>
    ''' Writes a .CSV beside the JFL, writing a header line each time _CLASS differs from the
    ''' previous classed line, so a class seen again after another gets its header repeated. Lines
    ''' without _CLASS are skipped, as are lines of a class whose header came out empty, and a
    ''' missing JFL returns False.
    ''' </summary>
    Private Function ConvertJFLtoCSV(ByVal sJFL As String) As Boolean

        UpdateStatus("To CSV")
        pelritoUtils.pauseForSecs(1)

        If Not File.Exists(sJFL) Then Return False

        Dim sCSV As String = Path.ChangeExtension(sJFL, ".CSV")

        Dim sSR As New StreamReader(sJFL)
        Dim sSW As New StreamWriter(sCSV)

        Dim sPrevClass As String = ""
        Dim sHeader As String = ""

        Do
            Dim sLine As String = sSR.ReadLine
            Dim sClass As String
            If sLine Is Nothing Then Exit Do
            sClass = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If sClass <> "" Then

                Dim bNewHeader As Boolean = False

                If sPrevClass <> sClass Then
                    sHeader = GenerateHeader(sClass, sJFL)
                    If sHeader <> "" Then sSW.WriteLine(sHeader)
                End If

                If sHeader <> "" Then OutputCSVline(sSW, sLine, sHeader)

                sPrevClass = sClass
            End If
        Loop

        sSR.Close()
        sSW.Close()

    End Function

    ''' <summary>
    ''' Drops the first folder of a path by cutting at the second backslash, searched from index 1,
    ''' e.g. "\OS DATA\Roads\a.jpg" gives "\Roads\a.jpg"; a path with no further backslash comes
    ''' back unchanged.
    ''' </summary>
    Private Function RemoveTopLevelFolder(ByVal sFile As String) As String
        'In the case of the iPad, need to chop off the top 2 levels of folders 
        'On a PC need to get by with just consuming the top 1 level e.g. \iPad\Kmobile Mapping\a.jpg

        Dim iPos As Integer = sFile.IndexOf("\", 1)
        If iPos > 0 Then
            sFile = sFile.Substring(iPos)
        End If
        Return sFile
    End Function


    ''' <summary>
    ''' Returns False when any segment between "\" or "/" is made only of dots and spaces, such as
    ''' ".." or ".", keeping such segments out of the path joined onto the local mapping folder;
    ''' empty segments from doubled separators pass.
    ''' </summary>
    Private Function isInsideLocalRoot(ByVal sRelativePath As String) As Boolean
        For Each sPart As String In sRelativePath.Split(New Char() {"\"c, "/"c})
            If sPart.Length > 0 AndAlso sPart.Trim(New Char() {"."c, " "c}).Length = 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Runs before every map download, even one that then finds no files.
    ''' </summary>
    Private Sub ClearTempCache()
        'About to download new maps, get rid of the old ones
        pelritoUtils.DeleteFiles(pelritoUtils.GetTempFolder & "\Vector", "*.PMM")
        pelritoUtils.DeleteFiles(pelritoUtils.GetTempFolder & "\K-Maps", "*.JPG")
    End Sub
    ''' <summary>
    ''' Mirrors map files from "\OS DATA", or from its MAPSYNCFOLDER subfolder, into the local
    ''' mapping folder. With MAPSYNCFOLDER set every file is downloaded; otherwise only files whose
    ''' local length differs from the listed size. Returns True when there is nothing to fetch and
    ''' False on the first failed download.
    ''' </summary>
    Private Function RetreiveMapsFromFTP() As Boolean

        Dim sRoot As String = "\OS DATA"
        Dim sSync As String = pelritoUtils.GetConfigSetting("MAPSYNCFOLDER")
        Dim isFullSync As Boolean = False
        If sSync <> "" Then
            sRoot &= "\" & sSync
            isFullSync = True
        End If

        ClearTempCache()

        Dim sLocalRoot As String = pelritoUtils.GetMyMappingMobileFolder
        Dim MapFiles As List(Of String) = New List(Of String)()


        pelritoUtils.pauseForSecs(1)
        Dim bGotFiles As Boolean = myFTP.GetRecursiveFileList(sRoot, MapFiles)

        If Not bGotFiles Then
            UpdateStatus("No Maps")
            pelritoUtils.pauseForSecs(1)
            Return True
        End If

        _MapsToDownload = MapFiles.Count
        If _MapsToDownload = 0 Then
            UpdateStatus("0 Mapping Files")
            pelritoUtils.pauseForSecs(1)
            Return True
        End If

        ' The map count is added on top of the OutBox and assignment counts already known.
        pelritoProgressBar.SetMax(5 + _FilesToSend + _FilesToDownload + _MapsToDownload)

        For Each sMapFile In MapFiles

            'Each record is RelativeFTPPath=Size by that point
            Dim sFTPPath As String = pelritoUtils.getCSVField(0, sMapFile, "=")
            Dim iFileSize As Integer = pelritoUtils.getCSVFieldI(1, sMapFile, "=")

            Dim sRelativeFTPpath As String = RemoveTopLevelFolder(sFTPPath)
            If sSync <> "" Then
                ' With a sync folder one more level goes, e.g. a path such as "\OS
                ' DATA\Area1\Roads\a.jpg" becomes "\Area1\Roads\a.jpg" and then "\Roads\a.jpg".
                sRelativeFTPpath = RemoveTopLevelFolder(sRelativeFTPpath)
            End If

            If Not isInsideLocalRoot(sRelativeFTPpath) Then
                UpdateStatus("#Skipping " & Path.GetFileName(sFTPPath))
                _iMapsDownloadCount += 1
                Continue For
            End If

            Dim sMappingPath As String = sLocalRoot & sRelativeFTPpath

            ' Creates the local folder chain for the file; existing folders are left alone.
            Directory.CreateDirectory(Path.GetDirectoryName(sMappingPath))

            'if a full sync then ALWAYS download the files
            'Else if not already present as the same length then download it.
            If isFullSync Or pelritoUtils.GetFileLength(sMappingPath) <> iFileSize Then
                UpdateStatus("#Retrieving " & Path.GetFileName(sMappingPath))
                If Not myFTP.RetryedRetrieve(sFTPPath, sMappingPath, isFullSync) Then Return False
            Else
                UpdateStatus("#Skipping " & Path.GetFileName(sMappingPath))
            End If
            ' Counts the file whether it was retrieved or skipped.
            _iMapsDownloadCount += 1
            pelritoUtils.pauseForSecs(0.1)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Downloads every file in the server folder named by USERNAME and routes it by extension: .JFL
    ''' to a job folder of its own name, .CSV to a job folder shared by a burialrecords/deeds pair
    ''' or of its own name, anything else to the inbox folder. A missing or empty listing returns
    ''' True, and the first failed download returns False before any LANVIVAN conversion.
    ''' </summary>
    Private Function RetreiveMyInboxFromFTP() As Boolean

        Dim sUserName As String = pelritoUtils.GetConfigSetting("USERNAME")
        Dim lstLanviVanFolders As New List(Of String)

        Dim lstFiles As List(Of String)
        lstFiles = myFTP.GetFileList(sUserName)
        If lstFiles Is Nothing Then
            UpdateStatus("No Assignments")
            pelritoUtils.pauseForSecs(1)
            Return True
        End If

        _FilesToDownload = lstFiles.Count
        If _FilesToDownload = 0 Then
            UpdateStatus("0 Assignments")
            pelritoUtils.pauseForSecs(1)
            Return True
        End If

        pelritoProgressBar.SetMax(5 + _FilesToSend + _FilesToDownload)

        For Each sServerPath In lstFiles

            Dim sLocalPath As String = ""
            Dim bPlainCSV As Boolean = False

            If Path.GetExtension(sServerPath).ToUpper = ".JFL" Then
                Dim sJFLfolder As String = pelritoUtils.GetMyJobDataFolder & "\" & Path.GetFileNameWithoutExtension(sServerPath)
                Directory.CreateDirectory(sJFLfolder)
                sLocalPath = sJFLfolder & "\" & Path.GetFileName(sServerPath)
            ElseIf Path.GetExtension(sServerPath).ToUpper = ".CSV" Then
                Dim sCSVfolder As String = ""
                'just assume the _burialrecords.CSV and _deeds.CSV are an associated pair
                If sServerPath.ToLower.Contains("_burial") Or sServerPath.ToLower.Contains("_deeds") Then
                    ' Example: "Site9_burialrecords.csv" and "Site9_deeds.csv" both go to the job
                    ' folder "Site9".
                    sCSVfolder = pelritoUtils.GetMyJobDataFolder & "\" & Path.GetFileNameWithoutExtension(sServerPath).Replace("_burialrecords", "").Replace("_deeds", "")
                    If Not lstLanviVanFolders.Contains(sCSVfolder) Then lstLanviVanFolders.Add(sCSVfolder)
                Else
                    sCSVfolder = pelritoUtils.GetMyJobDataFolder & "\" & Path.GetFileNameWithoutExtension(sServerPath)
                    bPlainCSV = True
                End If
                Directory.CreateDirectory(sCSVfolder)
                ' Stored with the ".CSV" that ConvertLANVIVANCSVtoJFL looks for, whatever the server's case.
                sLocalPath = sCSVfolder & "\" & Path.GetFileNameWithoutExtension(sServerPath) & ".CSV"
            Else
                Dim sInbox As String = pelritoUtils.GetMyDaldarixFolder & "\inbox"
                Directory.CreateDirectory(sInbox)
                sLocalPath = sInbox & "\" & Path.GetFileName(sServerPath)
            End If


            If Not myFTP.RetrieveFromFTP(sServerPath, sLocalPath, True) Then Return False
            'just assume the JFL name isn't fixed
            If bPlainCSV Then ConvertCSVtoJFL(sLocalPath)
            _iDownloadCount += 1
        Next

        'ConvertLANVIVANCSVtoJFL will be called more than once if more than one job arrives concurrently, but not a big deal.
        For Each sLanviVanFolder As String In lstLanviVanFolders

            ' Each burial/deeds folder is converted once, after all downloads have finished.
            ConvertLANVIVANCSVtoJFL(sLanviVanFolder)
        Next

        Return True
    End Function
    ''' <summary>
    ''' FTP progress and error events both go to UpdateStatus, so a message beginning with "#" shows
    ''' in the summary label.
    ''' </summary>
    Private Sub eFTPProgrss(ByVal s As String)
        UpdateStatus(s)
    End Sub
    Private Sub eFTPError(ByVal s As String)
        UpdateStatus(s)
    End Sub
    ''' <summary>
    ''' A new pelritoFTP is created each session and configured from saved settings before connect
    ''' is called.
    ''' </summary>
    Private Sub SetupFTP()
        myFTP = New pelritoFTP
        myFTP.ReadConfigFromSettings()
        AddHandler myFTP.eProgressMessage, AddressOf eFTPProgrss
        AddHandler myFTP.eErrorMessage, AddressOf eFTPError
    End Sub
    ''' <summary>
    ''' Runs one stage per tick with the timer off, so a slow stage cannot be re-entered by the next
    ''' tick. A stage that fails exits before the timer is turned back on, which halts the sequence
    ''' at that stage; lnkAbort restarts the timer to close the form.
    ''' </summary>
    Private Sub TimerProgress_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerProgress.Tick
        TimerProgress.Enabled = False

        If _iStage = 0 Then				'Create zips and extract patches to send
            UpdateStatus("Compiling Queue")
            ' Zipping comes first so the zip files are already in the OutBox when the extraction
            ' recounts it.
            If _bLanviVan Then ZipOutboxFolders()
            ExtractChangesFromCurrentJob()		'Get patch first
            ExtractChangesFromFinishedJobs()
            _iStage = 1
        ElseIf _iStage = 1 Then					'Establish link
            If _bViaFTP Then
                SetupFTP()
                If Not myFTP.connect(True) Then Exit Sub
            End If
            _iStage = 2
        ElseIf _iStage = 2 Then					'Upload Outbox
            If _bViaFTP Then
                UpdateStatus("Sending updates")
                If Not SendOutboxToFTP() Then Exit Sub
                lblSummary.Text = ""
            End If
            _iStage = 3
        ElseIf _iStage = 3 Then					'Get stuff
            If _bViaFTP Then
                UpdateStatus("Downloading jobs")
                If Not RetreiveMyInboxFromFTP() Then Exit Sub
                lblSummary.Text = ""
            End If
            _iStage = 4
        ElseIf _iStage = 4 Then
            If _bViaFTP Then
                UpdateStatus("Checking Forms")
                If Not RetreiveFormsFromFTP() Then Exit Sub
                lblSummary.Text = ""
            End If
            _iStage = 5
        ElseIf _iStage = 5 Then				'Option to sync maps - and delay the map pull
            If _bViaFTP And _bGetMaps Then
                _iStage = 6
            Else
                _iStage = 999
            End If
        ElseIf _iStage = 6 Then
            UpdateStatus("Checking Maps")
            ' Stage 6 always moves on to 999 after the map check.
            RetreiveMapsFromFTP()
            _iStage = 999
        ElseIf _iStage = 999 Then
            ' connect(False) closes the link when one was set up.
            If Not myFTP Is Nothing Then myFTP.connect(False)
            If _bViaFTP Then
                lblSummary.Text = _iUploadCount & " File(s) sent" & Environment.NewLine & _iDownloadCount & " Job(s) retrieved"
                UpdateStatus("Sync Complete")
            Else
                UpdateStatus("Copied to Outbox")
            End If
            ' The abort link now reads OK; clicking it sets stage 9999, and the next tick closes
            ' the form.
            lnkAbort.Text = "OK"
            TimerProgress.Enabled = False
            Exit Sub
        ElseIf _iStage > 999 Then
            Me.Close()
            Exit Sub
        End If

        TimerProgress.Enabled = True

    End Sub

    ''' <summary>
    ''' Closes an open FTP link, then sets a stage above 999 and restarts the timer, so the next
    ''' tick closes the form whether the sequence halted or finished.
    ''' </summary>
    Private Sub lnkAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkAbort.Click
        ' The nested single-line Ifs test each condition in turn, so isConnected is only read when
        ' myFTP exists.
        If _bViaFTP Then If Not myFTP Is Nothing Then If myFTP.isConnected Then myFTP.connect(False)
        _iStage = 9999
        TimerProgress.Enabled = True
    End Sub

    Private Sub pelritoProgressBar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Toggles the map download and saves it as MapSync so the choice holds for later sessions; it
    ''' affects this session only if clicked before stage 5 runs.
    ''' </summary>
    Private Sub lnkMapSync_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkMapSync.Click
        _bGetMaps = Not _bGetMaps
        If Not _bGetMaps Then
            lnkMapSync.Text = "MapSync: Off"
            pelritoUtils.SetConfigSetting("MapSync", "Off")
        Else
            pelritoUtils.SetConfigSetting("MapSync", "On")
            lnkMapSync.Text = "MapSync: Active"
        End If
    End Sub

    ''' <summary>
    ''' Starts _bGetMaps from the saved MapSync value; it is only ever set to True here and
    ''' otherwise keeps its False default.
    ''' </summary>
    Private Sub ResetLastMapSyncEnabled()
        ' The link is shown only for a LANVIVAN company or when MAPSYNCFOLDER is set. A saved "On"
        ' still enables map sync when the link is hidden.
        If pelritoUtils.GetConfigSetting("COMPANY").ToUpper = "LANVIVAN" Then lnkMapSync.Visible = True
        If pelritoUtils.GetConfigSetting("MAPSYNCFOLDER") <> "" Then lnkMapSync.Visible = True
        If pelritoUtils.GetConfigSetting("MapSync") = "On" Then
            _bGetMaps = True
            lnkMapSync.Text = "MapSync: Active"
        End If
    End Sub

    Private Sub pelritoProgressBar_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pelritoProgressBar.Click

    End Sub
End Class
