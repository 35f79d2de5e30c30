Option Compare Text

Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class Client
    Implements IDisposable

    'Class Events --------------------------------------------------------------------------
    Public Event UpdateGUI(ByVal Code As Integer, ByVal Data As Object)             'Update GUI 

    'Class Objects -------------------------------------------------------------------------
    Private _Socket As Socket                       'TCP Socket Object
    Private _ServerPort As Integer                  'Server Port Number
    Private _ClientPort As Integer                  'Client Port Number
    Private _Session As String = String.Empty       'Session handle
    Private _Host As String                         'Host Name
    Private _WaveOutID As String                    'Wave Out ID
    Private _muLawToPcmMap As Short()               'pcm lookup array
    Private _IPaddress As String = String.Empty     'IP address
    Private _SeqCount As Integer = 1                'RTSP sequence counter
    Public ClientConnected As Boolean               'Client connetion status
    Private _PollTimer As System.Timers.Timer       'poll timer
    Private _ClientStopped As Boolean               'client started/stopped flag
    Private _UdpSocket As Socket                    'UDP socket
    Private _Buffer As Byte() = New Byte() {}       'receive buffer
    Public WaveOut1 As WaveOut                      'Wave Out Class

    Public Sub New(ByVal Host As String, ByVal WaveOutID As String)
        Me._Host = Host
        Me._WaveOutID = WaveOutID
    End Sub

    ''' <summary>
    ''' SendInitHeaders must run before the UDP worker because the worker binds the client port
    ''' parsed from the SETUP reply.
    ''' </summary>
    Public Sub Start()

        'reset counters
        BytesTX = 0
        BytesRX = 0
        TotalPackets = 0
        LostPackets = 0
        StartTime = Nothing
        RaiseEvent UpdateGUI(4, {BytesTX.ToString("#,##0"), BytesRX.ToString("#,##0"), FormatDuration(StartTime), "0.00 %"})
        ' Lets the form repaint the reset counters before the SETUP/PLAY exchange blocks this
        ' thread, for up to 4 s per receive.
        Application.DoEvents()

        'build pcm table
        _muLawToPcmMap = New Short(255) {}
        ' The counter is a Byte, so running it to 255 would overflow on the final step. Entry 255
        ' keeps the array default of 0, which is what decode(&HFF) returns anyway.
        For i As Byte = 0 To 254
            _muLawToPcmMap(i) = decode(i)
        Next

        'send the init headers to the client
        SendInitHeaders()

        'start the wave out device
        StartWaveOut()

        'create poll timer
        _PollTimer = New Timers.Timer(60000)

        'register elapsed event
        AddHandler _PollTimer.Elapsed, New System.Timers.ElapsedEventHandler(AddressOf PollTimerEvent)

        'start polling
        _PollTimer.Start()

        'start workerthread
        ThreadPool.QueueUserWorkItem(AddressOf SyncConnect)

    End Sub

    Private Sub SyncConnect(State As Object)

        Dim FirstPacketReceived As Boolean = False

        Try
            _UdpSocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            ' If the SETUP reply held no usable client_port, _ClientPort is still 0 and the bind
            ' takes any free port.
            _UdpSocket.Bind(New IPEndPoint(IPAddress.Any, _ClientPort))
            ' If no datagram arrives for 4 s, Receive throws and the worker ends quietly: the
            ' socket is closed and no error event is raised.
            _UdpSocket.ReceiveTimeout = 4000
            ReDim _Buffer(_UdpSocket.ReceiveBufferSize - 1)
            Do While True
                ' The flag is only seen between datagrams. A Receive blocked on the socket ends
                ' when Close closes that socket.
                If _ClientStopped Then Exit Do
                Dim BytesReceived As Integer
                Try
                    BytesReceived = _UdpSocket.Receive(_Buffer)
                Catch ex As Exception
                    ClientConnected = False
                    If Not _UdpSocket Is Nothing Then
                        _UdpSocket.Close()
                    End If
                    Return
                End Try
                If FirstPacketReceived = False Then
                    ' Session time counts from the first audio datagram, not from Start.
                    StartTime = DateTime.Now
                    ClientConnected = True
                    FirstPacketReceived = True
                    RaiseEvent UpdateGUI(6, Nothing)
                End If
                BytesRX += BytesReceived
                ProcessData(_Buffer, BytesReceived)
            Loop
        Catch ex As Exception
            ClientConnected = False
            If Not _UdpSocket Is Nothing Then
                _UdpSocket.Close()
            End If
            RaiseEvent UpdateGUI(3, "Unable To Connect" & vbCr & vbCr & ex.ToString)
            Return
        End Try

        'close socket
        ClientConnected = False
        If Not _UdpSocket Is Nothing Then
            _UdpSocket.Close()
        End If

    End Sub

    Private Sub AsyncConnect()

        Try
            _UdpSocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            _UdpSocket.Bind(New IPEndPoint(IPAddress.Any, _ClientPort))
            _UdpSocket.ReceiveTimeout = 4000
            ReDim _Buffer(_UdpSocket.ReceiveBufferSize - 1)
            StartTime = DateTime.Now
            ClientConnected = True
            RaiseEvent UpdateGUI(6, Nothing)
            DoRead()
        Catch ex As Exception
            ClientConnected = False
            If Not _UdpSocket Is Nothing Then
                _UdpSocket.Close()
            End If
            RaiseEvent UpdateGUI(3, "Unable To Connect" & vbCr & vbCr & ex.ToString)
        End Try

    End Sub

    Private Sub DoRead()

        Try
            _UdpSocket.BeginReceive(_Buffer, 0, _Buffer.Length, SocketFlags.None, AddressOf OnDataReceived, _UdpSocket)
        Catch ex As Exception
            ClientConnected = False
            If Not _UdpSocket Is Nothing Then
                _UdpSocket.Close()
            End If
            RaiseEvent UpdateGUI(3, "Unable To Connect" & vbCr & vbCr & ex.ToString)
        End Try

    End Sub

    Private Sub OnDataReceived(ar As IAsyncResult)

        Try
            ' After Close clears ClientConnected, the callback stops re-arming BeginReceive.
            If ClientConnected Then
                Dim BytesReceived As Integer = _UdpSocket.EndReceive(ar)
                If BytesReceived > 0 Then
                    BytesRX += BytesReceived
                    ProcessData(_Buffer, BytesReceived)
                    _UdpSocket.BeginReceive(_Buffer, 0, _Buffer.Length, SocketFlags.None, AddressOf OnDataReceived, Nothing)
                Else
                    ' A zero-length datagram ends the asynchronous read loop.
                    _UdpSocket.Close()
                End If
            End If
        Catch ex As Exception
            RaiseEvent UpdateGUI(3, "Unable To Connect" & vbCr & vbCr & ex.ToString)
        End Try

    End Sub

    Private Sub ProcessData(ByVal Buffer As Byte(), ByVal BytesReceived As Integer)

        ' Static keeps the last sequence number across calls for the life of this instance. It
        ' starts at 0, so the first packet is never counted as lost.
        Static hdr_seq_last As Integer

        'ignore datagrams too short to hold an rtp header
        If Buffer Is Nothing OrElse BytesReceived < 12 OrElse BytesReceived > Buffer.Length Then Return

        Dim data As Byte() = New Byte(BytesReceived - 1) {}
        Array.Copy(Buffer, data, BytesReceived)

        TotalPackets += 1

        Dim t_val As Byte() = New Byte(1) {}
        ' RTP carries the sequence number big-endian in bytes 2-3, so the bytes are swapped for
        ' BitConverter on little-endian Windows. Bytes 01 02 give 258.
        t_val(0) = data(3)
        t_val(1) = data(2)
        Dim hdr_seq As UInt16 = BitConverter.ToUInt16(t_val, 0)

        ' Only gaps are counted, not the number of frames missing: 10 followed by 14 adds one
        ' loss. A sequence of 0 on either side is never counted, so the first packet and the wrap
        ' from 65535 to 0 don't register.
        If hdr_seq_last <> 0 AndAlso hdr_seq <> 0 AndAlso hdr_seq_last + 1 <> hdr_seq Then

            LostPackets += 1

            'write to log
            d("Packet Loss - " & hdr_seq)

        End If

        hdr_seq_last = hdr_seq

        ' The payload is taken from offset 12, the fixed RTP header with no CSRC or extension. A
        ' 12-byte datagram yields an empty payload.
        Dim pcm As Byte() = New Byte(data.Length - 13) {}
        Array.Copy(data, 12, pcm, 0, data.Length - 12)

        'ouput to wave out
        If Not WaveOut1 Is Nothing Then
            If _ClientStopped = False Then WaveOut1.WaveOutPlay(MuLawDecode(pcm))
        End If

    End Sub

    Private Sub SendInitHeaders()

        Dim Message As New StringBuilder
        Dim out As Byte()
        Dim ReceivedBytes As Integer
        Dim ReceivedData As Byte() = New Byte() {}
        Dim ReceivedString As String = String.Empty

        Try

            'get ip address
            Dim s As String() = _Host.Split("/"c)
            If s.Length < 3 Then
                RaiseEvent UpdateGUI(3, "Unable To Open Connection" & vbCr & vbCr & "Invalid URL Format")
                Return
            End If
            ' A port given after the host name, as in rtsp://host:5554/, replaces 554.
            Dim HostPort As String() = s(2).Split(":"c)
            _IPaddress = HostPort(0)

            'create remote end point object
            Dim EndPoint As New IPEndPoint(Dns.GetHostAddresses(Me._IPaddress)(0), If(HostPort.Length > 1, CInt(HostPort(1)), 554))

            'create tcp socket
            Me._Socket = New Socket(EndPoint.AddressFamily, SocketType.Stream, ProtocolType.Tcp)

            'set receive timeout
            Me._Socket.ReceiveTimeout = 4000

            'make sure socket is good to go
            If Me._Socket Is Nothing Then
                RaiseEvent UpdateGUI(3, "Unable To Create Socket")
                Return
            End If

            'connect tcp socket
            Me._Socket.Connect(EndPoint)

            'set receive buffer size
            ReDim ReceivedData(Me._Socket.ReceiveBufferSize - 1)

            _SeqCount += 1

            'build setup string
            Message.Append("SETUP " & Me._Host & "/trackID=1 RTSP/1.0" & vbCrLf)
            ' _SeqCount is raised before every request, so the first SETUP carries CSeq 2, and
            ' each later request gets the next number.
            Message.Append("CSeq: " & Me._SeqCount & vbCrLf)
            Message.Append("UserAgent: RalsaNor" & vbCrLf)
            ' The client port requested here is not what gets bound. The UDP socket uses the port
            ' echoed back in the reply.
            Message.Append("Transport: RTP/AVP;unicast;client_port=53600-53601" & vbCrLf)
            Message.Append(vbCrLf)
            out = Encoding.ASCII.GetBytes(Message.ToString())

            'send setup string to socket
            Me._Socket.Send(out)
            BytesTX += out.Length

            ReceivedBytes = Me._Socket.Receive(ReceivedData, ReceivedData.Length, SocketFlags.None)
            BytesRX += ReceivedBytes

            'convert returned bytes to string
            ReceivedString = Encoding.ASCII.GetString(ReceivedData, 0, ReceivedBytes)
            ' Lines are split on CR and the LF is stripped afterwards, so CRLF replies parse line
            ' by line. Only the first receive is read, so headers in a later TCP segment are
            ' missed.
            Dim l As String() = ReceivedString.Split(vbCr)

            'extract port numbers and session info
            For i As Integer = 0 To l.Length - 1

                l(i) = l(i).Replace(vbLf, String.Empty)

                If l(i).StartsWith("Session:") Then

                    ' Everything after the colon, including any parameters after a semicolon, is
                    ' kept and echoed back in later requests.
                    _Session = l(i).Replace("Session:", String.Empty).Trim

                ElseIf l(i).StartsWith("Transport:") Then

                    Dim l1 As String() = l(i).Split(";"c)
                    For x As Integer = 0 To l1.Length - 1

                        If l1(x).StartsWith("server_port=") Then

                            ' A range such as 6970-6971 gives its first port. A value that does
                            ' not parse leaves the port as it was.
                            If IsNumeric(l1(x).Replace("server_port=", String.Empty).Split("-"c)(0)) Then
                                _ServerPort = CInt(l1(x).Replace("server_port=", String.Empty).Split("-"c)(0))
                            End If

                        ElseIf l1(x).StartsWith("client_port=") Then

                            If IsNumeric(l1(x).Replace("client_port=", String.Empty).Split("-"c)(0)) Then
                                _ClientPort = CInt(l1(x).Replace("client_port=", String.Empty).Split("-"c)(0))
                            End If

                        End If

                    Next

                End If

            Next

            'send gui update event
            RaiseEvent UpdateGUI(2, {_ServerPort.ToString, _ClientPort.ToString})

            'send play header
            _SeqCount += 1
            Message.Length = 0
            Message.Append("PLAY " & Me._Host & "/ RTSP/1.0" & vbCrLf)
            Message.Append("CSeq: " & Me._SeqCount & vbCrLf)
            Message.Append("UserAgent: RalsaNor" & vbCrLf)
            Message.Append("Session: " & _Session & vbCrLf)
            Message.Append("Range: npt=0.000-" & vbCrLf)
            Message.Append(vbCrLf)
            out = Encoding.ASCII.GetBytes(Message.ToString())

            'send play string to socket
            Me._Socket.Send(out)
            BytesTX += out.Length

            'receive bytes
            ReceivedBytes = Me._Socket.Receive(ReceivedData, ReceivedData.Length, SocketFlags.None)
            BytesRX += ReceivedBytes

        Catch ex As Exception

            'oh well, best try...
            RaiseEvent UpdateGUI(3, "Unable To Open Connection To " & _IPaddress & vbCr & vbCr & ex.ToString)

            'exit
            Return

        End Try

    End Sub

    ''' <summary>
    ''' Sends GET_PARAMETER on the RTSP connection once a minute to keep the session alive. It runs
    ''' on a timer thread, and any failure is ignored.
    ''' </summary>
    Private Sub PollTimerEvent(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)

        Dim Message As New StringBuilder
        Dim computer_out As Byte()
        Dim computer_input As Byte() = New Byte(512 - 1) {}                        'init input buffer
        Dim receivedBytes As Integer

        Try

            ' send get_parameter message to scanner 
            _SeqCount += 1
            Message.Append("GET_PARAMETER " & _Host & "/ RTSP/1.0" & vbCrLf)
            Message.Append("CSeq: " & _SeqCount & vbCrLf)
            Message.Append("UserAgent: RalsaNor" & vbCrLf)
            Message.Append("Session: " & _Session & vbCrLf)
            Message.Append(vbCrLf)
            computer_out = Encoding.ASCII.GetBytes(Message.ToString())
            _Socket.Send(computer_out)
            BytesTX += computer_out.Length

            'wait for response from scanner 
            receivedBytes = _Socket.Receive(computer_input, computer_input.Length, SocketFlags.None)

        Catch ex As Exception

        End Try

    End Sub

    Private Sub SendFinalHeaders()

        If Me._Socket Is Nothing Then Return

        Dim Message As New StringBuilder
        Dim out As Byte()
        Dim ReceivedBytes As Integer
        Dim ReceivedData As Byte() = New Byte() {}

        Try

            _SeqCount += 1

            'build teardown string
            Message.Append("TEARDOWN " & Me._Host & "/ RTSP/1.0" & vbCrLf)
            Message.Append("CSeq: " & Me._SeqCount & vbCrLf)
            Message.Append("UserAgent: RalsaNor" & vbCrLf)
            Message.Append("Session: " & _Session & vbCrLf)
            Message.Append(vbCrLf)
            out = Encoding.ASCII.GetBytes(Message.ToString())

            'send teardown string to socket
            Me._Socket.Send(out)
            BytesTX += out.Length

            'receive bytes
            ReceivedBytes = Me._Socket.Receive(ReceivedData, ReceivedData.Length, SocketFlags.None)
            BytesRX += ReceivedBytes

        Catch ex As Exception

            'oh well, best try...

        End Try

    End Sub

    ''' <summary>
    ''' The comparisons with "None" and the empty string ignore case because of Option Compare Text.
    ''' </summary>
    Public Sub StartWaveOut()

        Dim _Device As Integer                      'Playback Device
        Dim err As Boolean                          'Startup Error Flag

        'Dispose Of Any Existing WaveOut Objects
        If Not WaveOut1 Is Nothing Then
            WaveOut1.Dispose()
            WaveOut1 = Nothing
        End If

        'Start WaveOut Device Unless Set To None
        If WaveOutID <> "None" Then

            'Get Device ID
            If WaveOutID = String.Empty Then WaveOutID = "Primary Sound Playback Device"
            _Device = GetWaveOutDeviceID(WaveOutID)
            ' 9999 is treated as "not found", and playback falls back to WAVE_MAPPER under the
            ' primary playback name.
            If _Device = 9999 Then
                WaveOutID = "Primary Sound Playback Device"
                _Device = Wave.WAVE_MAPPER
            End If

            'Start WaveOut Device
            WaveOut1 = New WaveOut(_Device, "Mono", 8000, 50, err)

            'Check For Error
            If err Then
                'Dispose Of Any Existing WaveOut Objects
                If Not WaveOut1 Is Nothing Then
                    WaveOut1.Dispose()
                    WaveOut1 = Nothing
                End If
                'UpdateGUI Event
                RaiseEvent UpdateGUI(3, "Unable To Start Audio Playback")
                Return
            End If

            'Set Volume And Mute State
            If Not WaveOut1 Is Nothing Then
                WaveOut1.Level = AudioLevel
                WaveOut1.Mute = AudioMute
            End If

        End If

    End Sub

    ''' <summary>
    ''' One sample per payload byte. A 160-byte payload gives 160 samples, which is 20 ms at 8000
    ''' Hz.
    ''' </summary>
    Private Function MuLawDecode(ByVal data As Byte()) As Short()
        Dim decoded As Short() = New Short(data.Length - 1) {}
        For i As Integer = 0 To data.Length - 1
            decoded(i) = _muLawToPcmMap(data(i))
        Next

        Return decoded
    End Function

    Private Function decode(ByVal mulaw As Byte) As Short

        '------------------------------------------------------------------------
        'Convert a u-law value to a 16-bit linear PCM value.                 
        '                                                                   
        'Two complementing is used to represent a number in signed magnitude 
        'form. To complement, reverse all the bits and add 1. Consider using 8 
        'bits to show a number inclusive of the sign bit; the smallest number
        'is -127 and the largest +127. The upper (left most) bit is the sign bit
        'and the lower 7 bits show the magnitude. E.g.                       
        '   -35 = 10100011 (Sign magnitude)                                   
        '   35 =  00100011                                                    
        'To get -35: 00100011 -> 11011100 (complement) -> 11011101 (add 1)   
        '------------------------------------------------------------------------
        Dim magnitude, segment As Integer
        Dim sample As Integer

        ' 1's complement of mu-law code. 
        mulaw = Not mulaw

        ' sign is encoded in the high-order bit 
        Dim sign As Integer = (mulaw And &H80)

        ' exponent is encoded in next 3 bits 
        segment = (mulaw And &H70) >> 4
        magnitude = mulaw And &HF

        'Get magnitude
        magnitude = (magnitude Or &H10)
        magnitude = magnitude << 1
        magnitude += 1
        magnitude = magnitude << (segment + 2)
        ' Removes the 132 bias. Example: &HFF inverts to 0, and (&H10<<1 + 1)<<2 = 132, so it
        ' decodes to 0. &H80 inverts to &H7F, giving segment 7, 63<<9 = 32256, and 32256 - 132 =
        ' 32124. The largest result of ±32124 always fits a Short.
        magnitude = magnitude - 132

        'Get sample
        sample = If(sign = 0, magnitude, -magnitude)

        'exit
        Return CShort(sample)

    End Function

    Private Function ValueFromByte(ByVal value As Byte, ByVal startPos As Integer, ByVal length As Integer) As Integer

        'for reading bits 0-3 pass startPos as 0 and length as 4
        Dim mask As Byte = 0                        'for masking
        For i As Integer = 0 To length - 1          'calc mask
            ' In VB, + binds tighter than <<, so this is 1 << (startPos + i). With value &HB4,
            ' startPos 4 and length 4, the mask is &HF0 and the result is 11.
            mask = mask Or (1 << startPos + i)
        Next
        Dim result As Byte = CByte((value And mask) >> startPos)  'read and shift bits
        Return System.Convert.ToInt32(result)       'return as integer

    End Function

    ''' <summary>
    ''' Order matters. The stop flag goes first so no more audio is played. Closing the sockets
    ''' unblocks the worker's Receive, and the 500 ms sleep gives it time to exit before Dispose.
    ''' </summary>
    Public Sub Close()

        'stop
        _ClientStopped = True
        ClientConnected = False

        'stop the wave out device
        If Not WaveOut1 Is Nothing Then WaveOut1.ShutDown()

        'send the closing header
        SendFinalHeaders()

        If Not ProgramClosing Then

            'if activity - send last session stats
            If TotalPackets > 0 Then

                'Send GUI Update
                RaiseEvent UpdateGUI(4, {BytesTX.ToString("#,##0"), BytesRX.ToString("#,##0"), FormatDuration(StartTime), Format((LostPackets / TotalPackets) * 100, "0.00") & " %"})

            Else
                'Send GUI Update
                RaiseEvent UpdateGUI(4, {BytesTX.ToString("#,##0"), BytesRX.ToString("#,##0"), FormatDuration(StartTime), "0.00 %"})

            End If

        End If

        'close sockets
        If Not _Socket Is Nothing Then _Socket.Close()
        If Not _UdpSocket Is Nothing Then _UdpSocket.Close()

        Thread.Sleep(500)

        'Dispose of this class instance
        Dispose()

    End Sub

#Region " IDisposable Support "

#Region " Dispose "

    Private disposedValue As Boolean = False                    'IDisposable

    'IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' Keeps one failing cleanup step from stopping the rest. Only the timer is released
            ' here; the sockets are closed in Close.
            On Error Resume Next

            'Kill the timer
            If Not _PollTimer Is Nothing Then
                _PollTimer.Close()
                RemoveHandler _PollTimer.Elapsed, AddressOf PollTimerEvent
                _PollTimer.Dispose()
                _PollTimer = Nothing
            End If

        End If

        'Mark As Disposed
        Me.disposedValue = True
    End Sub

    'IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        'Do Not Change This Code
        'Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#End Region

End Class
