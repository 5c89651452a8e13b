''' <summary>
''' Tests drive a shown Form1 through its buttons. Each click opens modal dialogs, and a polling
''' timer answers them while PerformClick waits. Helpers build a temporary folder with a nested
''' subfolder and write small FITS headers for the folder scan to read. Run sets the folder
''' browser's path, then presses the exposure button and then Button1. The tests check the report
''' file, label visibility and which dialogs appeared.
''' </summary>
Public Class Form1Tests

    ' Presses the button and answers each dialog that it opens: fills the dialog's text box, where
    ' it has one, with the answer and presses OK, or Cancel when the answer is Nothing. The names of
    ' the dialogs go into seen.
    Private Shared Sub Press(ByVal main As Form, ByVal button As Button, ByVal seen As List(Of String),
                             Optional ByVal answer As String = "300")
        ' This is the Windows Forms timer, so Tick runs on the UI thread through the message loop
        ' the modal dialog pumps, which is why it can fire while PerformClick is still blocked.
        Dim answerer As New Timer With {.Interval = 200}
        AddHandler answerer.Tick,
            Sub()
                ' OpenForms is copied to a list first because clicking OK closes the dialog and
                ' changes the collection during the loop.
                For Each dialog As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If dialog Is main Then Continue For
                    seen.Add(dialog.GetType().Name)
                    For Each box In Descendants(dialog).OfType(Of TextBox)()
                        box.Text = answer
                    Next
                    ' Buttons are matched by exact caption, so each dialog must offer a button
                    ' labelled OK or Cancel.
                    Descendants(dialog).OfType(Of Button)().First(Function(b) b.Text = If(answer Is Nothing, "Cancel", "OK")).PerformClick()
                Next
            End Sub
        answerer.Start()
        Try
            button.PerformClick()
        Finally
            ' Stopping in Finally keeps the timer from answering dialogs in later tests even if
            ' the click throws.
            answerer.Stop()
        End Try
    End Sub

    Private Shared Function Descendants(ByVal parent As Control) As IEnumerable(Of Control)
        ' Recursive and depth-first: each control comes before its own children.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function

    ' A FITS header: 80-character cards, SIMPLE first (unless another first card is given), END last.
    Private Shared Sub WriteFits(ByVal path As String, ByVal exposure As String, Optional ByVal first As String = "SIMPLE")
        ' EXPTIME is right-aligned to 20 characters, so "300." ends at column 30 as in a
        ' fixed-format FITS value.
        Dim cards = {first.PadRight(8) & "=                    T", "IMAGETYP= 'Light Frame'", "FILTER  = 'Red     '",
                     "CENTALT = '45.5'", "EXPTIME = " & exposure.PadLeft(20), "XBINNING=                    2", "END"}
        ' Each card is padded to 80 characters and the header to 2880, one FITS block.
        File.WriteAllText(path, String.Concat(cards.Select(Function(c) c.PadRight(80))).PadRight(2880))
    End Sub

    Private Shared Function NewFolder() As String
        ' Six hex characters of a new GUID name a fresh folder; the night2 subfolder lets tests
        ' check that the scan descends into subfolders.
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N").Substring(0, 6))
        Directory.CreateDirectory(Path.Combine(folder, "night2"))
        Return folder
    End Function

    Private Shared Function Run(ByVal folder As String, ByVal seen As List(Of String)) As Form1
        Dim main As New Form1()
        main.Show()
        main.FolderBrowserDialog1.SelectedPath = folder
        Press(main, main.SltExpTime, seen)
        Press(main, main.Button1, seen)
        Return main
    End Function

    <Fact>
    Public Sub SimpleFileNameKeepsWhatFollowsABackslashWithin35Characters()
        Dim shortPath As String = "D:\M31\L_001.fit"
        ' At 7 + 30 + 9 = 46 characters this path is over 35, so the test expects it unchanged.
        Dim longName = "D:\M31\" & New String("L"c, 30) & "_0001.fit"
        Dim longPath As String = longName
        Dim main As New Form1()
        main.SimpleFileName(shortPath)
        main.SimpleFileName(longPath)
        Assert.Equal("L_001.fit", shortPath)
        Assert.Equal(longName, longPath)
    End Sub

    <Fact>
    Public Sub StartRunsTheAltitudesWindow()
        Dim title As String = Nothing
        Dim onIdle As EventHandler =
            Sub()
                title = Application.OpenForms(0).GetType().Name & " " & Application.OpenForms(0).Text
                Application.OpenForms(0).Close()
            End Sub
        AddHandler Application.Idle, onIdle
        ' Running the entry point blocks in the message loop; the Idle handler records the title
        ' and closes the first form, which ends the loop and lets Invoke return.
        GetType(Form1).Assembly.EntryPoint.Invoke(Nothing, Nothing)
        RemoveHandler Application.Idle, onIdle
        Assert.Equal("Form1 Altitudes", title)
    End Sub

    <Fact>
    Public Sub SelectExposureTimeShowsTheValue()
        Dim main As New Form1()
        main.Show()
        Press(main, main.SltExpTime, New List(Of String))
        Assert.Equal("300", main.TextBox2.Text)
        ' A Nothing answer presses Cancel, so the box must keep the earlier 300.
        Press(main, main.SltExpTime, New List(Of String), Nothing)
        Assert.Equal("300", main.TextBox2.Text)
        Assert.True(main.TextBox2.Visible)
        main.Close()
    End Sub

    <Fact>
    Public Sub SelectFolderWritesTheReportOfMatchingFrames()
        Dim folder = NewFolder()
        WriteFits(Path.Combine(folder, "M31_001.fit"), "300.")
        WriteFits(Path.Combine(folder, "night2", "M31_002.fit"), "300")
        ' The 60-second frame, the SyncImage name, the XTENSION first card and the non-FITS file
        ' are all expected to be left out of the report.
        WriteFits(Path.Combine(folder, "M31_003.fit"), "60.")
        WriteFits(Path.Combine(folder, "M31_SyncImage.fit"), "300.")
        WriteFits(Path.Combine(folder, "M31_004.fit"), "300.", "XTENSION")
        File.WriteAllText(Path.Combine(folder, "M31_005.fit"), "abc" & vbLf)

        Dim main = Run(folder, New List(Of String))

        Dim report = File.ReadAllLines(Path.Combine(folder, "Altitudes-Red 300s.txt"))
        Assert.Equal(3, report.Length)
        Assert.Equal("      Exposure Name                   Type     Filter   Alt     Sec  Bin", report(0))
        ' Rows are sorted by length because their order is not fixed; the night2 path is longer,
        ' so M31_002 comes second.
        Dim rows = report.Skip(1).OrderBy(Function(r) r.Length).ToArray()
        Assert.Matches("^[12]     .*M31_001\.fit    Light    Red    45\.5    300    2$", rows(0))
        Assert.Matches("^[12]     .*M31_002\.fit    Light    Red    45\.5    300    2$", rows(1))
        Assert.True(main.Label1.Visible)
        main.Close()
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub SelectFolderCancelledBeforeAnyFolderScansNothing()
        Dim main As New Form1()
        Dim seen As New List(Of String)
        main.Show()
        ' Cancelling the folder browser must not lead to a message box.
        Press(main, main.Button1, seen, Nothing)
        Assert.DoesNotContain(seen, Function(name) name.Contains("Message"))
        Assert.False(main.Label1.Visible)
        main.Close()
    End Sub

    <Fact>
    Public Sub SelectFolderWithoutFitsFilesShowsTheMessage()
        Dim folder = NewFolder()
        Dim seen As New List(Of String)

        Dim main = Run(folder, seen)

        Assert.Contains(seen, Function(name) name.Contains("Message"))
        ' No report file is written when nothing matches.
        Assert.Empty(Directory.GetFiles(folder))
        Assert.False(main.Label1.Visible)
        main.Close()
        Directory.Delete(folder, True)
    End Sub

End Class
