' Static helpers for a forms application that runs both on desktop Windows and on Windows CE. They
' cover screen-size checks, sound playback, launching other executables, text-file reading and
' writing, and parsing of comma-delimited fields. They also read and write a flat key:"value" text
' format that looks like JSON. Folder lookups are layered: most of them start from
' GetMyDaldarixFolder, and settings come from the K-Config.txt file inside it. A redirect file or
' a config setting can therefore move every derived path at once. Temp marker files let this
' process exchange instructions with the external Precision executable.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Drawing.Color
Imports System.IO
Imports Rebex.Net

''' <summary>
''' Every public member is Shared, so callers use the class name and no instance state is kept
''' between calls; each setting read goes back to disk.
''' </summary>
Public Class pelritoUtils
    'Sound APIs
    Private Declare Function WCE_PlaySound Lib "CoreDll.dll" Alias "PlaySound" (ByVal szSound As String,
                                                                                ByVal hMod As IntPtr,
                                                                                ByVal flags As Integer) As Integer
    ''' <summary>
    ''' Desktop entry point through the ANSI export, used only when isPC is True.
    ''' </summary>
    Private Declare Function W32_PlaySound Lib "winmm.dll" Alias "PlaySoundA" (ByVal lpszName As String,
                                                                               ByVal hModule As IntPtr,
                                                                               ByVal iSuspend As Integer) As Integer

    ''' <summary>
    ''' With bHeight True it returns the working-area height, otherwise the width. When the working
    ''' area is 1900 or more pixels wide, fixed sizes of 600 high and 1024 wide are used instead, so
    ''' very wide screens get a bounded layout.
    ''' </summary>
    Public Shared Function GetAppArea(bHeight As Boolean) As Integer
        '  Exclusive Area : For Orientation change on full screen (e.g VGA UC:852x480 : _
        '                                                                win32: 854 x 436(-menubar) 
        '                                                                win64: 854 x 393(-menubar)
        ' Inclusive Area : for orientation change on half height screen nexus :  1280 x 600 bar on Landscape
        '                                                                        720 x 1152 bar on portrait
        Dim iRet As Integer = 0
        If (bHeight = True) Then
            If Screen.PrimaryScreen.WorkingArea.Width < 1900 Then
                iRet = Screen.PrimaryScreen.WorkingArea.Height
            Else
                iRet = 600
            End If
        Else
            If Screen.PrimaryScreen.WorkingArea.Width < 1900 Then
                iRet = Screen.PrimaryScreen.WorkingArea.Width
            Else
                iRet = 1024
            End If
        End If
        Return iRet
    End Function

    ''' <summary>
    ''' Reports True only when the running assembly's folder path contains "Release"
    ''' (case-sensitive); isLandscape then reports portrait whatever the real screen shape.
    ''' </summary>
    Private Shared Function isMETesting() As Boolean
        Dim strPath As String = getAppPath()

        If (strPath.Contains("Release") = True) Then
            Return True
        End If

        Return False

        ' My Dell Alienware laptops screen measures 1366 x 768 giving a landscape viewing
        ' To ensure that my code tests all screen sizes, I have to make these Dell laptops behave as MS surface Pro 2 giving a portrait view by 
        ' returning False for this function for devices being built from a path that contains Debug folder and True for paths with the Release folder
    End Function

    ''' <summary>
    ''' Compares the working area's width with its height, so a square area counts as portrait.
    ''' </summary>
    Public Shared Function isLandscape() As Boolean
        If (isMETesting() = True) Then
            Return False
        End If

        Dim size As System.Drawing.Rectangle = Screen.PrimaryScreen.WorkingArea

        If (size.Width > Screen.PrimaryScreen.WorkingArea.Height) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' On a PC this is always False; on a device a landscape screen is taken to mean a keyboard is
    ''' present.
    ''' </summary>
    Public Shared Function hasKeyboard() As Boolean
        If isPC() = True Then Return False

        Return isLandscape()
    End Function

    ''' <summary>
    ''' True only on a PC that is in landscape with a working area at least 800 wide, e.g. 1366 wide
    ''' passes and 640 does not.
    ''' </summary>
    Public Shared Function isSplitView() As Boolean
        If (isPC() = False) Then
            Return False
        End If

        If (isLandscape() = False) Then
            Return False
        End If

        If (Screen.PrimaryScreen.WorkingArea.Width < 800) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Waits by looping on Application.DoEvents, so the UI keeps handling messages (and can
    ''' re-enter handlers) during the pause. Any value below one second, including 0.5, pumps
    ''' messages once and returns without waiting.
    ''' </summary>
    Public Shared Sub pauseForSecs(ByVal dSecs As Double)
        If (dSecs < 1) Then
            Application.DoEvents()
            Return
        End If

        Dim starttime As DateTime = DateTime.Now
        Dim stoptime As DateTime
        Dim timepast As TimeSpan

        ' Busy-waits; the loop runs at least once and checks elapsed wall-clock time after each
        ' message pump.
        Do
            Application.DoEvents()
            stoptime = DateTime.Now
            timepast = stoptime.Subtract(starttime)
        Loop While timepast.TotalSeconds < dSecs
    End Sub

    ''' <summary>
    ''' Matching is exact and case-sensitive, so "black" does not match "Black". "Fushia" must be
    ''' spelled as here to get Fuchsia. Any unlisted name, including an empty string, falls through
    ''' to Yellow.
    ''' </summary>
    Public Shared Function GetColorFromName(sColor As String) As System.Drawing.Color
        Select Case sColor
            Case "Black"
                Return System.Drawing.Color.Black
            Case "White"
                Return System.Drawing.Color.White
            Case "Gray"
                Return System.Drawing.Color.Gray
            Case "Red"
                Return System.Drawing.Color.Red
            Case "Green"
                Return System.Drawing.Color.Green
            Case "Blue"
                Return System.Drawing.Color.Blue
            Case "Yellow"
                Return System.Drawing.Color.Yellow
            Case "Purple"
                Return System.Drawing.Color.Purple
            Case "Cyan"
                Return System.Drawing.Color.Cyan
            Case "Fushia"
                Return System.Drawing.Color.Fuchsia
            Case "Navy"
                Return System.Drawing.Color.Navy
            Case "Teal"
                Return System.Drawing.Color.Teal
            Case "Lime"
                Return System.Drawing.Color.Lime
            Case "Olive"
                Return System.Drawing.Color.Olive
            Case "Maroon"
                Return System.Drawing.Color.Maroon
            Case "Silver"
                Return System.Drawing.Color.Silver
            Case "Daldarix"
                Return System.Drawing.Color.FromArgb(255, 80, 0)
        End Select
        Return System.Drawing.Color.Yellow
    End Function

    '   used to convert High resolution pixels (e.g VGA) to low res pixels (e.g QVGA) : every thing's 
    '   been coaded with high resolution pixels and if we get a low res screen, such as the uniden TC015UC
    '   ( galaxy 3 tablet ) UC : 854 x 480, all widgeting objects created dynamically will be in high res 
    '   while previously widgeted objects would be in low res ( photobrowser preview captions, postpro ..
    '   so here we send the pixels to be adjusted for low res screens( if any ) 
    '   e.g i already coaded a button to be 50 hight res pixels and since the new Uniden UC tablet is low res
    '   then i must reduce this to 25 immediately to keep all buttons at the same screen proportion as other
    '   resolution devices, so i will write : toolMeNow.Height = pixels(iHiResPixelsAsIWasDesigning)
    '   here for all my previously coaded dynamically created board buttons
    Public Shared Function PixFactor(Optional Setfactor As Integer = 0) As Integer
        ' usage: pixfactor if your design is 800 x 600 0r 600 x 800 ( 3x4 HR : width x height ) and mobile screen is 240 x 320
        '        if your design is 320 x 240 and mobile screen is 240 x 320 : LR
        '        if your design is 240 x 320 and mobile screen is 320 x 240  or 800 x 600 or 1024 x 600: HR
        '        if your design is 800 x 600 and mobile screen is 1024 x 600 ( 16 x 9 ) : HR
        ' only develop for low resolution, ignore other testing on high resolution devices
        ' if any developer need high resolution in the future, they need to remove all pixFactor
        ' calls and define larger controls in their code
        Dim iPix As Integer = 1
        ' Zero or negative input keeps the factor at 1; only a positive value is passed through.
        If (Setfactor > 0) Then
            iPix = Setfactor
        End If
        Return iPix
    End Function


    ''' <summary>
    ''' Screens whose working area is under 350 wide get half the design size, e.g. 50 becomes 25.
    ''' The division uses "/", which yields a Double, and the function has no declared type, so
    ''' callers receive an Object.
    ''' </summary>
    Public Shared Function pixels(ByVal iHiResPixels As Integer)
        If Screen.PrimaryScreen.WorkingArea.Width < 350 Then
            Return iHiResPixels / 2
        Else
            Return iHiResPixels
        End If
    End Function

    Public Shared Function GetMyMobileResourcesFile(sFile As String) As String
        ' pixels(2) returns something other than 2 only on a screen under 350 wide, which is the
        ' small-screen test here.
        If pixels(2) <> 2 Then
            ' small screen size (possibly 240 x 320) .. do we have a low resoluted file in resource (i.e low resolution mono)
            Dim strTestLowRes As String = getAppPath() & "\LowResResources\" & sFile
            If (File.Exists(strTestLowRes)) Then
                Return strTestLowRes
            End If
        End If

        ' otherwise return standard resource file
        Return getAppPath() & "\Resources\" & sFile
    End Function

    Public Shared Sub PlaySoundFile(soundFile As String)

        ' A bare name with no backslash is resolved to the resources folder; a name that contains
        ' a path is used as given.
        If soundFile.IndexOf("\") < 0 Then soundFile = GetMyMobileResourcesFile(soundFile)

        Try
            ' &H20000 is the PlaySound SND_FILENAME flag, so the string is treated as a file path.
            ' No async flag is set, so the call blocks until playback ends. Any exception from
            ' either call is swallowed.
            If isPC() Then
                W32_PlaySound(soundFile, 0, &H20000)
            Else
                WCE_PlaySound(soundFile, IntPtr.Zero, &H20000)
            End If

        Catch

        End Try
    End Sub

    Public Shared Sub ShowPrecisionApp()
        Dim bRun As Boolean = False

        ' Does nothing unless the GPSDRIVER config setting is PRECISION, compared without regard
        ' to case.
        If (pelritoUtils.GetConfigSetting("GPSDRIVER").ToUpper <> "PRECISION") Then
            Return
        End If

        ' A Precision.running marker means another instance is believed to be up. SHOWME is
        ' written to the instruction file and the pause gives that instance three seconds to act.
        ' If the file is still there afterwards, the instance is treated as not responding and the
        ' user is asked whether to start a new one.
        If (File.Exists(GetTempFolder() & "\Precision.running") = True) Then
            WriteCompleteFile(GetTempFolder() & "\Precision.instruction", "SHOWME")
            pauseForSecs(3)
            If (File.Exists(GetTempFolder() & "\Precision.instruction") = True) Then
                If (MessageBox.Show("Start New Precision Application",
                                     "Unexpected Shutdown",
                                     MessageBoxButtons.YesNo,
                                     MessageBoxIcon.Warning,
                                     MessageBoxDefaultButton.Button1) = DialogResult.Yes) Then
                    bRun = True
                End If
            End If
        Else
            bRun = True
        End If

        If bRun = True Then
            Dim strPrecisionEXE As String
            Dim strApp As String = pelritoUtils.getAppPath()
            strPrecisionEXE = strApp & "\Precision\K-Precision.exe"

            If (File.Exists(strPrecisionEXE) = False) Then
                MessageBox.Show("Precision App Not Found!" & System.Environment.NewLine & strPrecisionEXE)
                Return
            End If

            ' StartNewApp is called with its default existence check and no wait. The SHOWME
            ' instruction is written after launch so the new process finds it when it starts
            ' watching.
            StartNewApp(strPrecisionEXE, "")
            WriteCompleteFile(GetTempFolder() & "\Precision.instruction", "SHOWME")
        End If


    End Sub

    ''' <summary>
    ''' A string that Convert.ToDateTime cannot parse (culture-dependent) yields a moment one year
    ''' before now rather than an exception.
    ''' </summary>
    Public Shared Function ToDate(sVal As String) As System.DateTime
        Dim res As DateTime = DateTime.Now.AddYears(-1)

        Try
            res = Convert.ToDateTime(sVal)
        Catch ex As Exception

        End Try
        Return res
    End Function

    Private Sub FileReadEg(sFile As String)
        Dim sLine As String
        Dim s As StreamReader = New StreamReader(sFile)

        Do
            sLine = s.ReadLine()
            If (sLine Is Nothing) Then Exit Do

        Loop

        s.Close()
    End Sub

    ''' <summary>
    ''' Overwrites any existing file. A missing folder or a locked file makes the constructor throw
    ''' to the caller.
    ''' </summary>
    Public Shared Sub WriteCompleteFile(sFile As String, sContents As String)
        Dim s As StreamWriter = New StreamWriter(sFile)
        s.Write(sContents)
        s.Close()
    End Sub

    ''' <summary>
    ''' A missing file gives an empty string rather than an exception.
    ''' </summary>
    Public Shared Function ReadCompleteFile(sFile As String) As String
        Dim Res As String = ""
        If (File.Exists(sFile) = False) Then Return Res

        Dim s As StreamReader = New StreamReader(sFile)

        Res = s.ReadToEnd()
        s.Close()
        Return Res
    End Function

    ''' <summary>
    ''' Opens in append mode, creating the file if absent, and adds a line terminator after sLine.
    ''' </summary>
    Public Shared Sub AppendToFile(sFile As String, sLine As String)
        Dim s As StreamWriter = New StreamWriter(sFile, True)
        s.WriteLine(sLine)
        s.Close()
    End Sub


    ''' <summary>
    ''' A missing file gives an empty list; line terminators are stripped from each entry.
    ''' </summary>
    Public Shared Function ReadAllLines(sFile As String) As List(Of String)
        Dim s As StreamReader
        Dim Res As List(Of String) = New List(Of String)

        If (File.Exists(sFile) = False) Then Return Res
        Dim sLine As String
        s = New StreamReader(sFile)

        Do
            sLine = s.ReadLine()
            If (sLine Is Nothing) Then Exit Do
            Res.Add(sLine)
        Loop

        s.Close()
        Return Res
    End Function

    ''' <summary>
    ''' Only Windows CE counts as a device; every other platform is reported as a PC.
    ''' </summary>
    Public Shared Function isPC() As Boolean
        Dim env As System.OperatingSystem = Environment.OSVersion

        If env.Platform = PlatformID.WinCE Then
            Return False
        End If


        Return True
    End Function

    Public Shared Function getAppPath() As String
        ' Folder of the first module of the executing assembly, i.e. where the running binary
        ' sits; the path and marker-file helpers all derive from this.
        Dim strAppPath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName)
        strAppPath.Trim("\")

        Return strAppPath
    End Function

    ''' <summary>
    ''' Searching again from i + 1 counts overlapping matches: "aaa" with "aa" gives 2.
    ''' </summary>
    Public Shared Function getCharCount(sStr As String, sChar As String) As Integer
        Dim iCount As Integer = 0
        Dim i As Integer

        i = sStr.IndexOf(sChar, 0)

        Do While (i >= 0)
            iCount += 1
            i = sStr.IndexOf(sChar, i + 1)
        Loop

        Return iCount
    End Function

    ''' <summary>
    ''' iField is zero-based: field 0 runs from the start to the first delimiter. For "a,b,c", field
    ''' 2 finds delimiters at 1 and 3; with no further delimiter the end is the line length 5, so
    ''' Substring(4, 1) gives "c". Asking past the last field gives "".
    ''' </summary>
    Public Shared Function getCSVField(iField As Integer,
                               strline As String,
                               Optional delim As String = ",") As String
        Dim sRet As String = ""
        Dim iIndex As Integer = -1
        For i As Integer = 1 To iField
            iIndex = strline.IndexOf(delim, iIndex + 1)
            If (iIndex = -1) Then
                Return sRet
            End If
        Next i

        Dim iNextIndex As Long = strline.IndexOf(delim, iIndex + 1)
        If (iNextIndex = -1) Then
            iNextIndex = strline.Length
        End If

        Return strline.Substring(iIndex + 1, iNextIndex - iIndex - 1)
    End Function

    Public Shared Function getCSVFieldN(iField As Integer,
                               strline As String,
                               Optional delim As String = ",") As Double
        Try
            Dim sVal As String = getCSVField(iField, strline, delim)

            If (sVal = "") Then
                Return 0
            End If

            Return Convert.ToDouble(sVal)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Goes through ToInt, so blank, non-numeric or out-of-range text gives 0.
    ''' </summary>
    Public Shared Function getCSVFieldI(iField As Integer,
                            strline As String,
                            Optional delim As String = ",") As Integer

        Try
            Dim sVal As String = getCSVField(iField, strline, delim)

            If (sVal = "") Then
                Return 0
            End If

            Return ToInt(sVal)

        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the file is missing (unless bCheckexists is False) or when starting or
    ''' waiting throws. With bWait True the caller blocks until the process exits.
    ''' </summary>
    Public Shared Function StartNewApp(strEXE As String, strArg As String,
        Optional bCheckexists As Boolean = True,
        Optional bWait As Boolean = False) As Boolean

        If (bCheckexists = True) Then
            If (File.Exists(strEXE) = False) Then
                Return False
            End If
        End If


        Dim startInfo As ProcessStartInfo = New ProcessStartInfo
        Dim myProcess As Process

        startInfo.FileName = strEXE
        startInfo.Arguments = strArg

        Try

            myProcess = Process.Start(startInfo)

            If (bWait = True) Then
                myProcess.WaitForExit()
            End If

        Catch

            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' In VB a Nothing string equals "", so Nothing also returns 0. Unparsable or out-of-range text
    ''' is swallowed and leaves 0.
    ''' </summary>
    Public Shared Function ToInt(sVal As String) As Integer
        Dim res As Integer = 0

        Try
            If sVal = "" Then Return 0
            res = Convert.ToInt32(sVal)
        Catch ex As Exception

        End Try

        Return res
    End Function

    ''' <summary>
    ''' Same rules as ToInt: blank, Nothing or unparsable text gives 0, and parsing follows the
    ''' current culture.
    ''' </summary>
    Public Shared Function ToDouble(sVal As String) As Double
        Dim res As Double = 0

        Try
            If sVal = "" Then Return 0
            res = Convert.ToDouble(sVal)
        Catch ex As Exception

        End Try

        Return res
    End Function

    ''' <summary>
    ''' Drops any earlier copy of the field, then always appends ,name:"value" at the end, so an
    ''' updated field moves to the last position. A trailing }, is kept after the new field. A
    ''' leading comma is added while searching, so a first field with none is found too.
    ''' </summary>
    Public Shared Function UpdateJSONField(sFieldName As String, sNewValue As String, sJSON As String) As String
        ' For a:"1",b:"2" with field a and value 9, the prefixed text is ,a:"1",b:"2". Removing
        ' ,a:"1" leaves ,b:"2" and appending ,a:"9" gives b:"2",a:"9" once the prefix comma is
        ' dropped.
        sJSON = "," & sJSON
        Dim sRes As String = sJSON

        ' if empty field reutrn empty json
        If (sFieldName = "") Then
            ' An empty field name returns an empty string, discarding the input JSON.
            Return ""
        End If

        sFieldName = "," & sFieldName & ":"
        Dim iFieldIndex As Integer
        Dim iPrevValStartDelim As Integer, iPrevValEndDelim As Integer
        iFieldIndex = sRes.IndexOf(sFieldName)

        If (iFieldIndex = -1) Then
            ' Falls back to a case-insensitive search; the value then keeps the casing of
            ' sFieldName passed in, not the stored one.
            iFieldIndex = sRes.ToLower().IndexOf(sFieldName.ToLower)
        End If

        Dim bAtEnd As Boolean = False

        If (iFieldIndex > -1) Then
            ' there is a previously existing value .. find the value within the json
            iPrevValStartDelim = sJSON.IndexOf("""", iFieldIndex + 1)
            iPrevValEndDelim = sJSON.IndexOf("""", iPrevValStartDelim + 1)

            If (iPrevValEndDelim > 0) Then
                sRes = sRes.Substring(0, iFieldIndex) & sRes.Substring(iPrevValEndDelim + 1)
            End If

        End If

        Dim sNewField As String

        If (sRes.EndsWith("},")) Then
            sRes = sRes.Substring(0, sRes.Length - 2)
            bAtEnd = True
        End If

        sNewField = sFieldName & """" & sNewValue & """"

        sRes = sRes & sNewField

        If (bAtEnd = True) Then
            sRes = sRes & "},"
        End If

        Return sRes.Substring(1)

    End Function

    ''' <summary>
    ''' Keys are matched unquoted, as name directly followed by a colon, and the value must start
    ''' with a quote right after the colon. For {name:"Bob",age:"3"} with field age, the prefixed
    ''' text places the opening quote at 16 and the closing one at 18, so Substring(17, 1) gives
    ''' "3".
    ''' </summary>
    Public Shared Function ExtractJSONfield(sField As String, sJSON As String) As String
        If (sField = "") Then
            Return ""
        End If

        sField = "," & sField & ":"
        ' Line breaks are removed so files written by SetSetting, with one field per line, parse
        ' as one line; leading and trailing braces are trimmed.
        sJSON = "," & sJSON.Replace(System.Environment.NewLine, "").Trim("{")
        Dim iFieldIndex As Integer
        Dim iFieldEndValueIndex As Integer

        iFieldIndex = sJSON.IndexOf(sField)
        If (iFieldIndex = -1) Then
            iFieldIndex = sJSON.ToLower.IndexOf(sField.ToLower)
        End If

        If (iFieldIndex = -1) Then
            Return ""
        End If

        ' found startof field .. go the start value delimiter

        iFieldIndex += sField.Length

        ' go to the end of the value
        iFieldEndValueIndex = sJSON.IndexOf("""", iFieldIndex + 1)

        If iFieldEndValueIndex = -1 Then
            Return ""
        End If

        ' A missing field or a value with no closing quote both give "", the same as an empty
        ' value.
        Return sJSON.Substring(iFieldIndex + 1, iFieldEndValueIndex - iFieldIndex - 1)

    End Function

    ''' <summary>
    ''' Each name runs from the start (after any "{") or from just past a quote-comma pair up to the
    ''' next colon. For {a:"1",b:"2"}, the colon at 2 gives "a", the pair at 5 moves the start to 7,
    ''' and the colon at 8 gives "b".
    ''' </summary>
    Public Shared Function ExtractJSONFieldNames(sJSON As String) As List(Of String)
        Dim sRes As List(Of String) = New List(Of String)
        Dim iFieldStartIndex As Integer, iValStartIndex As Integer

        iFieldStartIndex = 0
        If (sJSON.StartsWith("{") = True) Then
            iFieldStartIndex = 1
        End If
        Do While (1)
            iValStartIndex = sJSON.IndexOf(":", iFieldStartIndex)
            If (iValStartIndex = -1) Then Exit Do
            Dim sField As String = sJSON.Substring(iFieldStartIndex, iValStartIndex - iFieldStartIndex)
            sRes.Add(sField)
            ' A value containing a colon, or a value that is not quoted, shifts the boundaries, so
            ' names are only reliable in the quoted key:"value" layout.
            iFieldStartIndex = sJSON.IndexOf(""",", iValStartIndex)

            If (iFieldStartIndex = -1) Then Exit Do

            iFieldStartIndex += 2

        Loop

        Return sRes
    End Function

    ''' <summary>
    ''' Returns everything after the named field's value and the one character following its closing
    ''' quote. For a:"1",b:"2" with field a the closing quote is at 4, so the result is b:"2".
    ''' </summary>
    Public Shared Function ExtractJSONRemainingfields(sField As String, sJSON As String) As String
        Dim iFieldIndex As Integer
        Dim iFieldEndValueIndex As Integer

        iFieldIndex = sJSON.IndexOf(sField & ":")
        If (iFieldIndex = -1) Then
            iFieldIndex = sJSON.ToLower.IndexOf(sField.ToLower & ":")
        End If

        If (iFieldIndex = -1) Then
            Return ""
        End If

        ' found startof field .. go the start value delimiter

        iFieldIndex += sField.Length + 1

        ' go to the end of the value
        iFieldEndValueIndex = sJSON.IndexOf("""", iFieldIndex + 1)

        If iFieldEndValueIndex = -1 Then
            Return ""
        End If

        Return sJSON.Substring(iFieldEndValueIndex + 2)
    End Function

    ''' <summary>
    ''' Finds each case-sensitive ".JPG" and takes the text back to the nearest preceding quote as
    ''' one entry. For p:"X.JPG" the match is at 4, the cut ends at 8 and the last quote is at 2,
    ''' giving X.JPG. Lower-case ".jpg" is not found.
    ''' </summary>
    Public Shared Function ExtractJSONListOfPhotos(sJSON As String) As List(Of String)
        Dim res As New List(Of String)
        Dim iFieldEndValueIndex As Integer
        Dim iStartIndex As Integer
        Dim iJpgIndex As Integer
        iStartIndex = 0
        iJpgIndex = 0

        ' at every .JPG: check what is behind it , search for a prefixing """,
        ' for every instance of """, add the following value as an additional photo
        ' until you come to a comma indicating the end of the JSON values

        Do While 1
            ' Each search starts just after the previous match, so the loop moves forward and ends
            ' once no further ".JPG" exists.
            iJpgIndex = sJSON.IndexOf(".JPG", iJpgIndex)

            If iJpgIndex = -1 Then
                Return res
            End If

            iJpgIndex += 4
            Dim sPart As String = sJSON.Substring(0, iJpgIndex - iStartIndex)
            iFieldEndValueIndex = sPart.LastIndexOf("""")
            If iFieldEndValueIndex = -1 Then
                Return res
            End If
            sPart = sPart.Substring(iFieldEndValueIndex + 1)
            res.Add(sPart)
        Loop

    End Function

    ''' <summary>
    ''' Removal example: a:"1",b:"2", becomes ,a:"1",b:"2", after prefixing. The field starts at 0
    ''' and its closing quote is at 5, so joining the parts around it and trimming the leading comma
    ''' returns b:"2",.
    ''' </summary>
    Public Shared Function RemoveJSONfield(sField As String, sJSON As String) As String
        ' for each additional empty json field we always end a json with }, (comma at the end)
        ' if comma at start : remaining one json field will eventually be ,"field":"anyValue"
        ' by ensuring we always have commas at start, we can now successfully search for
        ' the comma + field name and delete the same without having to worry about stray prefixing commas
        sJSON = "," & sJSON
        Dim iFieldIndex As Integer
        Dim iFieldEndValueIndex As Integer
        Dim iValueStartIndex As Integer

        Dim sIdentifier As String = "," & sField & ":"
        iFieldIndex = sJSON.IndexOf(sIdentifier)
        If (iFieldIndex = -1) Then
            iFieldIndex = sJSON.ToLower().IndexOf(sIdentifier.ToLower)
        End If

        If (iFieldIndex = -1) Then
            Return sJSON
        End If

        ' found startof field .. go the start value delimiter

        iValueStartIndex = iFieldIndex + sIdentifier.Length

        ' go to the end of the value
        iFieldEndValueIndex = sJSON.IndexOf("""", iValueStartIndex + 1)

        ' If the value has no closing quote the whole JSON is discarded and "" is returned.
        If iFieldEndValueIndex = -1 Then
            Return ""
        End If

        Dim sJSNRes As String = sJSON.Substring(0, iFieldIndex) & sJSON.Substring(iFieldEndValueIndex + 1)
        Return sJSNRes.TrimStart(",")

    End Function

    ''' <summary>
    ''' Any failure building the path yields "", so the folders derived from it would become
    ''' relative paths.
    ''' </summary>
    Public Shared Function GetMyDocsFolder() As String
        Try

            Dim di As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments))
            Return di.FullName

        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' An external storage name is used as a root folder, e.g. STORAGE set to Card gives
    ''' \Card\DaldaRix\MobileData. Empty or Internal keeps the data under the main folder.
    ''' </summary>
    Public Shared Function GetMyJobDataFolder() As String
        Dim sStorage As String = GetConfigSetting("STORAGE")
        If (sStorage = "Internal") Or (sStorage = "") Then
            Return GetMyDaldarixFolder() & "\MobileData"
        End If

        Return "\" & sStorage & "\DaldaRix\MobileData"
    End Function

    ''' <summary>
    ''' When the documents OS DATA folder is missing, the ALTERNATIVEFOLDER setting from
    ''' K-Overlay.txt is used. That can be "" if the file or key is missing.
    ''' </summary>
    Public Shared Function GetMyMappingMobileFolder() As String
        Dim sMappingFolder As String = GetMyDocsFolder() & "\OS DATA"

        If Directory.Exists(sMappingFolder) = False Then
            sMappingFolder = GetSetting("ALTERNATIVEFOLDER", GetMyDaldarixFolder() & "\K-Overlay.txt")
        End If

        Return sMappingFolder
    End Function

    ''' <summary>
    ''' Drops the path and extension, then everything from the last "~". For example Site~3.JFL
    ''' gives Site. A "~" in the first position is kept because the index must be above 0.
    ''' </summary>
    Public Shared Function FormatedJobName(sJob As String) As String

        ' extract job name 
        Dim sJobName As String
        sJobName = Path.GetFileNameWithoutExtension(sJob)
        Dim iIndex As Integer
        iIndex = sJobName.LastIndexOf("~")

        If iIndex > 0 Then
            sJobName = sJobName.Substring(0, iIndex)
        End If

        Return sJobName
    End Function

    ''' <summary>
    ''' On a PC, the first line content of Redirect.txt beside the binary overrides the root folder
    ''' when it names an existing folder. Because K-Config.txt lives here, the redirect also moves
    ''' where every config setting is read from.
    ''' </summary>
    Public Shared Function GetMyDaldarixFolder() As String

        'return app location in case of PC
        If pelritoUtils.isPC() Then
            Dim sRedirectFile As String = getAppPath() & "\Redirect.txt"
            If File.Exists(sRedirectFile) Then
                Dim res As String = ReadCompleteFile(sRedirectFile)
                res = res.Replace(Environment.NewLine, "")
                If Directory.Exists(res) Then
                    Return res
                End If
            End If
        End If
        Return GetMyDocsFolder() & "\Daldarix"
    End Function

    ''' <summary>
    ''' A non-empty DESKTOPDATAFOLDER setting is returned as is; otherwise a subfolder of the main
    ''' folder is used.
    ''' </summary>
    Public Shared Function GetMyDaldarixDesktopDataFolder() As String

        Dim sDeskdata As String = GetConfigSetting("DESKTOPDATAFOLDER")

        If (sDeskdata <> "") Then
            Return sDeskdata
        End If

        Return GetMyDaldarixFolder() & "\DesktopData"

    End Function

    ''' <summary>
    ''' The image library only follows DESKTOPDATAFOLDER when its own DESKTOPIMAGEFOLDER override is
    ''' empty.
    ''' </summary>
    Public Shared Function GetMyDaldarixDesktopImageLibraryFolder() As String

        Dim sDeskdata As String = GetConfigSetting("DESKTOPIMAGEFOLDER")

        If (sDeskdata <> "") Then
            Return sDeskdata
        End If

        Return GetMyDaldarixDesktopDataFolder() & "\ImageLibrary"
    End Function

    Public Shared Function GetMyDaldarixDesktopPostProFolder() As String

        Return GetMyDaldarixDesktopDataFolder() & "\PostProLibrary"
    End Function

    ''' <summary>
    ''' The DESKTOPFORMSFOLDER override is only read on a PC; devices always use the Forms
    ''' subfolder.
    ''' </summary>
    Public Shared Function GetMyDaldarixFormsFolder() As String

        If pelritoUtils.isPC() Then
            Dim sDeskdata As String = GetConfigSetting("DESKTOPFORMSFOLDER")
            If sDeskdata <> "" Then
                Return sDeskdata
            End If
        End If

        Return GetMyDaldarixFolder() & "\Forms"
    End Function

    ''' <summary>
    ''' Each job has its own folder named after it, containing a file with the same name and a .JFL
    ''' extension.
    ''' </summary>
    Public Shared Function GetJobPath(sJOBname As String) As String

        Return GetMyJobDataFolder() & "\" & sJOBname & "\" & sJOBname & ".JFL"
    End Function

    ''' <summary>
    ''' On devices the temp folder sits at the file-system root rather than under the main folder.
    ''' </summary>
    Public Shared Function GetTempFolder() As String
        If pelritoUtils.isPC() Then
            Return GetMyDaldarixFolder() & "\temp"
        End If

        Return "\temp"
    End Function

    Public Shared Function GetFormFilePath(sFormName As String) As String
        Return GetMyDaldarixFormsFolder() & "\" & sFormName & ".JSN"
    End Function

    ''' <summary>
    ''' Each field is stored as name:"value", followed by a comma. The file is read with line breaks
    ''' removed, checked, and rewritten with a line break after every quote-comma pair. Setting a
    ''' key to its current value returns early and leaves the file untouched.
    ''' </summary>
    Public Shared Sub SetSetting(strSetting As String, strSetTo As String, strSettingFile As String)

        Dim strContents As String = ""
        Dim sLine As String
        sLine = strSetting & ":""" & strSetTo & ""","

        If File.Exists(strSettingFile) = True Then
            Dim st As StreamReader = New StreamReader(strSettingFile)

            strContents = st.ReadToEnd()
            strContents = strContents.Replace(Environment.NewLine, "")
            st.Close()

            Dim sCurrentValue As String
            sCurrentValue = ExtractJSONfield(strSetting, strContents)
            If (sCurrentValue = strSetTo) Then Return

            ' The old copy is removed so the key appears once; the updated key is then appended
            ' last.
            strContents = RemoveJSONfield(strSetting, strContents)
        End If

            ' With no existing file the contents start empty and the new file holds only this key.
            strContents += sLine

            Dim s As StreamWriter = New StreamWriter(strSettingFile, False)

            s.Write(strContents.Replace(""",", """," & Environment.NewLine))
            s.Close()

    End Sub

    ''' <summary>
    ''' A missing file or key returns ""; lookups go through ExtractJSONfield, so a case-insensitive
    ''' match is accepted.
    ''' </summary>
    Public Shared Function GetSetting(strSetting As String,
                               strSettingFile As String,
                               Optional ByRef ln As Integer = -1) As String
        Dim strContents As String
        If (File.Exists(strSettingFile) = False) Then Return ""

        Dim s As StreamReader = New StreamReader(strSettingFile)

        strContents = s.ReadToEnd()
        s.Close()


        Return ExtractJSONfield(strSetting, strContents)

    End Function

    ''' <summary>
    ''' Reads K-Config.txt from disk on every call, so a value written by SetConfigSetting is seen
    ''' at once by the next read.
    ''' </summary>
    Public Shared Function GetConfigSetting(sSetting As String) As String

        Dim sConfigFile As String = GetMyDaldarixFolder() & "\K-Config.txt"

        Return GetSetting(sSetting, sConfigFile)

    End Function

    Public Shared Sub SetConfigSetting(sSetting As String, sValue As String)
        Dim sConfigFile As String = GetMyDaldarixFolder() & "\K-Config.txt"

        SetSetting(sSetting, sValue, sConfigFile)
    End Sub

    ''' <summary>
    ''' A missing or unreadable folder counts as 0 files rather than raising an error.
    ''' </summary>
    Public Shared Function GetFileCount(sFolder As String, sWild As String) As Integer

        Try
            Dim strfiles As String()
            strfiles = Directory.GetFiles(sFolder, sWild)
            Return strfiles.Length
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' -1 marks a missing file, so it can be told apart from an empty file of length 0.
    ''' </summary>
    Public Shared Function GetFileLength(sFile As String) As Long
        If (File.Exists(sFile) = False) Then Return -1

        Return New FileInfo(sFile).Length

    End Function

    ''' <summary>
    ''' A missing source counts as success. The target folder is created if needed, and an existing
    ''' file of the same name is deleted first. Exceptions from Delete or Move are not caught here.
    ''' </summary>
    Public Shared Function MoveFile(sFile As String, sMoveToFolder As String) As Boolean
        If (File.Exists(sFile) = False) Then Return True
        Directory.CreateDirectory(sMoveToFolder)

        Dim sTargetFile As String = sMoveToFolder & "\" & Path.GetFileName(sFile)
        ' target exists then delete
        If (File.Exists(sTargetFile) = True) Then
            File.Delete(sTargetFile)
            If (File.Exists(sTargetFile) = True) Then
                Return False
            End If
        End If

        File.Move(sFile, sTargetFile)
        If (File.Exists(sTargetFile) = False) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Each MoveFile result is ignored; False is returned only when an exception escapes, such as a
    ''' missing source folder.
    ''' </summary>
    Public Shared Function MoveFiles(sFolder As String, sWild As String, sMoveToFolder As String) As Boolean

        Try
            Dim strfiles As String()
            Dim strfile As String

            strfiles = Directory.GetFiles(sFolder, sWild)

            For Each strfile In strfiles
                MoveFile(strfile, sMoveToFolder)
            Next
        Catch
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Copies overwrite existing targets. On success the Boolean True is converted to the Integer
    ''' -1 by VB; any exception gives 0.
    ''' </summary>
    Public Shared Function FileCopyAll(sSourceFolder As String, sWild As String, sTargetFolder As String) As Integer
        Try

            Directory.CreateDirectory(sTargetFolder)

            Dim sourceFiles As String() = Directory.GetFiles(sSourceFolder, sWild)
            Dim sFileFolder As String
            For Each sFileFolder In sourceFiles
                Dim sTarget As String = sTargetFolder & "\" & Path.GetFileName(sFileFolder)
                File.Copy(sFileFolder, sTarget, True)
            Next
            Return True
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Floor division works for negatives too: -3 gives Floor(-1.5) * 2 = -4, which differs from
    ''' -3, so it is odd.
    ''' </summary>
    Public Shared Function isOdd(inumber As Integer) As Boolean
        If Math.Floor(inumber / 2.0) * 2 <> inumber Then
            Return True
        End If

        Return False
    End Function

    Public Shared Function StandardDate(d As DateTime,
                                bWithTime As Boolean) As String

        ' In custom formats "/" is the current culture's date separator, so the output is not
        ' always slash-separated.
        Dim sDate As String = d.ToString("dd/MM/yyyy")

        If (bWithTime = True) Then
            sDate = sDate & " " & d.ToString("HH:mm:ss")
        End If

        Return sDate

    End Function
    Public Shared Function ShortReadableDate(d As DateTime) As String

        ' Two-digit day, then the abbreviated month name in the current culture, then the year
        ' minus 2000 padded to two digits.
        Return d.ToString("ddMMM") & (d.Year - 2000).ToString("00")

    End Function

    Public Shared Function SQLDate(d As DateTime,
                                   bWithTime As Boolean) As String

        ' Year-first order, so these strings sort in date order as text.
        Dim sDate As String = d.ToString("yyyy-MM-dd")

        If (bWithTime = True) Then
            sDate = sDate & " " & d.ToString("HH:mm:ss")
        End If

        Return sDate

    End Function

    ''' <summary>
    ''' Month-first order with a 24-hour time, unlike StandardDate's day-first order.
    ''' </summary>
    Public Shared Function StandardURLDate(d As DateTime) As String

        Return d.ToString("MM/dd/yyyy HH:mm:ss")

    End Function

    Public Shared Function FixedFontSize(emSize As Single) As Single

        ' PC sizes are doubled, so the same design size renders larger on desktop than on devices.
        If pelritoUtils.isPC Then
            Return emSize * 2.0F
        End If
        Return emSize

    End Function
    Public Shared Function GetAppVer() As String
        ' Joins all four version parts with dots as Major.Minor.Build.Revision.
        Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major() & "." & _
              System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Minor() & "." & _
              System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Build() & "." & _
              System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Revision()

    End Function

    ''' <summary>
    ''' For an existing a.txt, the candidates are a(1).txt, then a(2).txt and so on until one is
    ''' free.
    ''' </summary>
    Public Shared Function MkUnique(sFile As String) As String

        Dim sRes As String = sFile

        If (File.Exists(sRes) = False) Then
            Return sRes
        End If

        ' if exists .. create a unique name : create a timestamp file

        Dim sPath As String = System.IO.Path.GetDirectoryName(sFile)
        Dim sBaseName As String = System.IO.Path.GetFileNameWithoutExtension(sFile)
        Dim sExt As String = System.IO.Path.GetExtension(sFile)
        ' Text from the last "(" on is dropped first, so a(1).txt gives a(2).txt rather than
        ' a(1)(1).txt. A name beginning with "(" is left alone.
        Dim iBracket As Integer = sBaseName.LastIndexOf("(")

        If (iBracket > 0) Then
            sBaseName = sBaseName.Substring(0, iBracket)
        End If

        Dim i As Integer = 0
        Do While (File.Exists(sRes))
            i += 1
            sRes = sPath & "\" & sBaseName & "(" & i & ")" & sExt
        Loop

        Return sRes

    End Function

    ''' <summary>
    ''' Existence is not checked, so two calls within the same second, for the same file, return the
    ''' same name.
    ''' </summary>
    Public Shared Function MkTimeStampedUnique(sFile As String)
        Dim sPath As String = System.IO.Path.GetDirectoryName(sFile)
        Dim sBaseName As String = System.IO.Path.GetFileNameWithoutExtension(sFile)
        Dim sExt As String = System.IO.Path.GetExtension(sFile)

        Return sPath & "\" & sBaseName & "(" & DateTime.Now.ToString("ddHHmmss") & ")" & sExt

    End Function
    ''' <summary>
    ''' The .FIN marker takes precedence over .STS, and a job with neither marker counts as New.
    ''' </summary>
    Public Shared Function GetJobStatus(sJob As String) As String
        If File.Exists(Path.ChangeExtension(sJob, ".FIN")) Then
            Return "Finished"
        End If

        If File.Exists(Path.ChangeExtension(sJob, ".STS")) Then
            Return "Ongoing"
        End If

        Return "New"
    End Function
    ''' <summary>
    ''' Sums each lower-cased character code times a weight cycling 2 to 6 onto a base of 1010. For
    ''' user a and company b the string k-ab gives 1010 + 214 + 135 + 388 + 490 = 2237.
    ''' </summary>
    Public Shared Function GeneratePIN(sCompany As String,
                                       sUser As String) As String
        Dim lCheck As Long
        lCheck = 1010

        Dim sString As String = "K-" & sUser & sCompany
        sString = sString.ToLower
        Dim bVal As Integer, cVal As Char

        For i As Integer = 0 To sString.Length - 1
            Dim mult As Integer = i Mod 5 + 2
            cVal = sString.Substring(i, 1)
            bVal = Convert.ToByte(cVal)
            lCheck += mult * Convert.ToByte(cVal)
        Next

        ' Steps of 1357 bring the total to four digits or fewer, e.g. 10500 becomes 9143, and
        ' "0000" pads shorter totals.
        Do While (lCheck > 9999)
            lCheck -= 1357
        Loop

        Return lCheck.ToString("0000")

    End Function

    ''' <summary>
    ''' Success is judged by whether the file still exists afterwards, so a delete error just yields
    ''' False.
    ''' </summary>
    Public Shared Function DeleteFile(sTarget As String) As Boolean
        If File.Exists(sTarget) = False Then Return True
        Try
            File.Delete(sTarget)
        Catch
        End Try

        If File.Exists(sTarget) = False Then Return True
        Return False

    End Function

    Public Shared Function CopyFile(sSource As String,
                             sTarget As String) As Boolean

        ' if sourec does not exist return serious error
        If (File.Exists(sSource) = False) Then
            Return False
        End If
        ' if target exits delete it first
        If File.Exists(sTarget) AndAlso Not DeleteFile(sTarget) Then
            Return False
        End If
        ' ok ready to try if all was done correctly
        File.Copy(sSource, sTarget, True)

        ' An exception from File.Copy is not caught and goes to the caller; False comes only from
        ' the existence checks.
        If (File.Exists(sTarget) = False) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Keeps deleting after a failure and reports False if any single file remained; a missing
    ''' folder counts as success.
    ''' </summary>
    Public Shared Function DeleteFiles(sFolder As String, sWild As String) As Boolean
        Dim bRes As Boolean = True
        If Directory.Exists(sFolder) = False Then Return True

        Dim strfiles As String()
        Dim strfile As String

        strfiles = Directory.GetFiles(sFolder, sWild)
        For Each strfile In strfiles
            If (DeleteFile(strfile) = False) Then
                bRes = False
            End If

        Next

        Return bRes

    End Function

    Public Shared Function GenerateStartingFOID() As Long
        ' Starts from the current tick count, so values from later calls are larger, though two
        ' calls within one tick get the same value.
        Return DateTime.Now.Ticks
    End Function

    ''' <summary>
    ''' Appends one timestamped line to K-Log.txt in the temp folder; that folder must already exist
    ''' or the writer throws.
    ''' </summary>
    Shared Sub logtofile(sLine As String)
        Dim sLogFile As String = GetTempFolder() & "\K-Log.txt"
        AppendToFile(sLogFile, StandardDate(DateTime.Now, True) & " : " & sLine)

    End Sub

End Class
