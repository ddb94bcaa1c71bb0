Public Class SerialCDC
    Inherits SerialBaseClass

    Dim flagUseEvent As Boolean = Type.GetType("Mono.Runtime") Is Nothing

    Private _baudRate As String = String.Empty
    Public Overrides Property BaudRate() As String
        Get
            Return _baudRate
        End Get
        Set(ByVal value As String)
            _baudRate = value
        End Set
    End Property

    Private _parity As String = String.Empty
    Public Overrides Property Parity() As String
        Get
            Return _parity
        End Get
        Set(ByVal value As String)
            _parity = value
        End Set
    End Property

    Private _stopBits As String = String.Empty
    Public Overrides Property StopBits() As String
        Get
            Return _stopBits
        End Get
        Set(ByVal value As String)
            _stopBits = value
        End Set
    End Property

    Private _dataBits As String = String.Empty
    Public Overrides Property DataBits() As String
        Get
            Return _dataBits
        End Get
        Set(ByVal value As String)
            _dataBits = value
        End Set
    End Property

    Private _portName As String = String.Empty
    Public Overrides Property PortName() As String
        Get
            Return _portName
        End Get
        Set(ByVal value As String)
            _portName = value
        End Set
    End Property

    Private _transType As TransmissionType
    Public Overrides Property CurrentTransmissionType() As TransmissionType
        Get
            Return _transType
        End Get
        Set(ByVal value As TransmissionType)
            _transType = value
        End Set
    End Property

    Private _msg As String

    Dim comPort As New System.IO.Ports.SerialPort()
    Dim write As Boolean = True

    Private myRegistry As New Registry

    Private threadNr As Integer = 0

    Private _bt As Threading.Thread ' CDC background thread
    Private _btAutoEvent As Threading.ManualResetEvent ' CDC background thread status control
    Private _btAutoEvent2 As Threading.ManualResetEvent ' CDC background thread status control
    Private _btStop As Boolean ' set by ClosePort, ends the CDC background thread
    Private tmrBP As Timers.Timer ' background RX timer
    Dim maxBufferSize As Integer = 8192
    Dim retry As Integer
    Dim registry As New Registry
    Private flagRunning As Boolean = False
    Private flagPaused As Boolean = True ' from pauseRX to resumeRX: readLine leaves the handler off

    ''' <summary>
    ''' 1 discards the input buffer and 2 discards the output buffer. Any other value, or a closed
    ''' port, does nothing.
    ''' </summary>
    Public Overrides Sub purgeBuffer(ByVal buffer As Integer)
        If comPort.IsOpen Then
            If buffer = 1 Then
                comPort.DiscardInBuffer()
            End If
            If buffer = 2 Then
                comPort.DiscardOutBuffer()
            End If
        End If
    End Sub

    Public Overrides Sub SetPortNameValues(ByVal obj As ArrayList)
    End Sub

    Public Sub New()
        ' set the default values for the ports
        Me._baudRate = "115200"
        Me._parity = "None"
        Me._stopBits = "One"
        Me._dataBits = "8"
        Me._portName = "COM1"
        Me._transType = TransmissionType.Text

        ' configure background thread
        Me._bt = New Threading.Thread(AddressOf BackgroundProcess)
        Me._bt.IsBackground = True
        Me._bt.Name = "CDC background " & threadNr.ToString
        Me._btAutoEvent = New Threading.ManualResetEvent(False)
        Me._btAutoEvent2 = New Threading.ManualResetEvent(True)
        ' Both events start unsignalled, so the thread that starts next blocks until resumeRX and
        ' enableEvent release it.
        Me._btAutoEvent.Reset()
        Me._btAutoEvent2.Reset()
        Me._bt.Start()
        threadNr += 1
        Log.logMsg(MessageType.Info, "CDC: created RX [" & Me._bt.Name & "] thread.")
        Log.logMsg(MessageType.Info, "CDC: RX interrupt mode [" & flagUseEvent.ToString & "].")

        ' tmrBP timer instantiation
        tmrBP = New Timers.Timer(3000)
        tmrBP.Interval = 3000
        retry = 0
        AddHandler tmrBP.Elapsed, AddressOf tmrBP_Elapsed

        ' stop & disable timer
        tmrBP.Stop()

        ' change USB read/write timeout
        comPort.ReadTimeout = 3000
        comPort.WriteTimeout = 3000

    End Sub

    Public Overrides Function WriteData(ByVal msg As String) As Boolean

        If Not (comPort.IsOpen = True) Then
            Log.logMsg(MessageType.Warning, "CDC WriteData: Port is closed.")
            Return False
        End If

        Try

            ' Determine the mode the user selected (binary/string) to write in the serial port
            Select Case CurrentTransmissionType
                Case TransmissionType.Text

                    ' Parameter is a string, so we call WRITE, which takes
                    ' a string arguement.
                    Try
                        comPort.Write(msg)
                    Catch ex As Exception
                        Log.logMsg(MessageType.Warning, "CDC WriteData txt: " & ex.Message)
                        Log.logMsg(MessageType.Warning, "CDC WriteData timeout: " & comPort.WriteTimeout.ToString)
                        Application.DoEvents()
                        Return False
                    End Try

                Case TransmissionType.Hex
                    ' HexToByte returns Nothing and clears the write flag on an odd digit count,
                    ' which is why the flag is checked before the write. "1A 2C FF" becomes the 3
                    ' bytes 0x1A, 0x2C, 0xFF.
                    Try
                        ' convert the hex string to binary data
                        Dim newMsg() As Byte = HexToByte(msg)

                        ' Parameter is binary.
                        ' Checks in the private sub HexToByte to see if
                        ' parameter is properly formatted binary (I used
                        ' spaces in between the bytes, and each byte is 
                        ' two digits.

                        ' If the user wants to send Hex values '1A 2C FF',
                        ' then the private sub will convert the string to
                        ' a Byte to send the actual values 0x1A, 0x2C, 0xFF
                        ' through the port instead of sending the string
                        ' through the port.

                        ' Write the binary data

                        If write = False Then
                            Return False
                        End If

                        comPort.Write(newMsg, 0, newMsg.Length)

                    Catch ex As FormatException
                        Log.logMsg(MessageType.Warning, "CDC WriteData hex: " & ex.Message)
                        Return False
                    End Try

                Case Else
                    'the text data is sent in string format
                    comPort.Write(msg)
            End Select
        Catch ex As Exception
            Log.logMsg(MessageType.Warning, "CDC WriteData: " & ex.Message)
            Return False
        End Try

        Return True

    End Function

    Public Overrides Function OpenPort() As Boolean
        Try
            ' Make sure the port isnt open already
            If comPort.IsOpen = True Then
                comPort.Close()
            End If

            ' Setup the parameters
            comPort.BaudRate = Integer.Parse(_baudRate)
            comPort.DataBits = Integer.Parse(_dataBits)
            comPort.StopBits = _
                [Enum].Parse(GetType(System.IO.Ports.StopBits), _stopBits)
            comPort.Parity = _
                [Enum].Parse(GetType(System.IO.Ports.Parity), _parity)
            comPort.PortName = _portName

            ' change USB read/write timeout
            comPort.ReadTimeout = 500
            comPort.WriteTimeout = 500
            comPort.ReadBufferSize = 8192

            ' Open the comPort
            comPort.Open()
            comPort.NewLine = CStr(Chr(13))

            Log.logMsg(MessageType.Info, "CDC: open port [" & _portName & "].")

            ' everything is correct
            Return True
        Catch ex As Exception
            Log.logMsg(MessageType.Error, "CDC: open port error [" & ex.Message & "].")
            Return False

        End Try
    End Function

    Public Overrides Sub ClosePort()
        Log.logMsg(MessageType.Info, "CDC: start closing port [" & _portName & "].")

        tmrBP.Stop()

        ' In event mode the background thread is left blocked on its events instead of being
        ' stopped.
        If flagUseEvent Then
            ' Waits for an rx call in progress to finish, so the handler is not removed and the
            ' port is not closed in the middle of a frame.
            Do
                Application.DoEvents()
            Loop While flagRunning
            RemoveHandler comPort.DataReceived, AddressOf DataReceived
            ' Stopped again, as the rx call waited for restarts it.
            tmrBP.Stop()
            Log.logMsg(MessageType.Info, "CDC: port [" & _portName & "] RX handler removed.")

        Else
            ' The thread is asked to end, not aborted: Thread.Abort can crash Mono. It ends at its
            ' next turn or at the error of the port closed below.
            _btStop = True
            _btAutoEvent.Set()
            _btAutoEvent2.Set()
        End If

        Try
            If comPort.IsOpen Then
                comPort.Close()
                Log.logMsg(MessageType.Info, "CDC: port [" & _portName & "] closed.")
            End If
        Catch ex As Exception
            Log.logMsg(MessageType.Error, "CDC: port [" & _portName & "] closing error: " & ex.Message & ".")
        End Try

        Try
            comPort.Dispose()

        Catch ex As Exception
            Log.logMsg(MessageType.Error, "CDC: port [" & _portName & "] dispose error: " & ex.Message & ".")
        End Try

    End Sub

    Public Overrides Function FindTheHid() As Boolean
        Return False
    End Function

    Public Overrides Function readBytes(ByVal bytesNr As Integer, ByVal comBuffer() As Byte) As Boolean
        Return False
    End Function



    Public Overrides Function readLine() As String
        Dim str As String

        ' The handler is removed first so DataReceived cannot consume the bytes this ReadLine is
        ' waiting for. ReadLine reads up to the CR set as NewLine in OpenPort.
        _btAutoEvent2.Reset()
        RemoveHandler comPort.DataReceived, AddressOf DataReceived

        ' make sure is open
        Try
            If Not (comPort.IsOpen = True) Then
                comPort.Open()
            End If
        Catch ex As Exception
            Log.logMsg(MessageType.Warning, "CDC: readLine openPort error [" & ex.Message & "].")
            Return ""
        End Try

        Try
            ' just do a plain read
            str = comPort.ReadLine
        Catch ex As Exception
            Log.logMsg(MessageType.Warning, "CDC: readLine error [" & ex.Message & "].")
            str = ""
        End Try

        enableEvent()
        Return str

    End Function

    Private Sub enableEvent()

        retry = 0
        If flagUseEvent Then
            ' Removing before adding keeps the handler attached once. Attaching it twice would run
            ' rx twice for the same data. While paused it stays removed.
            RemoveHandler comPort.DataReceived, AddressOf DataReceived
            If Not flagPaused Then
                AddHandler comPort.DataReceived, AddressOf DataReceived
            End If
        Else
            _btAutoEvent2.Set()
        End If

    End Sub

    Private Sub DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)

        If e.EventType = System.IO.Ports.SerialData.Chars Then

            Try
                If Not (comPort.IsOpen = True) Then
                    Exit Sub
                End If
            Catch ex As Exception
                Log.logMsg(MessageType.Error, "CDC: receive event error 1 [" & ex.Message & "].")
                Exit Sub
            End Try

            ' Loops until at least 5 bytes are buffered, then reads one frame. It leaves the loop
            ' only after rx or an exception.
            Do While True
                Try
                    Dim bytesNr As Integer = comPort.BytesToRead
                    If bytesNr >= 5 Then
                        rx(bytesNr)
                        Exit Do
                    End If
                Catch ex As Exception
                    Log.logMsg(MessageType.Error, "CDC: receive event error 2 [" & ex.Message & "].")
                    Exit Do
                End Try
            Loop
        End If
    End Sub

    Private Sub rx(ByVal bytesNr As Integer)

        Dim comBuffer(4) As Byte

        flagRunning = True

        If bytesNr >= 5 Then

            Try
                comPort.Read(comBuffer, 0, 5)
            Catch ex As Exception
                Log.logMsg(MessageType.Error, "CDC: bpI background RX buffer error [" & ex.Message & "].")
            End Try

            If comBuffer(0) <> &H3A Then
                Log.logMsg(MessageType.Error, "CDC: bpI ERROR ':' not found bytes received:" & bytesNr.ToString)
                resync()

            Else
                ' The two bytes after ':' are a little-endian count and the rest of the frame is
                ' count*2+1 bytes counted from header byte 4. For count 16 (0x10, 0x00), bytesNr =
                ' 33, the frame is 37 bytes, and its final CR is at index 36 (bytesNr + 3).
                bytesNr = (CInt(comBuffer(2)) + CInt(comBuffer(3)) * 256) * 2 + 1
                ' A count of 0 with CR in header byte 4 is a complete 5-byte frame and is passed
                ' on as the sweep-off sequence. A count of 0 without a CR falls through to the CR
                ' check below and is logged.
                If bytesNr = 1 And comBuffer(4) = 13 Then
                    Log.logMsg(MessageType.Received, "CDC: bpI Sweep OFF sequence received.")
                    ProcessingEventHex(Me, comBuffer)
                ElseIf bytesNr > maxBufferSize Then
                    Log.logMsg(MessageType.Error, "CDC: bpI ERROR buffer size: [" & bytesNr.ToString & "].")
                    Dim str As String = System.Text.Encoding.ASCII.GetString(comBuffer)
                    ' InStr returns a position, so the Or is non-zero when either reply text
                    ' appears in the header.
                    If InStr(str, "ACK") Or InStr(str, "NAK") Then
                        Log.logMsg(MessageType.Error, "CDC: bpI ERROR buffer size: ignored [" & str & "].")
                        comPort.DiscardInBuffer()
                    Else
                        resync()
                    End If
                Else
                    ' Preserve keeps the 5 header bytes, and the loop fills indices 5 to bytesNr +
                    ' 3, which is bytesNr - 1 more bytes.
                    ReDim Preserve comBuffer(bytesNr + 3)
                    For i = 2 To bytesNr
                        Try
                            comBuffer(i + 3) = comPort.ReadByte()
                        Catch ex As Exception
                            Log.logMsg(MessageType.Error, "CDC: bpI background RX comPort error [" & ex.Message & "].")
                            ' The flag is cleared before leaving so a waiting ClosePort can go on.
                            ' The rest of the frame is discarded.
                            flagRunning = False
                            Log.logMsg(MessageType.Error, "CDC: bpI background RX buffer discarded.")
                            comPort.DiscardInBuffer()
                            Exit Sub
                        End Try
                    Next
                    If comBuffer(bytesNr + 3) = 13 Then
                        ProcessingEventHex(Me, comBuffer)
                    Else
                        Log.logMsg(MessageType.Error, "CDC: bpI ERROR CR not found bytes recived:" & bytesNr.ToString)
                    End If
                End If
            End If
            ' The timer restarts after every header, so it fires only when 3 s pass without a new
            ' frame. It then sends the sync command; a header clears the lapses counted so far.
            tmrBP.Stop()
            tmrBP.Start()
            retry = 0
        End If
        flagRunning = False
    End Sub

    'here is where you define the event as a type 
    'so that it can be fired later on the method 
    'to execute when the thread ends, you will need to define the 
    'arguments that you will send to the method.
    Public Event ThreadComplete(ByVal bufferRX() As Byte)

    Public Overrides Sub resumeRX()

        retry = 0
        flagPaused = False
        comPort.WriteTimeout = 3000
        comPort.ReadTimeout = 3000
        Log.logMsg(MessageType.Info, "CDC: set Read/Write Timeout to: " & 3000.ToString & ".")

        If flagUseEvent Then
            RemoveHandler comPort.DataReceived, AddressOf DataReceived
            AddHandler comPort.DataReceived, AddressOf DataReceived
        Else
            _btAutoEvent.Set()
        End If

        Log.logMsg(MessageType.Info, "CDC: resume background RX, [useEvent= " & flagUseEvent.ToString & "].")
    End Sub

    Public Overrides Sub pauseRX()

        retry = 0
        flagPaused = True
        tmrBP.Stop()

        If flagUseEvent Then
            RemoveHandler comPort.DataReceived, AddressOf DataReceived
        Else
            _btAutoEvent.Reset()
        End If

        Log.logMsg(MessageType.Info, "CDC: pause background RX [" & _bt.Name & "].")

        comPort.WriteTimeout = 500
        comPort.ReadTimeout = 500
        Log.logMsg(MessageType.Info, "CDC: set Read/Write Timeout to: " & 500.ToString & ".")

    End Sub

    ' this is the background routine that monitors the COM port for possible RX data
    Private Function BackgroundProcess() As Boolean

        Dim bytesNr As Integer
        Dim comBuffer(maxBufferSize) As Byte


        bytesNr = 4

        ' Every path in the loop body leaves bytesNr at 1 or more, so the loop keeps running until
        ' ClosePort asks the thread to end.
        Do While bytesNr <> 0

            Try

                ' The thread reads only while both events are set. _btAutoEvent is controlled by
                ' resumeRX and pauseRX. _btAutoEvent2 is cleared by readLine so that this loop
                ' does not take the reply it is waiting for.
                _btAutoEvent.WaitOne()
                _btAutoEvent2.WaitOne()
                If _btStop Then Exit Do

                comBuffer = New Byte(4) {}
                Array.Clear(comBuffer, 0, comBuffer.Length)

                ' This spins without sleeping until 5 bytes arrive and no readLine waits for
                ' them. The timer running in the meantime sends sync commands and can end the
                ' connection if nothing comes.
                tmrBP.Start()
                Do While True
                    bytesNr = comPort.BytesToRead
                    If bytesNr > 4 AndAlso _btAutoEvent2.WaitOne(0) Then
                        Exit Do
                    End If
                Loop

                tmrBP.Stop()
                retry = 0

                If bytesNr >= 5 Then

                    Try
                        comPort.Read(comBuffer, 0, 5)
                    Catch ex As Exception
                        Log.logMsg(MessageType.Error, "CDC: bpS background RX buffer error [" & ex.Message & "].")
                    End Try

                    If comBuffer(0) <> &H3A Then
                        Log.logMsg(MessageType.Error, "CDC: bpS ERROR ':' not found, bytes received [" & bytesNr.ToString & "].")
                        resync()
                        bytesNr = 1
                    Else
                        bytesNr = (CInt(comBuffer(2)) + CInt(comBuffer(3)) * 256) * 2 + 1

                        If bytesNr = 1 And comBuffer(4) = 13 Then
                            Log.logMsg(MessageType.Received, "CDC: bpS Sweep OFF sequence received.")
                            ProcessingEventHex(Me, comBuffer)
                            ' After sweep-off the thread blocks again until resumeRX is called.
                            _btAutoEvent.Reset()
                        ElseIf bytesNr > maxBufferSize Then
                            Log.logMsg(MessageType.Error, "CDC: bpS ERROR buffer size: [" & bytesNr.ToString & "].")
                            Dim str As String = System.Text.Encoding.ASCII.GetString(comBuffer)
                            If InStr(str, "ACK") Or InStr(str, "NAK") Then
                                Log.logMsg(MessageType.Error, "CDC: bpS ERROR buffer size ignored [" & str & "].")
                            Else
                                resync()
                            End If
                            bytesNr = 1
                        Else
                            ReDim Preserve comBuffer(bytesNr + 3)
                            tmrBP.Start()
                            For i = 2 To bytesNr
                                comBuffer(i + 3) = comPort.ReadByte()
                            Next
                            tmrBP.Stop()
                            tmrBP.Interval = 3000
                            If comBuffer(bytesNr + 3) = 13 Then
                                ProcessingEventHex(Me, comBuffer)
                            Else
                                Log.logMsg(MessageType.Error, "CDC: bpS ERROR CR not found, bytes received [" & bytesNr.ToString & "].")
                                bytesNr = 1
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Once ClosePort asked the thread to end, it ends without restarting the watchdog.
                If _btStop Then Exit Do
                Log.logMsg(MessageType.Error, "CDC: bpS RX exception [" & ex.Message & "].")
                tmrBP.Start()
                bytesNr = 1
            End Try
        Loop

        tmrBP.Stop()
        If _btStop Then Return True
        Log.logMsg(MessageType.Error, "CDC: bpS unexpected ERROR RX terminated.")

        Return True

    End Function

    Private Sub resync()

        If comPort.IsOpen Then
            Log.logMsg(MessageType.Info, "CDC: resync, clear RX/TX buffer & send CMD_SYNC.")
            ' Both buffers are discarded so the next bytes read start at a fresh frame after the
            ' sync command.
            comPort.DiscardOutBuffer()
            comPort.DiscardInBuffer()
            enableEvent()
            WriteData(CMD_SYNC)
            retry = 0
        End If

    End Sub

    Public Overrides Sub ProcessingEventHex(ByVal sender As Object, ByVal bufferRX() As Byte)
        OnProcessingEventHex(sender, bufferRX)
    End Sub

    Public Overrides Sub ProcessingConnectionLost(ByVal sender As Object, ByVal status As String)
        Log.logTitle("CDC: connection lost.")
        OnProcessingConnectionLost(sender, status)
    End Sub

    ''' <summary>
    ''' Each elapse sends ":11" plus CR and counts a retry. The fourth unanswered send, or any
    ''' failed write, closes the port and reports the connection lost with status "1b" or "1a".
    ''' Anything that resets retry to 0 gives the device four more tries.
    ''' </summary>
    Private Sub tmrBP_Elapsed()

        tmrBP.Stop()
        Try
            comPort.Write(CMD_SYNC)
        Catch ex As Exception
            Log.logMsg(MessageType.Error, "CDC: background RX timer, error [" & ex.Message & "].")
            pauseRX()
            ClosePort()
            ProcessingConnectionLost(Me, "1a")
            Exit Sub
        End Try
        retry = retry + 1
        If retry > RETRY_MAX Then
            Log.logMsg(MessageType.Warning, "CDC: background RX timer retry ERROR, STOP timer.")
            pauseRX()
            ClosePort()
            ProcessingConnectionLost(Me, "1b")
        Else
            Log.logMsg(MessageType.Warning, "CDC: background RX timer retry [" & retry.ToString & "], sent CMD_SYNC.")
            tmrBP.Start()
        End If

    End Sub

    Private Function HexToByte(ByVal msg As String) As Byte()

        ' Remove any spaces from the string.. but e keeps it stored as a string
        If (msg.Replace(" ", "").Length Mod 2) = 0 Then
            _msg = msg.Replace(" ", "")

            ' Create a byte array the length of the
            ' divided by 2 (2 hex digits per byte).
            Dim comBuffer((_msg.Length / 2) - 1) As Byte

            For i = 0 To _msg.Length - 1 Step 2
                comBuffer(i / 2) = Convert.ToByte(_msg.Substring(i, 2), 16)
            Next

            write = True
            Return comBuffer
        Else
            'not a proper format of Hex string
            Log.logMsg(MessageType.Warning, "CDC: invalid Hex format.")
            write = False
            Return Nothing
        End If


    End Function

End Class
