''' <summary>
''' Stand-in for the radio scanner's RTSP server: it is not the scanner. It listens on TCP port 554
''' and answers SETUP, PLAY, GET_PARAMETER and TEARDOWN. After PLAY it sends the WAV file given on
''' its command line (16-bit PCM, mono, 8000 Hz) to the client's first client_port as mu-law RTP,
''' 160 samples every 20 ms, the file repeated until TEARDOWN or the end of the TCP connection.
''' Its SETUP reply echoes the client_port range asked for and gives a server_port range.
''' With --drop N every Nth packet is not sent, though its sequence number is used up.
''' Usage: mono Scanner.exe [--drop N] file.wav
''' </summary>
Module Scanner

    Private Const RtspPort As Integer = 554
    Private _Samples As Short()
    Private _Drop As Integer

    Function Main(ByVal args As String()) As Integer

        Dim WavFile As String = Nothing
        Dim i As Integer = 0
        While i < args.Length
            If args(i) = "--drop" AndAlso i + 1 < args.Length Then
                _Drop = CInt(args(i + 1))
                i += 1
            Else
                WavFile = args(i)
            End If
            i += 1
        End While
        If WavFile Is Nothing Then
            Console.Error.WriteLine("Usage: mono Scanner.exe [--drop N] file.wav")
            Return 2
        End If

        _Samples = ReadWav(WavFile)
        If _Samples Is Nothing OrElse _Samples.Length = 0 Then
            Console.Error.WriteLine(WavFile & ": not a 16-bit PCM, mono, 8000 Hz WAV file with samples")
            Return 1
        End If

        Dim Listener As New TcpListener(IPAddress.Any, RtspPort)
        ' A restart right after a session that was cut off still gets the port.
        Listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        Listener.Start()
        Console.WriteLine("Listening on TCP port " & RtspPort)
        Do
            Dim Connection As TcpClient = Listener.AcceptTcpClient()
            Dim Worker As New Thread(AddressOf Serve)
            Worker.IsBackground = True
            Worker.Start(Connection)
        Loop

    End Function

    ''' <summary>
    ''' The samples of a RIFF WAVE file in the one format the scanner sends, else Nothing.
    ''' </summary>
    Function ReadWav(ByVal Path As String) As Short()

        Using Reader As New BinaryReader(File.OpenRead(Path))
            If Encoding.ASCII.GetString(Reader.ReadBytes(4)) <> "RIFF" Then Return Nothing
            Reader.ReadInt32()
            If Encoding.ASCII.GetString(Reader.ReadBytes(4)) <> "WAVE" Then Return Nothing
            Dim FormatOK As Boolean = False
            While Reader.BaseStream.Position + 8 <= Reader.BaseStream.Length
                Dim ChunkID As String = Encoding.ASCII.GetString(Reader.ReadBytes(4))
                Dim ChunkSize As Integer = Reader.ReadInt32()
                Dim Chunk As Byte() = Reader.ReadBytes(ChunkSize + (ChunkSize And 1))
                If ChunkID = "fmt " AndAlso ChunkSize >= 16 Then
                    FormatOK = BitConverter.ToInt16(Chunk, 0) = 1 AndAlso BitConverter.ToInt16(Chunk, 2) = 1 AndAlso
                        BitConverter.ToInt32(Chunk, 4) = 8000 AndAlso BitConverter.ToInt16(Chunk, 14) = 16
                ElseIf ChunkID = "data" AndAlso FormatOK Then
                    Dim Samples As Short() = New Short(Math.Min(ChunkSize, Chunk.Length) \ 2 - 1) {}
                    Buffer.BlockCopy(Chunk, 0, Samples, 0, Samples.Length * 2)
                    Return Samples
                End If
            End While
        End Using
        Return Nothing

    End Function

    ''' <summary>
    ''' One RTSP connection: each request's first line is printed, and each gets "200 OK" with its
    ''' CSeq.
    ''' </summary>
    Private Sub Serve(ByVal State As Object)

        Dim Connection As TcpClient = DirectCast(State, TcpClient)
        Dim Stream As NetworkStream = Connection.GetStream()
        Dim Reader As New StreamReader(Stream, Encoding.ASCII)
        Dim Rtp As New UdpClient(0)
        Dim Session As String = New Random().Next(10000000, 99999999).ToString
        Dim ClientPort As Integer
        Dim ClientPorts As String = String.Empty
        Dim Sending As Boolean = False
        Dim Stopped As New ManualResetEvent(False)

        Try
            Do
                Dim RequestLine As String = Reader.ReadLine()
                If RequestLine Is Nothing Then Exit Do
                If RequestLine = String.Empty Then Continue Do
                Console.WriteLine(RequestLine)

                Dim CSeq As String = String.Empty
                Dim Header As String = Reader.ReadLine()
                While Not String.IsNullOrEmpty(Header)
                    If Header.StartsWith("CSeq:", StringComparison.OrdinalIgnoreCase) Then CSeq = Header.Substring(5).Trim
                    If Header.StartsWith("Transport:", StringComparison.OrdinalIgnoreCase) Then
                        For Each Part As String In Header.Split(";"c)
                            If Part.StartsWith("client_port=") Then
                                ClientPorts = Part.Substring(12)
                                ClientPort = CInt(ClientPorts.Split("-"c)(0))
                            End If
                        Next
                    End If
                    Header = Reader.ReadLine()
                End While

                Dim Reply As New StringBuilder("RTSP/1.0 200 OK" & vbCrLf & "CSeq: " & CSeq & vbCrLf & "Session: " & Session & vbCrLf)
                Select Case RequestLine.Split(" "c)(0)
                    Case "SETUP"
                        Dim ServerPort As Integer = DirectCast(Rtp.Client.LocalEndPoint, IPEndPoint).Port
                        Reply.Append("Transport: RTP/AVP;unicast;client_port=" & ClientPorts & ";server_port=" & ServerPort & "-" & (ServerPort + 1) & vbCrLf)
                    Case "PLAY"
                        If Not Sending Then
                            Sending = True
                            Dim Target As New IPEndPoint(DirectCast(Connection.Client.RemoteEndPoint, IPEndPoint).Address, ClientPort)
                            Dim Sender As New Thread(Sub() SendRtp(Rtp, Target, Stopped))
                            Sender.IsBackground = True
                            Sender.Start()
                        End If
                    Case "TEARDOWN"
                        Stopped.Set()
                End Select
                Dim Bytes As Byte() = Encoding.ASCII.GetBytes(Reply.Append(vbCrLf).ToString)
                Stream.Write(Bytes, 0, Bytes.Length)
            Loop
        Catch ex As IOException
        End Try
        Stopped.Set()
        If Not Sending Then Rtp.Close()
        Connection.Close()

    End Sub

    Private Sub SendRtp(ByVal Rtp As UdpClient, ByVal Target As IPEndPoint, ByVal Stopped As ManualResetEvent)

        Dim Packet As Byte() = New Byte(12 + 160 - 1) {}
        Dim Sequence As Integer = 1
        Dim Timestamp As Long = 0
        Dim Position As Integer = 0
        Dim Clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()

        Packet(0) = &H80 'Version 2
        Packet(1) = 0 'Payload type 0, mu-law
        BitConverter.GetBytes(IPAddress.HostToNetworkOrder(&H5CA77E12)).CopyTo(Packet, 8) 'SSRC, fixed
        For Count As Long = 1 To Long.MaxValue
            Packet(2) = CByte(Sequence >> 8)
            Packet(3) = CByte(Sequence And &HFF)
            For b As Integer = 0 To 3
                Packet(4 + b) = CByte((Timestamp >> (24 - 8 * b)) And &HFF)
            Next
            For i As Integer = 12 To Packet.Length - 1
                Packet(i) = MuLawEncode(_Samples(Position))
                Position = (Position + 1) Mod _Samples.Length
            Next
            Try
                If _Drop <= 0 OrElse Count Mod _Drop <> 0 Then Rtp.Send(Packet, Packet.Length, Target)
            Catch ex As SocketException
            End Try
            Sequence = (Sequence + 1) And &HFFFF
            Timestamp = (Timestamp + 160) And &HFFFFFFFFL
            ' Packets keep 20 ms apart on the clock, however long the sending took.
            If Stopped.WaitOne(CInt(Math.Max(0, Count * 20 - Clock.ElapsedMilliseconds))) Then Exit For
        Next
        Rtp.Close()

    End Sub

    ''' <summary>
    ''' G.711 mu-law: the sign, a 3-bit segment and 4 bits of the biased magnitude, inverted.
    ''' </summary>
    Function MuLawEncode(ByVal Sample As Short) As Byte

        Dim Magnitude As Integer = Math.Min(Math.Abs(CInt(Sample)), 32635) + &H84
        Dim Sign As Integer = If(Sample < 0, &H80, 0)
        Dim Segment As Integer = 7
        While Segment > 0 AndAlso (Magnitude And (&H80 << Segment)) = 0
            Segment -= 1
        End While
        Return CByte((Not (Sign Or (Segment << 4) Or ((Magnitude >> (Segment + 3)) And &HF))) And &HFF)

    End Function

End Module
