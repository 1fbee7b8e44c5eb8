' The calls of pelritoUtils for the rest of the program; PlaySoundFile needs a Windows DLL and has no test.
Imports System.Drawing
Imports System.Globalization

''' <summary>
''' Each Fact that writes files first calls NewDataFolder and works only under the folder it
''' returns, building every path it checks from that folder or from AppFolder.
''' </summary>
Public Class UtilsTests

    <Fact>
    Public Sub SettingsFilesRoundTrip()
        ' The second argument seeds the configuration, which is why GetConfigSetting("SYNC") later
        ' reads "Local" without any SetConfigSetting call.
        Dim sData As String = NewDataFolder(Nothing, "SYNC=Local")
        Dim sFile As String = Path.Combine(sData, "K-Overlay.txt")
        pelritoUtils.SetSetting("A", "1", sFile)
        pelritoUtils.SetSetting("B", "2", sFile)
        pelritoUtils.SetSetting("A", "3", sFile)
        Dim nl As String = Environment.NewLine
        ' Setting A again drops its old line and appends the new one after B, so the file holds B
        ' then A, each as KEY:"value", followed by a line break.
        Assert.Equal("B:""2""," & nl & "A:""3""," & nl, File.ReadAllText(sFile))
        ' A value stored unchanged leaves the file untouched.
        File.SetLastWriteTimeUtc(sFile, New Date(2020, 1, 1))
        pelritoUtils.SetSetting("B", "2", sFile)
        Assert.Equal(New Date(2020, 1, 1), File.GetLastWriteTimeUtc(sFile))
        Assert.Equal("3", pelritoUtils.GetSetting("A", sFile))
        ' A settings file that does not exist reads as an empty string rather than raising.
        Assert.Equal("", pelritoUtils.GetSetting("A", sFile & ".missing"))

        ' Configuration settings take no file argument; DEVICE set here reads back while the
        ' seeded SYNC value survives alongside it.
        pelritoUtils.SetConfigSetting("DEVICE", "D7")
        Assert.Equal("D7", pelritoUtils.GetConfigSetting("DEVICE"))
        Assert.Equal("Local", pelritoUtils.GetConfigSetting("SYNC"))
    End Sub

    <Fact>
    Public Sub JsonFieldHelpers()
        ' Keys are unquoted and values may hold commas, so splitting on commas alone would cut B
        ' into x and y.
        Dim sJSON As String = "{A:""1"",B:""x,y"",C:""3""},"
        Assert.Equal("1", pelritoUtils.ExtractJSONfield("A", sJSON))
        ' Field lookup ignores case: lowercase b finds B, and an absent field gives an empty
        ' string.
        Assert.Equal("x,y", pelritoUtils.ExtractJSONfield("b", sJSON))
        Assert.Equal("", pelritoUtils.ExtractJSONfield("D", sJSON))
        Assert.Equal({"A", "B", "C"}, pelritoUtils.ExtractJSONFieldNames(sJSON))
        ' The remainder is everything after field B, closing brace and trailing comma included.
        Assert.Equal("C:""3""},", pelritoUtils.ExtractJSONRemainingfields("B", sJSON))
        Assert.Equal({"a.JPG", "b.JPG"}, pelritoUtils.ExtractJSONListOfPhotos("{P:""a.JPG"",Q:""b.JPG""}"))

        ' An updated field moves to the end, before the closing "},"; an absent one is added there.
        Assert.Equal("{A:""1"",B:""x,y"",C:""9""},", pelritoUtils.UpdateJSONField("C", "9", sJSON))
        ' Worked example: B is taken out from between A and C and written back after C, just
        ' before the closing brace.
        Assert.Equal("{A:""1"",C:""3"",B:""z""},", pelritoUtils.UpdateJSONField("B", "z", sJSON))
        Assert.Equal("{A:""1"",B:""x,y"",C:""3"",D:""4""},", pelritoUtils.UpdateJSONField("D", "4", sJSON))
        ' The first field of a settings string has no comma before it.
        Assert.Equal("B:""2"",,A:""9""", pelritoUtils.UpdateJSONField("A", "9", "A:""1"",B:""2"","))

        Assert.Equal("B:""2"",", pelritoUtils.RemoveJSONfield("A", "A:""1"",B:""2"","))
        Assert.Equal("A:""1"",", pelritoUtils.RemoveJSONfield("B", "A:""1"",B:""2"","))
        Assert.Equal(",A:""1"",", pelritoUtils.RemoveJSONfield("C", "A:""1"","))
    End Sub

    <Fact>
    Public Sub TextToValues()
        ' Field indexes start at 0: index 2 of a,b,c is c, and index 3 past the end gives an empty
        ' string.
        Assert.Equal("c", pelritoUtils.getCSVField(2, "a,b,c"))
        Assert.Equal("", pelritoUtils.getCSVField(3, "a,b,c"))
        Assert.Equal("b", pelritoUtils.getCSVField(1, "a=b", "="))
        ' The numeric variants convert the chosen field; the non-numeric x gives 0.
        Assert.Equal(0.0, pelritoUtils.getCSVFieldN(1, "a,x"))
        Assert.Equal(7, pelritoUtils.getCSVFieldI(1, "a,7"))
        ' A number too large for Integer gives 0 instead of an overflow exception.
        Assert.Equal(0, pelritoUtils.ToInt("99999999999"))
        Assert.Equal(0.0, pelritoUtils.ToDouble("x"))
        ' Unparseable text yields a date at least 360 days in the past instead of an exception.
        Assert.True(pelritoUtils.ToDate("nonsense") < Date.Now.AddDays(-360))
        ' Every occurrence is counted, including a leading one.
        Assert.Equal(2, pelritoUtils.getCharCount(",a,b", ","))
        Assert.Equal(0, pelritoUtils.getCharCount("ab", ","))
        Assert.True(pelritoUtils.isOdd(-3))
        Assert.False(pelritoUtils.isOdd(4))
    End Sub

    <Fact>
    Public Sub FileHelpers()
        Dim sDir As String = NewDataFolder(Nothing)
        Dim sA As String = Path.Combine(sDir, "a.txt")
        ' A missing file reads as empty text and no lines but has length -1, so length is what
        ' tells a missing file from an empty one.
        Assert.Equal("", pelritoUtils.ReadCompleteFile(sA))
        Assert.Empty(pelritoUtils.ReadAllLines(sA))
        Assert.Equal(-1L, pelritoUtils.GetFileLength(sA))
        pelritoUtils.WriteCompleteFile(sA, "one" & Environment.NewLine)
        ' The appended text follows the newline already written, so ReadAllLines sees two lines.
        pelritoUtils.AppendToFile(sA, "two")
        Assert.Equal({"one", "two"}, pelritoUtils.ReadAllLines(sA))

        Dim sB As String = Path.Combine(sDir, "b(3).txt")
        Assert.False(pelritoUtils.CopyFile(sA & ".missing", sB))
        ' With no file at the path, MkUnique returns it unchanged; once b(3).txt exists, the
        ' counter in brackets is replaced and restarts at 1.
        Assert.Equal(sB, pelritoUtils.MkUnique(sB))
        Assert.True(pelritoUtils.CopyFile(sA, sB))
        Assert.Equal("b(1).txt", Path.GetFileName(pelritoUtils.MkUnique(sB)))
        ' The timestamped form keeps (3) and adds eight digits in brackets before the extension.
        Assert.Matches("^b\(3\)\(\d{8}\)\.txt$", Path.GetFileName(pelritoUtils.MkTimeStampedUnique(sB)))

        Dim sSub As String = Path.Combine(sDir, "sub")
        Assert.True(pelritoUtils.MoveFile(sB, sSub))
        Assert.False(File.Exists(sB))
        Assert.NotEqual(0, pelritoUtils.FileCopyAll(sDir, "*.txt", Path.Combine(sDir, "copy")))
        Assert.True(File.Exists(Path.Combine(sDir, "copy", "a.txt")))
        Assert.True(pelritoUtils.MoveFiles(sDir, "*.txt", sSub))
        Assert.Equal(2, pelritoUtils.GetFileCount(sSub, "*.txt"))
        ' Passing a file path instead of a folder counts 0 files.
        Assert.Equal(0, pelritoUtils.GetFileCount(sA, "*.txt"))
        Assert.True(pelritoUtils.DeleteFiles(sSub, "*.txt"))
        Assert.Equal(0, pelritoUtils.GetFileCount(sSub, "*.txt"))
        Assert.True(pelritoUtils.DeleteFile(sA))

        ' logtofile writes into the temp folder, which the test creates first; each entry ends
        ' with " : hello" and a newline.
        Directory.CreateDirectory(pelritoUtils.GetTempFolder())
        pelritoUtils.logtofile("hello")
        Assert.EndsWith(" : hello" & Environment.NewLine, File.ReadAllText(Path.Combine(sDir, "temp", "K-Log.txt")))
    End Sub

    <Fact>
    Public Sub FoldersFollowRedirectAndSettings()
        Dim sData As String = NewDataFolder(Nothing)
        ' While Redirect.txt sits in AppFolder, the data folder is the one NewDataFolder returned,
        ' and sub-paths are joined with backslashes.
        Assert.Equal(sData, pelritoUtils.GetMyDaldarixFolder())
        Assert.Equal(sData & "\DesktopData\ImageLibrary", pelritoUtils.GetMyDaldarixDesktopImageLibraryFolder())
        Assert.Equal(sData & "\Forms\Plot.JSN", pelritoUtils.GetFormFilePath("Plot"))
        Assert.Equal(sData & "\MobileData\J1\J1.JFL", pelritoUtils.GetJobPath("J1"))
        Assert.Equal(sData & "\temp", pelritoUtils.GetTempFolder())
        Assert.Equal(AppFolder & "\Resources\Cloud.png", pelritoUtils.GetMyMobileResourcesFile("Cloud.png"))

        ' Overrides replace the base folder verbatim, forward slash included, before the backslash
        ' part is appended; STORAGE builds the mobile job folder and ALTERNATIVEFOLDER comes from
        ' K-Overlay.txt in the data folder.
        pelritoUtils.SetConfigSetting("DESKTOPDATAFOLDER", "/desk")
        pelritoUtils.SetConfigSetting("DESKTOPFORMSFOLDER", "/forms")
        pelritoUtils.SetConfigSetting("STORAGE", "SD Card")
        pelritoUtils.SetSetting("ALTERNATIVEFOLDER", "/maps", sData & "\K-Overlay.txt")
        Assert.Equal("/desk\PostProLibrary", pelritoUtils.GetMyDaldarixDesktopPostProFolder())
        Assert.Equal("/forms\Plot.JSN", pelritoUtils.GetFormFilePath("Plot"))
        Assert.Equal("\SD Card\DaldaRix\MobileData", pelritoUtils.GetMyJobDataFolder())
        Assert.Equal("/maps", pelritoUtils.GetMyMappingMobileFolder())

        ' Without Redirect.txt the data folder falls back to Daldarix under the documents folder.
        File.Delete(Path.Combine(AppFolder, "Redirect.txt"))
        Assert.Equal(pelritoUtils.GetMyDocsFolder() & "\Daldarix", pelritoUtils.GetMyDaldarixFolder())
    End Sub

    <Fact>
    Public Sub JobStatusNameAndFoid()
        Dim sJob As String = Path.Combine(NewDataFolder(Nothing), "J1.JFL")
        ' Status comes from sibling files: neither .STS nor .FIN gives New, .STS gives Ongoing,
        ' and .FIN outranks .STS as Finished.
        Assert.Equal("New", pelritoUtils.GetJobStatus(sJob))
        File.WriteAllText(Path.ChangeExtension(sJob, ".STS"), "")
        Assert.Equal("Ongoing", pelritoUtils.GetJobStatus(sJob))
        File.WriteAllText(Path.ChangeExtension(sJob, ".FIN"), "")
        Assert.Equal("Finished", pelritoUtils.GetJobStatus(sJob))
        ' The extension and the last ~ segment are dropped, so Site~1~2.JFL becomes Site~1, while
        ' a name with nothing after its leading ~ keeps it.
        Assert.Equal("Site~1", pelritoUtils.FormatedJobName("Site~1~2.JFL"))
        Assert.Equal("~Site", pelritoUtils.FormatedJobName("~Site.JFL"))
        Dim lFirst As Long = pelritoUtils.GenerateStartingFOID()
        ' The sleep lets time advance so the second starting FOID must be larger than the first.
        Threading.Thread.Sleep(20)
        Assert.True(pelritoUtils.GenerateStartingFOID() > lFirst)
    End Sub

    <Fact>
    Public Sub DatesAndVersion()
        ' Invariant culture fixes month names and separators so the formatted strings compare
        ' exactly.
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Dim d As New Date(2026, 3, 4, 5, 6, 7)
        ' StandardDate puts the day first, StandardURLDate the month first, and ShortReadableDate
        ' gives 04Mar26.
        Assert.Equal("04/03/2026 05:06:07", pelritoUtils.StandardDate(d, True))
        Assert.Equal("04Mar26", pelritoUtils.ShortReadableDate(d))
        Assert.Equal("2026-03-04", pelritoUtils.SQLDate(d, False))
        Assert.Equal("03/04/2026 05:06:07", pelritoUtils.StandardURLDate(d))
        Assert.Matches("^\d+\.\d+\.\d+\.\d+$", pelritoUtils.GetAppVer())
    End Sub

    <Fact>
    Public Sub ScreenHelpersOnAPC()
        ' Expected values are derived from the primary screen's working area, so the checks hold
        ' on any monitor size.
        Dim oArea As Rectangle = Screen.PrimaryScreen.WorkingArea
        Assert.True(pelritoUtils.isPC())
        Assert.False(pelritoUtils.hasKeyboard())
        Assert.Equal(oArea.Width > oArea.Height, pelritoUtils.isLandscape())
        Assert.Equal(pelritoUtils.isLandscape() AndAlso oArea.Width >= 800, pelritoUtils.isSplitView())
        ' Below 1900 pixels wide the app area is the working height; otherwise it is 600.
        Assert.Equal(If(oArea.Width < 1900, oArea.Height, 600), pelritoUtils.GetAppArea(True))
        Assert.Equal(1, pelritoUtils.PixFactor())
        Assert.Equal(3, pelritoUtils.PixFactor(3))
        ' Under 350 pixels wide, pixels halves its input: 25 becomes 12.5.
        Assert.Equal(If(oArea.Width < 350, 12.5, 25), pelritoUtils.pixels(25))
        Assert.Equal(20.0F, pelritoUtils.FixedFontSize(10))
        ' The misspelt name Fushia maps to Fuchsia, black maps to Yellow, and Daldarix to the
        ' colour 255,80,0.
        Assert.Equal(Color.Fuchsia, pelritoUtils.GetColorFromName("Fushia"))
        Assert.Equal(Color.Yellow, pelritoUtils.GetColorFromName("black"))
        Assert.Equal(Color.FromArgb(255, 80, 0), pelritoUtils.GetColorFromName("Daldarix"))
        Dim dStart As Date = Date.Now
        pelritoUtils.pauseForSecs(1)
        Assert.True((Date.Now - dStart).TotalSeconds >= 1)
    End Sub

    <Fact>
    Public Sub GeneratePinIsTheWorkedExampleWhateverTheCase()
        ' Upper and lower case give the same PIN, and a long name still yields exactly four
        ' digits.
        Assert.Equal("2237", pelritoUtils.GeneratePIN("b", "a"))
        Assert.Equal("2237", pelritoUtils.GeneratePIN("B", "A"))
        Assert.Matches("^\d{4}$", pelritoUtils.GeneratePIN("A Long Company Name Ltd", "surveyor"))
    End Sub

    <Fact>
    Public Sub ShowPrecisionAppStartsTheCompanionAndAsksItToShow()
        Dim sData As String = NewDataFolder(Nothing, "GPSDRIVER=Other")
        Directory.CreateDirectory(pelritoUtils.GetTempFolder())
        Dim sInstruction As String = Path.Combine(sData, "temp", "Precision.instruction")
        pelritoUtils.ShowPrecisionApp()
        ' With GPSDRIVER set to Other no instruction file appears; once it is precision, SHOWME is
        ' written to Precision.instruction in temp.
        Assert.False(File.Exists(sInstruction))
        pelritoUtils.SetConfigSetting("GPSDRIVER", "precision")
        pelritoUtils.ShowPrecisionApp()
        Assert.Equal("SHOWME", File.ReadAllText(sInstruction))
        Dim sExe As String = AppFolder & "\Precision\K-Precision.exe"
        Assert.True(pelritoUtils.StartNewApp(sExe, "", True, True))
        ' StartNewApp returns True for the existing executable and False when the path is missing.
        Assert.False(pelritoUtils.StartNewApp(sExe & ".missing", ""))
    End Sub
End Class
