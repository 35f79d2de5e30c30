''' <summary>
''' The main window: the RTSP URL, the playback device, the volume, the settings that General.vb
''' reads and writes, and the state and statistics of the session.
''' </summary>
Public Class Form1

    Private WithEvents Client1 As Client

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Text = PROGNAME & " " & VERSION
        ReadConfig()

        ' A saved device that no longer exists leaves nothing selected, so the primary one is
        ' taken.
        ComboBox1.Items.AddRange(GetWaveOutDevCaps())
        ComboBox1.SelectedItem = WaveOutID
        If ComboBox1.SelectedIndex < 0 Then ComboBox1.SelectedIndex = 0
        ComboBox2.SelectedIndex = 0

        VolumeControl1.Level = AudioLevel
        VolumeControl1.Mute = AudioMute

        ProgramFinishedLoading = True
        If CheckBox1.Checked Then StartListening()

    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ProgramClosing = True
        If Not Client1 Is Nothing Then StopListening()
        WriteConfig()

    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click

        If Client1 Is Nothing Then
            StartListening()
        Else
            StopListening()
        End If

    End Sub

    Private Sub StartListening()

        ' A typed URL joins the list, so WriteConfig keeps it.
        If ComboBox2.Text <> String.Empty AndAlso Not ComboBox2.Items.Contains(ComboBox2.Text) Then ComboBox2.Items.Add(ComboBox2.Text)

        Button1.Text = "Stop"
        Label5.Text = "Connecting"
        Client1 = New Client(ComboBox2.Text, WaveOutID)
        Client1.Start()

    End Sub

    Private Sub StopListening()

        ' Close raises the final statistics before the client is let go.
        Client1.Close()
        Client1 = Nothing
        Button1.Text = "Start"
        Label5.Text = "Idle"

    End Sub

    ''' <summary>
    ''' The client raises this on its own threads too, so the window handles it on its thread,
    ''' after the call that raised it has returned.
    ''' </summary>
    Private Sub Client1_UpdateGUI(ByVal Code As Integer, ByVal Data As Object) Handles Client1.UpdateGUI

        If IsHandleCreated AndAlso Not IsDisposed Then BeginInvoke(New Action(Of Integer, Object)(AddressOf ShowUpdate), Code, Data)

    End Sub

    Private Sub ShowUpdate(ByVal Code As Integer, ByVal Data As Object)

        Select Case Code
            Case 2 'Server and client ports
                Label7.Text = Data(0)
                Label9.Text = Data(1)
            Case 3 'Error
                MessageBox.Show(Data, PROGNAME, MessageBoxButtons.OK, MessageBoxIcon.Error)
                If Not Client1 Is Nothing Then StopListening()
            Case 4 'Bytes sent, bytes received, duration, packet loss
                Label11.Text = Data(0)
                Label13.Text = Data(1)
                Label15.Text = Data(2)
                Label17.Text = Data(3)
            Case 6 'First audio received
                Label5.Text = "Connected"
        End Select

    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged

        WaveOutID = ComboBox1.Text
        If ProgramFinishedLoading AndAlso Not Client1 Is Nothing Then Client1.StartWaveOut()

    End Sub

    Private Sub VolumeControl1_ValueChanged(ByVal Value As Integer) Handles VolumeControl1.ValueChanged

        AudioLevel = Value
        If Not Client1 Is Nothing AndAlso Not Client1.WaveOut1 Is Nothing Then Client1.WaveOut1.Level = Value

    End Sub

    Private Sub VolumeControl1_MuteChanged(ByVal Value As Boolean) Handles VolumeControl1.MuteChanged

        AudioMute = Value
        If Not Client1 Is Nothing AndAlso Not Client1.WaveOut1 Is Nothing Then Client1.WaveOut1.Mute = Value

    End Sub

End Class
