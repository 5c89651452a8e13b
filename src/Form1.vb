' Scans a chosen folder and its subfolders for .fit files, reads each uncompressed FITS header as
' 80-character cards, and writes a table of frame name, image type, filter, altitude, exposure and
' binning to a text file in that folder. Button1_Click drives the scan and passes each header to
' GetAltData through the FitsHeader field. GetAltData fills row x of LightsArray, and advances x
' only when the frame's exposure equals ExpValue, which SltExpTime_Click sets. At the end, x is
' the count of kept rows that writefilerecs prints.
Imports System.IO

Public Class Form1

    Dim FitsFileName As String
    Dim FitsHeader As String
    Dim FitsData As String
    Dim FitsEnd As String
    Dim FitsFilter As String
    Dim FitsFilterName As String
    Dim Camera As String
    Dim CameraFound As String
    Dim Telescope As String
    Dim TelescopeFound As String
    Dim Version As String
    Dim FitsTemp As String
    Dim FitsTarget As String
    Dim FitsTargetFound As String
    Dim FitsType As String
    Dim FitsTotalTime As String
    Dim FitsKeyTest As String
    Dim FirstRec As String
    Dim FitsCCDAlt As String
    Dim FitsExpose As String
    Dim FitsCCDBin As String
    Dim ProcFldrName As String
    Dim GetLights As String
    Dim GetFlats As String
    Dim GetDarks As String
    Dim GetBias As String
    Dim FoundIt As String
    Dim compare1 As String
    Dim FoundLights As Int32
    Dim FoundFlats As Int32
    Dim FoundDarks As Int32
    Dim FoundBias As Int32
    Dim Compressed As Int32
    Dim LARecCnt As Int32
    Dim LSARecCnt As Int32
    Dim FileCount As Int32
    ''' <summary>
    ''' x is the next free row of LightsArray and, after a scan, the number of kept frames; i holds
    ''' the file number that FreeFile returns.
    ''' </summary>
    Dim a As Int32
    Dim b As Int32
    Dim i As Int32
    Dim x As Int32
    Dim MatchFound As Int32
    Dim TotalRec As Int32
    Dim GTRecCnt As Int32
    Dim FSRecCnt As Int32
    Dim FlRecCnt As Int32
    Dim FitsIndex As Int32
    Dim FitsStep As Int32
    ''' <summary>
    ''' GotCam and GotTel are never reset, so the camera and telescope come from the first header
    ''' that has them and are kept for the life of the form.
    ''' </summary>
    Dim GotCam As Int32
    Dim GotTel As Int32
    Dim GotTar As Int32
    Dim PB1Counter As Int32
    Dim Loaded As Int32
    Public GotImg As Int32
    Public GotFil As Int32
    Public GotAlt As Int32
    Public GotExp As Int32
    Public GotBin As Int32
    Public TempCounter As Int32
    Public RecCnt As Int32
    Public NumConverter As Double
    Public NumConverter1 As Double
    Public PB1Step As Double
    Public ExpValue As Double
    Dim LightsFrame As String
    Dim FlatsFrame As String
    Dim DarksFrame As String
    Dim BiasFrame As String
    Dim DontUseRec As String
    Dim NewFileName As String
    Dim AltRec As String
    Public FitsFileNames() As String
    ''' <summary>
    ''' One row per frame: column 0 file name, 1 image type, 2 filter, 3 altitude, 4 exposure in
    ''' seconds, 5 X binning.
    ''' </summary>
    Public LightsArray(,) As String
    Public FitsTotalExpTime(,) As String
    Public GrandTotals(,) As String
    Public FilLoaded(,) As String
    Public FilSorted(,) As String
    Public LightSumArray(,) As String
    Public EmptyFolder As Boolean

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' On cancel, the scan runs on the previously selected folder, or not at all before one is.
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            ProcFldrName = FolderBrowserDialog1.SelectedPath
            TextBox1.Text = "Selected " & ProcFldrName
            TextBox1.Visible = True
        End If
        If ProcFldrName = Nothing Then Exit Sub

        FileCount = 0
        Compressed = 0
        TempCounter = 0

        ' The files are counted first so that LightsArray and the progress bar can be sized before
        ' any header is read; ReDim then gives rows 0 to TempCounter, one more than the file
        ' count.
        For Each FPath In My.Computer.FileSystem.GetFiles(ProcFldrName, FileIO.SearchOption.SearchAllSubDirectories, "*.fit")
            TempCounter = TempCounter + 1
        Next

        ReDim LightsArray(TempCounter, 5)
        ' One file number from FreeFile is reused for every FileOpen and LineInput below.
        i = FreeFile()
        x = 0

        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = TempCounter
        ProgressBar1.Step = 1
        PB1Step = 0
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True

        For Each foundFile As String In My.Computer.FileSystem.GetFiles _
             (ProcFldrName,
         FileIO.SearchOption.SearchAllSubDirectories, "*.fit")
            FitsFileName = foundFile
            FileOpen(i, FitsFileName, OpenMode.Input)
            ' Only the first line is read: FITS header cards contain no line breaks, so the whole
            ' header comes back in this one string.
            FitsHeader = LineInput(i)
            FileClose(i)
            ProgressBar1.Value = PB1Step
            ' A plain FITS file starts with the SIMPLE card; any other start is treated as
            ' compressed, and the file only advances the progress bar.
            If FitsHeader.StartsWith("SIMPLE  =") Then
                Compressed = 0
            Else
                Compressed = 1
            End If
            ' Files whose path contains SyncImage are skipped entirely and do not advance the
            ' progress step.
            If FitsFileName.Contains("SyncImage") Then
            Else
                If Compressed = 0 Then
                    FileCount += 1
                    GetAltData()
                    Call PB1LabelCounter()
                    PB1Step = PB1Step + 1
                Else
                    Call PB1LabelCounter()
                    PB1Step = PB1Step + 1
                End If
            End If
        Next

        ' FileCount counts every parsed header, kept or not, so if every frame is rejected by
        ' exposure the output file still gets its heading line.
        If FileCount = 0 Then
            MsgBox("There are no valid records available for processing in the selected folder(s)." & vbCrLf & "Please check to make sure " & ProcFldrName & " is not empty or compressed")
            Exit Sub
        End If

        ' Row x is the slot after the last kept frame; it holds data only when the final parsed
        ' frame was rejected, and clearing it does not change the printed rows 0 to x-1.
        Call CheckLastRecord(x)

        RecCnt = x
        ' FitsFilterName holds the filter of the last header parsed; for example, filter Red with
        ' ExpValue 120 gives Altitudes-Red 120s.txt.
        NewFileName = ProcFldrName & "\Altitudes-" & FitsFilterName & " " & ExpValue & "s.txt"
        Call writefilerecs(x, NewFileName)
        ProgressBar1.Visible = False
        Label1.Visible = True
        Exit Sub

    End Sub

    Private Sub OpenFileDialog1_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk

    End Sub

    Private Sub FolderBrowserDialog1_HelpRequest(ByVal sender As Object, ByVal e As System.EventArgs) Handles FolderBrowserDialog1.HelpRequest

    End Sub


    ''' <summary>
    ''' Each 80-character card is checked until the keyword END. The header must contain that card
    ''' on an 80-character boundary, or Substring runs past the end of the string and throws. Values
    ''' are read from character 11 for 19 characters, which skips the opening quote of a string
    ''' value.
    ''' </summary>
    Sub GetAltData()
        FitsIndex = 0
        FitsStep = 80
        FitsEnd = Nothing
        FitsKeyTest = Nothing
        FitsTarget = Nothing
        FitsType = Nothing
        FitsFilterName = Nothing
        FitsCCDAlt = Nothing
        FitsExpose = Nothing
        FitsCCDBin = Nothing
        Camera = Nothing
        GotImg = 0
        GotFil = 0
        GotAlt = 0
        GotExp = 0
        GotBin = 0

        FitsTarget = FitsFileName
        FitsTarget = FitsTarget.Trim
        FitsTarget = FitsTarget.TrimEnd
        ' SimpleFileName takes FitsTarget ByRef and cuts it down to the part after the last
        ' backslash.
        Call SimpleFileName(FitsTarget)

        LightsArray(x, 0) = FitsTarget
        ' A rejected frame leaves its row to the next file, so the cards a header may lack start empty.
        LightsArray(x, 3) = Nothing
        LightsArray(x, 5) = Nothing

        While FitsKeyTest <> "END"

            FitsData = FitsHeader.Substring(FitsIndex, FitsStep)
            ' The keyword fills the first 8 characters, padded with spaces, so TrimEnd lets "END
            ' " compare equal to "END".
            FitsKeyTest = FitsData.Substring(0, 8)
            FitsKeyTest = FitsKeyTest.TrimEnd
            If GotImg <> 1 Then
                If FitsKeyTest = "IMAGETYP" Then
                    ' The checks run in order, so a value that contains both FLAT and DARK ends up
                    ' as Dark.
                    If (FitsData.Substring(11, 19).ToUpper).Contains("LIGHT") Then
                        FitsType = "Light"
                    End If
                    If (FitsData.Substring(11, 19).ToUpper).Contains("FLAT") Then
                        FitsType = "Flat"
                    End If
                    If (FitsData.Substring(11, 19).ToUpper).Contains("DARK") Then
                        FitsType = "Dark"
                    End If
                    If (FitsData.Substring(11, 19).ToUpper).Contains("BIAS") Then
                        FitsType = "Bias"
                    End If
                    If FitsType <> Nothing Then
                        GotImg = 1
                    End If
                    LightsArray(x, 1) = FitsType
                End If
            End If
            If GotFil <> 1 Then
                If FitsKeyTest.ToUpper.Contains("FILTER") Then
                    ' Example: for FILTER  = 'Red     ', the 19 characters are "Red     '" plus
                    ' padding; trimming the spaces and the closing quote leaves "Red".
                    FitsFilterName = FitsData.Substring(11, 19)
                    FitsFilterName = FitsFilterName.Trim
                    FitsFilterName = FitsFilterName.TrimEnd("/")
                    FitsFilterName = FitsFilterName.TrimEnd
                    FitsFilterName = FitsFilterName.TrimEnd("'")
                    FitsFilterName = FitsFilterName.TrimEnd
                    If FitsFilterName <> Nothing Then
                        GotFil = 1
                    End If
                    LightsArray(x, 2) = FitsFilterName
                End If
            End If
            ' CENTALT has no found flag, so the last matching card wins; a non-numeric value makes
            ' CDbl throw.
            If FitsKeyTest.ToUpper.Contains("CENTALT") Then
                FitsCCDAlt = FitsData.Substring(11, 19)
                FitsCCDAlt = FitsCCDAlt.Trim
                FitsCCDAlt = FitsCCDAlt.TrimEnd("/")
                FitsCCDAlt = FitsCCDAlt.TrimEnd
                FitsCCDAlt = FitsCCDAlt.TrimEnd("'")
                FitsCCDAlt = FitsCCDAlt.TrimEnd
                NumConverter = CDbl(FitsCCDAlt)
                LightsArray(x, 3) = FitsCCDAlt
            End If

            If FitsKeyTest.ToUpper.Contains("EXPTIME") Or FitsKeyTest.ToUpper.Contains("EXPOSURE") Then

                'Fits file does not seem to have an exposure for Bias frames
                FitsExpose = FitsData.Substring(11, 19)
                FitsExpose = FitsExpose.Trim
                FitsExpose = FitsExpose.TrimEnd("/")
                FitsExpose = FitsExpose.TrimEnd
                FitsExpose = FitsExpose.TrimEnd("'")
                FitsExpose = FitsExpose.TrimEnd
                NumConverter = CDbl(FitsExpose)
                ' This is exact Double equality: an entry of 120 matches an EXPTIME of 120.0 but
                ' not 120.5. When a header has no exposure card, DontUseRec keeps the previous
                ' file's verdict.
                If NumConverter <> ExpValue Then
                    DontUseRec = 1
                Else
                    DontUseRec = 0
                End If
                LightsArray(x, 4) = NumConverter
            End If
            If FitsKeyTest.ToUpper.Contains("XBINNING") Then
                FitsCCDBin = FitsData.Substring(11, 19)
                FitsCCDBin = FitsCCDBin.Trim
                FitsCCDBin = FitsCCDBin.TrimEnd("/")
                FitsCCDBin = FitsCCDBin.TrimEnd
                FitsCCDBin = FitsCCDBin.TrimEnd("'")
                FitsCCDBin = FitsCCDBin.TrimEnd
                NumConverter = CDbl(FitsCCDBin)
                ' A binning of 0 is stored as Undetermined; any other value keeps its text.
                If NumConverter = 0 Then
                    FitsCCDBin = "Undetermined"
                End If
                LightsArray(x, 5) = FitsCCDBin
            End If
            If GotCam <> 1 Then
                If FitsKeyTest.ToUpper.Contains("USER_2") Then
                    Camera = FitsData.Substring(11, 19)
                    Camera = Camera.Trim
                    Camera = Camera.TrimEnd("/")
                    Camera = Camera.TrimEnd
                    Camera = Camera.TrimEnd("'")
                    Camera = Camera.TrimEnd
                    If Camera <> Nothing Then
                        GotCam = 1
                        CameraFound = Camera
                    End If
                End If
            End If

            If GotTel <> 1 Then

                If FitsKeyTest.ToUpper.Contains("TELESCOP") Then
                    Telescope = FitsData.Substring(11, 19)
                    Telescope = Telescope.Trim
                    Telescope = Telescope.TrimEnd("/")
                    Telescope = Telescope.TrimEnd
                    Telescope = Telescope.TrimEnd("'")
                    Telescope = Telescope.TrimEnd
                    If Telescope <> Nothing Then
                        GotTel = 1
                        TelescopeFound = Telescope
                    End If
                End If
            End If
            FitsIndex += FitsStep
        End While
        FitsHeader = Nothing
        ' BLANK marks a header that had no usable type or filter, so a row never shows an earlier
        ' frame's values in these columns.
        If GotImg = 0 Then
            LightsArray(x, 1) = "BLANK"
        End If
        If GotFil = 0 Then
            LightsArray(x, 2) = "BLANK"
        End If
        ' A rejected frame returns before x += 1, so the next file overwrites this row.
        If DontUseRec = 1 Then
            Exit Sub
        End If
        x += 1
    End Sub

    ''' <summary>
    ''' The empty loops only slow the progress bar down; above 200 files each pause is about a fifth
    ''' as long, 2,000,001 iterations against 10,000,001.
    ''' </summary>
    Public Sub PB1LabelCounter()
        If TempCounter > 200 Then
            For LabCnt = 0 To 2000000
            Next
        Else
            For LabCnt = 0 To 10000000
            Next
        End If
    End Sub

    Private Sub SltExpTime_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SltExpTime.Click
        Label1.Visible = False
        TextBox1.Visible = False
        TextBox2.Visible = False
        Dim InputMessage As String
        InputMessage = "Please enter the matching exposure time (in seconds) for this Altitude file"
        ' Until this runs, ExpValue is 0, so only frames with zero exposure are kept. A cancelled or
        ' non-numeric entry keeps the previous value.
        Dim ExpInput As String = InputBox(InputMessage, "Exposure Time")
        If IsNumeric(ExpInput) Then ExpValue = ExpInput
        TextBox2.Text = ExpValue
        TextBox2.Visible = True

    End Sub

    ''' <summary>
    ''' CDbl of an empty cell gives 0, so an untouched row is cleared whenever ExpValue is not 0;
    ''' clearing sets all six columns to Nothing.
    ''' </summary>
    Public Sub CheckLastRecord(ByVal x As Object)
        NumConverter = CDbl(LightsArray(x, 4))
        If NumConverter <> ExpValue Then

            For M = 0 To 5
                LightsArray(x, M) = Nothing
            Next
        End If
    End Sub

    ''' <summary>
    ''' LastIndexOf searches backward at most 35 characters from the end, and no further than the
    ''' start of the path. With no backslash found, -1 + 1 = 0 keeps the whole path. Example:
    ''' "...\M31_001.fit" becomes "M31_001.fit".
    ''' </summary>
    Public Sub SimpleFileName(ByRef FitsTarget)
        Dim StartChar As Int32
        Dim EndChar As Int32
        Dim SearchChar As Char
        SearchChar = "\"
        ' Example: for "C:\A\b.fit", EndChar is 9, the backslash is found at 4, and StartChar
        ' becomes 5.
        EndChar = FitsTarget.Length - 1
        StartChar = Math.Min(35, FitsTarget.Length)
        ' Only the last 35 characters are searched, so a file name of 35 or more characters keeps
        ' the whole path.
        StartChar = FitsTarget.LastIndexOf(SearchChar, EndChar, StartChar)
        StartChar += 1
        ' The length EndChar - StartChar + 1 runs to the end of the string: 9 - 5 + 1 = 5 gives
        ' "b.fit".
        FitsTarget = FitsTarget.Substring(StartChar, EndChar - StartChar + 1)

    End Sub

    Public Sub writefilerecs(ByVal x As Object, ByRef NewFileName As Object)
        Dim myStream As StreamWriter
        Dim FileLine As String = Nothing

        ' The True argument opens the file for appending, so scanning the same folder again with
        ' the same filter and exposure adds a second heading and table below the first.
        myStream = My.Computer.FileSystem.OpenTextFileWriter(NewFileName, True)
        FileLine = "      Exposure Name                   Type     Filter   Alt     Sec  Bin"
        myStream.WriteLine(FileLine)

        For k = 0 To x - 1
            ' Numbers 1 to 9 get a trailing space so that they take two characters, like 10 and
            ' up; three-digit numbers push their rows one character to the right.
            If k < 9 Then
                FileLine = (k + 1) & " "
            Else
                FileLine = (k + 1)
            End If
            For j = 0 To 5
                ' Every column is preceded by four spaces, so an empty cell, such as a missing
                ' altitude, adds only the spaces.
                FileLine = FileLine & "    " & LightsArray(k, j)
            Next
            myStream.WriteLine(FileLine)
        Next
        myStream.Close()
    End Sub

End Class
