' Drives a device through the D2XX driver wrapper D2XX_Unit_NET, whose shared handle and status
' fields every method here reads and writes. The constructor starts a background thread that waits
' on two ManualResetEvents. One is a pause gate that resumeRX opens and pauseRX closes. The other
' is closed by readLine and readBytes while they read, so their replies are not taken as frames.
' The thread polls the receive queue for a 5-byte header starting with ':', reads the payload
' whose length the header gives, checks the closing CR and passes the whole frame to
' ProcessingEventHex, while a 3-second timer prompts the device with CMD_SYNC and, after RETRY_MAX
' tries, reports the connection lost.
Imports System.Timers
Imports System.Threading
Imports System.Runtime.InteropServices

Public Class SerialD2XX
    Inherits SerialBaseClass


    ''' <summary>
    ''' The line settings are only stored as strings and returned unchanged by the properties below.
    ''' </summary>
    Private _baudRate As String = String.Empty
    Private _parity As String = String.Empty
    Private _stopBits As String = String.Empty
    Private _dataBits As String = String.Empty
    Private _portName As String = String.Empty
    Private _transType As TransmissionType

    ''' <summary>
    ''' Holds the last status from open, write, close and timeout calls; reads store theirs in
    ''' D2XX_Unit_NET.FT_Status instead.
    ''' </summary>
    Dim my_Status As Integer
    Dim myRegistry As New Registry

    Dim tmrTimer As Timers.Timer
    ''' <summary>
    ''' Counts consecutive timer expiries; the background thread resets it once 5 header bytes are
    ''' queued.
    ''' </summary>
    Dim retry As Integer

    'background thread
    Private _bt As Thread
    ''' <summary>
    ''' Pause gate: it starts unset, so the background thread blocks until resumeRX sets it; pauseRX
    ''' and a single-line frame reset it.
    ''' </summary>
    Private _btAutoEvent As ManualResetEvent
    ''' <summary>
    ''' Starts set; readLine and readBytes reset it for the length of their read, and the background
    ''' thread checks it before each header.
    ''' </summary>
    Private _btAutoEvent2 As ManualResetEvent
    Private threadNr As Integer = 0
    ''' <summary>
    ''' Shared, so Read_Data_Bytes calls are serialized across all instances, not just this one.
    ''' </summary>
    Public Shared lockRead As New Object()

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

    ReadOnly Property backgroundP() As String

        Get
            Return _bt.Name
        End Get
    End Property

    ''' <summary>
    ''' Creates a new serial interface through the FTDI D2XX driver
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        _portName = "X00000XX"
        'background thread
        _bt = New Thread(AddressOf BackgroundProcess)
        _bt.IsBackground = True
        _bt.Name = "D2XX background " + threadNr.ToString
        _btAutoEvent = New ManualResetEvent(False)
        _btAutoEvent2 = New ManualResetEvent(True)
        ' The thread runs at once but blocks at the pause gate until resumeRX.
        _bt.Start()
        threadNr = threadNr + 1

        ' The watchdog is created stopped and only runs while the background thread waits for data
        ' or after resumeRX.
        tmrTimer = New Timers.Timer(3000)
        tmrTimer.Interval = 3000
        retry = 0

        ' The handler takes no parameters; Visual Basic's relaxed delegate conversion allows it
        ' for the Elapsed event.
        AddHandler tmrTimer.Elapsed, AddressOf tmrTimer_Elapsed
        tmrTimer.Stop()

        logMsg(MessageType.Info, "D2X: created RX [" + _bt.Name + "] thread.")
    End Sub


    ''' <summary>
    ''' Writes 'msg' to the device through the D2XX driver
    ''' </summary>
    ''' <param name="msg">Data to be written to the Serial Port</param>

    Public Overrides Function WriteData(ByVal msg As String) As Boolean
        Dim ftWrite_bytes As Integer

        ' An invalid handle reopens the port and returns False, since msg is not written again
        ' here; the caller may send it again.
        my_Status = D2XX_Unit_NET.FT_Write_String(D2XX_Unit_NET.FT_Handle, msg, Len(msg), ftWrite_bytes)

        ' Only the status decides the result; the written count in ftWrite_bytes is not checked
        ' against Len(msg).
        Select Case my_Status
            Case D2XX_Unit_NET.FT_OK
            Case D2XX_Unit_NET.FT_INVALID_HANDLE
                OpenPort()
                Return False
            Case Else
                logMsg(MessageType.Info, "Write: " + _portName + " Failed: " + my_Status.ToString + ".")
                Return False
        End Select

        Return True
    End Function


    Public Overrides Function OpenPort() As Boolean

        ' The shared serial number is set from this instance's port name just before opening.
        D2XX_Unit_NET.FT_Serial_Number = _portName
        ' Opened by serial number, matching the serial numbers listed by SetPortNameValues.
        my_Status = D2XX_Unit_NET.FT_OpenByDescription(D2XX_Unit_NET.FT_Serial_Number, _
                                                        D2XX_Unit_NET.FT_OPEN_BY_SERIAL_NUMBER, _
                                           D2XX_Unit_NET.FT_Handle)

        If (my_Status <> D2XX_Unit_NET.FT_OK) Then
            logMsg(MessageType.Info, "D2X: Open " + _portName + " failed status [" + my_Status.ToString + "].")
            Return False
        End If

        ' 500 ms read and write timeouts apply until resumeRX raises them to 3000 ms.
        my_Status = D2XX_Unit_NET.FT_SetTimeouts(D2XX_Unit_NET.FT_Handle, 500, 500)

        If (my_Status <> D2XX_Unit_NET.FT_OK) Then
            logMsg(MessageType.Info, "D2X: Set timeouts " + _portName + " failed status [" + my_Status.ToString + "].")
            D2XX_Unit_NET.FT_Close(D2XX_Unit_NET.FT_Handle)
            Return False
        End If


        ' Only open and timeout failures return False; baud, characteristics, flow and purge
        ' failures are logged and the port still counts as open.
        my_Status = D2XX_Unit_NET.FT_SetBaudRate(D2XX_Unit_NET.FT_Handle, 115200)

        If (my_Status <> D2XX_Unit_NET.FT_OK) Then
            logMsg(MessageType.Info, "D2X: Set baudrate " + _portName + " failed status [" + my_Status.ToString + "].")
        End If

        my_Status = D2XX_Unit_NET.FT_SetDataCharacteristics(D2XX_Unit_NET.FT_Handle, _
                                                        8, _
                                                        0, _
                                                        0)
        If (my_Status <> D2XX_Unit_NET.FT_OK) Then
            logMsg(MessageType.Info, "D2X: Set characteristics " + _portName + " failed status [" + my_Status.ToString + "].")
        End If

        my_Status = D2XX_Unit_NET.FT_SetFlowControl(D2XX_Unit_NET.FT_Handle, _
                                    0, _
                                    0, _
                                    0)
        If (my_Status <> D2XX_Unit_NET.FT_OK) Then
            logMsg(MessageType.Info, "D2X: Set flows " + _portName + " failed status [" + my_Status.ToString + "].")
        End If

        ' Both RX and TX are purged, so stale bytes are not read as a frame header.
        my_Status = D2XX_Unit_NET.FT_Purge(D2XX_Unit_NET.FT_Handle, _
                                        D2XX_Unit_NET.FT_PURGE_RX Or D2XX_Unit_NET.FT_PURGE_TX)
        If (my_Status <> D2XX_Unit_NET.FT_OK) Then
            logMsg(MessageType.Info, "D2X: Purge buffers " + _portName + " failed status [" + my_Status.ToString + "].")
        End If

        logMsg(MessageType.Info, "D2X: Open port: " + _portName + ".")
        Return True

    End Function

    Public Overrides Function FindTheHid() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' A failed close is only logged; no exception reaches the caller.
    ''' </summary>
    Public Overrides Sub ClosePort()
        my_Status = D2XX_Unit_NET.FT_Close(D2XX_Unit_NET.FT_Handle)

        If my_Status <> D2XX_Unit_NET.FT_OK Then
            logMsg(MessageType.Info, "Close: " + _portName + " Failed: " + my_Status.ToString + ".")
            Return
        End If

        logMsg(MessageType.Info, "Port: " + _portName + " closed.")

    End Sub


    ''' <summary>
    ''' Closes any open handle first, then asks the driver for the device count and adds each serial
    ''' number to obj. Any failing call returns at once, leaving the entries added so far. The
    ''' shared FT_Serial_Number is left at the last number read until OpenPort sets it again.
    ''' </summary>
    Public Overrides Sub SetPortNameValues(ByVal obj As ArrayList)
        Dim openStatus As Integer
        Dim unused As String
        Dim i As Short
        Dim numDevs As Integer

        Dim Buffer As String
        ' Sixteen spaces give the driver room to write a null-terminated string.
        Buffer = Space(16)

        openStatus = D2XX_Unit_NET.FT_Close(D2XX_Unit_NET.FT_Handle)

        unused = vbNullChar
        openStatus = D2XX_Unit_NET.FT_GetNumberOfDevices(numDevs, unused, &H80000000)

        If openStatus <> D2XX_Unit_NET.FT_OK Then
            Return
        End If

        ' Add the serial number of each device
        For i = 0 To numDevs
            openStatus = D2XX_Unit_NET.FT_GetDeviceString(i, Buffer, &H40000001)

            If openStatus <> D2XX_Unit_NET.FT_OK Then
                Return
            End If

            ' Keeps the text before the first null: with the null at position 4, Left(Buffer, 3)
            ' gives three characters.
            D2XX_Unit_NET.FT_Serial_Number = Left(Buffer, InStr(1, Buffer, Chr(0)) - 1)

            obj.Add(D2XX_Unit_NET.FT_Serial_Number)
        Next
    End Sub

    ''' <summary>
    ''' buffer is a purge mask such as FT_PURGE_RX Or FT_PURGE_TX; the status goes to FT_Status and
    ''' is not returned.
    ''' </summary>
    Public Overrides Sub purgeBuffer(ByVal buffer As Integer)
        D2XX_Unit_NET.FT_Status = D2XX_Unit_NET.FT_Purge(D2XX_Unit_NET.FT_Handle, buffer)
    End Sub


    ''' <summary>
    ''' Reads one byte at a time until a CR, which is not returned. A failed or empty read, such as
    ''' a timeout, drops the partial text and returns "". How long each byte may take depends on the
    ''' timeouts last set by OpenPort, pauseRX or resumeRX.
    ''' </summary>
    Public Overrides Function readLine() As String
        Dim ftRead_byte As Byte
        Dim retStr As String
        Dim ftBytes_read As Integer
        Dim cc As String = " "
        Dim parseDone As Boolean
        retStr = ""

        ' Closing this gate keeps the background thread from reading the reply as a frame header.
        _btAutoEvent2.Reset()
        parseDone = False
        While Not (parseDone)
            D2XX_Unit_NET.FT_Status = D2XX_Unit_NET.FT_Read_Bytes(D2XX_Unit_NET.FT_Handle, ftRead_byte, 1, ftBytes_read)
            ' Converted before the status check; on a failed read the value is never used.
            cc = Chr(ftRead_byte)
            If (D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK) Or (ftBytes_read <> 1) Then
                retStr = ""
                parseDone = True
                Exit While
            End If
            If cc = vbCr Then
                parseDone = True
            Else
                retStr = retStr & cc
            End If
        End While
        _btAutoEvent2.Set()
        Return retStr
    End Function

    ''' <summary>
    ''' comBuffer is filled from index 0 and must hold at least bytesNr bytes; the result is True
    ''' only when the status is OK and exactly bytesNr bytes arrived.
    ''' </summary>
    Public Overrides Function readBytes(ByVal bytesNr As Integer, ByVal comBuffer() As Byte) As Boolean
        Dim ftReadBytes As Integer

        _btAutoEvent2.Reset()
        D2XX_Unit_NET.FT_Status = D2XX_Unit_NET.FT_Read_Bytes(D2XX_Unit_NET.FT_Handle, comBuffer(0), bytesNr, ftReadBytes)
        If (D2XX_Unit_NET.FT_Status = D2XX_Unit_NET.FT_OK) And (ftReadBytes = bytesNr) Then
            ' check whether the requested nr of bytes is received
            _btAutoEvent2.Set()
            Return True
        Else
            bytesNr = ftReadBytes
            _btAutoEvent2.Set()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Raises the timeouts to 3000 ms, opens the pause gate for the background thread and starts
    ''' the watchdog.
    ''' </summary>
    Public Overrides Sub resumeRX()

        logMsg(MessageType.Info, "D2X: set Read/Write Timeout to: " + (3000).ToString + ".")
        my_Status = D2XX_Unit_NET.FT_SetTimeouts(D2XX_Unit_NET.FT_Handle, 3000, 3000)
        If (my_Status = D2XX_Unit_NET.FT_OK) Then
            logMsg(MessageType.Info, "D2X: set Read/Write Timeout to: " + (3000).ToString + ".")
        Else
            logMsg(MessageType.Warning, "D2X: set Read/Write Timeout FAILED status [" + my_Status.ToString + "].")
        End If

        _btAutoEvent.Set()
        tmrTimer.Start()
        logMsg(MessageType.Info, "D2X: resume background RX [" + _bt.Name + "].")
    End Sub

    Public Overrides Sub pauseRX()
        logMsg(MessageType.Info, "D2X: pause background RX [" + _bt.Name + "].")
        ' The gate is closed before timeouts drop back to 500 ms, so the reader stops at its next
        ' wait; the watchdog stops with it and starts again on resume.
        _btAutoEvent.Reset()
        tmrTimer.Stop()

        my_Status = D2XX_Unit_NET.FT_SetTimeouts(D2XX_Unit_NET.FT_Handle, 500, 500)
        If (my_Status = D2XX_Unit_NET.FT_OK) Then
            logMsg(MessageType.Info, "D2X: set Read/Write Timeout to: " + (500).ToString + ".")
        Else
            logMsg(MessageType.Warning, "D2X: set Read/Write Timeout FAILED status [" + my_Status.ToString + "].")
        End If

    End Sub

    Private Function BackgroundProcess() As Boolean
        Dim bytesNr As Integer
        Dim Read_Buffer() As Byte
        Dim Read_Buffer2() As Byte
        Dim Bytes_Read As Integer
        Dim bufferSize As Integer

        bufferSize = 8192

        ' While treats any nonzero count as True; the error branches set bytesNr to 1 so the loop
        ' keeps running.
        bytesNr = 6  ' sync with the entry
        While (bytesNr)
            Dim str As String
            Try
                ' The read gate is waited on before the pause gate, so a running readLine or
                ' readBytes finishes first.
                _btAutoEvent2.WaitOne()
                _btAutoEvent.WaitOne()
                ' Wait for 5 bytes
                ReDim Read_Buffer(6)
                Array.Clear(Read_Buffer, 0, Read_Buffer.Length)

                ' The watchdog runs only while the header is awaited and stops once 5 bytes are
                ' queued.
                tmrTimer.Start()
                Do
                    D2XX_Unit_NET.FT_Status = D2XX_Unit_NET.FT_GetQueueStatus(D2XX_Unit_NET.FT_Handle, bytesNr)
                    If (D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK) Then
                        bytesNr = 0
                        ' A closed or failed handle is waited on at the pause gate, not polled.
                        _btAutoEvent.WaitOne()
                    End If
                    ' A reply that readLine or readBytes waits for is left to them.
                Loop Until bytesNr >= 5 AndAlso _btAutoEvent2.WaitOne(0)
                tmrTimer.Stop()
                retry = 0

                D2XX_Unit_NET.FT_Status = Read_Data_Bytes(Read_Buffer, 5, Bytes_Read)
                If (D2XX_Unit_NET.FT_Status = D2XX_Unit_NET.FT_OK) And (Bytes_Read = 5) Then
                    If Read_Buffer(0) = 58 Then
                        ' character ":" first?
                        bytesNr = (Read_Buffer(2) + (Read_Buffer(3) * &H100)) * 2
                        ' After a single-line frame the pause gate is reset, so the thread waits
                        ' for the next resumeRX.
                        If (bytesNr = 0) And (Read_Buffer(4) = &HD) Then
                            ' this is an HID data with only one line "Y: 123<CR>"
                            ProcessingEventHex(Me, Read_Buffer)
                            _btAutoEvent.Reset()
                            bytesNr = 1
                        Else
                            ' The oversized payload is read off the queue; only Read_Buffer.Length
                            ' - 5 = 2 bytes fit after the header, which is enough text for the ACK
                            ' and NAK check.
                            If bytesNr > bufferSize Then
                                ' too big data for the HID buffer, clean the port receive buffer and try to resync
                                Dim discard_Buffer(bytesNr - 1) As Byte
                                D2XX_Unit_NET.FT_Status = D2XX_Unit_NET.FT_Read_Bytes(D2XX_Unit_NET.FT_Handle, discard_Buffer(0), bytesNr, Bytes_Read)
                                Array.Copy(discard_Buffer, 0, Read_Buffer, 5, Math.Max(0, Math.Min(Math.Min(Bytes_Read, bytesNr), Read_Buffer.Length - 5)))
                                logMsg(MessageType.Error, "D2X: ERROR buffer size:" + bytesNr.ToString + ".")

                                ' check for an "ACK" response
                                str = System.Text.Encoding.ASCII.GetString(Read_Buffer)
                                ' InStr gives a position or 0, so the Or is nonzero when either
                                ' reply text is present.
                                If InStr(str, "ACK") Or InStr(str, "NAK") Then
                                    logMsg(MessageType.Error, "D2X: ERROR buffer size: ignored [" + str + "].")
                                Else
                                    resync()
                                End If

                                bytesNr = 1
                            Else
                                ' wait for the rest of data
                                ReDim Preserve Read_Buffer(bytesNr + 4)
                                ReDim Preserve Read_Buffer2(bytesNr)

                                tmrTimer.Start()
                                ' Spins until the whole payload is queued or the driver reports an
                                ' error; the restarted watchdog sends CMD_SYNC if it stalls.
                                Do
                                    D2XX_Unit_NET.FT_Status = D2XX_Unit_NET.FT_GetQueueStatus(D2XX_Unit_NET.FT_Handle, Bytes_Read)
                                Loop Until Bytes_Read >= bytesNr Or D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK
                                tmrTimer.Stop()

                                D2XX_Unit_NET.FT_Status = Read_Data_Bytes(Read_Buffer2, bytesNr, Bytes_Read)
                                ' Copy the read data to the reply buffer at the right position
                                Array.Copy(Read_Buffer2, 0, Read_Buffer, 5, bytesNr)
                                If (D2XX_Unit_NET.FT_Status = D2XX_Unit_NET.FT_OK) Then
                                    ' The last element is the byte just after the payload and must
                                    ' be CR for the frame to be passed on.
                                    If Read_Buffer(Read_Buffer.GetLength(0) - 1) = &HD Then
                                        ProcessingEventHex(Me, Read_Buffer)
                                    Else
                                        logMsg(MessageType.Error, "D2X: ERROR missed CR.")
                                        resync()
                                        bytesNr = 1
                                    End If
                                Else
                                    logMsg(MessageType.Error, "D2X: ERROR status:" + D2XX_Unit_NET.FT_Status.ToString + " bytes expected:" + bytesNr.ToString + " received:" + Bytes_Read.ToString + ".")
                                    resync()
                                    bytesNr = 1
                                End If
                            End If
                        End If
                    Else
                        ' no ":" and lost data, reset the buffers
                        logMsg(MessageType.Error, "D2X: ERROR ':' not found status:" + D2XX_Unit_NET.FT_Status.ToString + " bytes received:" + Bytes_Read.ToString)
                        ' Without a leading ':' the frame boundary is lost, so the rest of the RX
                        ' queue is purged and the next header is awaited.
                        resync()
                        bytesNr = 1
                    End If
                End If
            Catch ex As Exception
                ' Exceptions are logged and the loop goes on with the next header.
                logMsg(MessageType.Error, "D2X: background RX error [" + ex.Message + "].")
                bytesNr = 1
            End Try
        End While

        ' Reached only if bytesNr is 0 at the end of an iteration.
        tmrTimer.Stop()
        logMsg(MessageType.Error, "D2X: unexpected ERROR bp [" + _bt.Name + "] terminated.")
        Return True

    End Function

    Private Sub resync()
        ' Only the RX queue is purged. Pending TX data is kept.
        D2XX_Unit_NET.FT_Status = D2XX_Unit_NET.FT_Purge(D2XX_Unit_NET.FT_Handle, D2XX_Unit_NET.FT_PURGE_RX)
        logMsg(MessageType.Info, "D2X: Resync purge RX buffer." + D2XX_Unit_NET.FT_Status.ToString)
    End Sub

    Public Overrides Sub ProcessingEventHex(ByVal sender As Object, ByVal bufferRX() As Byte)
        ' Forwards the complete frame, header included, to the base class event.
        MyBase.OnProcessingEventHex(sender, bufferRX)
    End Sub
    Public Overrides Sub ProcessingConnectionLost(ByVal sender As Object, ByVal status As String)
        MyBase.OnProcessingConnectionLost(sender, status)
    End Sub

    ''' <summary>
    ''' Writes into the caller's array from index 0 under lockRead and returns the driver status,
    ''' which is also left in FT_Status.
    ''' </summary>
    Private Function Read_Data_Bytes(ByVal In_Buffer() As Byte, ByVal Read_Count As Integer, ByRef Read_result As Integer) As Integer
        Dim Read_temp As Integer

        SyncLock lockRead
            D2XX_Unit_NET.FT_Status = D2XX_Unit_NET.FT_Read_Bytes(D2XX_Unit_NET.FT_Handle, In_Buffer(0), Read_Count, Read_result)
            Read_temp = D2XX_Unit_NET.FT_Status
        End SyncLock

        Return Read_temp
    End Function

    Private Sub tmrTimer_Elapsed()

        ' Stopped first so no further expiry fires while CMD_SYNC is being written.
        tmrTimer.Stop()

        Try
            ' Prompts the device after 3 s of silence.
            WriteData(CMD_SYNC)
        Catch ex As Exception
            ' A throwing write shuts down the same way as running out of retries but reports a
            ' different status string.
            logMsg(MessageType.Error, "D2X: background RX timer, error: " + ex.Message)
            pauseRX()
            ClosePort()

            ProcessingConnectionLost(Me, "1a")
            logTitle("D2X: connection lost.")
            Return
        End Try


        retry = retry + 1

        ' Since the test is greater-than, CMD_SYNC is sent RETRY_MAX + 1 times before the port is
        ' closed and the connection reported lost.
        If retry > RETRY_MAX Then
            logMsg(MessageType.Warning, "D2X: background RX timer retry ERROR, STOP timer.")
            pauseRX()
            ClosePort()

            ProcessingConnectionLost(Me, "1b")
            logTitle("D2X: connection lost.")
            Return
        End If

        logMsg(MessageType.Warning, "D2X: background RX timer retry " + retry.ToString + ", sent CMD_SYNC.")

        ' Restarted for the next expiry; only the background thread clears retry, when a header
        ' arrives.
        tmrTimer.Start()

    End Sub
End Class
