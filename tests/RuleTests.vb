''' <summary>
''' The rules the jobs rest on: reading the settings file, the volume control's range and mute,
''' and the session's duration.
''' </summary>
Public Class RuleTests
    Inherits ProgramTest

    <Fact>
    Public Sub ReadConfigKeepsDefaultsForBadValuesAndMatchesKeysWithoutCase()
        ' Key case differs between lines. "loud" is not a number, the line without brackets is not
        ' read, and the empty port is skipped, so those defaults stay. The negative X becomes 0,
        ' and [URL 20] is not kept while [URL 3] is.
        File.WriteAllLines(ConfigFile, {"[AUDIO LEVEL]=loud", "[audio mute]=true", "[PROGRAM LOCATION]=-5,20",
                                        "PLAYBACK DEVICE ID=Gone", "[TCP Scanner Port]=", "[URL 20]=rtsp://127.0.0.1/twenty", "[URL 3]=" & Url})
        ReadConfig()
        Dim Form As Form1 = BCD536HP_Audio_Player.My.MyProject.Forms.Form1
        Assert.Equal(100, AudioLevel)
        Assert.True(AudioMute)
        Assert.Equal(New Point(0, 20), Form.Location)
        Assert.Equal("Primary Sound Playback Device", WaveOutID)
        Assert.Equal("554", Form.Label21.Text)
        Assert.Equal({Url}, Form.ComboBox2.Items.Cast(Of String))
        Form.Dispose()
    End Sub

    <Fact>
    Public Sub VolumeControlClampsTheLevelAndTheIconTogglesMute()
        Dim Control As New VolumeControl
        Dim Mutes As New List(Of Boolean)
        ' Setting Level never adds to Mutes; only the two clicks do.
        AddHandler Control.MuteChanged, Sub(Value) Mutes.Add(Value)
        Control.Level = 150
        Assert.Equal(100, Control.Level)
        ' A level of zero shows as muted, and 60 unmutes it.
        Control.Level = -4
        Assert.Equal(0, Control.Level)
        Assert.True(Control.Mute)
        Control.Level = 60
        Assert.False(Control.Mute)
        ClickMuteIcon(Control)
        ClickMuteIcon(Control)
        Assert.Equal({True, False}, Mutes)
        Assert.Equal(60, Control.Level)
    End Sub

    <Fact>
    Public Sub DurationShowsDaysOnlyWhenThereAreAny()
        Assert.Equal("00:00:00", FormatDuration(Nothing))
        ' 93784 seconds is 1 day, 2 hours, 3 minutes and 4 seconds, and the fraction is dropped;
        ' 7384 seconds has no whole day, so no day field is shown.
        Assert.Equal("1:02:03:04", FormatDuration(Now.AddSeconds(-93784.2)))
        Assert.Equal("02:03:04", FormatDuration(Now.AddSeconds(-7384.2)))
    End Sub

End Class
