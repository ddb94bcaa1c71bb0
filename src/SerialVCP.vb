' Drives a serial port that exchanges framed binary messages with a device, receiving either
' through the port's DataReceived event or, when running on Mono, through a dedicated polling
' thread. OpenPort applies the string settings, resumeRX and pauseRX switch background receive on
' and off, and readLine briefly takes the port for one CR-terminated reply before handing it back.
' Each received frame is a ':' byte, a second byte, a little-endian count, twice that many payload
' bytes and a final CR, and it is passed whole to ProcessingEventHex. A 3000 ms watchdog resends
' CMD_SYNC while no header arrives and reports a lost connection after a failed write or more than
' RETRY_MAX lapses.
#Region "Imports"
Imports System.IO.Ports
Imports System.Threading
Imports System.Timers
#End Region  'Imports
Public Class SerialVCP

    Inherits SerialBaseClass

    ''' <summary>
    ''' True unless the Mono runtime type is found; it selects event-driven receive (True) or the
    ''' polling thread BackgroundProcess (False) everywhere in the class.
    ''' </summary>
    Private flagUseEvent As Boolean = Type.GetType("Mono.Runtime") Is Nothing

#Region "Shared Variables"
    'Transmission Properties
    Private _baudRate As String = String.Empty
    Private _parity As String = String.Empty
    Private _stopBits As String = String.Empty
    Private _dataBits As String = String.Empty
    Private _portName As String = String.Empty
    Private _transType As TransmissionType

    '   Buffers for data receive/sent
    Private _msg As String


    'Property Definitions
    Public Overrides Property BaudRate() As String
        Get
            Return _baudRate
        End Get
        Set(ByVal value As String)
            _baudRate = value
        End Set
    End Property
    Public Overrides Property Parity() As String
        Get
            Return _parity
        End Get
        Set(ByVal value As String)
            _parity = value
        End Set
    End Property
    Public Overrides Property StopBits() As String
        Get
            Return _stopBits
        End Get
        Set(ByVal value As String)
            _stopBits = value
        End Set
    End Property
    Public Overrides Property DataBits() As String
        Get
            Return _dataBits
        End Get
        Set(ByVal value As String)
            _dataBits = value
        End Set
    End Property
    Public Overrides Property PortName() As String
        Get
            Return _portName
        End Get
        Set(ByVal value As String)
            _portName = value
        End Set
    End Property
    Public Overrides Property CurrentTransmissionType() As TransmissionType
        Get
            Return _transType
        End Get
        Set(ByVal value As TransmissionType)
            _transType = value
        End Set
    End Property

#End Region  'Shared Variables

#Region "Base Class Methods"

#Region "CommunicationManager Specific"

    ''' <summary>
    ''' Value 1 discards the receive buffer and 2 the transmit buffer; any other value, or a closed
    ''' port, does nothing.
    ''' </summary>
    Public Overrides Sub purgeBuffer(ByVal buffer As Integer)
        If (comPort.IsOpen) Then

            If buffer = 1 Then
                comPort.DiscardInBuffer()
            End If
            If buffer = 2 Then
                comPort.DiscardOutBuffer()
            End If

        End If
    End Sub

    ' not used
    Public Overrides Sub SetPortNameValues(ByVal obj As Collections.ArrayList)

    End Sub

    'end not used

    Public Sub New()

        ' These defaults are in the form OpenPort parses: numbers through Int32.Parse and enum
        ' names such as One and None through Enum.Parse.
        _baudRate = "115200"
        _parity = "None"
        _stopBits = "One"
        _dataBits = "8"
        _portName = "COM1"
        _transType = SerialBaseClass.TransmissionType.Text
        ' Replaces the port created by the field initializer, which runs before this body.
        comPort = New IO.Ports.SerialPort()

        ' The thread is started in both modes, but _btAutoEvent is only set when flagUseEvent is
        ' False, so in event mode the thread stays blocked at its first wait.
        _bt = New Thread(AddressOf BackgroundProcess)
        _bt.IsBackground = True
        _bt.Name = "VCP background " & threadNr.ToString()

        _btAutoEvent = New ManualResetEvent(False)
        _btAutoEvent2 = New ManualResetEvent(True)

        ' Both gates start closed: the polling thread needs _btAutoEvent from resumeRX and
        ' _btAutoEvent2 from enableEvent before it polls.
        _btAutoEvent.Reset()
        _btAutoEvent2.Reset()
        _bt.Start()
        threadNr += 1
        Log.logMsg(MessageType.Info, "VCP: created RX [" & _bt.Name & "] thread.")
        Log.logMsg(MessageType.Info, "VCP: RX interrupt mode [" & flagUseEvent.ToString & "].")

        ' Watchdog with a 3000 ms interval; rx, BackgroundProcess and its own handler start it,
        ' and it is stopped when a header arrives or receive is paused or closed.
        tmrBP = New Timers.Timer(3000)
        tmrBP.Interval = 3000
        retry = 0
        AddHandler tmrBP.Elapsed, AddressOf tmrBP_Elapsed
        tmrBP.Stop()

    End Sub

#Region "VCP Serial Port"
    Private comPort As New SerialPort
    ''' <summary>
    ''' Cleared by HexToByte on odd-length input; WriteData checks it before using the converted
    ''' bytes.
    ''' </summary>
    Private write As Boolean = True
    Dim myRegistry As New Registry
    Dim threadNr As Integer = 0
    Private _bt As Thread
    Private _btAutoEvent As ManualResetEvent
    Private _btAutoEvent2 As ManualResetEvent
    Private _btStop As Boolean ' set by ClosePort, ends the background thread
    Private registry As New Registry
    Private tmrBP As Timers.Timer
    ''' <summary>
    ''' Count of consecutive watchdog lapses; a received header, resumeRX, pauseRX, enableEvent and
    ''' resync all set it back to 0.
    ''' </summary>
    Private retry As Integer = 0
    ''' <summary>
    ''' Serves both as the port's read buffer size and as the largest payload length accepted from a
    ''' frame header.
    ''' </summary>
    Private maxBufferSize As Integer = 8192
    ''' <summary>
    ''' True while rx handles a frame; ClosePort waits for it to clear before detaching the handler.
    ''' </summary>
    Private flagRunning As Boolean = False
    ''' <summary>
    ''' True from pauseRX to resumeRX; while set, readLine leaves the receive handler detached.
    ''' </summary>
    Private flagPaused As Boolean = True

    ''' <summary>
    ''' Runs when no header arrived within an interval. Stopping the timer first means one lapse is
    ''' handled at a time. Each lapse sends CMD_SYNC and counts one retry. A write failure or more
    ''' than RETRY_MAX lapses pauses receive, closes the port and reports the loss with status 1 or
    ''' 1b; otherwise the timer restarts.
    ''' </summary>
    Private Sub tmrBP_Elapsed()

        tmrBP.Stop()

        Try
            comPort.Write(CMD_SYNC)
        Catch ex As Exception
            Log.logMsg(MessageType.Error, "VCP: background RX timer, error: " & ex.Message)
            pauseRX()
            ClosePort()
            ProcessingConnectionLost(Me, "1")
            Log.logTitle("VCP: connection lost.")
            Exit Sub
        End Try

        retry += 1
        If retry > RETRY_MAX Then
            Log.logMsg(MessageType.Warning, "VCP: background RX timer retry ERROR, STOP timer.")
            pauseRX()
            ClosePort()
            ProcessingConnectionLost(Me, "1b")
            Log.logTitle("VCP: connection lost.")
            Exit Sub
        Else
            Log.logMsg(MessageType.Warning, "VCP: background RX timer #" & retry.ToString & ", sent CMD_SYNC.")
        End If

        tmrBP.Start()

    End Sub

    ''' <summary>
    ''' Returns False when the port is closed or a write fails, and True once the whole message is
    ''' written; CurrentTransmissionType picks the encoding.
    ''' </summary>
    Public Overrides Function WriteData(ByVal msg As String) As Boolean

        If Not (comPort.IsOpen = True) Then

            'This is a recurring error.
            Log.logMsg(MessageType.Warning, "VCP WriteData: Port is closed.")
            Return (False)

        Else
            Try
                'First determine what kind of transmission to send...
                Select Case (CurrentTransmissionType)

                    Case SerialBaseClass.TransmissionType.Text
                        Dim i As Integer
                        Try
                            ' Text mode writes one character per call; Mid is 1-based, so i runs
                            ' from 1 to the length.
                            For i = 1 To msg.Length
                                comPort.Write(Mid(msg, i, 1))
                            Next

                        Catch ex As Exception
                            Log.logMsg(MessageType.Warning, "VCP WriteData txt: " & ex.Message)
                            Application.DoEvents()
                            Return (False)
                        End Try

                    Case SerialBaseClass.TransmissionType.Hex
                        ' Non-hex digits make Convert.ToByte throw FormatException, which is
                        ' caught here; other exceptions reach the outer handler.
                        Try
                            'Convert the message to Byte Array
                            Dim newMsg() As Byte = HexToByte(msg)

                            ' HexToByte returns Nothing for odd-length input and clears write, so
                            ' this check keeps Nothing from reaching Write.
                            If write = False Then Return False
                            comPort.Write(newMsg, 0, newMsg.Length)


                        Catch ex As FormatException
                            '   Display error message
                            Log.logMsg(MessageType.Warning, "VCP WriteData hex: " & ex.Message)
                            Return (False)
                        End Try

                    Case Else
                        'By default, assume it is a string
                        comPort.Write(msg)

                End Select
            Catch ex As Exception
                Log.logMsg(MessageType.Warning, "VCP WriteData: " & ex.Message)
                Return (False)
            End Try
        End If
        Return (True)
    End Function

    ''' <summary>
    ''' Closes an open port first so the new settings apply on reopen. Any parse or open failure is
    ''' logged and returns False with the port not open.
    ''' </summary>
    Public Overrides Function OpenPort() As Boolean
        Try

            If (comPort.IsOpen = True) Then
                comPort.Close()
            End If

            comPort.BaudRate = Int32.Parse(_baudRate)
            comPort.DataBits = Int32.Parse(_dataBits)

            comPort.StopBits = CType([Enum].Parse(GetType(IO.Ports.StopBits), _stopBits), IO.Ports.StopBits)
            comPort.Parity = CType([Enum].Parse(GetType(IO.Ports.Parity), _parity), IO.Ports.Parity)

            comPort.PortName = _portName
            ' 1500 ms holds until resumeRX raises the timeouts to 3000 or pauseRX lowers them to
            ' 500.
            comPort.ReadTimeout = 1500
            comPort.WriteTimeout = 1500
            comPort.ReadBufferSize = maxBufferSize

            comPort.Open()
            ' Makes ReadLine in readLine stop at CR, the same byte that ends each frame.
            comPort.NewLine = vbCr

            Log.logMsg(MessageType.Info, "VCP: open port [" & _portName & "].")
            Return (True)
        Catch ex As Exception
            Log.logMsg(MessageType.Error, "VCP: port [" & _portName & "] open error " & ex.Message & ".")
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Stops the watchdog, ends background receive in the current mode, then closes the port if
    ''' open and disposes it in either case.
    ''' </summary>
    Public Overrides Sub ClosePort()

        tmrBP.Stop()

        If flagUseEvent = True Then

            ' Spins, pumping UI messages, until any rx call in progress clears flagRunning.
            Do
                Application.DoEvents()
            Loop While flagRunning = True

            RemoveHandler comPort.DataReceived, AddressOf DataReceived
            ' Stopped again, as the rx call waited for restarts it.
            tmrBP.Stop()
            Log.logMsg(MessageType.Info, "VCP: port [" & _portName & "] RX handler removed.")

        Else
            ' The thread is asked to end, not aborted: Thread.Abort can crash Mono. It ends at its
            ' next turn or at the error of the port closed below.
            _btStop = True
            ' Opening both gates lets the thread pass its waits and see _btStop.
            _btAutoEvent.Set()
            _btAutoEvent2.Set()
        End If

        Try
            If comPort.IsOpen Then
                comPort.Close()

                Log.logMsg(MessageType.Info, "VCP: close port [" & _portName & "].")

            End If
        Catch ex As Exception
            Log.logMsg(MessageType.Error, "VCP: port [" & _portName & "] close error: " & ex.Message)
        End Try

        comPort.Dispose()

    End Sub

#Region "Low Level Port Read Methods"

    ' dummy routes

    Public Overrides Function FindTheHid() As Boolean
        Return (False)
    End Function

    Public Overrides Function readBytes(ByVal bytesNr As Integer, ByVal comBuffer() As Byte) As Boolean
        Return (False)
    End Function

    ''' <summary>
    ''' Takes the port from background receive for one CR-terminated reply: closing _btAutoEvent2
    ''' holds the polling thread and removing the handler keeps rx from consuming bytes. Returns the
    ''' text without the CR, waiting up to ReadTimeout, or an empty string when the open or the read
    ''' fails.
    ''' </summary>
    Public Overrides Function readLine() As String
        Dim line As String
        _btAutoEvent2.Reset()

        RemoveHandler comPort.DataReceived, AddressOf DataReceived

        Try
            If Not comPort.IsOpen Then
                comPort.Open()
            End If
        Catch ex As Exception
            Log.logMsg(MessageType.Warning, "VCP: readLine openPort error [" & ex.Message & "].")
            Return ""
        End Try

        Try
            line = comPort.ReadLine()
        Catch ex As Exception
            Log.logMsg(MessageType.Warning, "VCP: readLine error [" & ex.Message & "].")
            ' Receive is re-armed on the error path as well, so a read timeout does not leave it
            ' off.
            enableEvent()
            Return ""
        End Try

        enableEvent()
        Return line

    End Function

    ''' <summary>
    ''' Re-arms background receive, unless it is paused, and clears the watchdog retry count.
    ''' </summary>
    Private Sub enableEvent()
        retry = 0

        If flagUseEvent = True Then
            ' Removing first keeps the handler attached at most once, and off while paused.
            RemoveHandler comPort.DataReceived, AddressOf DataReceived
            If Not flagPaused Then
                AddHandler comPort.DataReceived, AddressOf DataReceived
            End If
        Else
            ' Opens the gate that BackgroundProcess waits on and tests in its header poll.
            _btAutoEvent2.Set()
        End If

    End Sub

    ''' <summary>
    ''' Runs on the port's event thread for Chars events only. It spins until a full 5-byte header
    ''' is buffered, then hands the count to rx; an exception ends the wait.
    ''' </summary>
    Private Sub DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)
        Dim bytesNr As Integer

        Try
            If Not comPort.IsOpen Then Exit Sub
        Catch ex As Exception
            Log.logMsg(MessageType.Error, "VCP: receive event error 1 [" & ex.Message & "].")
            Exit Sub
        End Try

        If e.EventType = SerialData.Chars Then
            Do
                Try
                    bytesNr = comPort.BytesToRead
                    If bytesNr >= 5 Then
                        rx(bytesNr)
                        Exit Do
                    End If
                Catch ex As Exception
                    Log.logMsg(MessageType.Error, "VCP: receive event error 2 [" & ex.Message & "].")
                    Exit Do
                End Try
            Loop
        End If

    End Sub

    ''' <summary>
    ''' Reads one frame once its header is buffered. The header holds the ':' marker at index 0, the
    ''' count at indices 2 and 3 (low byte first) and the first byte after them at index 4.
    ''' </summary>
    Private Sub rx(ByVal bytesNr As Integer)

        Dim buf(4) As Byte
        flagRunning = True

        If bytesNr >= 5 Then
            Try
                comPort.Read(buf, 0, 5)
            Catch ex As Exception
                Log.logMsg(MessageType.Error, "VCP: bpI background RX comPort error [" & ex.Message & "].")
                flagRunning = False
                Exit Sub
            End Try

            If buf(0) = 58 Then
                ' bytesNr becomes the bytes from index 4 on: two per count plus the CR. Example:
                ' count bytes 3 and 0 give 7, so buf grows to 11 bytes, indices 5 to 10 are read,
                ' and index 10 must be 13.
                bytesNr = ((buf(2) + buf(3) * 256) * 2) + 1

                ' Count 0 with CR at index 4 is a complete 5-byte frame.
                If bytesNr = 1 And buf(4) = 13 Then
                    Log.logMsg(MessageType.Received, "VCP: bpI Sweep OFF sequence received.")
                    ProcessingEventHex(Me, buf)

                ElseIf bytesNr > maxBufferSize Then
                    Log.logMsg(MessageType.Error, "VCP: bpI ERROR buffer size: [" & bytesNr.ToString & "].")
                    Dim strResponce As String
                    strResponce = System.Text.Encoding.ASCII.GetString(buf)
                    ' InStr returns 0 when the word is absent, so the bitwise Or is nonzero, and
                    ' taken as True, when either word appears; such headers are only logged,
                    ' others trigger resync.
                    If (InStr(strResponce, "ACK") Or InStr(strResponce, "NAK")) Then
                        Log.logMsg(MessageType.Error, "VCP: bpI ERROR buffer size: ignored [" & strResponce & "].")
                    Else
                        resync()
                    End If

                Else
                    ' The upper bound bytesNr + 3 gives bytesNr + 4 bytes: four header bytes, the
                    ' payload and the CR.
                    ReDim Preserve buf(bytesNr + 3)

                    Try
                        For i = 2 To bytesNr
                            ' Each ReadByte waits up to ReadTimeout; a timeout drops the partial
                            ' frame and leaves rx without restarting the watchdog.
                            buf(i + 3) = comPort.ReadByte()
                        Next
                    Catch ex As Exception
                        Log.logMsg(MessageType.Error, "VCP: bpI background RX comPort error [" & ex.Message & "].")
                        flagRunning = False
                        Exit Sub
                    End Try

                    If buf(bytesNr + 3) = 13 Then
                        ProcessingEventHex(Me, buf)
                    Else
                        Log.logMsg(MessageType.Error, "VCP: bpI ERROR CR not found bytes recived:" & bytesNr.ToString)
                    End If
                End If

            Else
                Log.logMsg(MessageType.Error, "VCP: bpI ERROR ':' not found bytes recived:" & bytesNr.ToString)
                ' resync discards everything buffered, so the next header search starts on fresh
                ' data.
                resync()
            End If

            ' Any complete header, valid or not, restarts the watchdog and clears its lapses.
            tmrBP.Stop()
            tmrBP.Start()
            retry = 0
        End If
        flagRunning = False
    End Sub

    Public Event ThreadComplete(ByVal bufferRX() As Byte)

    ''' <summary>
    ''' Turns background receive on with 3000 ms timeouts, then attaches the handler (removed first
    ''' so it is never attached twice) or opens the thread's run gate. In event mode the watchdog
    ''' only starts after the first header.
    ''' </summary>
    Public Overrides Sub resumeRX()
        retry = 0
        flagPaused = False

        Log.logMsg(MessageType.Info, "VCP: set Read/Write Timeout to: " & 3000.ToString & ".")
        comPort.WriteTimeout = 3000
        comPort.ReadTimeout = 3000

        If flagUseEvent = True Then
            RemoveHandler comPort.DataReceived, AddressOf DataReceived
            AddHandler comPort.DataReceived, AddressOf DataReceived
        Else
            _btAutoEvent.Set()
        End If

        Log.logMsg(MessageType.Info, "VCP: resume background RX, [useEvent= " & flagUseEvent.ToString() & "].")

    End Sub


    ''' <summary>
    ''' Turns background receive off and shortens timeouts to 500 ms for reads done meanwhile. In
    ''' thread mode the thread stops at its next wait on _btAutoEvent; a header poll already running
    ''' goes on.
    ''' </summary>
    Public Overrides Sub pauseRX()
        retry = 0
        flagPaused = True
        tmrBP.Stop()

        If flagUseEvent Then
            RemoveHandler comPort.DataReceived, AddressOf DataReceived
        Else
            _btAutoEvent.Reset()
        End If

        Log.logMsg(MessageType.Info, "VCP: pause background RX [" & _bt.Name & "].")
        comPort.WriteTimeout = 500
        comPort.ReadTimeout = 500

        Log.logMsg(MessageType.Info, "VCP: set Read/Write Timeout to: " & 500.ToString & ".")
    End Sub


    ''' <summary>
    ''' Polling receive for thread mode. Each pass waits for both gates, polls until a 5-byte header
    ''' is buffered while _btAutoEvent2 is still open, then reads the header and the rest of the
    ''' frame. Framing matches rx, but here bytesNr leaves out the CR.
    ''' </summary>
    Private Function BackgroundProcess() As Boolean
        ' bytesNr is both a byte count and the loop exit flag: 0 ends the thread, so each
        ' branch leaves it nonzero.
        Dim bytesNr As Integer
        Dim bufferRX(maxBufferSize) As Byte

        bytesNr = 4
        Do

            Try

                _btAutoEvent.WaitOne()
                _btAutoEvent2.WaitOne()
                If _btStop Then Exit Do

                ' A new array each pass, so a frame handed to ProcessingEventHex is not
                ' overwritten by the next one.
                bufferRX = New Byte(4) {}
                Array.Clear(bufferRX, 0, bufferRX.Length)

                ' The watchdog runs while waiting for a header, so a silent device triggers sync
                ' and retry. A reply that readLine waits for is left to it.
                tmrBP.Start()

                ' Busy poll; WaitOne(0) tests the gate without blocking, so a header is left for
                ' readLine while it holds the port.
                Do
                    bytesNr = comPort.BytesToRead

                Loop Until bytesNr >= 5 AndAlso _btAutoEvent2.WaitOne(0)

                tmrBP.Stop()
                retry = 0

                If bytesNr >= 5 Then
                    comPort.Read(bufferRX, 0, 5)

                    If bufferRX(0) = 58 Then
                        ' Example: count bytes 3 and 0 give 6, the buffer grows to 11 bytes, and
                        ' CR must sit at index 10.
                        bytesNr = ((bufferRX(2) + bufferRX(3) * 256) * 2)

                        If bytesNr = 0 And bufferRX(4) = 13 Then
                            ProcessingEventHex(Me, bufferRX)
                            bytesNr = 5
                            ' A zero-count frame ending in CR closes the run gate, so the thread
                            ' waits at its next pass until resumeRX.
                            _btAutoEvent.Reset()

                        ElseIf bytesNr > maxBufferSize Then
                            Log.logMsg(MessageType.Error, "VCP: bpS ERROR buffer size:" & bytesNr.ToString & ".")
                            Dim strResponce As String
                            strResponce = System.Text.Encoding.ASCII.GetString(bufferRX)
                            If (InStr(strResponce, "ACK") Or InStr(strResponce, "NAK")) Then
                                Log.logMsg(MessageType.Error, "VCP: bpS ERROR buffer size: ignored [" & strResponce & "].")
                            Else
                                resync()
                            End If
                            bytesNr = 1

                        ElseIf bytesNr = 0 Then
                            ' Count 0 without CR at index 4: the header is dropped and no resync
                            ' is sent.
                            bytesNr = 1

                        Else
                            ' Payload is 2 x count bytes at offset 5, so the buffer holds
                            ' bytesNr + 5 bytes and CR sits at the last index.
                            ReDim Preserve bufferRX(bytesNr + 4)
                            ' The watchdog covers the payload wait; if it gives up it closes the
                            ' port, ClosePort sets _btStop, and the resulting port exception ends
                            ' the thread through the catch.
                            tmrBP.Start()
                            Do
                                Thread.Sleep(1)
                            Loop Until comPort.BytesToRead >= bytesNr
                            tmrBP.Stop()
                            tmrBP.Interval = 3000

                            comPort.Read(bufferRX, 5, bytesNr)
                            If bufferRX(bufferRX.GetLength(0) - 1) = 13 Then 'check for CR
                                ProcessingEventHex(Me, bufferRX)
                            Else
                                Log.logMsg(MessageType.Error, "VCP: bpS ERROR CR not found bytes recived:" & bytesNr.ToString)
                                bytesNr = 1
                            End If
                        End If
                    Else
                        Log.logMsg(MessageType.Error, "VCP: bpS ERROR ':' not found bytes recived:" & bytesNr.ToString)
                        resync()
                        bytesNr = 1
                    End If
                End If
            Catch ex As Exception
                ' Once ClosePort asked the thread to end, it ends without restarting the watchdog.
                If _btStop Then Exit Do
                Log.logMsg(MessageType.Error, "VCP: bpS error [" & ex.Message & "].")
                ' After any other error the watchdog is restarted and the loop goes on.
                tmrBP.Start()
                bytesNr = 1
            End Try
        Loop Until bytesNr = 0

        tmrBP.Stop()
        If _btStop Then Return True
        Log.logMsg(MessageType.Error, "VCP: bpS unexpected ERROR [" & _bt.Name & "] terminated.")
        Return True
    End Function

    ''' <summary>
    ''' Realigns on frame boundaries after a bad header: drops all buffered input, re-arms receive,
    ''' sends CMD_SYNC and clears the retry count. Does nothing on a closed port.
    ''' </summary>
    Private Sub resync()
        If Not comPort.IsOpen Then
            Log.logMsg(MessageType.Info, "VCP: resync, port is closed.")
            Exit Sub
        End If

        Log.logMsg(MessageType.Info, "VCP: resync, clear RX/TX buffer & send CMD_SYNC.")
        comPort.DiscardInBuffer()
        enableEvent()

        ' Sent in the current transmission type; WriteData only logs a failed write.
        WriteData(CMD_SYNC)
        retry = 0
    End Sub


    ''' <summary>
    ''' The array passed on holds the whole frame, header and CR included.
    ''' </summary>
    Public Overrides Sub ProcessingEventHex(ByVal sender As Object, ByVal bufferRX() As Byte)
        OnProcessingEventHex(sender, bufferRX)
    End Sub

    ''' <summary>
    ''' In this class status tells which watchdog path found the loss: 1 for a failed write, 1b for
    ''' too many retries.
    ''' </summary>
    Public Overrides Sub ProcessingConnectionLost(ByVal sender As Object, ByVal status As String)
        OnProcessingConnectionLost(sender, status)
    End Sub

#End Region

    ''' <summary>
    ''' Parses pairs of hex digits, so "0A1B" gives bytes 10 and 27. The length is checked for
    ''' evenness before spaces are removed. Sets write to report success to WriteData, and non-hex
    ''' digits make Convert.ToByte throw FormatException.
    ''' </summary>
    Private Function HexToByte(ByVal msg As String) As Byte()

        If (CBool(msg.Length Mod 2)) = False Then
            'Remove any spaces from the string...
            _msg = msg.Replace(" ", "")
            'Create a byte array the length of the 
            'divided by 2 (Hex is 2 characters in length)
            Dim comBuffer(CInt(_msg.Length / 2 - 1)) As Byte
            Dim i As Integer
            For i = 0 To (_msg.Length - 1) Step 2
                comBuffer(CInt(i / 2)) = Convert.ToByte(_msg.Substring(i, 2), 16)
            Next
            write = True
            Return (comBuffer)
        Else
            Log.logMsg(MessageType.Warning, "Invalid Hex format.")
            write = False
            Return Nothing
        End If

    End Function

#End Region

#End Region  'CommunicationManager Specific

#End Region  'Base Class Methods

End Class
