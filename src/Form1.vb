Imports System.Web.HttpUtility

Public Class Form1


   Private Sub AxWindowsMediaPlayer1_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

   ''' <summary>
   ''' Holds the WebClient that DownloadFile creates, so the object that raises the progress and
   ''' completion events stays referenced while its asynchronous transfer runs; each call replaces
   ''' it.
   ''' </summary>
   Dim wc2 As Net.WebClient

   ''' <summary>
   ''' Asks for an MP4 save path, writes it to Label3, and then launches the external MP4
   ''' downloader. Cancelling the dialog stops here, before Label3 is filled and before anything is
   ''' launched.
   ''' </summary>
   Private Sub dialoggoster1()


       Label3.Text = ""

       Dim uzanti As String
       Dim dosya As New SaveFileDialog
       uzanti = "MP4"
       With dosya
           ' Once executed, On Error Resume Next covers the rest of the procedure, so any later
           ' failure is skipped rather than raised.
           On Error Resume Next
           .FileName = ""
           .DefaultExt = "." & uzanti
           .FileName = ToolStripLabel1.Text
           .OverwritePrompt = True
           .ValidateNames = False
           .Filter = uzanti & " file" & "|*." & "mp4"
           .FilterIndex = 1
           .OverwritePrompt = True
           .Title = "Save " & UCase(uzanti) & " as..."
           .DefaultExt = "." & UCase(uzanti)
           .AddExtension = False
       End With
       Dim sonucdosya As Long
       sonucdosya = dosya.ShowDialog
       If sonucdosya = DialogResult.Cancel Then Exit Sub
       Label3.Text = dosya.FileName

       dosya = Nothing
       ' AddExtension is off for MP4, so the extension is appended by hand when the last four
       ' characters, compared in lower case, are not ".mp4"; for example "song" becomes "song.mp4"
       ' and "Song.MP4" is kept.
       If Mid(LCase(Label3.Text), Len(Label3.Text) - 3, 4) <> ".mp4" Then Label3.Text = Label3.Text & ".mp4"

       ' The helper is launched from the drive that holds the temp folder: the part of GetTempPath
       ' before the first colon, such as "C", becomes "C:\Internet Music Downloader\". Its fields
       ' are joined with "@@@@": source URL, id, window title, target path and the now1 stamp.
       Shell(Split(System.IO.Path.GetTempPath, ":")(0) & ":\Internet Music Downloader\download_mp4.exe " & TextBox1.Text & "@@@@" & Label1.Text & "@@@@" & Me.Text & "@@@@" & Label3.Text & "@@@@" & now1, AppWinStyle.NormalNoFocus)
       Exit Sub

   End Sub

   ''' <summary>
   ''' The MP3 counterpart of dialoggoster1. It builds the source URL from the Label1 id itself and
   ''' passes more fields to a different helper.
   ''' </summary>
   Private Sub dialoggoster2()
       Label3.Text = ""

       Dim uzanti As String
       Dim dosya As New SaveFileDialog
       uzanti = "MP3"
       With dosya
           On Error Resume Next
           .FileName = ""
           .DefaultExt = "." & uzanti
           .FileName = ToolStripLabel1.Text
           .OverwritePrompt = True
           .ValidateNames = False
           .Filter = uzanti & " file" & "|*." & "mp3"
           .FilterIndex = 1
           .OverwritePrompt = True
           .Title = "Save " & UCase(uzanti) & " as..."
           .DefaultExt = "." & UCase(uzanti)
           .AddExtension = True
       End With
       Dim sonucdosya As Long
       sonucdosya = dosya.ShowDialog
       If sonucdosya = DialogResult.Cancel Then Exit Sub
       Label3.Text = dosya.FileName

       dosya = Nothing
       If Mid(LCase(Label3.Text), Len(Label3.Text) - 3, 4) <> ".mp3" Then Label3.Text = Label3.Text & ".mp3"

       TextBox2.Text = "http://search.musicsource.example/ara/arama.asp?id=" & Label1.Text
       ' In the title, \ / : * ? < > | become "-", a double quote becomes an apostrophe, and "@"
       ' is removed, so the title cannot break the "@@@@" field separators. The fields are URL,
       ' id, title, target path, now1, and then Label2 twice.
       Shell(Split(System.IO.Path.GetTempPath, ":")(0) & ":\Internet Music Downloader\download_mp3.exe " & TextBox2.Text & "@@@@" & Label1.Text & "@@@@" & Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(ToolStripLabel1.Text, "\", "-"), "/", "-"), ":", "-"), "*", "-"), "?", "-"), Chr(34), "'"), "<", "-"), ">", "-"), "|", "-"), "@", "") & "@@@@" & Label3.Text & "@@@@" & now1 & "@@@@" & Label2.Text & "@@@@" & Label2.Text, AppWinStyle.NormalNoFocus)

       Exit Sub
   End Sub

    ''' <summary>
    ''' Both handlers are attached before DownloadFileAsync starts the transfer, so no event is
    ''' raised before they are in place. The method returns at once.
    ''' </summary>
    Sub DownloadFile(ByVal strURL As String, ByVal strDestination As String)

        wc2 = New Net.WebClient

        ' This will fire when ever a chunk of data has been downloaded
        AddHandler wc2.DownloadProgressChanged, AddressOf OnDownloadProgressChanged
        ' This event happens when the data has completed downloading
        AddHandler wc2.DownloadFileCompleted, AddressOf OnFileDownloadCompleted

        wc2.DownloadFileAsync(New Uri(strURL), strDestination)
    End Sub

    ''' <summary>
    ''' Returns early when every expected byte has arrived; in either case it does nothing else.
    ''' </summary>
    Private Sub OnDownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        If e.BytesReceived = e.TotalBytesToReceive Then
            Exit Sub
        End If
    End Sub

    Private Sub OnFileDownloadCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    End Sub


    ''' <summary>
    ''' Removes the per-id work files 1.txt to 8.txt from the temp folder, then the folder. Resume
    ''' Next skips any file that is missing. RmDir removes only an empty folder. End then terminates
    ''' the whole application.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        On Error Resume Next
        Kill(Environ("temp") & "\MEDIA-DOWNLOAD-LIST2\" & Label1.Text & "\" & "1.txt")
        Kill(Environ("temp") & "\MEDIA-DOWNLOAD-LIST2\" & Label1.Text & "\" & "2.txt")
        Kill(Environ("temp") & "\MEDIA-DOWNLOAD-LIST2\" & Label1.Text & "\" & "3.txt")
        Kill(Environ("temp") & "\MEDIA-DOWNLOAD-LIST2\" & Label1.Text & "\" & "4.txt")
        Kill(Environ("temp") & "\MEDIA-DOWNLOAD-LIST2\" & Label1.Text & "\" & "5.txt")
        Kill(Environ("temp") & "\MEDIA-DOWNLOAD-LIST2\" & Label1.Text & "\" & "6.txt")
        Kill(Environ("temp") & "\MEDIA-DOWNLOAD-LIST2\" & Label1.Text & "\" & "7.txt")
        Kill(Environ("temp") & "\MEDIA-DOWNLOAD-LIST2\" & Label1.Text & "\" & "8.txt")

        RmDir(Environ("temp") & "\MEDIA-DOWNLOAD-LIST2\" & Label1.Text)
        End
    End Sub

    ''' <summary>
    ''' Reads three fields split on "---TITLE---" from the command line: 0 is the id in Label1, 1 is
    ''' the encoded title, and 2 goes to Label2. A missing field makes its assignment fail, and
    ''' Resume Next skips it, leaving that label unchanged.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AxWindowsMediaPlayer1.settings.enableErrorDialogs = False
        AxWindowsMediaPlayer1.enableContextMenu = False
        On Error Resume Next
        Label1.Text = Split(Command, "---TITLE---")(0)

        Label2.Text = Split(Command, "---TITLE---")(2)
        Timer2.Start()
        ' The title is URL-decoded first and HTML-decoded second.
        ToolStripLabel1.Text = HtmlDecode(UrlDecode(Split(Command, "---TITLE---")(1)))

        AxWindowsMediaPlayer1.uiMode = "full"
        AxWindowsMediaPlayer1.stretchToFit = True

        ' For example, a width of 416 with a client width of 400 gives a border of 8. The title
        ' bar height is whatever remains of the outer height after the client area and both
        ' borders.
        Dim borderWidth As Long = (Me.Width - Me.ClientSize.Width) / 2
        Dim titleBarHeight As Long = (Me.Height - Me.ClientSize.Height - (2 * borderWidth))
        ToolStrip1.Width = Me.ClientRectangle.Width + 4
        AxWindowsMediaPlayer1.Width = Me.ClientRectangle.Width + 4
        Me.Height = titleBarHeight + AxWindowsMediaPlayer1.Height + ToolStrip1.Height + borderWidth + 2
        ToolStrip1.Top = -1
        ToolStrip1.Left = -2
        AxWindowsMediaPlayer1.Left = -1
        AxWindowsMediaPlayer1.Top = ToolStrip1.Height - 1
        ' Setting the minimum and maximum to the same size fixes the window at the height fitted
        ' to the toolstrip plus the player.
        Me.MinimumSize = New System.Drawing.Size(Me.Width, Me.Height)
        Me.MaximumSize = New System.Drawing.Size(Me.Width, Me.Height)

    End Sub

    ''' <summary>
    ''' Runs once: it disables itself, points the player at the id's URL with autostart, enables
    ''' saving, and hands over to Timer3 for the title updates.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        On Error Resume Next
        Timer2.Enabled = False
        AxWindowsMediaPlayer1.settings.autoStart = True

        AxWindowsMediaPlayer1.URL = "http://search.musicsource.example/ara/arama.asp?id=" & Label1.Text
        SaveToolStripButton.Enabled = True
        Timer3.Start()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        End
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    Private Sub DownloadToComputerToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Stamps the run with hour, minute, second, day, month and year, each without padding; for
        ' example 9:05:07 starts the stamp with "957".
        now1 = System.DateTime.Now.Hour.ToString & System.DateTime.Now.Minute.ToString & System.DateTime.Now.Second.ToString & System.DateTime.Now.Day.ToString & System.DateTime.Now.Month.ToString & System.DateTime.Now.Year.ToString
        dialoggoster1()

    End Sub

    ''' <summary>
    ''' Polls for the helper's marker file named with now1 and the id. Once the marker exists, the
    ''' timer stops and the downloaded MP3 is copied to the path in Label3.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If Dir(System.IO.Path.GetTempPath & "MEDIA-DOWNLOAD-LIST2\downloading-" & now1 & "-" & Label1.Text & ".txt") = "" Then

        Else
            Timer1.Stop()
            FileCopy(System.IO.Path.GetTempPath & "\MEDIA-DOWNLOAD-LIST2\downloading-" & Label1.Text & ".mp3", Label3.Text)


            Exit Sub
        End If


        Dim kaynak As New System.IO.StreamReader(System.IO.Path.GetTempPath & "MEDIA-DOWNLOAD-LIST2\downloading-" & now1 & "-" & Label1.Text & "_.dat")
        Dim sonuc As String
        Dim yuzde As Long
        Try
            sonuc = kaynak.ReadToEnd()
            ' Reads the helper's progress value and turns it into a percentage of Label2; for
            ' example 512000 against 1024000 gives 50.
            yuzde = 100 * sonuc / Label2.Text
        Finally : If (Not kaynak Is Nothing) Then
                kaynak.Dispose()

            End If
        End Try

    End Sub

    Private Sub PleaseWaitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        MsgBox("Internet Music Downloader version 1.1", MsgBoxStyle.Information, "About...")
    End Sub
    ''' <summary>
    ''' now1 is shared: the menu and save handlers set it, the dialog methods pass it on, and Timer1
    ''' uses it in file names. hepsi and hepsi1 hold the formatted position and duration.
    ''' </summary>
    Dim now1 As String = "", hepsi1 As String = "", hours1, minutes1, seconds1, title3 As String
    Dim nTimeInSeconds, nHours, nMinutes, nSeconds As Long
    Dim hepsi As String
    Private Sub SaveToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveToolStripButton.Click
        Dim euid3 As Long
        ' The trial check runs only when the Profile setting is not "1". A stored value above 20
        ' shows the message and stops here, before a save path is asked for.
        If GetSetting("Settings", "System", "Profile", "") <> "1" Then

            Dim gun As String = ""
            gun = GetSetting("IMD", "IMD", "IMD", "IMD")
            If gun > 20 Then


                euid3 = MsgBox("Your trial period ended. To be able to continue using Internet Music Downloader, you will need to register your program by buying an unlock-key." & vbCrLf & vbCrLf & "If you already have your unlock-key, please enter it under HELP menu. If you don't have an unlock-key, you can get one today by clicking the PURCHASE link.", MsgBoxStyle.Critical)
                Exit Sub
            End If
        End If

        Me.now1 = System.DateTime.Now.Hour.ToString & System.DateTime.Now.Minute.ToString & System.DateTime.Now.Second.ToString & System.DateTime.Now.Day.ToString & System.DateTime.Now.Month.ToString & System.DateTime.Now.Year.ToString
        dialoggoster2()

    End Sub

    ''' <summary>
    ''' Rebuilds the window title from the player's position, its duration and the status text
    ''' copied into Label4. Resume Next skips any step that fails, such as reading media that is not
    ''' loaded yet.
    ''' </summary>
    Private Sub Timer3_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer3.Tick
        On Error Resume Next
        ' Splits a count of seconds into parts; for example 3725 becomes 1 hour, 125 left over, 2
        ' minutes and 5 seconds, shown as "01:02:05".
        nTimeInSeconds = AxWindowsMediaPlayer1.Ctlcontrols.currentPosition
        nHours = Fix((nTimeInSeconds) / 3600)
        nTimeInSeconds = nTimeInSeconds Mod 3600
        nMinutes = Fix(nTimeInSeconds / 60)
        nSeconds = nTimeInSeconds Mod 60

        hours1 = nHours
        minutes1 = nMinutes
        seconds1 = nSeconds
        If nHours.ToString.Length = 1 Then
            hours1 = "0" & nHours
        End If
        If nMinutes.ToString.Length = 1 Then
            minutes1 = "0" & nMinutes
        End If
        If nSeconds.ToString.Length = 1 Then
            seconds1 = "0" & nSeconds
        End If
        ' Hours are dropped when they are zero, so 125 seconds shows as "02:05".
        If hours1 = "00" Then hepsi = minutes1 & ":" & seconds1
        If hours1 <> "00" Then hepsi = hours1 & ":" & minutes1 & ":" & seconds1


        nTimeInSeconds = AxWindowsMediaPlayer1.currentMedia.duration
        nHours = Fix((nTimeInSeconds) / 3600)
        nTimeInSeconds = nTimeInSeconds Mod 3600
        nMinutes = Fix(nTimeInSeconds / 60)
        nSeconds = nTimeInSeconds Mod 60

        hours1 = nHours
        minutes1 = nMinutes
        seconds1 = nSeconds
        If nHours.ToString.Length = 1 Then
            hours1 = "0" & nHours
        End If
        If nMinutes.ToString.Length = 1 Then
            minutes1 = "0" & nMinutes
        End If
        If nSeconds.ToString.Length = 1 Then
            seconds1 = "0" & nSeconds
        End If
        If hours1 = "00" Then hepsi1 = minutes1 & ":" & seconds1
        If hours1 <> "00" Then hepsi1 = hours1 & ":" & minutes1 & ":" & seconds1

        ' The checks run in order, so a later match overwrites an earlier one; "Connecting" comes
        ' last and wins over the others.
        If InStr(Label4.Text, "Buffering") > 0 Then Me.Text = "Buffering..."
        If InStr(Label4.Text, "Stopped") > 0 Then Me.Text = "[Stopped] " & hepsi & " / " & hepsi1
        If InStr(Label4.Text, "Paused") > 0 Then Me.Text = "[Paused] " & hepsi & " / " & hepsi1

        Dim derece As String
        ' For a status such as "Playing: 128 K bits/second", it keeps the text before
        ' "bits/second", takes what follows ": ", removes " K" and then the spaces, leaving "128".
        ' When there is no ": ", the split has no second element and the assignment is skipped.
        derece = Replace(Split(Split(Label4.Text, "bits/second")(0), ": ")(1), " K", "")
        derece = Replace(derece, " ", "")
        If InStr(Label4.Text, "Playing") > 0 Then Me.Text = "Previewing... " & hepsi & " / " & hepsi1 & " (" & derece & " kbits)"
        If InStr(Label4.Text, "Connecting") > 0 Then Me.Text = "Buffering... "


    End Sub


    ''' <summary>
    ''' Runs once: it stops itself and then shows the connecting message in the title.
    ''' </summary>
    Private Sub Timer4_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer4.Tick
        Timer4.Stop()
        Text = "Connecting to host, please wait..."
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Copies the player's status text into Label4, which Timer3 parses on each tick.
    ''' </summary>
    Private Sub AxWindowsMediaPlayer1_StatusChange(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AxWindowsMediaPlayer1.StatusChange
        Label4.Text = AxWindowsMediaPlayer1.status.ToString
    End Sub

End Class
