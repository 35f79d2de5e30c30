''' <summary>
''' Stop, packet loss, the URL's port and errors through Client, as the window drives it, and the
''' sound output's queue of blocks.
''' </summary>
Public Class ClientTests
    Inherits ProgramTest

    Private Function Listen(ByVal Scanner As Scanner, ByVal Packets As Integer, Optional ByVal Address As String = Url) As String()
        Dim Statistics As String() = Nothing
        Dim Client As New Client(Address, WaveOutID)
        ' Each code 4 replaces the one before, so what is kept is the final set that Close raises.
        AddHandler Client.UpdateGUI, Sub(Code, Data) If Code = 4 Then Statistics = Data
        Client.Start()
        Assert.True(WaitFor(Function() TotalPackets >= Packets))
        Client.Close()
        Assert.True(WaitFor(Function() Scanner.Saw("TEARDOWN")))
        Return Statistics
    End Function

    <Fact>
    Public Sub StopSendsTeardownAndShowsTheStatistics()
        Using Scanner As New Scanner(Noise(8000))
            ' Sixty packets at 20 ms each is about 1.2 seconds of playing, so the duration pattern
            ' allows 00:00:01 or 00:00:02.
            Dim Statistics As String() = Listen(Scanner, 60)
            Assert.NotEqual("0", Statistics(0))
            Assert.NotEqual("0", Statistics(1))
            Assert.Matches("^00:00:0[12]$", Statistics(2))
            Assert.Equal("0.00 %", Statistics(3))
        End Using
    End Sub

    <Fact>
    Public Sub DroppedPacketsShowAsLoss()
        Using Scanner As New Scanner(Noise(8000), Drop:=5)
            ' One packet in five is dropped: one gap for every four received.
            Dim Statistics As String() = Listen(Scanner, 40)
            ' The range holds both ways of counting the loss: one missing packet in five sent (20
            ' %) or one per four received (25 %), with room for the edges of the session.
            Assert.InRange(CDbl(Statistics(3).Replace(" %", String.Empty)), 20.0, 30.0)
        End Using
    End Sub

    <Fact>
    Public Sub APortInTheUrlIsTheOneConnectedTo()
        Using Scanner As New Scanner(Noise(8000))
            ' Nothing listens on port 1, so this fails only if the URL's port is used rather than
            ' 554. The carriage return after the address keeps a longer address from matching.
            Assert.StartsWith("Unable To Open Connection To 127.0.0.1" & vbCr, FirstError("rtsp://127.0.0.1:1/au:scanner.au"))
            Listen(Scanner, 10, "rtsp://127.0.0.1:554/au:scanner.au")
        End Using
    End Sub

    <Fact>
    Public Sub BlocksWrittenFasterThanTheyPlayAreAllPlayedInOrder()
        Dim Err As Boolean
        Dim Output As New WaveOut(0, "Mono", 8000, 2, Err)
        Output.Level = 100
        For Block As Short = 1 To 3
            Output.WaveOutPlay(Enumerable.Repeat(Block, 800).ToArray())
        Next
        ' Three blocks of 800 samples at 2 bytes each make 4800 bytes.
        Assert.True(WaitFor(Function() New FileInfo(PcmFile).Length >= 4800))
        Output.Dispose()
        ' The file must hold 800 ones, 800 twos and 800 threes in that order, so no block is
        ' dropped, repeated or reordered, and level 100 leaves the samples unchanged.
        Assert.Equal(Enumerable.Range(1, 3).SelectMany(Function(b) Enumerable.Repeat(CShort(b), 800)), ReadPcm())
    End Sub

    Private Function FirstError(ByVal Url As String) As String
        Dim Message As String = Nothing
        Dim Client As New Client(Url, WaveOutID)
        ' Only the first error is kept, and it must have been raised by the time Close returns.
        AddHandler Client.UpdateGUI, Sub(Code, Data) If Code = 3 AndAlso Message Is Nothing Then Message = Data
        Client.Start()
        Client.Close()
        Return Message
    End Function

    <Fact>
    Public Sub ErrorsReachTheUser()
        Assert.EndsWith("Invalid URL Format", FirstError("rtsp:"))
        Assert.EndsWith("Invalid URL Format", FirstError(String.Empty))
        Assert.StartsWith("Unable To Open Connection To 127.0.0.1", FirstError(Url))

        ' The output file can't be created in a directory that doesn't exist. ProgramTest's
        ' constructor sets the variable back for the next test.
        Environment.SetEnvironmentVariable("WINMM_OUTPUT", "/nonexistent/bcd536hp.pcm")
        Dim Message As String = Nothing
        Dim Client As New Client(Url, "Primary Sound Playback Device")
        AddHandler Client.UpdateGUI, Sub(Code, Data) If Code = 3 Then Message = Data
        Client.StartWaveOut()
        Assert.Equal("Unable To Start Audio Playback", Message)
        Assert.Null(Client.WaveOut1)
    End Sub

End Class
