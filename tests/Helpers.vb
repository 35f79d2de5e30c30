<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the settings file, the PCM file the sound stand-in writes, the main
''' window as the program loads it, and the scanner stand-in run as its users run it.
''' </summary>
Module Helpers

    Public ReadOnly ConfigFile As String = AppPath() & "BCD536HP Audio Player.cfg"
    Public ReadOnly PcmFile As String = Path.Combine(Path.GetTempPath(), "bcd536hp-test.pcm")
    Public Const Url As String = "rtsp://127.0.0.1/au:scanner.au"
    Public Const StandInDevice As String = "PCM File Output (stand-in)"

    Function OpenForm() As Form1
        Dim Form As Form1 = BCD536HP_Audio_Player.My.MyProject.Forms.Form1
        Form.Show()
        Application.DoEvents()
        Return Form
    End Function

    ''' <summary>
    ''' Pumps the window's messages until Condition holds, for ten seconds at most.
    ''' </summary>
    Function WaitFor(ByVal Condition As Func(Of Boolean)) As Boolean
        Dim Clock As Stopwatch = Stopwatch.StartNew()
        Do Until Condition()
            If Clock.ElapsedMilliseconds > 10000 Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    Function Noise(ByVal Count As Integer) As Short()
        Dim Random As New Random(536)
        Return Enumerable.Range(0, Count).Select(Function(i) CShort(Random.Next(-30000, 30001))).ToArray()
    End Function

    Function ReadPcm() As Short()
        Dim Bytes As Byte() = File.ReadAllBytes(PcmFile)
        Dim Samples As Short() = New Short(Bytes.Length \ 2 - 1) {}
        Buffer.BlockCopy(Bytes, 0, Samples, 0, Samples.Length * 2)
        Return Samples
    End Function

    Sub ClickMuteIcon(ByVal Control As VolumeControl)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Control.PictureBox1, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' The scanner stand-in (mono Scanner.exe [--drop N] file.wav) serving Samples, with what it
    ''' prints.
    ''' </summary>
    Class Scanner
        Implements IDisposable

        Private ReadOnly Lines As New List(Of String)
        Private ReadOnly Process As Process

        Public Sub New(ByVal Samples As Short(), Optional ByVal Drop As Integer = 0)
            Dim Wav As String = Path.Combine(Path.GetTempPath(), "bcd536hp-test.wav")
            Dim Data As Byte() = New Byte(Samples.Length * 2 - 1) {}
            Buffer.BlockCopy(Samples, 0, Data, 0, Data.Length)
            Using Writer As New BinaryWriter(File.Create(Wav))
                Writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
                Writer.Write(36 + Data.Length)
                Writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
                For Each Field As Integer In {16, &H10001, 8000, 16000, &H100002}
                    Writer.Write(Field)
                Next
                Writer.Write(Text.Encoding.ASCII.GetBytes("data"))
                Writer.Write(Data.Length)
                Writer.Write(Data)
            End Using
            Dim Start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Scanner.exe") & """ --drop " & Drop & " """ & Wav & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
            Process = Process.Start(Start)
            AddHandler Process.OutputDataReceived, Sub(s, e)
                                                       SyncLock Lines
                                                           If e.Data IsNot Nothing Then Lines.Add(e.Data)
                                                       End SyncLock
                                                   End Sub
            Process.BeginOutputReadLine()
            If Not WaitFor(Function() Saw("Listening")) Then Throw New Exception("The scanner stand-in did not start")
        End Sub

        Public Function Saw(ByVal Start As String) As Boolean
            SyncLock Lines
                Return Lines.Any(Function(l) l.StartsWith(Start))
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Process.Kill()
            Process.WaitForExit()
        End Sub
    End Class

End Module

''' <summary>
''' Each test starts with no settings file, the program's globals cleared and the sound output in
''' PcmFile, and leaves no settings file behind.
''' </summary>
Public MustInherit Class ProgramTest
    Implements IDisposable

    Protected Sub New()
        File.Delete(ConfigFile)
        File.Delete(PcmFile)
        Environment.SetEnvironmentVariable("WINMM_OUTPUT", PcmFile)
        ProgramClosing = False
        ProgramFinishedLoading = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(ConfigFile)
    End Sub
End Class
