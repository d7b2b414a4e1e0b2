' Stand-in for Windows Media Player's ActiveX control, which needs COM and can't be had here. It renders nothing and
' plays no sound: it fetches the URL over HTTP, reads the bitrate from the first MPEG audio frame header, and runs
' status, position and duration as the player does. A click on it stands for the full-mode player's pause button.
Public Class AxWindowsMediaPlayer
    Inherits Control
    Implements ComponentModel.ISupportInitialize

    Public Event StatusChange As EventHandler
    Public ReadOnly settings As New WMPSettings
    Public ReadOnly Ctlcontrols As New WMPControls
    Public ReadOnly currentMedia As New WMPMedia
    ''' <summary>
    ''' These are plain fields that change nothing in this stub, whereas Windows Media Player hides
    ''' or shows its controls, menu and stretching by them.
    ''' </summary>
    Public enableContextMenu, stretchToFit As Boolean
    Public uiMode As String
    Public OcxState As AxHost.State
    Private state As String = ""
    Private link As String = ""
    Private kbits As Integer
    Private WithEvents ending As New Timer

    Public ReadOnly Property status As String
        Get
            Return state
        End Get
    End Property

    Public Property URL As String
        Get
            Return link
        End Get
        Set(ByVal value As String)
            link = value
            ' With autoStart off this stub neither fetches nor changes status, whereas Windows
            ' Media Player still opens the media and only holds back playback.
            If Not settings.autoStart Then Return
            SetStatus("Connecting...")
            Dim client As New Net.WebClient
            AddHandler client.DownloadDataCompleted, AddressOf Fetched
            client.DownloadDataAsync(New Uri(link))
            SetStatus("Buffering...")
        End Set
    End Property

    Private Sub Fetched(ByVal sender As Object, ByVal e As Net.DownloadDataCompletedEventArgs)
        Dim start As Integer
        kbits = If(e.Error Is Nothing, Bitrate(e.Result, start), 0)
        If kbits = 0 Then
            currentMedia.duration = 0
            SetStatus("Stopped")
        Else
            currentMedia.duration = (e.Result.Length - start) * 8 / (kbits * 1000)
            Play()
        End If
    End Sub

    ' Kbit/s of the first MPEG audio (Layer III) frame after any ID3v2 tag, and where that frame starts; 0 if none.
    Private Shared Function Bitrate(ByVal data As Byte(), ByRef start As Integer) As Integer
        Dim mpeg1 = {0, 32, 40, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320, 0}
        Dim mpeg2 = {0, 8, 16, 24, 32, 40, 48, 56, 64, 80, 96, 112, 128, 144, 160, 0}
        If data.Length > 10 AndAlso System.Text.Encoding.ASCII.GetString(data, 0, 3) = "ID3" Then
            start = 10 + (CInt(data(6)) << 21 Or CInt(data(7)) << 14 Or CInt(data(8)) << 7 Or data(9)) + If((data(5) And 16) <> 0, 10, 0)
        End If
        Do While start < data.Length - 2
            If data(start) = 255 AndAlso (data(start + 1) And 230) = 226 Then
                Return If((data(start + 1) And 8) <> 0, mpeg1, mpeg2)(data(start + 2) >> 4)
            End If
            start += 1
        Loop
        Return 0
    End Function

    Private Sub Play()
        Ctlcontrols.clock.Start()
        ending.Interval = Math.Max(1, CInt((currentMedia.duration - Ctlcontrols.currentPosition) * 1000))
        ending.Start()
        SetStatus("Playing: " & kbits & " K bits/second")
    End Sub

    Private Sub ending_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles ending.Tick
        ending.Stop()
        Ctlcontrols.clock.Reset()
        Ctlcontrols.held = 0
        SetStatus("Stopped")
    End Sub

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        If state.StartsWith("Playing") Then
            ending.Stop()
            Ctlcontrols.held = Ctlcontrols.currentPosition
            Ctlcontrols.clock.Reset()
            SetStatus("Paused")
        ElseIf state = "Paused" Then
            Play()
        End If
    End Sub

    Private Sub SetStatus(ByVal text As String)
        state = text
        RaiseEvent StatusChange(Me, EventArgs.Empty)
    End Sub

    Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
    End Sub
End Class

Public Class WMPSettings
    Public enableErrorDialogs, autoStart As Boolean
End Class

Public Class WMPControls
    Friend held As Double
    Friend ReadOnly clock As New Diagnostics.Stopwatch

    Public ReadOnly Property currentPosition As Double
        Get
            Return held + clock.Elapsed.TotalSeconds
        End Get
    End Property
End Class

Public Class WMPMedia
    Public duration As Double
End Class
