Imports System
Imports System.IO
Imports System.Text
Imports System.Timers
Imports System.Windows.Forms
Imports System.Reflection
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class SerialHID
    Inherits SerialBaseClass

#Region "Declarations"
    Private MyHid As New Hid
    Private MyDeviceManagement As New HidDeviceManagement
    ''' <summary>
    ''' Each SerialHID has its own timers, with the handlers attached in its constructor.
    ''' </summary>
    Private tmrReadTimeout As System.Timers.Timer
    Private tmrContinuousDataCollect As System.Timers.Timer

    '   Boolean values that represent true (1) or false (0).
    Private success As Boolean = False
    Private transferInProgress As Boolean = False
    Private deviceNotificationHandle As IntPtr
    Private exclusiveAccess As Boolean

    '   FileStream objects read and write to the device.
    Private fileStreamdevicedata As FileStream

    '   UseControlTransfersOnly is true if the user has chosen to use get and set feature reports instead of 
    '   writing and reading input reports.
    Private hidHandle As SafeFileHandle
    Private hidUsage As String
    Private myDeviceDetected As Boolean = False
    Private myDevicePathName As String
    Private writeHandle As SafeFileHandle
    Private UseControlTransfersOnly As Boolean = False

    '   The asynchronous callback function must run on the same thread as the form.
    Private currentAsyncResult As IAsyncResult

    '   Define class variables storing the values from the current
    '   communications parameters shown in the top area of the user interface
    Private _baudRate As String = String.Empty
    Private _parity As String = String.Empty
    Private _stopBits As String = String.Empty
    Private _dataBits As String = String.Empty
    Private _portName As String = String.Empty
    Private _transType As TransmissionType
    Private Const MODULE_NAME As String = "SerialHID"

    '   Buffers for data:
    Dim comBuffer() As Byte = Nothing
    Dim comBufferRx() As Byte = Nothing
    Private bytesNr As Integer
#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()
        ' Defaults.
        _baudRate = "115200"
        _parity = "None"
        _stopBits = "One"
        _dataBits = "8"
        _portName = "HID"
        _transType = TransmissionType.Text

        '   Initialized timer for reading HID buffer.
        tmrContinuousDataCollect = New System.Timers.Timer(100)   'time in [mS].
        tmrContinuousDataCollect.Stop()
        AddHandler tmrContinuousDataCollect.Elapsed, AddressOf OnDataCollect

        '   The user can choose how long until timeout [mS].
        tmrReadTimeout = New System.Timers.Timer(5000)
        tmrReadTimeout.Stop()
        ' Elapsed runs on a thread-pool thread and only logs.
        AddHandler tmrReadTimeout.Elapsed, AddressOf OnReadTimeout

    End Sub
#End Region

#Region "Private Functions"
    '---------------------------------------------------------------------------------
    Private Sub GetInputReportBufferSize()
        '   Retrieves the number of input buffers for a top level collection.

        Dim numberOfInputBuffers As Integer

        Try

            '   Get the number of input buffers.
            MyHid.GetNumberOfInputBuffers(hidHandle, numberOfInputBuffers)

        Catch ex As Exception
            CommonFunctions.DisplayException(MODULE_NAME, MethodBase.GetCurrentMethod().Name, ex)
            Throw
        End Try

    End Sub
    '---------------------------------------------------------------------------------
    Private Function SendOutputReports(ByVal outputReportBuffer() As Byte) As Boolean
        '   Attempt to send an Output report to the device.

        Dim reportBuffer() As Byte = Nothing

        '   Copy the message after the report ID byte.
        Array.Resize(reportBuffer, CInt(MyHid.Capabilities.OutputReportByteLength))
        ' Copies the message to index 1 so reportBuffer(0), zero after Array.Resize, is the report
        ' ID. The message may be at most OutputReportByteLength - 1 bytes; a longer one makes
        ' BlockCopy throw before the Try, so the exception reaches the caller. Example: a 9-byte
        ' report carries up to 8 message bytes.
        Buffer.BlockCopy(outputReportBuffer, 0, reportBuffer, 1, outputReportBuffer.Count)
        outputReportBuffer(0) = 0

        '   Start the timer that causes a timeout if the wait period elapses.
        tmrReadTimeout.Start()

        Try
            ' success is a class field that callers such as OnDataCollect read after this returns;
            ' each path here leaves it set.
            success = False

            '   Don't attempt to send an Output report if the handle is invalid
            '   (which may mean the device is not present, or is being accessed by
            '   another application that has exclusive access).
            If Not (hidHandle.IsInvalid) Then

                '   Don't attempt to send an Output report if the device doesn't have an
                '   Output report.

                If (MyHid.Capabilities.OutputReportByteLength > 0) Then

                    '   Set the buffer size to equal the number of bytes in an Output report.
                    Array.Resize(reportBuffer, CInt(MyHid.Capabilities.OutputReportByteLength))

                    If UseControlTransfersOnly Then

                        '   Write an Output report using control transfers.

                        '   The host will use an interrupt OUT pipe if one is present.
                        success = MyHid.SendOutputReportViaControlTransfer(hidHandle, reportBuffer)

                    Else
                        '   Write an Output report using interrupt transfers

                        If (fileStreamdevicedata.CanWrite) Then

                            '   If the application has exclusive access to the device
                            '   (as would be the case with a keyboard or mouse),
                            '   then writing to the device may cause an error or may take a long time.

                            fileStreamdevicedata.Write(reportBuffer, 0, reportBuffer.Length)
                            ' Write failures arrive as exceptions and are handled by the Catch, so
                            ' reaching here means the report was written.
                            success = True
                        End If

                    End If

                    If Not success Then
                        ' Closing clears myDeviceDetected, which lets the next
                        ' DBT_DEVNODES_CHANGED notice start FindTheHid again.
                        CloseCommunications()
                        Log.logMsg(MessageType.Error, "HID: SWM unit failed to send command.")
                    End If
                Else
                    '   Don't attempt to write if the device doesn't have an Output report.
                    Log.logMsg(MessageType.Error, "HID: doesn't have an Output report.")
                End If

            End If

        Catch ex As Exception
            ProcessingConnectionLost(Me, "HID writing device removed")
            success = False
        End Try
        ' The timeout handler only logs; it does not cancel a blocked Write. The timer is stopped
        ' here on every path through the Try.
        tmrReadTimeout.Stop()

        Return success
    End Function

    '---------------------------------------------------------------------------------
    Private Function ReadInputReports(ByVal async As Boolean) As Array
        '   for synchronous (blocking) reads: Attempt to read an Input report from the device.
        '   for asynchronous reads: Sets up and begins the asynchronous read.

        '   Buffer for the Input report; for asynchronous reads it is passed
        '   to the callback function as its state.
        Dim reportBuffer() As Byte = Nothing

        Try
            success = False

            If Not (hidHandle.IsInvalid) Then
                success = False
                If (MyHid.Capabilities.InputReportByteLength > 0) Then

                    ' The length includes the report ID byte, so data starts at index 1.
                    Array.Resize(reportBuffer, CInt(MyHid.Capabilities.InputReportByteLength))

                    If (UseControlTransfersOnly) Then

                        '   Read an Input report using control transfers.

                        '   The host will use an interrupt IN pipe if one is present.
                        success = MyHid.GetInputReportViaControlTransfer(hidHandle, reportBuffer)

                    Else

                        '   Read an Input report using interrupt or bulk transfers.

                        Dim async_File As IAsyncResult = Nothing
                        ' The synchronous path clears this after Read; the asynchronous path
                        ' leaves it True until GetInputReportData runs.
                        transferInProgress = True

                        '   Start the timer that causes a timeout if the wait period elapses.
                        tmrReadTimeout.Start()

                        If (fileStreamdevicedata.CanRead) Then

                            If (async) Then

                                '   Do an asynchronous read.

                                '   If the device doesn't support asynchronous reads,
                                '   BeginRead might read synchronously. 

                                '   On completion, a callback function passes the input report to the main form:
                                currentAsyncResult = fileStreamdevicedata.BeginRead(reportBuffer, 0, reportBuffer.Length, AddressOf GetInputReportData, reportBuffer)
                            Else

                                '   Do a synchronous read; it waits no longer than the timeout timer.

                                Dim readResult As IAsyncResult = fileStreamdevicedata.BeginRead(reportBuffer, 0, reportBuffer.Length, Nothing, Nothing)
                                If Not readResult.AsyncWaitHandle.WaitOne(CInt(tmrReadTimeout.Interval)) Then
                                    ' Closed, so the read left waiting holds up no later transfer.
                                    CloseCommunications()
                                    Throw New TimeoutException("HID: no input report.")
                                End If
                                fileStreamdevicedata.EndRead(readResult)
                                transferInProgress = False
                            End If
                            success = True

                        End If
                        tmrReadTimeout.Stop()
                    End If

                    If Not (success) Then

                        '   The read failed.
                        Log.logMsg(MessageType.Error, "HID: failed to read.")
                    End If

                End If
            End If

        Catch ex As Exception
            ProcessingConnectionLost(Me, "HID reading device removed")
            success = False
        End Try
        tmrReadTimeout.Stop()
        ' Nothing when the handle is invalid or the device has no Input report. For an
        ' asynchronous read the buffer is returned before it is filled; the data arrives in
        ' GetInputReportData.
        Return reportBuffer
    End Function

    '---------------------------------------------------------------------------------
    Private Sub GetInputReportData(ByVal ar As IAsyncResult)
        '   Retrieves data from an input report.
        '   The Class for the window is frmMain.
        '   When the read completes, this method runs and the control
        '   automatically makes the framework call this function.


        Dim bytesRead As Int32
        Dim element As Integer
        Dim reportByteArray() As Byte = Nothing
        Dim reportRecd As String
        Dim reportData As String

        Try

            '   The state of ar holds the buffer passed to BeginRead.

            reportByteArray = CType(ar.AsyncState, Byte())

            '   The file system might cause the event object to be signalled even if the read hasn't finished.
            '   Therefore, we need to check whether the read has actually completed.

            If Not ar Is currentAsyncResult = False Then

                '   Retrieves data from an Input report.
                fileStreamdevicedata.EndRead(ar)

                '   Stop the timer.
                tmrReadTimeout.Stop()

                '   Show if the result parameter indicates the read completed successfully.

                If (ar.IsCompleted) Then
                    '   Display the report data in the form's text box.
                    reportData = ""
                    ' Starts at 1 because index 0 is the report ID, shown separately. Example: {0,
                    ' &H3A, &H0D} displays ID [00] and Data [3A 0D ].
                    For element = 1 To UBound(reportByteArray)
                        reportRecd = String.Format("{0:X2} ", reportByteArray(element))
                        reportData = reportData + reportRecd
                    Next
                    frmMain.MyMarshalToForm("AddItemToListBox", "Input Report ID: [" & String.Format("{0:X2} ", reportByteArray(0)) & "] Data: [" & reportData & "]")
                    frmMain.MyMarshalToForm("TextBoxSelectionStart", "")
                Else
                    frmMain.MyMarshalToForm("AddItemToListBox", "The attempt to read an Input report has failed.")
                End If

            End If

            frmMain.MyMarshalToForm("ScrollToBottomOfListBox", "")
            frmMain.MyMarshalToForm("EnableCmdOnce", "")
            ' Cleared after every completed callback, letting OnDataCollect poll again.
            transferInProgress = False

        Catch ex As Exception

            CommonFunctions.DisplayException(MODULE_NAME, MethodBase.GetCurrentMethod().Name, ex)
            Throw
        End Try

    End Sub

    '---------------------------------------------------------------------------------
    Private Sub CloseCommunications()
        '   Close open handles to the device.

        If (fileStreamdevicedata IsNot Nothing) Then

            fileStreamdevicedata.Close()
        End If

        If (hidHandle IsNot Nothing) Then

            If (Not hidHandle.IsInvalid) Then

                hidHandle.Close()

            End If

        End If

        ' A cleared flag re-enables the automatic search in OnDeviceChange.
        myDeviceDetected = False
        Log.logMsg(MessageType.Error, "HID: communications closed.")

    End Sub

    '---------------------------------------------------------------------------------
    Public Sub OnDeviceChange(ByVal m As Message)
        '   A device has been attached or removed.

        Try

            If (m.WParam.ToInt32() = &H8000) Then     ' DBT_DEVICEARRIVAL

                ' Arrival only logs; opening happens through FindTheHid in the
                ' DBT_DEVNODES_CHANGED branch while myDeviceDetected is False.
                If (MyDeviceManagement.DeviceNameMatch(m, myDevicePathName)) Then
                    Log.logMsg(MessageType.Info, "HID: SWM unit board detected.")
                End If

            ElseIf (m.WParam.ToInt32() = &H8004) Then     ' DBT_DEVICEREMOVECOMPLETE
                If (MyDeviceManagement.DeviceNameMatch(m, myDevicePathName)) Then
                    Log.logMsg(MessageType.Info, "HID: SWM unit board removed.")
                    ' Removal only clears the flag; handles stay open until CloseCommunications.
                    myDeviceDetected = False
                End If

            ElseIf (m.WParam.ToInt32() = &H7) And (myDeviceDetected = False) Then     ' DBT_DEVNODES_CHANGED
                '   A device has been added or removed and ours hasn't been detected,
                '   so assume this is a device arrival.
                Log.logMsg(MessageType.Info, "HID: SWM unit board searching...")
                ' Runs only while undetected, so node changes with the unit present start no
                ' search.
                FindTheHid()
            End If


        Catch ex As Exception

            CommonFunctions.DisplayException(MODULE_NAME, MethodBase.GetCurrentMethod().Name, ex)
            Throw
        End Try
    End Sub
    '---------------------------------------------------------------------------------
    Private Function BufferToMsg(ByVal buffer() As Byte) As String
        '   Transforms the data received from the device into a string.
        '   Looks for CR to determine message end. 

        Dim utf8 As UTF8Encoding
        Dim retval() As Byte = New Byte(0) {0}
        Dim i As Int16 = 1  ' int 0 contains report ID
        Try
            While True
                If buffer(i) = 13 Then  ' end of message
                    Exit While
                End If
                i += 1
            End While
        Catch
            Debug.Print("BufferToMsg():" + Err.Description)
        End Try
        ' i ends on the CR index, so i - 1 bytes lie between the report ID and the CR. Example:
        ' {0, &H4F, &H4B, 13} stops at i = 3 and yields the 2 bytes "OK". Without a CR the index
        ' runs off the end, the exception is swallowed, and every byte after the report ID,
        ' trailing padding included, is decoded.
        Array.Resize(retval, i - 1)
        ' A Nothing buffer gets past the loop but makes BlockCopy throw to the caller, since this
        ' is outside the Try.
        System.Buffer.BlockCopy(buffer, 1, retval, 0, i - 1)
        utf8 = New UTF8Encoding
        BufferToMsg = utf8.GetString(retval)
    End Function
#End Region

#Region "Public Interface"
    '---------------------------------------------------------------------------------
    Public Overrides Property BaudRate() As String
        '   The following methods allow calling classes to access 
        '   and set the com port parameters.
        '   BaudRate.

        Get
            Return _baudRate
        End Get
        Set(ByVal Value As String)
            _baudRate = Value
        End Set
    End Property
    '---------------------------------------------------------------------------------
    Public Overrides Property Parity() As String
        '   The following methods allow calling classes to access 
        '   Parity.
        Get
            Return _parity
        End Get
        Set(ByVal Value As String)
            _parity = Value
        End Set
    End Property
    '---------------------------------------------------------------------------------
    Public Overrides Property StopBits() As String
        '   The following methods allow calling classes to access 
        '   StopBits.
        Get
            Return _stopBits
        End Get
        Set(ByVal Value As String)
            _stopBits = Value
        End Set
    End Property
    '---------------------------------------------------------------------------------
    Public Overrides Property DataBits() As String
        '   The following methods allow calling classes to access 
        '   DataBits.
        Get
            Return _dataBits
        End Get
        Set(ByVal Value As String)
            _dataBits = Value
        End Set
    End Property
    '---------------------------------------------------------------------------------
    Public Overrides Property PortName() As String
        '   The following methods allow calling classes to access 
        '   PortName.
        Get
            Return _portName
        End Get
        Set(ByVal Value As String)
        End Set
    End Property
    '---------------------------------------------------------------------------------
    Public Overrides Property CurrentTransmissionType() As TransmissionType
        '   The following methods allow calling classes to access 
        '   The type of transmission: HEX or TEXT.
        Get
            Return _transType
        End Get
        Set(ByVal Value As TransmissionType)
            _transType = Value
        End Set
    End Property
    '---------------------------------------------------------------------------------
    Public Overrides Function OpenPort() As Boolean
        Return False
    End Function

    '---------------------------------------------------------------------------------
    Public Overrides Function FindTheHid() As Boolean
        '   Uses a series of API calls to locate a HID-class device.
        '   
        Dim deviceFound As Boolean
        ' The 128 slots bound how many HID paths are checked.
        Dim devicePathName(127) As String
        Dim inputReportBuffer() As Byte = Nothing
        Dim outputReportBuffer() As Byte = Nothing
        Dim HidGuid As New Guid

        Try
            myDeviceDetected = False
            '   ***
            '   API function: HidD_GetHidGuid
            '   Get the GUID for all system HIDs.
            '   Returns: the GUID in HidGuid.
            '   ***
            Hid.HidD_GetHidGuid(HidGuid)
            deviceFound = MyDeviceManagement.FindDeviceFromGuid(HidGuid, devicePathName)

            '   Find out if the device matching the VendorID and ProductID is connected.
            If deviceFound = True Then

                Dim MyDeviceIndex As Integer = 0

                Do

                    '   Open a handle to the device.
                    '   Access rights not granted.
                    hidHandle = FileIO.CreateFile(devicePathName(MyDeviceIndex), 0, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)

                    ' The access-0 open succeeds even for devices the system holds exclusively,
                    ' and is enough for HidD_GetAttributes and the capability query below.
                    If (Not hidHandle.IsInvalid) Then

                        '   The returned handle is valid, 
                        '   so find out if this is the device we're looking for.

                        '   Set the Size property of DeviceAttributes to the number of bytes in the structure.
                        MyHid.DeviceAttributes.Size = Marshal.SizeOf(MyHid.DeviceAttributes)

                        '   ***
                        '   API Function: HidD_GetAttributes
                        '   Requests information from the device.
                        '   Requires: A previously-opened handle to the device.
                        '   Returns: a HIDD_ATTRIBUTES structure containing
                        '   the Vendor ID, Product ID, and Product Version Number.
                        '   Use this information to decide if the detected device is
                        '   the one we're looking for.
                        '   ***
                        '   Returns True on success, False on failure.
                        success = Hid.HidD_GetAttributes(hidHandle, MyHid.DeviceAttributes)

                        If (Not success) Then
                            '   There was a problem in retrieving the information.

                            Log.logMsg(MessageType.Error, "HID: Error in filling HIDD_ATTRIBUTES structure.")
                            myDeviceDetected = False
                            hidHandle.Close()
                        Else
                            '   Find out if the device matches the one we're looking for.

                            '   Test for vendorID and productID.
                            If ((MyHid.DeviceAttributes.VendorID = VENDOR_ID) And (MyHid.DeviceAttributes.ProductID = &HFE01)) Then
                                ' Only this VID/PID pair ends the search, and its handle stays
                                ' open for the capability queries below; every other opened handle
                                ' is closed.
                                myDeviceDetected = True
                                myDevicePathName = devicePathName(MyDeviceIndex)
                                ' Padded to four hex digits, e.g. VID[04D8] PID[FE01].
                                Log.logMsg(MessageType.Info, "HID: SWM unit board detected VID[" & Hex(VENDOR_ID).PadLeft(4, "0") & "] PID[" & Hex(&HFE01).PadLeft(4, "0") & "][" + Hex(MyHid.DeviceAttributes.VersionNumber).PadLeft(4, "0") + "].")
                            Else

                                '   This is not the device we're looking for.
                                myDeviceDetected = False

                                '   Keep the handle open if it's the correct device so we
                                '   can write to it.
                                '   Close the handle if it's not the one were looking for,
                                '   including cases where the device isn't the correct device
                                '   but we don't support the device.
                                hidHandle.Close()

                            End If
                        End If
                    End If

                    MyDeviceIndex += 1

                    '   Do until all devices are checked or the collection is found.
                Loop Until myDeviceDetected = True Or MyDeviceIndex = devicePathName.Length

            End If

            If myDeviceDetected Then

                '   Register for device notifications.
                success = MyDeviceManagement.RegisterForDeviceNotifications(myDevicePathName, frmConnect.Handle, HidGuid, deviceNotificationHandle)

                '   Get information about the device's capabilities for reports.
                '   Get the capabilities of input and output reports.

                '   ****
                '   API Function: HidP_GetCaps
                '   Finds the Input and Output report byte lengths.
                '   Requires: an open handle to a device 
                '   ****
                MyHid.Capabilities = MyHid.GetDeviceCapabilities(hidHandle)

                ' success here is the notification registration result; reopening with read/write
                ' access and creating the stream both depend on it.
                If (success = True) Then

                    hidUsage = MyHid.GetHidUsage(MyHid.Capabilities)

                    '   Get the size of an input report (number of bytes + 1 for the report ID.

                    GetInputReportBufferSize()

                    '   Close the handle and reopen it.
                    hidHandle.Close()

                    '   Open the handle with both read and write access.
                    hidHandle = FileIO.CreateFile(myDevicePathName, FileIO.GENERIC_READ Or FileIO.GENERIC_WRITE, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)

                    ' Read/write open is refused for devices the system opens exclusively, such as
                    ' keyboards and mice; in that case this call creates no stream.
                    If (hidHandle.IsInvalid) Then

                        exclusiveAccess = True
                        Log.logMsg(MessageType.Info, "HID: The device is a system [" + hidUsage + "].")
                        Log.logMsg(MessageType.Info, "HID: Applications can access Feature reports only.")

                    Else

                        With MyHid

                            '   Prepare to read or write using File I/O
                            '   (as opposed to HID-specific file I/O).

                            If (.Capabilities.InputReportByteLength > 0) Then

                                '   Set the size of the Input report buffer. 
                                Array.Resize(inputReportBuffer, CInt(.Capabilities.InputReportByteLength))

                                ' isAsync False matches the handle, which was opened without
                                ' overlapped flags; BeginRead on this stream therefore does not
                                ' use overlapped I/O. Writes also go through this stream, so
                                ' sending needs the device to have an Input report as well.
                                Dim myFileStream As New FileStream(hidHandle, FileAccess.ReadWrite, inputReportBuffer.Length, False)

                                ' The stream of an earlier search is closed, with the handle it holds.
                                If (fileStreamdevicedata IsNot Nothing) Then fileStreamdevicedata.Close()
                                fileStreamdevicedata = myFileStream

                            End If

                            '   Set the size of the Output report buffer. 
                            If (.Capabilities.OutputReportByteLength > 0) Then

                                Array.Resize(outputReportBuffer, CInt(.Capabilities.OutputReportByteLength))

                            End If

                            .FlushQueue(hidHandle)

                        End With

                    End If
                End If
            Else
                Log.logMsg(MessageType.Warning, "HID: SWM unit board NOT FOUND.")
            End If
        Catch ex As Exception
            CommonFunctions.DisplayException(MODULE_NAME, MethodBase.GetCurrentMethod().Name, ex)
            Throw
        End Try
        ' True as soon as the VID/PID matched, even if registration or the read/write reopen
        ' failed afterwards.
        Return myDeviceDetected
    End Function
    '---------------------------------------------------------------------------------
    Public Overrides Sub ProcessingConnectionLost(ByVal sender As Object, ByVal status As String)
        OnProcessingConnectionLost(sender, status)
        Exit Sub
    End Sub
    '---------------------------------------------------------------------------------
    Public Overrides Sub ProcessingEventHex(ByVal sender As Object, ByVal bufferRX() As Byte)
        OnProcessingEventHex(sender, bufferRX)
    End Sub
    '---------------------------------------------------------------------------------
    Public Overrides Sub purgeBuffer(ByVal buffer As Integer)
        Exit Sub
    End Sub
    '---------------------------------------------------------------------------------
    Public Overrides Function readBytes(ByVal bytesNr As Integer, ByVal comBuffer() As Byte) As Boolean
        Return False
    End Function
    '---------------------------------------------------------------------------------
    Public Overrides Function readLine() As String
        ' Synchronous read: waits for a report, at most the read timeout, then cuts the text at the
        ' first CR.
        Return BufferToMsg(ReadInputReports(False))
    End Function
    '---------------------------------------------------------------------------------
    Public Overrides Sub resumeRX()
        ' Polls every 100 ms; the poll command is sent only when no read is outstanding.
        tmrContinuousDataCollect.Start()
    End Sub
    '---------------------------------------------------------------------------------
    Public Overrides Sub pauseRX()
        tmrContinuousDataCollect.Stop()
    End Sub
    '---------------------------------------------------------------------------------
    Public Overrides Sub SetPortNameValues(ByVal obj As Collections.ArrayList)
    End Sub
    '---------------------------------------------------------------------------------
    Public Overrides Function WriteData(ByVal msg As String) As Boolean
        ' The encoded message must fit in the output report after the report ID byte.
        Return SendOutputReports(CommonFunctions.StrToByteArray(msg))
    End Function
    '---------------------------------------------------------------------------------
    Public Overrides Sub ClosePort()
        '   Close communications with the device and set the device state to disconnected.

        CloseCommunications()

    End Sub
    '---------------------------------------------------------------------------------
    Private Sub OnDataCollect(ByVal source As Object, ByVal e As ElapsedEventArgs)
        ' Stopped for the whole exchange so a slow send or read can't overlap the next 100 ms
        ' tick. Every early Exit Sub and every exception leaves it stopped; only the restart at
        ' the end, or resumeRX, resumes polling.
        tmrContinuousDataCollect.Stop()

        Array.Resize(comBuffer, CInt(MyHid.Capabilities.InputReportByteLength))
        Try
            ' transferInProgress is True while a read is outstanding, so no new command is sent
            ' until the previous read has completed.
            If transferInProgress = False Then
                SendOutputReports(CommonFunctions.StrToByteArray(CMD_OneShot))
                ' success is the class field left by SendOutputReports; a failed send has already
                ' closed the device.
                If success = False Then
                    Exit Sub
                End If

                comBuffer = ReadInputReports(False)
                ' success now holds the read result, which replaced the send result.
                If success = False Then
                    Log.logMsg(MessageType.Error, "HID: collect data ERROR device not connected.")
                    Exit Sub
                End If

                ' Index 1 is the first byte after the report ID; a frame must start with ':'.
                If comBuffer(1) = Asc(":") Then  'intf: swmSendOutput

                    ' Payload length from the little-endian 16-bit count in bytes 3 (low) and 4
                    ' (high), doubled, plus one. Example: byte 3 = 4 and byte 4 = 0 give (4 +
                    ' 0*256)*2 + 1 = 9, so the CR must sit at index 9 + 4 = 13. Index 0 is the
                    ' report ID and index 1 the ':'. A count that puts the CR index past the
                    ' buffer raises an exception, which skips the timer restart.
                    bytesNr = ((comBuffer(3) + (comBuffer(4) * 256)) * 2) + 1
                    '+4 = addr,cmd,bytesNr,chksum
                    If comBuffer(bytesNr + 4) = 13 Then
                        ' Sizes comBufferRx to bytesNr + 4 elements, exactly the span from ':' to
                        ' the CR. With bytesNr = 9 it holds 13 bytes, copied from comBuffer(1)
                        ' through comBuffer(13).
                        ReDim Preserve comBufferRx(bytesNr + 3)
                        Array.Copy(comBuffer, 1, comBufferRx, 0, bytesNr + 4) 'cmd...CR
                        ' Raised on the timer's thread-pool thread, not the UI thread, so handlers
                        ' must marshal before touching controls.
                        ProcessingEventHex(Me, comBufferRx)
                    Else
                        Log.logMsg(MessageType.Error, "HID: collect data ERROR CR not found bytes received [" + bytesNr.ToString + "].")
                    End If
                Else
                    Log.logMsg(MessageType.Error, "HID: collect data ERROR ':' not found bytes received [" + bytesNr.ToString + "].")
                End If
            End If

        Catch ex As Exception
            CommonFunctions.DisplayException(MODULE_NAME, MethodBase.GetCurrentMethod().Name, ex)
            Throw
        End Try

        tmrContinuousDataCollect.Start()

    End Sub

    Private Sub OnReadTimeout(ByVal source As Object, ByVal e As ElapsedEventArgs)
        tmrReadTimeout.Stop()
        Log.logMsg(MessageType.Error, "HID: timeout.")
    End Sub
#End Region

End Class
