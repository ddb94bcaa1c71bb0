' Stand-in for D2XX_Unit_NET, the Visual Basic wrapper of FTDI's D2XX direct driver (FTD2XX.DLL),
' which does not exist here. It keeps only what SerialD2XX and frmConnect call, with the same
' signatures, and does the work on real serial lines through System.IO.Ports.SerialPort.
' The devices it lists are the lines named by the environment variable SWM_D2XX_LINES, written
' "SERIAL=path;SERIAL=path" (e.g. "SWM00001=/work/main/run/D2XX0"), each known by its serial number.
Imports System.IO.Ports
Imports System.Runtime.CompilerServices

Public Module D2XX_Unit_NET

    ' Status codes returned by every call.
    Public Const FT_OK As Integer = 0
    Public Const FT_INVALID_HANDLE As Integer = 1
    Public Const FT_DEVICE_NOT_FOUND As Integer = 2
    Public Const FT_DEVICE_NOT_OPENED As Integer = 3
    Public Const FT_IO_ERROR As Integer = 4
    Public Const FT_INVALID_PARAMETER As Integer = 6

    ' Flags used by the callers.
    Public Const FT_OPEN_BY_SERIAL_NUMBER As Integer = 1
    Public Const FT_PURGE_RX As Integer = 1
    Public Const FT_PURGE_TX As Integer = 2

    Public FT_Status As Integer
    Public FT_Handle As Integer
    Public FT_Serial_Number As String

    ' Open lines by handle. Handles start at 1, so 0 (the callers' initial value) is never valid.
    Private openLines As New Dictionary(Of Integer, SerialPort)
    Private nextHandle As Integer = 1

    ' The entries of SWM_D2XX_LINES, each "SERIAL=path".
    Private Function Units() As String()
        Dim value As String = Environment.GetEnvironmentVariable("SWM_D2XX_LINES")
        If value Is Nothing Then Return New String() {}
        Return value.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(u) InStr(u, "=") > 1).ToArray()
    End Function

    Private Function Line(ByVal handle As Integer) As SerialPort
        SyncLock openLines
            If openLines.ContainsKey(handle) Then Return openLines(handle)
        End SyncLock
        Return Nothing
    End Function

    Private Sub SetByte(ByRef target As Byte, ByVal value As Byte)
        target = value
    End Sub

    ' Runs work on the line behind Handle: FT_INVALID_HANDLE without one, FT_IO_ERROR when the
    ' port refuses it.
    Private Function OnLine(ByVal Handle As Integer, ByVal work As Action(Of SerialPort)) As Integer
        Dim port As SerialPort = Line(Handle)
        If port Is Nothing Then Return FT_INVALID_HANDLE
        Try
            work(port)
        Catch ex As Exception
            Return FT_IO_ERROR
        End Try
        Return FT_OK
    End Function

    Public Function FT_GetLibraryVersion(ByRef lpdwVersion As Integer) As Integer
        lpdwVersion = 0
        Return FT_OK
    End Function

    Public Function FT_GetNumberOfDevices(ByRef NumDevs As Integer, ByVal unused As String, ByVal Flags As Integer) As Integer
        NumDevs = Units().Length
        Return FT_OK
    End Function

    ''' <summary>Gives device Index's serial number, ended with Chr(0).</summary>
    Public Function FT_GetDeviceString(ByVal Index As Integer, ByRef Buffer As String, ByVal Flags As Integer) As Integer
        Dim lines() As String = Units()
        If Index < 0 Or Index >= lines.Length Then Return FT_DEVICE_NOT_FOUND
        Buffer = Left(lines(Index), InStr(lines(Index), "=") - 1) & Chr(0)
        Return FT_OK
    End Function

    ''' <summary>Opens the line whose serial number is SerialNumber (Flags must be 1, by serial number).</summary>
    Public Function FT_OpenByDescription(ByVal SerialNumber As String, ByVal Flags As Integer, ByRef Handle As Integer) As Integer
        If Flags <> FT_OPEN_BY_SERIAL_NUMBER Then Return FT_INVALID_PARAMETER

        For Each unit As String In Units()
            If Left(unit, InStr(unit, "=") - 1) = SerialNumber Then
                Dim port As New SerialPort(Mid(unit, InStr(unit, "=") + 1), 115200, Parity.None, 8, StopBits.One)
                SyncLock openLines
                    ' Like the driver, a device already open cannot be opened again.
                    For Each p As SerialPort In openLines.Values
                        If p.PortName = port.PortName Then Return FT_DEVICE_NOT_OPENED
                    Next
                    Try
                        port.Open()
                    Catch ex As Exception
                        Return FT_DEVICE_NOT_OPENED
                    End Try
                    Handle = nextHandle
                    nextHandle = nextHandle + 1
                    openLines.Add(Handle, port)
                End SyncLock
                Return FT_OK
            End If
        Next
        Return FT_DEVICE_NOT_FOUND
    End Function

    ''' <summary>Timeouts in ms.</summary>
    Public Function FT_SetTimeouts(ByVal Handle As Integer, ByVal ReadTimeout As Integer, ByVal WriteTimeout As Integer) As Integer
        Dim port As SerialPort = Line(Handle)
        If port Is Nothing Then Return FT_INVALID_HANDLE
        port.ReadTimeout = ReadTimeout
        port.WriteTimeout = WriteTimeout
        Return FT_OK
    End Function

    Public Function FT_SetBaudRate(ByVal Handle As Integer, ByVal BaudRate As Integer) As Integer
        Return OnLine(Handle, Sub(port) port.BaudRate = BaudRate)
    End Function

    ''' <summary>WordLength 7 or 8; StopBits 0 = one, 2 = two; Parity 0-4 = none, odd, even, mark, space.</summary>
    Public Function FT_SetDataCharacteristics(ByVal Handle As Integer, ByVal WordLength As Byte, ByVal StopBits As Byte, ByVal Parity As Byte) As Integer
        Return OnLine(Handle, Sub(port)
                                  port.DataBits = WordLength
                                  port.StopBits = If(StopBits = 2, IO.Ports.StopBits.Two, IO.Ports.StopBits.One)
                                  port.Parity = CType(Parity, IO.Ports.Parity)
                              End Sub)
    End Function

    ''' <summary>FlowControl 0 = none, &amp;H100 = RTS/CTS, &amp;H400 = XON/XOFF.</summary>
    Public Function FT_SetFlowControl(ByVal Handle As Integer, ByVal FlowControl As Integer, ByVal Xon As Byte, ByVal Xoff As Byte) As Integer
        Return OnLine(Handle, Sub(port)
                                  Select Case FlowControl
                                      Case &H100
                                          port.Handshake = Handshake.RequestToSend
                                      Case &H400
                                          port.Handshake = Handshake.XOnXOff
                                      Case Else
                                          port.Handshake = Handshake.None
                                  End Select
                              End Sub)
    End Function

    ''' <summary>Mask 1 purges RX, 2 purges TX, 3 both.</summary>
    Public Function FT_Purge(ByVal Handle As Integer, ByVal Mask As Integer) As Integer
        Return OnLine(Handle, Sub(port)
                                  If (Mask And FT_PURGE_RX) <> 0 Then port.DiscardInBuffer()
                                  If (Mask And FT_PURGE_TX) <> 0 Then port.DiscardOutBuffer()
                              End Sub)
    End Function

    ''' <summary>
    ''' Reads Read_Count bytes into Buffer and the elements after it, as the native call fills the
    ''' caller's array from its first element. On timeout it returns FT_OK with fewer bytes.
    ''' </summary>
    Public Function FT_Read_Bytes(ByVal Handle As Integer, ByRef Buffer As Byte, ByVal Read_Count As Integer, ByRef Bytes_Returned As Integer) As Integer
        Dim port As SerialPort = Line(Handle)
        Dim data(Math.Max(Read_Count, 1) - 1) As Byte
        Dim got As Integer = 0
        Dim clock As Stopwatch = Stopwatch.StartNew()

        Bytes_Returned = 0
        If port Is Nothing Then Return FT_INVALID_HANDLE
        Try
            Do While got < Read_Count
                If port.BytesToRead > 0 Then
                    got = got + port.Read(data, got, Math.Min(Read_Count - got, port.BytesToRead))
                ElseIf port.ReadTimeout >= 0 And clock.ElapsedMilliseconds >= port.ReadTimeout Then
                    Exit Do
                Else
                    Threading.Thread.Sleep(1)
                End If
            Loop
        Catch ex As Exception
            Return FT_IO_ERROR
        End Try

        For i As Integer = 0 To got - 1
            SetByte(Unsafe.Add(Buffer, i), data(i))
        Next
        Bytes_Returned = got
        Return FT_OK
    End Function

    ''' <summary>Writes the first Write_Count characters of Buffer, one byte each.</summary>
    Public Function FT_Write_String(ByVal Handle As Integer, ByVal Buffer As String, ByVal Write_Count As Integer, ByRef Bytes_Written As Integer) As Integer
        Dim port As SerialPort = Line(Handle)
        Bytes_Written = 0
        If port Is Nothing Then Return FT_INVALID_HANDLE
        Try
            Dim data() As Byte = Text.Encoding.GetEncoding(28591).GetBytes(Left(Buffer, Write_Count))
            port.Write(data, 0, data.Length)
            Bytes_Written = data.Length
        Catch ex As Exception
            Return FT_IO_ERROR
        End Try
        Return FT_OK
    End Function

    ''' <summary>Gives how many received bytes wait to be read.</summary>
    Public Function FT_GetQueueStatus(ByVal Handle As Integer, ByRef RxBytes As Integer) As Integer
        Dim port As SerialPort = Line(Handle)
        If port Is Nothing Then Return FT_INVALID_HANDLE
        Try
            RxBytes = port.BytesToRead
        Catch ex As Exception
            Return FT_IO_ERROR
        End Try
        Return FT_OK
    End Function

    Public Function FT_Close(ByVal Handle As Integer) As Integer
        Dim port As SerialPort = Line(Handle)
        If port Is Nothing Then Return FT_INVALID_HANDLE
        SyncLock openLines
            openLines.Remove(Handle)
        End SyncLock
        Try
            port.Close()
        Catch ex As Exception
            Return FT_IO_ERROR
        End Try
        Return FT_OK
    End Function

End Module
