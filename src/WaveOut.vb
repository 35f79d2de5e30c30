' Plays 16-bit PCM on a winmm output device through a fixed ring of prepared headers. The
' constructor opens the device and allocates and prepares every header. WaveOutPlay scales or
' silences each block, waits until the next ring slot is no longer queued, copies the samples in
' and submits them. ShutDown ends that waiting and any later playing, and Dispose resets the
' device, unprepares and frees the buffers, then closes it.
Imports System.Runtime.InteropServices
Public Class WaveOut
    Implements IDisposable
    Private _WaveFormat As Wave.WAVEFORMATEX
    Private _WaveHeader() As Wave.WAVEHDR
    Private _HeaderHandle As GCHandle
    Private _WavePtr As IntPtr
    Private _Result As Integer
    Private _CountBuffer As Integer
    Private _DeviceID As Integer
    Private _SamplesPerSec As Integer
    Private _Buffers As Integer
    Private _ShutDown As Boolean
    Private _Level As Integer
    Private _Mute As Boolean

    Private Declare Function waveOutOpen Lib "winmm.dll" (ByRef WaveOutPtr As IntPtr, ByVal uDeviceID As Integer, ByRef lpFormat As Wave.WAVEFORMATEX, ByVal dwCallback As IntPtr, ByVal dwInstance As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function waveOutWrite Lib "winmm.dll" (ByVal WaveOutPtr As IntPtr, ByRef lpWaveOutHdr As Wave.WAVEHDR, ByVal uSize As Integer) As Integer
    Private Declare Function waveOutPrepareHeader Lib "winmm.dll" (ByVal WaveOutPtr As IntPtr, ByRef lpWaveOutHdr As Wave.WAVEHDR, ByVal uSize As Integer) As Integer
    Private Declare Function waveOutUnprepareHeader Lib "winmm.dll" (ByVal WaveOutPtr As IntPtr, ByRef lpWaveOutHdr As Wave.WAVEHDR, ByVal uSize As Integer) As Integer
    Private Declare Function waveOutReset Lib "winmm.dll" (ByVal WaveOutPtr As IntPtr) As Integer
    Private Declare Function waveOutClose Lib "winmm.dll" (ByVal WaveOutPtr As IntPtr) As Integer

    ''' <summary>
    ''' Opens the device for 16-bit PCM and prepares Buffers headers of one second of audio each,
    ''' more than any block WaveOutPlay is given. err is set when the device cannot be opened.
    ''' </summary>
    Public Sub New(ByVal DeviceID As Integer, ByVal Channels As String, ByVal SamplesPerSec As Integer, ByVal Buffers As Integer, ByRef err As Boolean)
        _DeviceID = DeviceID
        _SamplesPerSec = SamplesPerSec
        _WaveFormat.wFormatTag = Wave.WAVE_FORMAT_PCM
        _WaveFormat.nChannels = If(Channels = "Mono", 1S, 2S)
        _WaveFormat.nSamplesPerSec = _SamplesPerSec
        _WaveFormat.wBitsPerSample = 16
        ' Any Channels value other than "Mono" gives stereo; at 8000 Hz stereo, nBlockAlign is 4
        ' and nAvgBytesPerSec 32000, which also becomes each buffer's capacity.
        _WaveFormat.nBlockAlign = _WaveFormat.nChannels * 2S
        _WaveFormat.nAvgBytesPerSec = _SamplesPerSec * _WaveFormat.nBlockAlign

        ' With CALLBACK_NULL the driver reports no completion, so WaveOutPlay polls WHDR_INQUEUE;
        ' on failure no headers exist and WaveOutPlay exits at its first check.
        _Result = waveOutOpen(_WavePtr, _DeviceID, _WaveFormat, IntPtr.Zero, 0, Wave.CALLBACK_NULL)
        If _Result <> Wave.MMSYSERR_NOERROR Then
            err = True
            Return
        End If

        _Buffers = Buffers
        ReDim _WaveHeader(_Buffers - 1)
        _HeaderHandle = GCHandle.Alloc(_WaveHeader, GCHandleType.Pinned)
        For x As Integer = 0 To _Buffers - 1
            ' One second per buffer; blocks passed to WaveOutPlay must fit within this many bytes,
            ' since lpData holds nothing more.
            _WaveHeader(x).dwBufferLength = _WaveFormat.nAvgBytesPerSec
            _WaveHeader(x).lpData = Marshal.AllocHGlobal(_WaveHeader(x).dwBufferLength)
            waveOutPrepareHeader(_WavePtr, _WaveHeader(x), Marshal.SizeOf(_WaveHeader(x)))
        Next
    End Sub

    Public Sub WaveOutPlay(ByVal Buffer() As Short)
        If _WaveHeader Is Nothing Then Exit Sub
        If _WavePtr = IntPtr.Zero Then Exit Sub
        ' Wrapping before use means that with 3 buffers the slots go 0, 1, 2, 0, and so on.
        If _CountBuffer = _Buffers Then _CountBuffer = 0
        If _WaveHeader(_CountBuffer).lpData = IntPtr.Zero Then Exit Sub
        If _ShutDown Then Exit Sub

        Dim x As Integer
        For x = 0 To Buffer.Length - 1
            ' The caller's array is changed in place; with Level 50 a sample of 1000 becomes 500,
            ' and because _Level starts at 0 every sample is zero until Level is set.
            If _Mute Then
                Buffer(x) = 0
            Else
                Buffer(x) = CShort(Buffer(x) * (_Level / 100))
            End If
        Next

        ' An exception from the copy or the write is swallowed and leaves _CountBuffer unchanged,
        ' so the same slot is used on the next call.
        Try
            ' A header still queued from the last time round the ring is waited for, so that audio
            ' still playing is not overwritten.
            Do While (_WaveHeader(_CountBuffer).dwFlags And Wave.WHDR_INQUEUE) <> 0 AndAlso Not _ShutDown
                Threading.Thread.Sleep(1)
            Loop
            Marshal.Copy(Buffer, 0, _WaveHeader(_CountBuffer).lpData, Buffer.Length)
            _WaveHeader(_CountBuffer).dwBufferLength = Buffer.Length * 2
            If _ShutDown Then Exit Sub
            _Result = waveOutWrite(_WavePtr, _WaveHeader(_CountBuffer), Marshal.SizeOf(_WaveHeader(_CountBuffer)))
            _CountBuffer = _CountBuffer + 1
        Catch ex As Exception

        End Try
    End Sub

    Public Sub ShutDown()
        ' Only sets the flag; it breaks a wait in WaveOutPlay and makes later calls return, while
        ' releasing the device is left to Dispose.
        _ShutDown = True
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            On Error Resume Next
            Me.disposedValue = True
            ' Resetting stops playback and returns every queued header as done, which must happen
            ' before the headers are unprepared.
            waveOutReset(_WavePtr)
            If _HeaderHandle.IsAllocated Then
                _HeaderHandle.Free()
            End If
            For _CountBuffer = 0 To _Buffers - 1
                waveOutUnprepareHeader(_WavePtr, _WaveHeader(_CountBuffer), Marshal.SizeOf(_WaveHeader(_CountBuffer)))
                Marshal.FreeHGlobal(_WaveHeader(_CountBuffer).lpData)
            Next
            waveOutClose(_WavePtr)
            _WavePtr = Nothing
            _WaveHeader = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A percentage of input amplitude; 100 leaves samples unchanged.
    ''' </summary>
    Public WriteOnly Property Level() As Integer
        Set(ByVal Value As Integer)
            _Level = Value
        End Set
    End Property

    Public WriteOnly Property Mute() As Boolean
        Set(ByVal Value As Boolean)
            _Mute = Value
        End Set
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
