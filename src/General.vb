' Holds program-wide state and helpers for an audio player whose settings live on Form1's controls
' and in a text file of "[KEY]=value" lines. ReadConfig fills defaults and then overrides them
' from that file, and WriteConfig writes the same keys back, so the two must stay in step.
' GetWaveOutDevCaps builds the device names the user picks from, and GetWaveOutDeviceID turns a
' saved name back into a device number. The module also formats durations, checks numbers,
' downloads web text, and appends to a debug log through FileWrite. Option Compare Text makes
' every "=" and InStr string test here case-insensitive.
Option Compare Text

Imports System.Math
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text

Module General

#Region "Global Constants & Variables"
    Public Const PROGNAME As String = "BCD536HP Audio Player"
    Public Const VERSION As String = "0.03"

    ''' <summary>
    ''' File name only; WriteDebugLog joins it to AppPath, so the log sits beside the executable.
    ''' </summary>
    Public Const DEBUGLOG As String = "Debug Log.txt"

    ''' <summary>
    ''' Holds a device name, not a number; GetWaveOutDeviceID resolves it by matching against the
    ''' names GetWaveOutDevCaps reports.
    ''' </summary>
    Public WaveOutID As String 'Save in .cfg file
    Public StartTime As Date
    Public BytesTX As Long
    Public BytesRX As Long

    Public ProgramFinishedLoading As Boolean

    Public ProgramClosing As Boolean

    Public AudioLevel As Integer 'Scale 0 - 100
    Public AudioMute As Boolean

    Public TotalPackets As Long
    Public LostPackets As Integer
#End Region

#Region "Read/Write Config file"
    Function AppPath() As String
        '***************************************************************************************************
        'Purpose: Returns the Path of the program, dependent upon developing in the \bin\Debug directory or not
        'Parameters: None
        'Sub Calls: None
        'Calling Sub: This function's values are used by many
        'Variable Use: N/A
        'Errors Reported: None
        'Date Modified: 3/15/2017
        '***************************************************************************************************
        AppPath = Application.StartupPath
        ' The trailing backslash lets every caller append a file name directly, as ReadConfig,
        ' WriteConfig and WriteDebugLog do.
        If Not AppPath.EndsWith("\") Then AppPath &= "\"
    End Function

    Sub ReadConfig()
        '***************************************************************************************************
        'Purpose: Reads and Parses data from the program's configuration file
        'Parameters: None
        'Sub Calls: None
        'Calling Sub: Form1_Activate
        'Variable Use: N/A
        'Errors Reported: None
        'Date Modified: 3/1/2018
        '***************************************************************************************************
        On Error Resume Next
        ' Defaults are set first, so any key missing from the file, or an absent file, leaves
        ' these values in place. On Error Resume Next means a bad value, such as a number too
        ' large for CInt, skips only that statement.
        With Form1
            'Default values
            WaveOutID = "Primary Sound Playback Device"
            .Label21.Text = "554"
            .CheckBox1.Checked = False 'Auto start
            AudioLevel = 100
            AudioMute = False
            .Label23.Text = "0.0.0.0" 'Local IP
            .Label24.Text = "0.0.0.0" 'Remote IP

            If System.IO.File.Exists(AppPath() & "BCD536HP Audio Player.cfg") Then
                Dim Settings As String() = System.IO.File.ReadAllLines(AppPath() & "BCD536HP Audio Player.cfg")
                Dim Location As Integer
                Dim IDString As String
                Dim SplitArray As String()
                Dim Line As String

                For Each Line In Settings
                    ' For "[AUDIO LEVEL]=80" the "]=" starts at 13, so the key is Mid(Line, 2, 11)
                    ' = "AUDIO LEVEL" and the value is Mid(Line, 15) = "80". The first character
                    ' is always dropped as the opening bracket. Lines without "]=", like the
                    ' header WriteConfig writes, are skipped.
                    Location = InStr(Line, "]=")
                    If Location <= 1 Then Continue For

                    IDString = Mid(Line, Location + 2)

                    Select Case Mid(Line, 2, Location - 2).Trim

                        Case "PROGRAM LOCATION"
                            If (IDString <> String.Empty AndAlso InStr(IDString, ",") > 0) Then
                                SplitArray = IDString.Split(",")
                                ' Both parts must pass IsNumericStr. Negatives are clamped, so
                                ' "100,-5" places the form at (100, 0).
                                If SplitArray.Length = 2 AndAlso IsNumericStr(SplitArray(0)) AndAlso IsNumericStr(SplitArray(1)) Then
                                    If CInt(SplitArray(0)) < 0 Then SplitArray(0) = "0"
                                    If CInt(SplitArray(1)) < 0 Then SplitArray(1) = "0"
                                    .Location = New System.Drawing.Point(CInt(SplitArray(0)), CInt(SplitArray(1)))
                                End If
                            End If

                        Case "PLAYBACK DEVICE ID"
                            If IDString <> String.Empty Then WaveOutID = IDString

                        Case "TCP Scanner Port"
                            If IDString <> String.Empty Then .Label21.Text = IDString

                        Case "AUTO START"
                            ' Only "True", in any letter case under Option Compare Text, turns
                            ' auto start on; any other value turns it off.
                            If IDString = Boolean.TrueString Then
                                .CheckBox1.Checked = True 'AutoStart
                            Else
                                .CheckBox1.Checked = False 'AutoStart
                            End If

                        Case "AUDIO LEVEL"
                            If IsNumericStr(IDString) Then AudioLevel = CInt(IDString)

                        Case "AUDIO MUTE"
                            If IDString = Boolean.TrueString Then
                                AudioMute = True
                            Else
                                AudioMute = False
                            End If

                        '16 converted to 20 incase users have up to 20 servers saved to their Config files from previous versions
                        Case "URL 0", "URL 1", "URL 2", "URL 3", "URL 4", "URL 5", "URL 6", "URL 7", "URL 8", "URL 9"
                            ' URLs are added in the order their lines appear in the file, not by
                            ' the number in the key. Keys above "URL 19" are not matched and are
                            ' ignored.
                            If IDString <> String.Empty Then .ComboBox2.Items.Add(IDString)
                        Case "URL 10", "URL 11", "URL 12", "URL 13", "URL 14", "URL 15", "URL 16", "URL 17", "URL 18", "URL 19"
                            If IDString <> String.Empty Then .ComboBox2.Items.Add(IDString)

                        Case "LOCAL IP"
                            If IDString <> String.Empty Then .Label23.Text = IDString
                        Case "REMOTE IP"
                            If IDString <> String.Empty Then .Label24.Text = IDString

                    End Select

                Next
            End If

            ' Guarantees the list has at least one entry when no URL was loaded.
            If .ComboBox2.Items.Count = 0 Then .ComboBox2.Items.Add("rtsp://192.168.1.8/au:scanner.au")
        End With
    End Sub

    Sub WriteConfig()
        '***************************************************************************************************
        'Purpose: Writes the program's configuration file
        'Parameters: None
        'Sub Calls: None
        'Calling Sub: Form1, Form2
        'Variable Use: N/A
        'Errors Reported: None
        'Date Modified: 3/13/2018
        '***************************************************************************************************
        Dim URLString As String
        On Error Resume Next
        With Form1
            ' False overwrites the file each time, so the file always holds only the current
            ' settings.
            Using srw As New System.IO.StreamWriter(AppPath() & "BCD536HP Audio Player.cfg", False)
                srw.WriteLine("BCD536HP Audio Player CONFIGURATION FILE")
                srw.WriteLine(String.Empty)
                srw.WriteLine("[PROGRAM LOCATION]=" & Form1.Location.X & "," & Form1.Location.Y)
                srw.WriteLine("[PLAYBACK DEVICE ID]=" & WaveOutID)
                srw.WriteLine("[TCP Scanner Port]=" & .Label21.Text)
                ' A Boolean joined to a string gives "True" or "False", which is the form
                ' ReadConfig compares against Boolean.TrueString.
                srw.WriteLine("[AUTO START]=" & .CheckBox1.Checked)
                srw.WriteLine("[AUDIO LEVEL]=" & AudioLevel)
                srw.WriteLine("[AUDIO MUTE]=" & AudioMute)

                For Idx As Integer = 0 To .ComboBox2.Items.Count - 1
                    URLString = .ComboBox2.Items(Idx)
                    ' The key number is the list index, so skipped empty items leave gaps.
                    ' ReadConfig does not depend on the numbers being contiguous.
                    If URLString <> String.Empty Then srw.WriteLine("[URL " & Idx.ToString & "]=" & URLString)
                Next

                srw.WriteLine("[LOCAL IP]=" & .Label23.Text)
                srw.WriteLine("[REMOTE IP]=" & .Label24.Text)
            End Using
        End With
    End Sub
#End Region

#Region "WaveOut Devices"
    Function GetWaveOutDevCaps() As String()
        ' The array has waveOutGetNumDevs() + 2 slots: one for the primary device entry, one per
        ' device, and one for "None". With two devices the result is "Primary Sound Playback
        ' Device", name 0, name 1, "None".
        Dim ReturnStringArray As String() = New String(Wave.waveOutGetNumDevs() + 1) {}
        Dim myWC As New Wave.WAVEOUTCAPS
        Dim myWaveX As Integer
        Dim myIdx As Integer

        Dim numBytes As Integer = Marshal.SizeOf(myWC)

        ReturnStringArray(0) = "Primary Sound Playback Device"
        For myWaveX = 0 To Wave.waveOutGetNumDevs() - 1
            myIdx = Wave.waveOutGetDevCaps(myWaveX, myWC, numBytes)
            ' The slot is offset by one because slot 0 is taken by the primary device entry.
            ReturnStringArray(myWaveX + 1) = myWC.szPname.Trim
        Next myWaveX
        ReturnStringArray(ReturnStringArray.Length - 1) = "None"

        GetWaveOutDevCaps = ReturnStringArray
    End Function
    ''' <summary>
    ''' Reverses GetWaveOutDevCaps: the primary entry maps to WAVE_MAPPER, a device name maps to its
    ''' loop index, and "None" or any unknown name falls through to the final return.
    ''' </summary>
    Function GetWaveOutDeviceID(StringName As String) As Integer
        Dim WC As New Wave.WAVEOUTCAPS
        Dim myWaveX As Integer
        Dim myIdx As Integer

        Dim numBytes As Integer = Marshal.SizeOf(WC)

        ' WAVE_MAPPER lets Windows pick the default output.
        If StringName = "Primary Sound Playback Device" Then Return Wave.WAVE_MAPPER

        For myWaveX = 0 To Wave.waveOutGetNumDevs() - 1
            myIdx = Wave.waveOutGetDevCaps(myWaveX, WC, numBytes)
            ' The comparison ignores case under Option Compare Text, and Trim matches the trimmed
            ' names GetWaveOutDevCaps returns.
            If StringName = WC.szPname.Trim Then Return myWaveX
        Next myWaveX

        'If the device doesn't exist, then default to 9999 (A value which should never exist)
        Return 9999
    End Function
#End Region

#Region "Others"
    Function FormatDuration(Now1 As Date) As String
        '***************************************************************************************************
        'Purpose: Takes a Time difference and formats it into Hours:Minutes:Seconds or Days:Hours:Minutes:Seconds
        'Parameters: Now1 - Time to calculate the duration from 
        'Sub Calls: None
        'Calling Sub: Form3.Timer1_Tick
        'Variable Use: N/A
        'Errors Reported: None
        'Date Modified: 3/15/2017
        '***************************************************************************************************

        Dim ElapsedTime As TimeSpan
        ' A Date equal to Nothing is the default DateTime value, treated here as "not started".
        If Now1 = Nothing Then Return "00:00:00"

        ElapsedTime = Now.Subtract(Now1)
        ' Days are shown only when nonzero and are not padded. Elapsed 2h 3m 4s gives "02:03:04";
        ' 1 day 2h 3m 4s gives "1:02:03:04".
        If ElapsedTime.Days = 0 Then
            FormatDuration = ElapsedTime.Hours.ToString.PadLeft(2, "0") & ":" & ElapsedTime.Minutes.ToString.PadLeft(2, "0") & ":" & ElapsedTime.Seconds.ToString.PadLeft(2, "0")
        Else
            FormatDuration = ElapsedTime.Days & ":" & ElapsedTime.Hours.ToString.PadLeft(2, "0") & ":" & ElapsedTime.Minutes.ToString.PadLeft(2, "0") & ":" & ElapsedTime.Seconds.ToString.PadLeft(2, "0")
        End If
    End Function
    Function IsNumericStr(Expression As String) As Boolean
        '***************************************************************************************************
        'Purpose: Verifys whether a string is an valid number/integer
        'Parameters: Expression - The string to be verified
        'Sub Calls: None
        'Calling Sub: Form1.Button1.Click
        'Variable Use: N/A
        'Errors Reported: None
        'Date Modified: 3/17/2017
        '***************************************************************************************************

        Dim OutNum As Double
        ' NumberStyles.Any with invariant culture accepts more than plain integers, such as
        ' "1,000", "1.5", "1e3" or "(5)". Callers that follow with CInt may therefore round or
        ' overflow.
        IsNumericStr = Double.TryParse(Expression, System.Globalization.NumberStyles.Any, System.Globalization.NumberFormatInfo.InvariantInfo, OutNum)
    End Function
#End Region

#Region "WebDownloads"
    Function HttpDownloadString(RequestString As String, Optional Encoding1 As Encoding = Nothing) As String
        '***************************************************************************************************
        'Purpose: Downloads a web page
        'Parameters: RequestString - The web page address to download
        '            Encoding1 - What encoding to use (Utf8, ASCII, or Default 28591)
        'Sub Calls: None
        'Calling Sub: Form1.Timer2_Tick Form1.Button2.Click
        'Variable Use: N/A
        'Errors Reported: None
        'Date Modified: 3/1/2018
        '***************************************************************************************************
        Try

            Dim Client1 As New System.Net.WebClient
            If Encoding1 Is Nothing Then
                ' Without an encoding argument, the response is decoded with code page 28591.
                Client1.Encoding = Encoding.GetEncoding(28591)
            Else
                Client1.Encoding = Encoding1
            End If
            HttpDownloadString = Client1.DownloadString(RequestString)

        Catch ex As Exception
            ' Every failure, whether a bad address, network error or server error, returns an
            ' empty string, so callers cannot tell it apart from an empty page.
            HttpDownloadString = String.Empty
        End Try
    End Function
#End Region

#Region "Debug Log"
    Sub WriteDebugLog(Message As String)
        Dim stNow As Date = Now
        Try
            ' A log larger than 1,000,000 bytes is deleted. The next step then recreates it with
            ' its name as a header line.
            If (IO.File.Exists(AppPath() & DEBUGLOG) AndAlso FileLen(AppPath() & DEBUGLOG) > 1000000) Then
                IO.File.Delete(AppPath() & DEBUGLOG)
            End If
            If IO.File.Exists(AppPath() & DEBUGLOG) = False Then

                FileWrite(AppPath() & DEBUGLOG, DEBUGLOG & vbNewLine, False)

            End If
            ' The inner Format's time text becomes part of the outer format pattern. Any exception
            ' in logging is swallowed, so logging never interrupts the caller.
            FileWrite(AppPath() & DEBUGLOG, Format$(stNow, "MM/dd/yy " & Format(stNow, "HH:mm:ss")) & " - " & Message, True)
        Catch ex As Exception
        End Try
    End Sub
    Sub FileWrite(FileName As String, Data As String, Append As Boolean)
        Try
            ' To overwrite, the file is deleted first and then opened in Append mode, which
            ' creates it when missing. Both modes therefore share one code path.
            If (Not Append) AndAlso IO.File.Exists(FileName) Then IO.File.Delete(FileName)
            Dim OutputFileStream As System.IO.FileStream = New System.IO.FileStream(FileName, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Write)
            Try
                ' ASCII encoding turns characters outside ASCII into "?". Every call ends the
                ' entry with a newline.
                Dim bytData() As Byte = System.Text.Encoding.ASCII.GetBytes(Data)
                OutputFileStream.Write(bytData, 0, bytData.Length)
                bytData = System.Text.Encoding.ASCII.GetBytes(vbNewLine)
                OutputFileStream.Write(bytData, 0, bytData.Length)
            Finally
                If Not OutputFileStream Is Nothing Then OutputFileStream.Dispose()
            End Try
        Catch eX As Exception
        End Try
    End Sub
#End Region

#Region "Testing"
    Sub Test_MeasureInterval()
        ' Static keeps one stopwatch across calls, so each call prints the time since the previous
        ' call and then restarts it.
        Static st As New MyStopWatch

        d(Math.Round(st.Peek))
        st.Reset()
    End Sub

    Sub Test_MeasureIntervalAvg()
        Static st As New MyStopWatch
        Static x As Double
        Static c As Integer

        ' The sum and count restart before the count can overflow, which also discards the running
        ' average.
        If c = Integer.MaxValue - 1 Then
            x = 0
            c = 0
        End If
        x += st.Peek
        c += 1

        ' Peek is read again here after being added to the total, so the printed value can differ
        ' slightly from the one averaged.
        d("Peek = " & CStr(Math.Round(st.Peek, 1)).PadRight(7) & "Avg = " & Math.Round(x / c, 1))
        st.Reset()
    End Sub

    Sub d(Bytes() As Byte)
        ' Byte arrays pick this overload and are decoded with code page 28591 before printing.
        ' Everything else goes through CStr below.
        Debug.WriteLine(System.Text.Encoding.GetEncoding(28591).GetString(Bytes))
    End Sub
    Sub d(obj As Object)
        Debug.WriteLine(CStr(obj))
    End Sub
#End Region

End Module
