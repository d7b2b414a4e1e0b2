<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Starts the built Player.exe as the suite's downloader does, in a folder of its own that serves as TEMP, with the
' music source stand-in serving that folder's tracks and the helper where the Save job looks for it, and reads and
' drives its windows through xdotool.
Public Class Harness
    Implements IDisposable

    Private Const Argument As String = "7---TITLE---Tom%20%26amp%3B%20Jerry---TITLE---4170"
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "player-" & Guid.NewGuid().ToString("N"))
    Public Player As Process
    Private source As Process

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "tracks"))
    End Sub

    ' Serves as id 7 a track of MPEG-1 Layer III frame headers at 192 kbit/s and padding that lasts the given seconds,
    ' and starts Player on it; returns its window once it previews.
    Public Function StartPreview(ByVal seconds As Integer) As String
        Dim track(seconds * 24000 - 1) As Byte
        For i = 0 To track.Length - 3 Step 626
            track(i) = 255 : track(i + 1) = 251 : track(i + 2) = 176
        Next
        File.WriteAllBytes(Path.Combine(Folder, "tracks", "7.mp3"), track)
        Dim window = Start()
        WaitForTitle(window, "^Previewing")
        Return window
    End Function

    ' Starts the music source and Player with the argument; returns Player's window.
    Public Function Start() As String
        Dim helper = Path.Combine(Folder, ":", "Internet Music Downloader")
        Directory.CreateDirectory(helper)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "download_mp3.exe"), Path.Combine(helper, "download_mp3.exe"))
        Dim port = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        port.Start()
        Dim number = CType(port.LocalEndpoint, Net.IPEndPoint).Port
        port.Stop()
        source = Launch("MusicSource.exe", """" & Path.Combine(Folder, "tracks") & """ " & number, number)
        source.StandardOutput.ReadLine()
        Player = Launch("Player.exe", Argument, number)
        Return WaitFor("^Connecting to host, please wait\.\.\.$")
    End Function

    Private Function Launch(ByVal program As String, ByVal arguments As String, ByVal port As Integer) As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, program) & """ " & arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.WorkingDirectory = Folder
        For Each name In {"TEMP", "temp", "TMPDIR"}
            info.EnvironmentVariables(name) = Folder
        Next
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & port & "/"
        info.EnvironmentVariables.Remove("no_proxy")
        Return Process.Start(info)
    End Function

    Public Shared Function X(ByVal arguments As String) As String
        Return Run("xdotool", arguments)
    End Function

    Public Shared Function Run(ByVal program As String, ByVal arguments As String) As String
        Dim info As New ProcessStartInfo(program, arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using started = Process.Start(info)
            Dim output = started.StandardOutput.ReadToEnd()
            started.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ' The first window whose name fits the pattern, waiting for it up to 20 seconds.
    Public Shared Function WaitFor(ByVal pattern As String) As String
        Dim clock = Stopwatch.StartNew()
        Do
            Dim found = X("search --onlyvisible --name """ & pattern & """")
            If found <> "" Then Return found.Split(ControlChars.Lf)(0)
            Assert.True(clock.Elapsed.TotalSeconds < 20, "no window named " & pattern)
            Threading.Thread.Sleep(100)
        Loop
    End Function

    ' The window's title once it fits the pattern, waiting for it up to 20 seconds.
    Public Shared Function WaitForTitle(ByVal window As String, ByVal pattern As String) As String
        Dim clock = Stopwatch.StartNew()
        Do
            Dim title = X("getwindowname " & window)
            If Text.RegularExpressions.Regex.IsMatch(title, pattern) Then Return title
            Assert.True(clock.Elapsed.TotalSeconds < 20, "title " & title & " never fit " & pattern)
            Threading.Thread.Sleep(100)
        Loop
    End Function

    Public Shared Sub Click(ByVal window As String, ByVal left As Integer, ByVal top As Integer)
        X("mousemove --window " & window & " " & left & " " & top & " click 1")
    End Sub

    Public Shared Sub Keys(ByVal window As String, ByVal arguments As String)
        X("windowfocus --sync " & window)
        X(arguments)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each running In {Player, source}
            If running IsNot Nothing AndAlso Not running.HasExited Then running.Kill()
        Next
        Directory.Delete(Folder, True)
    End Sub
End Class
