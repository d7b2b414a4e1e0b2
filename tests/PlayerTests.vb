Imports System.Text.RegularExpressions

Public Class StartAndClose
    <Fact>
    Public Sub StartLaysOutAFixedWindowThatWaitsForTheHost()
        Using run As New Harness
            Dim window = run.Start()
            Harness.WaitFor("^4170$")
            ' The window counts as fixed only when xprop reports both a minimum and a maximum size
            ' and the two are equal.
            Dim sizes = Regex.Matches(Harness.Run("xprop", "-id " & window & " WM_NORMAL_HINTS"), "(minimum|maximum) size: (\d+ by \d+)")
            Assert.Equal(2, sizes.Count)
            Assert.Equal(sizes(0).Groups(2).Value, sizes(1).Groups(2).Value)
        End Using
    End Sub

    <Fact>
    Public Sub EscapeDeletesTheTrackFilesOfItsIdAndEnds()
        Using run As New Harness
            ' Only the folder named after the argument's leading id 7 should go. Folder 8 checks
            ' that Escape leaves other ids alone.
            Dim list = Path.Combine(run.Folder, "MEDIA-DOWNLOAD-LIST2")
            Directory.CreateDirectory(Path.Combine(list, "7"))
            For i = 1 To 8
                File.WriteAllText(Path.Combine(list, "7", i & ".txt"), "")
            Next
            Directory.CreateDirectory(Path.Combine(list, "8"))
            Dim window = run.Start()
            Harness.Keys(window, "key Escape")
            Assert.True(run.Player.WaitForExit(10000))
            Assert.False(Directory.Exists(Path.Combine(list, "7")))
            Assert.True(Directory.Exists(Path.Combine(list, "8")))
        End Using
    End Sub
End Class

Public Class Preview
    ''' <summary>
    ''' This turns the first "mm:ss /" in a title into seconds, so "01:05 /" gives 65. A title
    ''' without it makes CInt fail on an empty string.
    ''' </summary>
    Private Shared Function Position(ByVal title As String) As Integer
        Dim time = Regex.Match(title, "(\d\d):(\d\d) /")
        Return CInt(time.Groups(1).Value) * 60 + CInt(time.Groups(2).Value)
    End Function

    <Fact>
    Public Sub TitleShowsPositionLengthAndBitrateOfTheServedTrack()
        Using run As New Harness
            Dim window = run.StartPreview(200)
            ' 200 seconds give 4,800,000 bytes. At 192 kbit/s that is 4,800,000 × 8 / 192,000 =
            ' 200 s, shown as 03:20.
            Dim first = Harness.WaitForTitle(window, "^Previewing\.\.\. 00:0\d / 03:20 \(192 kbits\)$")
            Threading.Thread.Sleep(3000)
            Dim later = Harness.WaitForTitle(window, "^Previewing\.\.\. 00:\d\d / 03:20 \(192 kbits\)$")
            ' The range 2 to 4 allows for the time the waits take and for whole-second rounding
            ' around the 3-second sleep.
            Assert.InRange(Position(later) - Position(first), 2, 4)
        End Using
    End Sub

    <Fact>
    Public Sub ClickPausesAndResumesAtThePosition()
        Using run As New Harness
            Dim window = run.StartPreview(200)
            Harness.Click(window, 200, 50)
            Dim paused = Harness.WaitForTitle(window, "^\[Paused\] 00:\d\d / 03:20$")
            Threading.Thread.Sleep(2000)
            ' An unchanged title after 2 seconds shows that the position stays frozen while
            ' paused.
            Assert.Equal(paused, Harness.X("getwindowname " & window))
            Harness.Click(window, 200, 50)
            ' Resuming must carry on from the paused second, not from zero.
            Assert.InRange(Position(Harness.WaitForTitle(window, "^Previewing")) - Position(paused), 0, 1)
        End Using
    End Sub

    <Fact>
    Public Sub TrackThatEndsStopsAtZero()
        Using run As New Harness
            ' A 3-second track is 72,000 bytes. It ends after about 3 seconds, and the position is
            ' then expected to read 00:00.
            Dim window = run.StartPreview(3)
            Assert.Matches("^Previewing\.\.\. 00:0\d / 00:03 \(192 kbits\)$", Harness.X("getwindowname " & window))
            Harness.WaitForTitle(window, "^\[Stopped\] 00:00 / 00:03$")
        End Using
    End Sub
End Class

Public Class Save
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own folder and processes,
    ''' and Dispose cleans them up after it.
    ''' </summary>
    Private ReadOnly run As New Harness

    ' Sets the trial counter, starts a preview and clicks Save at the toolbar's right end.
    Private Sub ClickSave(ByVal counter As String)
        ' The counter is stored as the IMD/IMD/IMD setting: 5 should allow saving and 21 should
        ' not.
        SaveSetting("IMD", "IMD", "IMD", counter)
        Dim window = run.StartPreview(200)
        Dim width = CInt(Regex.Match(Harness.X("getwindowgeometry --shell " & window), "WIDTH=(\d+)").Groups(1).Value)
        Harness.Click(window, width - 13, 12)
    End Sub

    <Fact>
    Public Sub SaveDownloadsTheTrackThroughTheHelperAddingMp3()
        ClickSave("5")
        Dim dialog = Harness.WaitFor("^Save MP3 as\.\.\.$")
        ' The dialog is expected to offer the argument's title field in decoded form.
        Harness.WaitFor("^Tom & Jerry$")
        Dim target = Path.Combine(run.Folder, "my song")
        ' The path is typed without an extension; Player is expected to add .mp3.
        Harness.Keys(dialog, "type """ & target & """")
        Harness.X("key Return")
        Dim clock = Stopwatch.StartNew()
        ' The loop waits for the full 4,800,000 bytes or gives up after 20 seconds. The byte
        ' comparison below then reports any shortfall.
        Do Until File.Exists(target & ".mp3") AndAlso New FileInfo(target & ".mp3").Length = 4800000 OrElse clock.Elapsed.TotalSeconds > 20
            Threading.Thread.Sleep(200)
        Loop
        Assert.Equal(File.ReadAllBytes(Path.Combine(run.Folder, "tracks", "7.mp3")), File.ReadAllBytes(target & ".mp3"))
    End Sub

    <Fact>
    Public Sub CounterOverTwentyShowsTheTrialMessageAndSavesNothing()
        ClickSave("21")
        ' A window named Player is taken as the trial message.
        Harness.WaitFor("^Player$")
        Threading.Thread.Sleep(2000)
        Assert.Equal("", Harness.X("search --name ""^Save MP3 as"""))
    End Sub

    <Fact>
    Public Sub CancelSavesNothing()
        ClickSave("5")
        Harness.Keys(Harness.WaitFor("^Save MP3 as\.\.\.$"), "key Escape")
        Threading.Thread.Sleep(3000)
        Assert.Equal("", Harness.X("search --name ""^Save MP3 as"""))
        ' The one .mp3 allowed is the served tracks/7.mp3, since the search also covers
        ' subfolders.
        Assert.Single(Directory.GetFiles(run.Folder, "*.mp3", SearchOption.AllDirectories))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removing the setting keeps one test's counter from reaching the next.
        DeleteSetting("IMD")
        run.Dispose()
    End Sub
End Class
