' Runs the start-up dialog that finds the meter unit and keeps the link to it alive. Load builds a
' comm object for the driver type stored in the registry. A one-shot timer then runs tryToConnect,
' which probes the port or HID device, takes control of the unit and starts the alive timer. Every
' probe and command goes through the shared comm object and portName field, and myStatus records
' whether the unit is off line, being probed or on line. Events from the comm threads are passed
' to this form's own events through Raise, and a failed alive check raises connectionLost itself.
Imports System.IO.Ports
Imports System.Threading

Public Class frmConnect

    Private _usbDriver As String = "CDC"
    Private _bridge As String
    ''' <summary>
    ''' Holds onLineStatus values; status reads it, and btnRetry_Click uses it to decide whether to
    ''' try again.
    ''' </summary>
    Dim myStatus As Integer
    ''' <summary>
    ''' Shared list that readPortList clears and refills in place, so every caller holds this same
    ''' instance.
    ''' </summary>
    Dim portList As New ArrayList
    ''' <summary>
    ''' Also serves as the loop variable in testSerial, so after a search it holds the last port
    ''' tried, and portInUse reports that.
    ''' </summary>
    Dim portName As String = "COM1"
    ''' <summary>
    ''' Lets tmrOnLine_Tick ignore a tick that was already queued when stopOnlineTimer ran.
    ''' </summary>
    Dim flagOnLineTimer As Boolean = True
    Friend comm As SerialBaseClass
    Dim registry As New Registry

    Private Sub frmConnect_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Icon = My.Resources.serialPort
        lblAuthor.Text = STR_ID_0 & " v" & CURRENT_SW
        ProgressBar1.Visible = False

        ' "NONE" is the fallback when no unit was chosen; tryToConnect stops at once for that
        ' value or an empty string.
        _bridge = registry.ReadRegistry("Main", "Bridge", "NONE")

        _usbDriver = registry.ReadRegistry("UsbPort", "UsbDrive", "NONE")

        Log.logMsg(MessageType.Info, "CON: loading drive: [" & _usbDriver & "].")

        Select Case _usbDriver

            Case "HID"

                comm = New SerialHID

            Case "VCP"

                comm = New SerialVCP

            Case "CDC"

                comm = New SerialCDC

            Case "D2XX"

                'check for the library presence.. 
                Dim libraryVersion As Integer = 0
                Try
                    FT_Status = FT_GetLibraryVersion(libraryVersion)
                Catch ex As Exception
                    MsgBox("D2XX direct driver not found (library FT2DXX.DLL)." & Chr(13) & _
                           "Please refer to: http://www.ftdichip.com/", MsgBoxStyle.Critical, _
                           "SWR Meter - USB Driver")
                    Log.logMsg(MessageType.Error, "FTD2XX.DLL library not found. Program END.")
                    End
                End Try

                comm = New SerialD2XX

            Case Else
                ' Any unknown or missing driver name falls back to CDC, and the field is rewritten
                ' so later checks see "CDC".
                Log.logMsg(MessageType.Info, "CON: USB/COMM drive: [" & _usbDriver & "] forced to [CDC].")
                _usbDriver = "CDC"

                comm = New SerialCDC

        End Select


        ' Handlers are attached once here, before any port is opened, so data and connection-lost
        ' notices from comm are never missed.
        AddHandler comm.ThreadCompleteHex, AddressOf myThreadCompleteHex
        AddHandler comm.ThreadConnectionLost, AddressOf myThreadConnectionLost

        ' Retry period in milliseconds, 2000 when the registry has no value; the timer stays
        ' stopped until setOnLine starts it.
        tmrOnLine.Interval = registry.ReadRegistry("UsbPort", "RetryTime", 2000)
        tmrOnLine.Enabled = False
        stopOnlineTimer()

        ' Connecting from a timer tick lets the dialog finish loading and paint before the
        ' blocking port search begins.
        tmrConnect.Enabled = True

    End Sub

    Private Sub tryToConnect()

        Me.Cursor = Cursors.WaitCursor

        ' Each branch shows only the buttons that make sense for that outcome, and every failure
        ' path leaves the alive timer stopped.
        If ((_bridge = "NONE") Or (_bridge = "")) Then
            lblMessage.Text = "No SWM unit selected."
            btnContinue.Visible = True
            btnExit.Visible = True
            setOffLine()

        ElseIf testConnection() = False Then
            lblMessage.Text = "SWM unit not found."
            btnRetry.Visible = True
            btnContinue.Visible = True
            btnExit.Visible = True
            setOffLine()

        ElseIf (testFwVersion()) Then

            lblMessage.Text = "SWM unit found on port " & portName & "."

            ' Sent over the port that testConnection left open; whether the ACK arrives does not
            ' change the outcome here.
            sendAck(CMD_TAKECONTROL)


            ' tmrVisible closes the dialog with OK on its first tick, so the found message stays
            ' on screen for one interval.
            tmrVisible.Enabled = True

            setOnLine()

        Else
            lblMessage.Text = "Firmware of the SWM unit is incompatible."
            tmrVisible.Enabled = True
            setOffLine()
        End If

        Me.Cursor = Cursors.Default

    End Sub

    Private Function testConnection() As Boolean

        ' The alive timer is stopped so that its CMD_ALIVE exchange cannot write to comm while
        ' ports are being probed.
        stopOnlineTimer()

        If _usbDriver = "HID" Then
            testConnection = testHid()
        Else
            testConnection = testSerial()
        End If

    End Function

    Private Function testHid() As Boolean

        Dim response As String

        myStatus = onLineStatus.inProgress

        Try
            If (comm.FindTheHid()) Then

                portName = "HID"

                Log.logMsg(MessageType.Info, "CON: read ID msg on port [" & portName & "].")

                ' Unlike testPort, this uses sendAndReceive, which retries up to RETRY_MAX times
                ' until any non-empty line comes back.
                response = sendAndReceive(CMD_ID)

                If InStr(response, STR_ID_1, CompareMethod.Text) > 0 Then

                    ' Mid$ is 1-based: characters 19 to 23 hold the firmware version, and
                    ' characters 8 to 17 the board name that is logged.
                    versionFW = Mid$(response, 19, 5)

                    descrFW = DESC_ID_1
                    Log.logMsg(MessageType.Info, "CON: board [" & Mid(response, 8, 10) & _
                               "] [" & versionFW & "] FOUND on port [" & portName & "].")
                    myStatus = onLineStatus.onLine
                    testHid = True

                ElseIf (InStr(response, STR_ID_2, CompareMethod.Text) > 0) Then

                    versionFW = Mid$(response, 19, 5)

                    descrFW = DESC_ID_2
                    Log.logMsg(MessageType.Info, "CON: board [" & Mid(response, 8, 10) & _
                               "] [" & versionFW & "] FOUND on port [" & portName & "].")
                    myStatus = onLineStatus.onLine
                    testHid = True

                Else
                    Log.logMsg(MessageType.Warning, "CON: board not recognized, got [" & response & "].")
                    myStatus = onLineStatus.offLine
                    testHid = False
                End If

            Else
                Log.logMsg(MessageType.Info, "CON: *** NO board FOUND ***.")
                myStatus = onLineStatus.offLine

                testHid = False
            End If

        Catch ex As Exception

            myStatus = onLineStatus.offLine

            Log.logMsg(MessageType.Info, "CON: testHid exception [" & ex.Message & "].")

            testHid = False
        End Try

    End Function

    Private Function testSerial() As Boolean
        Dim message As String
        myStatus = onLineStatus.inProgress

        Try
            ' With AutoSelect on (the default), the last used port is tried first and then every
            ' listed port; with it off, only ForcedPort is tried.
            If registry.ReadRegistry("UsbPort", "AutoSelect", True) Then

                '********************************************************
                '** search for the SWM board ****************************
                '********************************************************

                portList = readPortList()

                ' The port list is shown on the log form before probing, so it appears even when
                ' no board answers.
                frmLog.updatePortList(portList)

                portName = registry.ReadRegistry("UsbPort", "LastPort", "COM1")

                lblMessage.Text = "Searching ... " & portName
                lblMessage.Refresh()

                If testPort(portName) Then
                    message = "Board found on last used port: " & portName & "."

                    Log.logMsg(MessageType.Info, "CON: " & message)

                    lblMessage.Text = message
                    lblMessage.Refresh()
                    Me.Refresh()
                    myStatus = onLineStatus.onLine
                    Return True
                Else
                    ' Ports are tried in sorted order; the first one that answers is saved as
                    ' LastPort for the next start. The last used port may be tried twice if it is
                    ' also in the list.
                    For Each portName In portList

                        lblMessage.Text = "Search port ... " & portName
                        lblMessage.Refresh()

                        If testPort(portName) Then
                            registry.WriteRegistry("UsbPort", "LastPort", portName)
                            myStatus = onLineStatus.onLine
                            Return True

                        End If

                    Next

                End If


            Else

                portName = registry.ReadRegistry("UsbPort", "ForcedPort", "COM1")

                message = "Forced to search port: " & portName & "."

                Log.logMsg(MessageType.Info, "CON: " & message)
                lblMessage.Text = message
                lblMessage.Refresh()

                If testPort(portName) Then
                    myStatus = onLineStatus.onLine
                    Return True
                End If

            End If

            ' not found
            myStatus = onLineStatus.offLine

            Log.logMsg(MessageType.Warning, "CON: *** NO board FOUND ***.")

            Return False

        Catch ex As Exception

            myStatus = onLineStatus.offLine

            Log.logMsg(MessageType.Info, "CON: testSerial exception [" & ex.Message & "].")

            Return False

        End Try

    End Function

    ''' <summary>
    ''' The parameter hides the field of the same name, so probing a port does not change portName.
    ''' </summary>
    Private Function testPort(ByVal portName As String) As Boolean

        Log.logMsg(MessageType.Info, "CON: Search for board ID on port [" & portName & "].")

        '*************************
        With comm
            ' Every probe uses 115200 baud, 8 data bits, no parity and one stop bit, in text mode.
            .Parity = "None"
            .StopBits = "One"
            .DataBits = "8"
            .BaudRate = "115200"
            .PortName = portName
            .CurrentTransmissionType = SerialBaseClass.TransmissionType.Text
        End With

        Try
            ' If OpenPort returns False, nothing is sent and the final Return False applies, with
            ' versionFW left unchanged.
            If comm.OpenPort() Then

                Log.logMsg(MessageType.Sent, "CON: Send CMD_ID.")
                comm.WriteData(CMD_ID)

                Dim response As String = comm.readLine

                If InStr(response, STR_ID_1, CompareMethod.Text) > 0 Then

                    versionFW = Mid$(response, 19, 5)
                    descrFW = DESC_ID_1
                    Log.logMsg(MessageType.Info, "CON: [" & Mid$(response, 8, 10) & _
                               "] v" & versionFW & " FOUND on port [" & portName & "].")
                    ' On a match the port is left open, because tryToConnect and the alive timer
                    ' go on using it.
                    Return True

                ElseIf InStr(response, STR_ID_2, CompareMethod.Text) > 0 Then

                    versionFW = Mid$(response, 19, 5)
                    descrFW = DESC_ID_2

                    Log.logMsg(MessageType.Info, "CON: [" & Mid$(response, 8, 10) & _
                               "] v" & versionFW & " FOUND on port [" & portName & "].")
                    Return True
                Else
                    ' A wrong reply resets the version to its blank form and closes the port
                    ' before the next candidate is tried.
                    versionFW = "--.--"
                    descrFW = ""

                    Log.logMsg(MessageType.Warning, "CON: Board NOT found, got [" & response & "].")
                    comm.ClosePort()

                End If

            End If

        Catch ex As Exception

            comm.ClosePort()

            Log.logMsg(MessageType.Error, "CON: exception [" & ex.Message & "].")

            Return False

        End Try

        Return False
    End Function

    Private Function testFwVersion() As Boolean

        Return True

    End Function

    Private Sub myThreadCompleteHex(ByVal sender As Object, ByVal bufferRX() As Byte)

        ' Only record type 0x0F is passed on as power data; any other second byte is logged and
        ' dropped.
        Select Case bufferRX(1)

            Case &HF
                ' record type ":9F"
                Raise(dataPowerEvent, New Object() {sender, bufferRX})

            Case Else
                Log.logMsg(MessageType.Error, "CON: Wrong record type [" & bufferRX(1).ToString & "].")
        End Select

    End Sub

    Private Sub myThreadConnectionLost(ByVal sender As Object, ByVal status As String)
        myStatus = onLineStatus.offLine
        ' The status string from comm is passed through unchanged; the alive timer uses "2" for
        ' the same event.
        Raise(connectionLostEvent, New Object() {sender, status})
    End Sub

    ''' <summary>
    ''' Sends the data to each handler one by one. A handler whose target is a control on another
    ''' thread is queued on that control's thread with BeginInvoke and does not wait. Any other
    ''' handler runs at once on the calling thread.
    ''' </summary>
    Public Shared Sub Raise(ByVal [event] As System.Delegate, ByVal data() As Object)
        If [event] IsNot Nothing Then
            Dim d As System.Delegate
            Dim target As System.ComponentModel.ISynchronizeInvoke
            For Each d In [event].GetInvocationList()
                target = CType(d.Target, System.ComponentModel.ISynchronizeInvoke)
                If target IsNot Nothing AndAlso target.InvokeRequired Then
                    target.BeginInvoke(d, data)
                Else
                    d.DynamicInvoke(data)
                End If
            Next
        End If
    End Sub

    Private Sub setOffLine()

        stopOnlineTimer()
        myStatus = onLineStatus.offLine
        Log.logMsg(MessageType.Info, "CON: offline disable alive timer.")
    End Sub

    Private Sub setOnLine()

        Log.logMsg(MessageType.Info, "CON: online enable alive timer.")
        myStatus = onLineStatus.onLine
        startOnLineTimer()

    End Sub

    ''' <summary>
    ''' The timer is stopped first so an alive check cannot use the port while it is being shut
    ''' down. Buffers are emptied and receiving is paused before the exit command, so sendAck reads
    ''' its reply from a clean state; the port is closed only after that exchange.
    ''' </summary>
    Public Sub stopConnection()

        setOffLine()

        comm.purgeBuffer(2)
        comm.purgeBuffer(1)

        comm.pauseRX()

        sendAck(CMD_EXITCONTROL)

        comm.ClosePort()

        myStatus = onLineStatus.offLine
        Log.logMsg(MessageType.Info, "CON: connection on port [" & portName & "] closed.")
    End Sub

    ''' <summary>
    ''' Up to RETRY_MAX writes; only a reply line exactly equal to ":ACK ", trailing space included,
    ''' counts. After each failed try both buffers are purged, so a late reply is not mistaken for
    ''' the next one.
    ''' </summary>
    Public Function sendAck(ByVal msg As String) As Boolean

        Dim n As Integer
        Dim response As String = ""

        Log.logMsg(MessageType.Sent, "CON: SendACK [" & msg & "].")

        For n = 1 To RETRY_MAX

            If comm.WriteData(msg) Then

                response = comm.readLine()

                If response = ":ACK " Then
                    Log.logMsg(MessageType.Received, "CON: SendACK received [" & response & "].")
                    Return True
                End If
            End If
            Log.logMsg(MessageType.Warning, "CON: SendACK retry [" & n.ToString & "].")

            comm.purgeBuffer(1)
            comm.purgeBuffer(2)

        Next

        Log.logMsg(MessageType.Warning, "CON: SendACK missed ACK.")
        Return False

    End Function

    ''' <summary>
    ''' Any non-empty line counts as the answer, and the write result is not checked. After
    ''' RETRY_MAX empty reads it returns an empty string, which testHid treats as an unknown board.
    ''' </summary>
    Public Function sendAndReceive(ByVal msg As String) As String

        Dim n As Integer
        Dim response As String = ""

        Log.logMsg(MessageType.Sent, "CON: Send&Receive [" & msg & "].")

        For n = 1 To RETRY_MAX

            comm.WriteData(msg)

            response = comm.readLine()

            If response <> "" Then
                Log.logMsg(MessageType.Received, "CON: Send&Receive received [" & response & "].")
                Return response
            End If

            Log.logMsg(MessageType.Warning, "CON: Send&Receive retry [" & n.ToString & "].")

            comm.purgeBuffer(1)
            comm.purgeBuffer(2)

        Next

        Log.logMsg(MessageType.Received, "CON: [" & portName & "] Send&Receive timeout, no msg received.")

        Return ""

    End Function


    Public Function sendCMD(ByVal msg As String) As Boolean

        Log.logMsg(MessageType.Sent, "CON: SendCMD [" & msg & "].")

        Return comm.WriteData(msg)

    End Function

    ''' <summary>
    ''' The alive timer stops before streaming starts, so CMD_ALIVE exchanges do not mix with the
    ''' data records that come in through myThreadCompleteHex.
    ''' </summary>
    Public Sub startContinuosRxData()

        Log.logMsg(MessageType.Info, "CON: disable alive timer.")
        stopOnlineTimer()

        Log.logMsg(MessageType.Received, "CON: start RX events.")

        sendCMD(CMD_StartData)

        comm.resumeRX()

        Log.logMsg(MessageType.Received, "CON: enabled RX events.")

    End Sub
    Public Sub stopContinuosRxData()
        Log.logMsg(MessageType.Received, "CON: stop RX events")

        sendCMD(CMD_StopData)

        ' Pumps window messages until the main form reports status 0, so records still arriving
        ' after the stop command can be handled first. The loop waits without limit.
        Do
            Application.DoEvents()
        Loop Until (frmMain.status = 0)

        ' Alive checks resume only after receiving is paused, so their ACK reads do not compete
        ' with the data stream.
        comm.pauseRX()
        Log.logMsg(MessageType.Received, "CON: disabled RX events.")

        startOnLineTimer()
        Log.logMsg(MessageType.Info, "CON: enable alive timer.")

    End Sub


    Public Function readPortList() As ArrayList

        portList.Clear()

        ' D2XX devices are listed by the comm object, and other drivers use the operating system's
        ' serial port names. Both lists are sorted, so for example COM10 comes before COM3.
        If _usbDriver = "D2XX" Then
            comm.SetPortNameValues(portList)
        Else
            ' read serial ports installed
            For Each portItem As String In IO.Ports.SerialPort.GetPortNames()
                portList.Add(portItem)
            Next
        End If
        portList.Sort()

        Return portList

    End Function

    Public Function testUSBchange(ByVal msg As String) As Integer

        ' For HID the function ends without a Return, so it yields the Integer default 0.
        If _usbDriver <> "HID" Then
            Return myStatus
        End If

    End Function

    Public Property status() As Integer
        Get
            Return myStatus
        End Get
        Set(ByVal value As Integer)
            myStatus = value
        End Set
    End Property

    Public Property usbDriver() As String
        Get
            Return _usbDriver
        End Get
        Set(ByVal value As String)
            ' Changing this after Load only affects the HID and D2XX checks in later calls; the
            ' comm object created in Load stays the same.
            _usbDriver = value
        End Set
    End Property

    Public ReadOnly Property portInUse() As String
        Get
            Return portName
        End Get
    End Property

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExit.Click
        comm.ClosePort()
        Log.logMsg(MessageType.Info, "CON: exit")
        End
    End Sub

    Private Sub btnRetry_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRetry.Click

        Dim stepCount As Integer = 5

        btnRetry.Enabled = False
        btnContinue.Enabled = False
        With ProgressBar1
            .Value = .Minimum
            ' Step is an Integer, so the quotient is rounded: with the default range 0 to 100 and
            ' 5 steps, each step is 20 and the bar is full on the fifth attempt.
            .Step = (.Maximum - .Minimum) / stepCount
            .Visible = True
        End With

        For n As Integer = 1 To stepCount
            ' Exit is disabled during each attempt and enabled again for the 2 s pause; clicks
            ' made during Sleep are handled by the following DoEvents.
            btnExit.Enabled = False
            ProgressBar1.PerformStep()
            Me.Refresh()

            tryToConnect()

            ' On line means a unit was found and the retries stop; otherwise the loop waits 2 s,
            ' then tries again.
            If myStatus = onLineStatus.onLine Then
                Exit For
            End If

            btnExit.Enabled = True

            Thread.Sleep(2000)
            Application.DoEvents()
        Next

        btnRetry.Enabled = True
        btnContinue.Enabled = True

    End Sub

    Private Sub btnContinue_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnContinue.Click
        ' The dialog is only hidden; status stays off line and the alive timer stays stopped. Ending it
        ' through DialogResult lets Mono enable the other windows again, as hiding it does not.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Log.logMsg(MessageType.Info, "CON: continue OFF LINE")
    End Sub
    Private Sub tmrVisible_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrVisible.Tick

        ' Disabled first so it fires only once; setting DialogResult closes the modal dialog with
        ' OK.
        tmrVisible.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub

    Private Sub tmrConnect_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrConnect.Tick

        ' One-shot: the first tick disables the timer so the connection attempt runs only once.
        tmrConnect.Enabled = False

        tryToConnect()

    End Sub
    Public Sub startOnLineTimer()
        ' Disabling before Start restarts the countdown, so a full interval passes after each
        ' successful check.
        tmrOnLine.Enabled = False
        flagOnLineTimer = True
        tmrOnLine.Start()
    End Sub

    Public Sub stopOnlineTimer()
        flagOnLineTimer = False
        tmrOnLine.Stop()
    End Sub

    Private Sub tmrOnLine_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrOnLine.Tick

        If flagOnLineTimer = False Then
            Log.logMsg(MessageType.Warning, "CON: tmrOnLine elapsed but disabled.")
            Exit Sub
        End If

        ' Alive traffic is hidden from the debug log unless flagAliveMsg is set, and the saved
        ' setting is restored on both paths.
        Dim flagDebugStatus As Boolean = Log.flagDebug
        If Not flagAliveMsg Then
            Log.flagDebug = False
        End If
        ' The timer is stopped while sendAck runs its retries, so a slow exchange cannot lead to a
        ' second tick.
        tmrOnLine.Enabled = False

        If sendAck(CMD_ALIVE) Then
            Log.logMsg(MessageType.Info, "CON: test connection OK")
            startOnLineTimer()
            ' On failure the debug flag is restored before the warning is logged. The port is then
            ' closed and connectionLost is raised with status "2" on this form's thread.
            Log.flagDebug = flagDebugStatus
        Else
            Log.flagDebug = flagDebugStatus
            Log.logMsg(MessageType.Warning, "CON: connection LOST")
            comm.ClosePort()
            myStatus = onLineStatus.offLine
            RaiseEvent connectionLost(Me, "2")
        End If

    End Sub

    Public Event connectionLost(ByVal sender As Object, ByVal myStatusStr As Object)
    Public Event dataPower(ByVal sender As Object, ByVal bufferRX() As Byte)

End Class
