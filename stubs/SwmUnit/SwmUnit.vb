''' <summary>
''' SwmUnit: a stand-in for the SWM two-channel SWR/power meter unit. It is a plain stand-in
''' for the device, not a copy of its firmware: it answers the program the way the protocol
''' below says, on its standard input and output (binary-safe). stubs/start puts it on a
''' pseudo-terminal with socat:
'''   socat PTY,link=COM1,raw,echo=0 EXEC:"mono SwmUnit.exe ARGS"
'''
''' Arguments:
'''   --model 1|2       identity 2ChSWR-1 (SWM2, the default) or 2ChSWR-2 (SWM3)
'''   --fw nn.nn        firmware version (default 01.05)
'''   --input FILE      powers, re-read about every 200 ms: lines "A fwdW revW" and "B fwdW revW"
'''                     (decimals with '.'); a missing file keeps the last values
'''   --fwdA --revA --fwdB --revB W   initial powers in watts (default 0)
'''   --log FILE        append every received command, one line each, without the CR
'''   --hid FILE        HID mode; FILE is the attributes file written at start (implies --model 2)
'''   --silent-after N  stop answering after N seconds (to test "connection lost")
'''   --gaps N          while streaming, send frames for 0.5 s, then none for N seconds, and again
'''
''' THE PROTOCOL LAYOUT (program to unit and back)
''' Every command from the program is ASCII, starting ':' and ending CR (13).
''' - ":99" -> identity line ":99 ID " + id + " " + fw + CR. id is "2ChSWR-1  " or "2ChSWR-2  "
'''   (10 characters with two trailing spaces), standing at characters 8..17 (1-based); the
'''   firmware "nn.nn" stands at 19..23.
''' - Answered with ":ACK " + CR (note the space): ":95" take control, ":96" exit control,
'''   ":98" alive, ":00".. ":06" display mode, ":20".. ":29" + 5 digits, ":30".. ":35",
'''   ":37" + 4 scale codes, ":38" and ":39" + 5 digits, ":94" + 5 digits.
'''   Set commands change the unit's state:
'''     :20 nFwdMin, :21 maxSWR A (SWR x100, 00300 = 3.00), :22 maxSWR B, :23 delay1,
'''     :24 delay2, :25 scale min A (x10), :26 scale max A (x10), :27 scale min B (x10),
'''     :28 scale max B (x10), :29 scale delay, :38 expand bar A (00512 or 00000),
'''     :39 expand bar B, :37abcd the four scale codes (A scale1, A scale2, B scale1, B scale2).
'''     :30 range auto A, :31 range scale1 A, :32 range scale2 A, :33 auto B, :34 scale1 B,
'''     :35 scale2 B.
''' - ":16" -> configuration line ":16" + 12 fields of 5 digits + CR: delay1, delay2, nFwdMin,
'''   scaleDelay, maxSWR A, maxSWR B, scale min A, scale max A, scale min B, scale max B,
'''   expand A, expand B. Defaults: 32, 512, 25, 100, 300, 300, 0, 10000, 0, 10000, 0, 0.
''' - ":17" -> scale codes ":17" + 4 codes + CR (default "1414"). Codes and full scale:
'''   0=50W, 1=100W, 2=200W, 3=500W, 4=1000W, 5=2000W, 7=250W, 8=1500W.
''' - ":11" stream data frames (one every 100 ms); ":10" stop and send the sweep-off frame;
'''   ":12" send one data frame. ":90" switch off: from then on nothing is answered.
'''   ":36+" / ":36-" step the backlight (0..10), no reply. ":11", ":10" (but for its
'''   sweep-off frame), ":12" (but for its frame), ":36+-", ":90" get no ":ACK".
'''   Unknown commands get no reply.
''' - While streaming, any command other than :11/:12 stops the stream first, then is answered.
''' - Data frame, 31 bytes: ':' (0x3A), record type 0x0F, count N = 13 as 16-bit little-endian,
'''   N 16-bit little-endian words, CR. Words:
'''     0 fwd A (0.1 W), 1 rev A (0.1 W), 2 fwd peak A (0.1 W), 3 rev peak A (0.1 W),
'''     4 range mode A (0 auto, 1 scale1, 2 scale2), 5 active scale code A,
'''     6..11 the same for channel B, 12 alarm bits (bit0 channel A SWR above maxSWR, bit1 B).
'''   Sweep-off frame, 5 bytes: ':' 0x0F 0x00 0x00 CR.
'''   Per channel: peak = highest power seen in the last delay2 ms; active scale = scale1's code
'''   in mode 1, scale2's in mode 2, in auto scale1's unless the forward peak exceeds scale1's
'''   full scale, then scale2's; SWR = (1+sqrt(Pr/Pf))/(1-sqrt(Pr/Pf)) (Pr >= Pf: infinite);
'''   alarm when forward > 0 and SWR > maxSWR/100. Words are clamped to 0..65535.
''' - HID mode: at start the unit writes the attributes file with lines vendor=04D8,
'''   product=FE01, version=0100, input=65, output=65 (hex ids, report lengths in bytes).
'''   The program writes 65-byte output reports: byte 0 report ID 0, then the command text up
'''   to CR, zero padded. Each reply is one 65-byte input report: byte 0 = 0, then the reply
'''   bytes (text + CR, or the data frame), zero padded. No streaming: ":11" and ":10" get no
'''   reply at all; the program polls ":12" every 100 ms.
''' </summary>
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading

Module SwmUnit

    Const CR As Byte = 13
    Const ReportLength As Integer = 65

    ' Arguments
    Private model As Integer = 0
    Private firmware As String = "01.05"
    Private inputFile As String = Nothing
    Private logFile As String = Nothing
    Private hidFile As String = Nothing
    Private silentAfter As Double = -1
    Private gaps As Double = 0

    Private ReadOnly gate As New Object()
    Private output As Stream
    Private logWriter As StreamWriter
    Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()

    ' Unit state. Index 0 is channel A, 1 is channel B.
    Private delay1 As Integer = 32
    Private delay2 As Integer = 512
    Private nFwdMin As Integer = 25
    Private scaleDelay As Integer = 100
    Private maxSwr() As Integer = {300, 300}
    Private scaleMin() As Integer = {0, 0}
    Private scaleMax() As Integer = {10000, 10000}
    Private expand() As Integer = {0, 0}
    Private calibration As Integer = 0
    ''' <summary>A scale1, A scale2, B scale1, B scale2.</summary>
    Private scaleCode() As Integer = {1, 4, 1, 4}
    Private rangeMode() As Integer = {0, 0}
    Private displayMode As Integer = 0
    Private backlight As Integer = 5
    Private fwd() As Double = {0, 0}
    Private rev() As Double = {0, 0}
    ''' <summary>Samples {ms, fwd A, rev A, fwd B, rev B} kept for the peak hold.</summary>
    Private ReadOnly history As New List(Of Double())
    Private streaming As Boolean = False
    Private streamStart As Double = 0
    Private switchedOff As Boolean = False

    Function Main(args() As String) As Integer
        Try
            ReadArguments(args)
        Catch ex As Exception
            Console.Error.WriteLine("SwmUnit: " & ex.Message)
            Return 2
        End Try
        If model = 0 Then model = If(hidFile Is Nothing, 1, 2)
        If logFile IsNot Nothing Then
            Dim fs As New FileStream(logFile, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
            logWriter = New StreamWriter(fs, New UTF8Encoding(False))
            logWriter.AutoFlush = True
        End If
        If hidFile IsNot Nothing Then
            File.WriteAllText(hidFile, "vendor=04D8" & vbLf & "product=FE01" & vbLf & "version=0100" & vbLf &
                              "input=" & ReportLength & vbLf & "output=" & ReportLength & vbLf)
        End If
        ReadInputFile()
        output = Console.OpenStandardOutput()
        Dim ticker As New Thread(AddressOf Tick)
        ticker.IsBackground = True
        ticker.Start()
        ReadCommands(Console.OpenStandardInput())
        Return 0
    End Function

    Sub ReadArguments(args() As String)
        Dim i As Integer = 0
        While i < args.Length
            Dim name As String = args(i)
            If i + 1 >= args.Length Then Throw New ArgumentException("missing value after " & name)
            Dim value As String = args(i + 1)
            Select Case name
                Case "--model" : model = Integer.Parse(value, CultureInfo.InvariantCulture)
                    If model <> 1 AndAlso model <> 2 Then Throw New ArgumentException("--model is 1 or 2")
                Case "--fw" : firmware = value
                Case "--input" : inputFile = value
                Case "--log" : logFile = value
                Case "--hid" : hidFile = value
                Case "--silent-after" : silentAfter = Watts(value)
                Case "--gaps" : gaps = Watts(value)
                Case "--fwdA" : fwd(0) = Watts(value)
                Case "--revA" : rev(0) = Watts(value)
                Case "--fwdB" : fwd(1) = Watts(value)
                Case "--revB" : rev(1) = Watts(value)
                Case Else : Throw New ArgumentException("unknown argument " & name)
            End Select
            i += 2
        End While
    End Sub

    Function Watts(text As String) As Double
        Return Double.Parse(text, NumberStyles.Float, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads commands until standard input ends. Serial: bytes up to CR (LF is skipped). HID: 65-byte reports,
    ''' the command being the text after byte 0 up to CR or the first zero.
    ''' </summary>
    Sub ReadCommands(input As Stream)
        Dim buffer(4095) As Byte
        Dim pending As New List(Of Byte)
        Do
            Dim n As Integer = input.Read(buffer, 0, buffer.Length)
            If n <= 0 Then Exit Do
            For i As Integer = 0 To n - 1
                If hidFile IsNot Nothing Then
                    pending.Add(buffer(i))
                    If pending.Count = ReportLength Then
                        Dim text As New StringBuilder()
                        For j As Integer = 1 To ReportLength - 1
                            If pending(j) = CR OrElse pending(j) = 0 Then Exit For
                            text.Append(ChrW(pending(j)))
                        Next
                        pending.Clear()
                        Received(text.ToString())
                    End If
                ElseIf buffer(i) = CR Then
                    Received(Encoding.ASCII.GetString(pending.ToArray()))
                    pending.Clear()
                ElseIf buffer(i) <> 10 AndAlso pending.Count < 256 Then
                    pending.Add(buffer(i))
                End If
            Next
        Loop
    End Sub

    Sub Received(line As String)
        SyncLock gate
            If logWriter IsNot Nothing Then logWriter.WriteLine(line)
            If switchedOff OrElse Silent() Then Return
            Dim start As Integer = line.LastIndexOf(":"c)
            If start < 0 Then Return
            Try
                Answer(line.Substring(start))
            Catch ex As IOException
                ' The line is gone.
                Environment.Exit(0)
            End Try
        End SyncLock
    End Sub

    Function Silent() As Boolean
        Return silentAfter >= 0 AndAlso clock.Elapsed.TotalSeconds >= silentAfter
    End Function

    ''' <summary>Carries out one command (":" + two digits + argument) and sends its reply.</summary>
    Sub Answer(command As String)
        If command.Length < 3 Then Return
        Dim code As String = command.Substring(1, 2)
        Dim arg As String = command.Substring(3)
        If Not IsDigits(code, 2) Then Return
        If streaming AndAlso code <> "11" AndAlso code <> "12" Then streaming = False
        Dim number As Integer = Integer.Parse(code, CultureInfo.InvariantCulture)
        Select Case number
            Case 99
                If arg = "" Then Send(":99 ID " & If(model = 1, "2ChSWR-1  ", "2ChSWR-2  ") & " " & firmware)
            Case 95, 96, 98
                If arg = "" Then Ack()
            Case 0 To 6
                If arg = "" Then displayMode = number : Ack()
            Case 20 To 29, 38, 39, 94
                If Not IsDigits(arg, 5) Then Return
                SetValue(number, Integer.Parse(arg, CultureInfo.InvariantCulture))
                Ack()
            Case 30 To 35
                If arg = "" Then rangeMode((number - 30) \ 3) = (number - 30) Mod 3 : Ack()
            Case 37
                If Not IsDigits(arg, 4) Then Return
                For i As Integer = 0 To 3
                    If FullScale(AscW(arg(i)) - 48) = 0 Then Return
                Next
                For i As Integer = 0 To 3
                    scaleCode(i) = AscW(arg(i)) - 48
                Next
                Ack()
            Case 16
                If arg <> "" Then Return
                Dim fields() As Integer = {delay1, delay2, nFwdMin, scaleDelay, maxSwr(0), maxSwr(1),
                    scaleMin(0), scaleMax(0), scaleMin(1), scaleMax(1), expand(0), expand(1)}
                Dim text As New StringBuilder(":16")
                For Each f As Integer In fields
                    text.Append(f.ToString("00000", CultureInfo.InvariantCulture))
                Next
                Send(text.ToString())
            Case 17
                If arg = "" Then Send(":17" & scaleCode(0) & scaleCode(1) & scaleCode(2) & scaleCode(3))
            Case 11
                If arg = "" AndAlso hidFile Is Nothing AndAlso Not streaming Then streaming = True : streamStart = clock.Elapsed.TotalSeconds
            Case 10
                If arg = "" AndAlso hidFile Is Nothing Then
                    streaming = False
                    Send(New Byte() {58, 15, 0, 0, CR})
                End If
            Case 12
                If arg = "" Then Send(Frame())
            Case 90
                If arg = "" Then switchedOff = True : streaming = False
            Case 36
                If arg = "+" Then backlight = Math.Min(10, backlight + 1)
                If arg = "-" Then backlight = Math.Max(0, backlight - 1)
        End Select
    End Sub

    Sub SetValue(number As Integer, value As Integer)
        Select Case number
            Case 20 : nFwdMin = value
            Case 21 : maxSwr(0) = value
            Case 22 : maxSwr(1) = value
            Case 23 : delay1 = value
            Case 24 : delay2 = value
            Case 25 : scaleMin(0) = value
            Case 26 : scaleMax(0) = value
            Case 27 : scaleMin(1) = value
            Case 28 : scaleMax(1) = value
            Case 29 : scaleDelay = value
            Case 38 : expand(0) = value
            Case 39 : expand(1) = value
            Case 94 : calibration = value
        End Select
    End Sub

    Function IsDigits(text As String, count As Integer) As Boolean
        If text.Length <> count Then Return False
        For Each c As Char In text
            If c < "0"c OrElse c > "9"c Then Return False
        Next
        Return True
    End Function

    ''' <summary>Full scale in watts of a scale code; 0 for a code that does not exist.</summary>
    Function FullScale(code As Integer) As Integer
        Select Case code
            Case 0 : Return 50
            Case 1 : Return 100
            Case 2 : Return 200
            Case 3 : Return 500
            Case 4 : Return 1000
            Case 5 : Return 2000
            Case 7 : Return 250
            Case 8 : Return 1500
            Case Else : Return 0
        End Select
    End Function

    Sub Ack()
        Send(":ACK ")
    End Sub

    Sub Send(text As String)
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(text & ChrW(CR))
        Send(bytes)
    End Sub

    ''' <summary>Writes a reply; in HID mode wrapped in one zero-padded 65-byte input report.</summary>
    Sub Send(bytes() As Byte)
        If hidFile IsNot Nothing Then
            Dim report(ReportLength - 1) As Byte
            Array.Copy(bytes, 0, report, 1, Math.Min(bytes.Length, ReportLength - 1))
            bytes = report
        End If
        output.Write(bytes, 0, bytes.Length)
        output.Flush()
    End Sub

    ''' <summary>The 31-byte data frame for the present powers and settings.</summary>
    Function Frame() As Byte()
        Dim words(12) As Integer
        Dim now As Double = clock.ElapsedMilliseconds
        For ch As Integer = 0 To 1
            Dim peakFwd As Double = fwd(ch)
            Dim peakRev As Double = rev(ch)
            For Each sample As Double() In history
                If now - sample(0) <= delay2 Then
                    peakFwd = Math.Max(peakFwd, sample(1 + 2 * ch))
                    peakRev = Math.Max(peakRev, sample(2 + 2 * ch))
                End If
            Next
            Dim scale1 As Integer = scaleCode(2 * ch)
            Dim scale2 As Integer = scaleCode(2 * ch + 1)
            Dim active As Integer = scale1
            If rangeMode(ch) = 2 OrElse (rangeMode(ch) = 0 AndAlso peakFwd > FullScale(scale1)) Then active = scale2
            words(6 * ch) = Tenths(fwd(ch))
            words(6 * ch + 1) = Tenths(rev(ch))
            words(6 * ch + 2) = Tenths(peakFwd)
            words(6 * ch + 3) = Tenths(peakRev)
            words(6 * ch + 4) = rangeMode(ch)
            words(6 * ch + 5) = active
            If fwd(ch) > 0 AndAlso Swr(fwd(ch), rev(ch)) > maxSwr(ch) / 100.0 Then words(12) = words(12) Or (1 << ch)
        Next
        Dim frameBytes(30) As Byte
        frameBytes(0) = 58
        frameBytes(1) = 15
        frameBytes(2) = 13
        frameBytes(3) = 0
        For i As Integer = 0 To 12
            Dim w As Integer = Math.Max(0, Math.Min(65535, words(i)))
            frameBytes(4 + 2 * i) = CByte(w And 255)
            frameBytes(5 + 2 * i) = CByte(w >> 8)
        Next
        frameBytes(30) = CR
        Return frameBytes
    End Function

    Function Tenths(w As Double) As Integer
        Return CInt(Math.Max(0, Math.Min(65535, Math.Round(w * 10, MidpointRounding.AwayFromZero))))
    End Function

    ''' <summary>SWR from forward and reflected power; infinite when Pr >= Pf.</summary>
    Function Swr(pf As Double, pr As Double) As Double
        If pr >= pf Then Return Double.PositiveInfinity
        If pr <= 0 Then Return 1
        Dim rho As Double = Math.Sqrt(pr / pf)
        Return (1 + rho) / (1 - rho)
    End Function

    ''' <summary>
    ''' Runs every 100 ms: re-reads the input file every second tick, keeps the samples for the
    ''' peak hold, and sends a frame while streaming.
    ''' </summary>
    Sub Tick()
        Dim count As Long = 0
        Do
            count += 1
            Dim due As Long = count * 100
            Dim wait As Long = due - clock.ElapsedMilliseconds
            If wait > 0 Then Thread.Sleep(CInt(wait))
            SyncLock gate
                Try
                    If count Mod 2 = 0 Then ReadInputFile()
                    Dim now As Double = clock.ElapsedMilliseconds
                    history.Add(New Double() {now, fwd(0), rev(0), fwd(1), rev(1)})
                    history.RemoveAll(Function(s) now - s(0) > Math.Max(delay2, 100))
                    If streaming AndAlso Not switchedOff AndAlso Not Silent() AndAlso
                        (clock.Elapsed.TotalSeconds - streamStart) Mod (gaps + 0.5) < 0.5 Then Send(Frame())
                Catch ex As IOException
                    Environment.Exit(0)
                End Try
            End SyncLock
        Loop
    End Sub

    ''' <summary>Lines "A fwdW revW" and "B fwdW revW"; anything else, or a missing file, is skipped.</summary>
    Sub ReadInputFile()
        If inputFile Is Nothing OrElse Not File.Exists(inputFile) Then Return
        Dim lines() As String
        Try
            lines = File.ReadAllLines(inputFile)
        Catch ex As IOException
            Return
        End Try
        For Each line As String In lines
            Dim parts() As String = line.Split(New Char() {" "c, ChrW(9)}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length < 3 Then Continue For
            Dim ch As Integer = Array.IndexOf(New String() {"A", "B"}, parts(0).ToUpperInvariant())
            Dim f, r As Double
            If ch < 0 OrElse
                Not Double.TryParse(parts(1), NumberStyles.Float, CultureInfo.InvariantCulture, f) OrElse
                Not Double.TryParse(parts(2), NumberStyles.Float, CultureInfo.InvariantCulture, r) Then Continue For
            fwd(ch) = f
            rev(ch) = r
        Next
    End Sub

End Module
