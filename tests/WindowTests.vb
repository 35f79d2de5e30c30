''' <summary>
''' The jobs of the main window, Form1, loaded as the program loads it.
''' </summary>
Public Class WindowTests
    Inherits ProgramTest

    <Fact>
    Public Sub StartShowsDefaultsAndDevices()
        ' With no settings file every value is a default.
        Dim Form As Form1 = OpenForm()
        Assert.Equal(PROGNAME & " " & General.VERSION, Form.Text)
        Assert.Equal({"rtsp://192.168.1.8/au:scanner.au"}, Form.ComboBox2.Items.Cast(Of String))
        Assert.Equal({"Primary Sound Playback Device", StandInDevice, "None"}, Form.ComboBox1.Items.Cast(Of String))
        Assert.Equal("Primary Sound Playback Device", Form.ComboBox1.Text)
        Assert.Equal(100, Form.VolumeControl1.Level)
        Assert.True(ProgramFinishedLoading)
        Form.Close()
    End Sub

    <Fact>
    Public Sub ListenShowsPortsAndPlaysTheScannersAudio()
        Dim Wav As Short() = Noise(8000)
        Using Scanner As New Scanner(Wav)
            Dim Form As Form1 = OpenForm()
            Form.ComboBox2.Text = Url
            Form.Button1.PerformClick()
            ' Starting adds the typed URL to the list, so WriteConfig would keep it.
            Assert.Contains(Url, Form.ComboBox2.Items.Cast(Of String))
            Assert.True(WaitFor(Function() Form.Label5.Text = "Connected"))
            ' Label9 shows the second port that code 2 carries.
            Assert.Equal("53600", Form.Label9.Text)
            Assert.NotEqual("0", Form.Label7.Text)
            Assert.True(WaitFor(Function() TotalPackets >= 25))
            Form.Button1.PerformClick()
            Form.Close()
        End Using

        ' Packets sent before the client listened are missed, so the audio starts at a packet
        ' boundary somewhere in the looping WAV.
        Dim Pcm As Short() = ReadPcm()
        Assert.True(Pcm.Length >= 160 * 20)
        ' The allowed error grows with the sample size, as mu-law steps do: a sample of 0 may
        ' differ by (0 + 132) \ 32 + 1 = 5, a sample of 30000 by 30132 \ 32 + 1 = 942.
        Dim Matches = Function(Offset As Integer) Enumerable.Range(0, Pcm.Length).All(Function(i) Math.Abs(Pcm(i) - CInt(Wav((Offset + i) Mod Wav.Length))) <= (Math.Abs(CInt(Wav((Offset + i) Mod Wav.Length))) + 132) \ 32 + 1)
        Assert.Contains(Enumerable.Range(0, 50).Select(Function(p) p * 160), Function(Offset) Matches(Offset))
    End Sub

    <Fact>
    Public Sub VolumeAndMuteReachThePlayingOutput()
        ' A square wave of plus and minus 8000 gives every block a peak of 8000 scaled by the
        ' volume.
        Using Scanner As New Scanner(Enumerable.Range(0, 8000).Select(Function(i) CShort(If(i Mod 2 = 0, 8000, -8000))).ToArray())
            Dim Form As Form1 = OpenForm()
            Form.ComboBox2.Text = Url
            Form.Button1.PerformClick()
            Assert.True(WaitFor(Function() TotalPackets >= 10))
            Form.VolumeControl1.Level = 50
            Assert.True(WaitFor(Function() TotalPackets >= 20))
            ClickMuteIcon(Form.VolumeControl1)
            Assert.True(WaitFor(Function() TotalPackets >= 30))
            Form.Button1.PerformClick()
            Form.Close()
        End Using
        Assert.Equal(50, AudioLevel)
        Assert.True(AudioMute)

        ' Each 160-sample block is played at one setting: full, then half, then silent.
        Dim Pcm As Short() = ReadPcm()
        Dim Peaks As New List(Of Integer)
        For Block As Integer = 0 To Pcm.Length \ 160 - 1
            Dim Peak As Integer = Enumerable.Range(Block * 160, 160).Max(Function(i) Math.Abs(CInt(Pcm(i))))
            ' Only a change of peak is recorded, so blocks at one setting collapse into one entry.
            If Peaks.Count = 0 OrElse Peaks.Last() <> Peak Then Peaks.Add(Peak)
        Next
        ' Exactly three values means no block mixed two settings and the order was full, half,
        ' silent.
        Assert.Equal(3, Peaks.Count)
        ' The range leaves room for mu-law rounding of 8000.
        Assert.InRange(Peaks(0), 7800, 8200)
        Assert.InRange(Peaks(1), Peaks(0) \ 2 - 1, Peaks(0) \ 2 + 1)
        Assert.Equal(0, Peaks(2))
    End Sub

    <Fact>
    Public Sub PlaybackDeviceFallsBackAndRestartsWhileListening()
        ' This device is not in the list, so Form1_Load falls back to index 0, and the change
        ' handler copies it to WaveOutID.
        File.WriteAllLines(ConfigFile, {"[PLAYBACK DEVICE ID]=Gone Device"})
        Using Scanner As New Scanner(Noise(8000))
            Dim Form As Form1 = OpenForm()
            Assert.Equal("Primary Sound Playback Device", Form.ComboBox1.Text)
            Assert.Equal("Primary Sound Playback Device", WaveOutID)
            Form.ComboBox2.Text = Url
            Form.Button1.PerformClick()
            Assert.True(WaitFor(Function() File.Exists(PcmFile) AndAlso New FileInfo(PcmFile).Length > 0))

            ' "None" closes the output; the stand-in's device opens it anew.
            Form.ComboBox1.SelectedItem = "None"
            Dim Length As Long = New FileInfo(PcmFile).Length
            Dim Packets As Long = TotalPackets
            Assert.True(WaitFor(Function() TotalPackets >= Packets + 10))
            ' Ten packets arrive after "None" is chosen, yet the file does not grow, so nothing is
            ' written.
            Assert.Equal(Length, New FileInfo(PcmFile).Length)
            ' After loading, a device change restarts the running client's output.
            Form.ComboBox1.SelectedItem = StandInDevice
            Assert.Equal(StandInDevice, WaveOutID)
            Assert.True(WaitFor(Function() New FileInfo(PcmFile).Length > 0))
            Form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub AutoStartListensOnLaunchAndClosingStops()
        ' ReadConfig checks CheckBox1 from this line, and Form1_Load then starts listening on the
        ' saved URL.
        File.WriteAllLines(ConfigFile, {"[AUTO START]=True", "[URL 0]=" & Url})
        Using Scanner As New Scanner(Noise(8000))
            Dim Form As Form1 = OpenForm()
            Assert.True(WaitFor(Function() Form.Label5.Text = "Connected"))
            Form.Close()
            ' Closing the window runs StopListening while a client exists.
            Assert.True(WaitFor(Function() Scanner.Saw("TEARDOWN")))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreSavedOnCloseAndRestored()
        Dim Form As Form1 = OpenForm()
        Form.Location = New Point(40, 30)
        Form.ComboBox1.SelectedItem = StandInDevice
        Form.VolumeControl1.Level = 30
        ClickMuteIcon(Form.VolumeControl1)
        Form.ComboBox2.Items.Add(Url)
        ' Closing writes every setting changed above.
        Form.Close()
        Assert.Contains("[PLAYBACK DEVICE ID]=" & StandInDevice, File.ReadAllLines(ConfigFile))

        ' The globals are cleared so the second window can only get them from the file;
        ' FormClosing set ProgramClosing, so it is reset too.
        WaveOutID = Nothing
        AudioLevel = 0
        AudioMute = False
        ProgramClosing = False
        Form = OpenForm()
        Assert.Equal(New Point(40, 30), Form.Location)
        Assert.Equal(StandInDevice, Form.ComboBox1.Text)
        Assert.Equal(30, Form.VolumeControl1.Level)
        Assert.True(Form.VolumeControl1.Mute)
        ' The default URL stays first and the added one follows it.
        Assert.Equal({"rtsp://192.168.1.8/au:scanner.au", Url}, Form.ComboBox2.Items.Cast(Of String))
        ' These labels and the unchecked auto start keep their defaults through the save and the
        ' load.
        Assert.Equal({"554", "0.0.0.0", "0.0.0.0"}, {Form.Label21.Text, Form.Label23.Text, Form.Label24.Text})
        Assert.False(Form.CheckBox1.Checked)
        Form.Close()
    End Sub

End Class
