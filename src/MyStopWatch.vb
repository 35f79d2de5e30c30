' Measures elapsed time with the Windows high-resolution performance counter through two kernel32
' calls. The constructor reads the counter frequency once and calls Reset to store a start
' reading. Peek subtracts that start from a fresh reading. Any zero return from either call throws
' NotSupportedException.
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Math

Public NotInheritable Class MyStopWatch

    Private _StartTime As Long
    Private _Frequency As Long

    <DllImport("kernel32.dll", EntryPoint:="QueryPerformanceCounter", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function QueryPerformanceCounter(ByRef x As Long) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="QueryPerformanceFrequency", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function QueryPerformanceFrequency(ByRef x As Long) As Integer
    End Function

    Public Sub New()
        If QueryPerformanceFrequency(_Frequency) = 0 Then
            Throw New System.NotSupportedException("Error while querying the performance counter frequency.")
        End If
        Reset()
    End Sub


    Public Sub Reset()
        _StartTime = GetValue()
    End Sub


    Public Function Peek() As Double
        ' Ticks divided by frequency gives seconds, and seconds times 10000 rounded to a whole
        ' number and divided by 10 gives milliseconds to one decimal, so 12,345 ticks at
        ' 10,000,000 per second gives 12.345, which rounds to 12 and returns 1.2.
        Return CLng(((GetValue() - _StartTime) / _Frequency) * 10000R) / 10.0R
    End Function

    Private Function GetValue() As Long

        Dim Result As Long
        If QueryPerformanceCounter(Result) = 0 Then
            Throw New System.NotSupportedException("Error while querying the high-resolution performance counter.")
        Else
            Return Result
        End If

    End Function
End Class
