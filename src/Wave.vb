' Collects the winmm constants, device-count and capability imports, and sequential structures
' that mirror the native wave format, buffer header and capability records. WaveOut passes
' WAVEFORMATEX and WAVEHDR by reference to its own winmm calls and compares header flags with the
' WHDR constants.
Imports System.Runtime.InteropServices
Public Class Wave
    Public Const MMSYSERR_NOERROR As Integer = 0
    ''' <summary>
    ''' With all bits set this Integer equals -1, the ID that lets the mapper pick a suitable
    ''' device.
    ''' </summary>
    Public Const WAVE_MAPPER As Integer = &HFFFFFFFF
    Public Const WAVE_FORMAT_PCM As Integer = &H1
    Public Const WHDR_DONE As Integer = &H1
    Public Const WHDR_INQUEUE As Integer = &H10
    Public Const WOM_DONE As Integer = &H3BD
    ''' <summary>
    ''' One of these goes in the dwFlags argument of waveOutOpen; with CALLBACK_NULL no completion
    ''' is reported and the caller polls the header flags instead.
    ''' </summary>
    Public Const CALLBACK_NULL As Integer = &H0&
    Public Const CALLBACK_WINDOW As Integer = &H10000
    Public Const CALLBACK_THREAD As Integer = &H20000
    Public Const CALLBACK_FUNCTION As Integer = &H30000
    Public Const CALLBACK_EVENT As Integer = &H50000

    Public Declare Function waveInGetNumDevs Lib "winmm.dll" () As Integer

    Public Declare Function waveInGetDevCaps Lib "winmm.dll" Alias "waveInGetDevCapsA" (ByVal uDeviceID As Integer, ByRef lpCaps As WAVEINCAPS, ByVal uSize As Integer) As Integer

    Public Declare Function waveOutGetNumDevs Lib "winmm.dll" () As Integer

    Public Declare Function waveOutGetDevCaps Lib "winmm.dll" Alias "waveOutGetDevCapsA" (ByVal uDeviceID As Integer, ByRef lpCaps As WAVEOUTCAPS, ByVal uSize As Integer) As Integer

    ''' <summary>
    ''' Field order and sizes must match the native structure; for 16-bit stereo at 44100 Hz,
    ''' nBlockAlign is 4 and nAvgBytesPerSec 176400.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure WAVEFORMATEX
        Dim wFormatTag As Short
        Dim nChannels As Short
        Dim nSamplesPerSec As Integer
        Dim nAvgBytesPerSec As Integer
        Dim nBlockAlign As Short
        Dim wBitsPerSample As Short
    End Structure

    ''' <summary>
    ''' While queued, the driver reads lpData and dwBufferLength and updates dwFlags, so the header
    ''' must stay at a fixed address until it is done.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure WAVEHDR
        Dim lpData As IntPtr               ' puntatore al buffer dati
        Dim dwBufferLength As Integer      ' lunghezza buffer
        Dim dwBytesRecorded As Integer     ' se usato per registrare, 
        ' indica la quantità dei dati
        ' registrati
        Dim dwUser As IntPtr               ' valore specificato dall'utente
        Dim dwFlags As Integer             ' bit-flags, vedi sotto
        Dim dwLoops As Integer             ' se diverso da 0, specifica 
        ' il numero di cicli
        Dim lpNext As IntPtr               ' riservato
        Dim reserved As Integer            ' riservato
    End Structure
    <StructLayout(LayoutKind.Sequential)> Public Structure WAVEINCAPS
        Dim wMid As Short
        Dim wPid As Short
        Dim vDriverVersion As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Dim szPname As String
        Dim dwFormats As Integer
        Dim wChannels As Short
        Dim wReserved As Short
    End Structure
    <StructLayout(LayoutKind.Sequential)> Public Structure WAVEOUTCAPS
        Dim wMid As Short
        Dim wPid As Short
        Dim vDriverVersion As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Dim szPname As String
        Dim dwFormats As Integer
        Dim wChannels As Short
        Dim dwSupport As Integer
    End Structure

End Class
