'---------------------------------------------------------------------------------------------------
'  SWR Meter USB interface main Form
'---------------------------------------------------------------------------------------------------
Imports System.Text ' per encoding in datalog writing
Imports System.IO ' serve per DeleteandRecreate DataLog File
Imports SWR_Meter_USB.data
Imports System.Threading 'serve per lockFile Manage DataLog File writing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.Timer

Public Class frmMain

    '--- internal globals --------------------------------------------------------------------------
    Private myStatus As Integer                                 ' This card status

    '-----------------------------------------------------------------------------------------------
    '--- application globals -----------------------------------------------------------------------
    ' USB Device
    Private usbDriver As String = "HID"
    '-----------------------------------------------------------------------------------------------
    ' Registry for Save/Retrieve configuration data()
    Private registry As New Registry()
    '-----------------------------------------------------------------------------------------------
    ' datalog definition
    Private flagDataLog As Boolean = False
    ''' <summary>
    ''' Replaced by the registry path every time logging starts.
    ''' </summary>
    Private dataLogFileName As String = "C:\SwrMeter.csv"
    '-----------------------------------------------------------------------------------------------
    ' SWR Alarm parameter
    Private swrAlarmMode As Integer = 0
    ''' <summary>
    ''' Counts alarm firings for the life of the program. It is reset only on overflow.
    ''' </summary>
    Private swrAlarmCounter As Integer = 0
    '-----------------------------------------------------------------------------------------------
    'HF bridge version ("NONE" means unknown)
    Private bridge As String = "NONE"
         
#Region " Form Operations "
    '-----------------------------------------------------------------------------------------------

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Log.logTitle("Start closing program")
        ' Attempt to disconnect properly
        If frmConnect.status = onLineStatus.onLine Then
            frmConnect.stopConnection()
        End If
        saveStatus()

        ' Windows reports off-screen coordinates for a minimized window, so saving them would
        ' reopen the form out of view.
        If Me.WindowState <> FormWindowState.Minimized Then
            registry.WriteRegistry("Main", "SwrMeterPosX", Me.Location.X)
            registry.WriteRegistry("Main", "SwrMeterPosY", Me.Location.Y)
        End If

        Log.logMsg(MessageType.Info, "SWR: SwrMeter program exit.")
        ' terminate log
        If Log.flagDebug Then
            Log.logTitle("Closing debug mode")
            'Beep
            Beep()
            Thread.Sleep(1000)
            ' Closed with the program: a line that another thread logs later would otherwise wait
            ' for a message loop that has ended (Mono keeps the window when the loop ends).
            frmLog.Dispose()
        End If
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' get Debug Flag from Registry
        Log.flagDebug = registry.ReadRegistry("Main", "Debug", False)
        CommonFunctions.flagAliveMsg = registry.ReadRegistry("Main", "DebugAliveMsg", True)
        Log.debugLogFileName = (registry.ReadRegistry("Main", "DebugLogPath", CommonFunctions.getdataDir()) + "\" + DEBUG_LOG_FILENAME)
        If Log.flagDebug Then
            frmLog.Show()
        End If

        myStatus = 0
        ' check version and update registry data if required
        updateRegistry()

        ' bridge unit definition first time (next time let user change)
        ' and check if bridge_unit key exists
        bridge = registry.ReadRegistry("Main", "Bridge", "NONE")
        Log.logMsg(MessageType.Info, "SWR: SWM unit [" & bridge & "].")
        If bridge = "NONE" Then
            ' The bridge selection dialog appears only when no Bridge key is stored.
            frmSelectBridge.ShowDialog()
        End If

        ' Show OnTop definition
        Me.TopMost = registry.ReadRegistry("Main", "SwrOnTop", False)
        ' check if Minimized
        If registry.ReadRegistry("Main", "SwrMinimized", False) Then
            Me.WindowState = FormWindowState.Minimized
        End If
        ' check position
        Dim x As Integer = registry.ReadRegistry("Main", "SwrMeterPosX", 0)
        Dim y As Integer = registry.ReadRegistry("Main", "SwrMeterPosY", 0)
        ' With no saved position the form opens at 0,0.
        Me.Location = New System.Drawing.Point(x, y)

        Me.MaximizeBox = False

        '--- start connection --------------------------------------------------------------------------
        ' start connection when app is opened
        If registry.ReadRegistry("UsbPort", "AutoConnect", True) Then
            ' Connecting has to come before readStatus, which asks the unit for its configuration
            ' only when it is on line.
            connect()
        End If

        ' read status from SWM unit (if connected) or read saved parameters (if not)
        readStatus() ' you can start ChX and OnAir when you read this data
        ' The handlers must be attached before startContinuosRxData below, or the first readings
        ' reach no one.
        AddHandler frmConnect.connectionLost, AddressOf connectionOff
        AddHandler frmConnect.dataPower, AddressOf updateDataChannel
        '-----------------------------------------------------------------------------------------------

        ' define swrAlarmMode at startup
        swrAlarmMode = registry.ReadRegistry("Main", "SwrAlarmMode", 0)
        ' SwrAlarmDelay is in seconds. The default 3 gives 3000 ms.
        tmrSwrAlarm.Interval = CInt(registry.ReadRegistry("Main", "SwrAlarmDelay", 3) * 1000)
        tmrSwrAlarm.Enabled = False
        If (swrAlarmMode = 0) Then
            btnSwrAlarm.Visible = False
        End If
        Log.logMsg(MessageType.Info, "SWR: alarm mode [" & swrAlarmMode.ToString() & "], delay [" & tmrSwrAlarm.Interval.ToString() & "].")

        ' set OnAir form depending on Form saved coordinates
        frmOnAir.Show()
        ' Show then hide creates the form, so it can be toggled later without being created again.
        frmOnAir.Visible = registry.ReadRegistry("Main", "OnAirVisible", False)

        ' start acquisition from SWM unit
        If frmConnect.status = onLineStatus.onLine Then
            frmConnect.startContinuosRxData()
            If (swrAlarmMode <> 0) Then
                btnSwrAlarm.Visible = True
            Else
                btnSwrAlarm.Visible = False
            End If
            ' disable sleep mode for SWM1/SWM2
            If (bridge <> "SWM3") Then
                tsmSleep.Visible = False
            End If
        Else
            stopSwrAlarm()
            setOnLineButton(False)
            If (bridge = "NONE") Then
                btnConnect.Visible = False
            Else
                btnConnect.Visible = True
            End If
            ' disable sleep mode for SWM1/SWM2
            If (bridge <> "SWM3") Then
                tsmSleep.Visible = False
            End If
        End If
    End Sub

#End Region

#Region " Local Connection process "
    '-----------------------------------------------------------------------------------------------------
    Private Sub connectionOff(ByVal sender As Object, ByVal status As String)
        stopSwrAlarm()
        If Me.WindowState = FormWindowState.Minimized Then
            ' The window is restored before the modal message so the user sees it.
            Me.WindowState = FormWindowState.Normal
        End If
        setOnLineButton(False)

        CommonFunctions.versionFW = "--.--"
        CommonFunctions.descrFW = ""
        setOnLineLed(0)
        If frmCommand.Visible Then
            frmCommand.Close()
        End If

        ' One default chData instance is shared by both panels so neither keeps showing stale
        ' readings.
        Dim swr As New data.chData
        swr.setDefault()
        frmChA.panelChA.meterData = swr
        frmChB.panelChB.meterData = swr
        frmOnAir.OnAir(False)

        ' The message box is modal, so the log line is written only after the user dismisses it.
        MsgBox("[" & status & "] Connection lost.", MsgBoxStyle.Exclamation, "SWR Meter")
        Log.logMsg(MessageType.Warning, "SWR: SWM unit NOT CONNECTED.")
    End Sub
    ' Data power available event from connection thread
    Private Sub updateDataChannel(ByVal sender As Object, ByVal bufferRX() As Byte)
        ' Readings that arrive while the connection is not on line are dropped.
        If frmConnect.status <> onLineStatus.onLine Then
            Exit Sub
        End If

        Try
            ' Each channel is parsed in its own Try. A bad ChA frame keeps its previous meterData
            ' and still lets ChB update.
            frmChA.panelChA.meterData = dataRead.readMeter(bufferRX, 0) ' 0 means ChA
        Catch ex As Exception
            Log.logMsg(MessageType.Error, "SWR: ERROR data chA [" & ex.Message & "].")
        End Try

        Try
            frmChB.panelChB.meterData = dataRead.readMeter(bufferRX, 1) ' 1 means ChB
        Catch ex As Exception
            Log.logMsg(MessageType.Error, "SWR: ERROR data chB [" & ex.Message & "].")
        End Try

        ' Check if any output is On Air
        If (frmChA.panelChA.meterData.wFwd > 0) Or (frmChB.panelChB.meterData.wFwd > 0) Then
            frmOnAir.OnAir(True)
        End If

        ' And check if there is SWR Alarm
        If dataRead.readSwrAlarm(bufferRX) And (swrAlarmMode <> 0) Then
            enableSwrAlarm()
        Else
            stopSwrAlarm()
        End If

    End Sub
    Private Sub connect()
        Log.logTitle("Start Connection")
        Log.logMsg(MessageType.Info, "SWR: SWM unit starting connection.")
        frmConnect.ShowDialog()
        If frmConnect.status = onLineStatus.onLine Then
            Log.logMsg(MessageType.Info, "SWR: SWM unit CONNECTED.")
            setOnLineButton(True)
            If flagDataLog Then
                setOnLineLed(3)
            Else
                setOnLineLed(2)
            End If
        Else ' not connected
            setOnLineButton(False)
            setOnLineLed(0)
            Log.logMsg(MessageType.Warning, "SWR: SWM unit NOT CONNECTED.")
        End If
        Log.logTitle("Start Connection executed")
    End Sub
    Private Sub disconnect()
        Log.logTitle("Stop Connection")
        Log.logMsg(MessageType.Info, "SWR: SWM unit closing connection.")

        ' turn off TimerRcvFast
        frmConnect.stopContinuosRxData()
        ' Continuous reception is stopped first so no data event runs during disconnection.
        frmConnect.stopConnection()
        
        setOnLineButton(False)
        setOnLineLed(0)
        Log.logMsg(MessageType.Info, "SWR: SWM unit connection CLOSED.")

        CommonFunctions.versionFW = "--.--"

        Log.logTitle("Stop Connection executed")
    End Sub
#End Region

#Region " Software configuration "
    '-----------------------------------------------------------------------------------------------------
    ' This procedure read Connection parameters from Registry and initialize all parameters and channels
    ' Data status value.
    Private Sub readStatus()
        Dim ris As String = ""

        ' initialize global parameter
        dataRead.channelData.setDefault()
        dataRead.meterConfig.setDefault()
        dataRead.channelConfig(0).setDefault()
        dataRead.channelConfig(1).setDefault()

        ' read parameters from local storage
        dataRead.readLocalConfig()

        ' read configuration file from SWM unit
        If frmConnect.status = onLineStatus.onLine Then
            Log.logMsg(MessageType.Sent, "SWR: SWM unit read parameters.")
            ' Each command ends with CR. An empty reply counts as failure and leaves the earlier
            ' values in place.
            ris = frmConnect.sendAndReceive(CMD_Config)
            If ris <> "" Then
                dataRead.readBridgeConfig(ris)
            Else
                Log.logMsg(MessageType.Error, "SWR: SWM unit ERROR reading configuration.")
            End If
            ris = frmConnect.sendAndReceive(CMD_RxScaleMultiplier)
            If ris <> "" Then
                dataRead.readScaleMultiplier(ris)
            Else
                Log.logMsg(MessageType.Error, "SWR: SWM unit ERROR reading scale multiplier.")
            End If
        Else ' use DEFAULT parameters (as when connected)
            Log.logMsg(MessageType.Warning, "SWR: SWM unit not connected, use DEFAULT values.")
        End If

        ' Show ChA form depending on saved coordinates
        frmChA.Show()
        frmChA.Visible = False
        ' btnChA_Click toggles on the button's style, so the button is reset with the form and the
        ' toggle below shows it, also on a later connect.
        btnChA.FlatStyle = FlatStyle.System
        If registry.ReadRegistry("ChA", "Visible", True) Then
            Me.btnChA_Click(Me, Nothing)
        End If
        Me.btnChA.Text = dataRead.channelConfig(0).channelDescription

        ' Show ChB form depending on saved coordinates
        frmChB.Show()
        frmChB.Visible = False
        btnChB.FlatStyle = FlatStyle.System
        If registry.ReadRegistry("ChB", "Visible", True) Then
            Me.btnChB_Click(Me, Nothing)
        End If
        Me.btnChB.Text = dataRead.channelConfig(1).channelDescription
    End Sub
    ' This procedure save data configuration in according to last application configuration
    Private Sub saveStatus()
        frmChA.saveChA()
        frmChB.saveChB()
        frmOnAir.saveOnAir()
        If Log.flagDebug Then
            frmLog.saveLog()
        End If
    End Sub
    ' Update registry information from previous release
    Private Sub updateRegistry()
        Dim Version As String = registry.ReadRegistry("Main", "Version", CURRENT_SW)
        ' Ordinal string comparison, so it only works with two-digit fields: "02.03" < "02.04" and
        ' is wiped, "02.06" is kept. A missing key defaults to "02.06", so a fresh install skips
        ' the wipe.
        If Version >= "02.04" Then
            ' registry already updated to this version
            Exit Sub
        End If
        ' Clears all stored settings before the version is written back, so every later
        ' ReadRegistry call in this load returns its default.
        registry.DeleteRegistry(Nothing, Nothing)
        ' write initial Version
        Version = CURRENT_SW
        registry.WriteRegistry("Main", "Version", Version)
    End Sub
    '-----------------------------------------------------------------------------------------------------
#End Region

#Region " SWR Meter GUI routines "
    '-----------------------------------------------------------------------------------------------------
    ' Update Connection status information
    Private Sub setOnLineLed(ByVal status As Integer)
        Dim img As Bitmap = Nothing
        Select Case status
            Case 0
                tssOnLine.Text = "Off Line"
                img = My.Resources.red_off
            Case 1
                tssOnLine.Text = "Connecting"
                img = My.Resources.red_on
            Case 2
                tssOnLine.Text = "On Line"
                img = My.Resources.green_blink
            Case 3
                tssOnLine.Text = "Collecting Data"
                img = My.Resources.yellow_blink
            Case 4
                tssOnLine.Text = "On Hold"
                img = My.Resources.red_on
            Case 5
                tssOnLine.Text = "WAIT"
                img = My.Resources.red_on
        End Select
        ' A status outside 0 to 5 leaves the text unchanged and clears the icon.
        tssOnLine.Image = img
        ' Repaints now, so the status change shows even during blocking work such as the connect
        ' dialog.
        Me.Refresh()
    End Sub
    ' Start DataLog operations
    Private Sub startDataLog()
        Dim msgFileCreation As String
        Dim headFile As String
        Dim streamWrite As System.IO.StreamWriter
        Dim DataPwrZero As Boolean = registry.ReadRegistry("Main", "DataPwrZero", False) ' do not save data with zero power

        ' set filename to save
        dataLogFileName = (registry.ReadRegistry("Main", "DataLogPath", CommonFunctions.getdataDir()) + "\" + DATA_LOG_FILENAME)
        Log.logTitle("Start DataLog mode")

        ' open/create file data log
        Try
            If registry.ReadRegistry("Main", "DataClear", False) Then ' true means delete and create new datalog file
                Dim fi As FileInfo = New FileInfo(dataLogFileName)
                ' FileInfo.Delete does nothing if the file is missing, so the first run with
                ' DataClear set does not fail here.
                fi.Delete()
                streamWrite = New StreamWriter(dataLogFileName, True, Encoding.Default, 2)
                msgFileCreation = "SWR: Create new DataLog ["
            Else
                streamWrite = New StreamWriter(dataLogFileName, True)
                msgFileCreation = "SWR: Open/Create DataLog ["
            End If
        Catch e As Exception
            Log.logMsg(MessageType.Error, "SWR: ERROR(0) opening/creating DataLog [" & e.Message & "].")
            ' Resets the button, LED and menu to the logging-off state so the GUI does not show
            ' logging that never started.
            stopDataLog()
            Exit Sub
        End Try
        Log.logMsg(MessageType.Info, msgFileCreation & dataLogFileName & "].")

        ' Must be present to avoid ignore field inside FRGraph or default viewer
        headFile = "DateTime;PwrDirA;PwrRefA;PwrDirMaxA;PwrRefMaxA;PwrDirB;PwrRefB;PwrDirMaxB;PwrRefMaxB"
        ' The header is written on every start, including when appending. Two sessions on the same
        ' file give two header lines.
        streamWrite.Write(headFile)
        streamWrite.Write(vbCrLf)
        streamWrite.Close()
        streamWrite.Dispose()

        ' change GUI interface
        tmrDataLog.Interval = registry.ReadRegistry("Main", "DataTime", 1000)
        tmrDataLog.Enabled = True
        btnDataLog.Text = "Log OFF"
        setOnLineLed(3)
        tsmLog.Checked = True

        Log.logMsg(MessageType.Info, "SWR: Start collecting DataLog.")
    End Sub
    ' Write Data; when DataPwrZero is set, records with no power are not written
    '
    Private Sub writeDataLog()
        Dim streamWrite As System.IO.StreamWriter
        Dim powerChannel As Single = 0
        Dim DataPwrZero As Boolean = registry.ReadRegistry("Main", "DataPwrZero", False) ' do not save data with zero power

        ' sum forward and max forward power of both channels
        powerChannel = frmChA.panelChA.meterData.wFwd + frmChA.panelChA.meterData.wFwdMax + frmChB.panelChB.meterData.wFwd + frmChB.panelChB.meterData.wFwdMax
        ' Example: wFwd and wFwdMax are 0 on both channels, so the sum is 0 and the row is skipped
        ' when DataPwrZero is set. Any non-zero peak keeps the row.
        If DataPwrZero And (powerChannel = 0) Then
            tmrDataLog.Enabled = True ' attiva nuova lettura file CSV
            Exit Sub
        End If

        ' open/append file data log
        Try
            streamWrite = New StreamWriter(dataLogFileName, True)
        Catch ex As Exception
            ' The file may be held by another program for a while: the next tick tries again.
            Log.logMsg(MessageType.Error, "SWR: ERROR(2) writing DataLog file [" & ex.Message & "].")
            tmrDataLog.Enabled = True ' attiva nuova lettura file CSV
            Exit Sub
        End Try
        ' Lock file with SyncLock
        SyncLock (Log.lockFile)
            Try
                ' Start row with datetime
                streamWrite.Write(System.DateTime.Now)
                ' write ChA
                writeRecord(streamWrite, frmChA.panelChA.meterData)
                ' write ChB
                writeRecord(streamWrite, frmChB.panelChB.meterData)

                ' A row holds 9 fields, as the header does:
                ' date;FwdA;RevA;FwdMaxA;RevMaxA;FwdB;RevB;FwdMaxB;RevMaxB.
                streamWrite.Write(Chr(13) + Chr(10))
                streamWrite.Close()
                tmrDataLog.Enabled = True ' attiva nuova lettura file CSV
            Catch ex As Exception
                Log.logMsg(MessageType.Error, "SWR: ERROR(2) writing DataLog file [" & ex.Message & "].")
                tmrDataLog.Enabled = True ' attiva nuova lettura file CSV
            End Try
        End SyncLock
        streamWrite.Close()
        streamWrite.Dispose()
    End Sub
    ' write record (Channel information) to DataLog file
    '
    Private Sub writeRecord(ByVal stream As StreamWriter, ByVal data As chData)
        Try
            ' Numbers and the date use the current culture's format. The ';' separator keeps a
            ' comma decimal such as "1,5" inside one field.
            stream.Write(CSV_CHAR)
            stream.Write(data.wFwd)
            stream.Write(CSV_CHAR)
            stream.Write(data.wRev)
            stream.Write(CSV_CHAR)
            stream.Write(data.wFwdMax)
            stream.Write(CSV_CHAR)
            stream.Write(data.wRevMax)
        Catch ex As Exception
            Log.logMsg(MessageType.Error, "SWR: ERROR(1) writing DataLog file [" & ex.Message & "].")
        End Try
    End Sub
    ' Stop DataLog operations
    '
    Private Sub stopDataLog()
        tmrDataLog.Enabled = False
        btnDataLog.Text = "Log ON"
        setOnLineLed(2)
        tsmLog.Checked = False

        Log.logMsg(MessageType.Info, "SWR: Stop collecting DataLog.")
        Log.logTitle("Stop DataLog mode")
    End Sub
    ' Start SWR Alarm timer
    '
    Private Sub enableSwrAlarm()
        ' restart SWR Alarm timer if not already running: stopSwrAlarm() will be called
        ' when Swr is normal.
        If Not tmrSwrAlarm.Enabled Then
            ' The guard lets repeated alarm readings leave a running countdown alone. Stop then
            ' Start restarts the interval from zero, and Start leaves the timer enabled.
            tmrSwrAlarm.Enabled = True
            tmrSwrAlarm.Stop()
            tmrSwrAlarm.Start()
        End If
    End Sub
    ' SWR Alarm is disabled at startup or when SWR is normal
    '
    Private Sub stopSwrAlarm()
        tmrSwrAlarm.Stop()
    End Sub
    ' manage Button set when connected/disconnected
    '
    Private Sub setOnLineButton(ByVal connected As Boolean)
        If connected Then
            btnConnect.Visible = False
            btnSwrAlarm.Enabled = True
            btnCommand.Enabled = True
            btnDataLog.Enabled = True
            ' change menu in frmMain
            tsmLog.Enabled = True
            tsmSleep.Enabled = True
        Else ' disabled
            btnConnect.Visible = True
            btnCommand.Enabled = False
            btnDataLog.Enabled = False
            btnSwrAlarm.Enabled = False
            ' change menu in frmMain
            tsmLog.Enabled = False
            tsmSleep.Enabled = False
        End If
    End Sub
#End Region

#Region " GUI Definition "
    '-----------------------------------------------------------------------------------------------
    Public ReadOnly Property status() As Integer
        Get
            ' Only ever 0 in this form.
            status = myStatus
        End Get
    End Property

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        connect()
        If frmConnect.status = onLineStatus.onLine Then
            readStatus()
            frmConnect.startContinuosRxData()
            ' Starts the countdown without checking SWR. The first normal reading cancels it.
            enableSwrAlarm()
            btnConnect.Visible = False
            btnCommand.Enabled = True
            btnDataLog.Enabled = True
            tsmLog.Enabled = True
        Else ' not connected
            stopSwrAlarm()
            btnCommand.Enabled = False
            btnDataLog.Enabled = False
            tsmLog.Enabled = False
            btnConnect.Visible = True
        End If
    End Sub

    Public Sub btnChA_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnChA.Click
        If btnChA.FlatStyle = FlatStyle.Flat Then
            btnChA.FlatStyle = FlatStyle.System
            frmChA.Visible = False
        Else
            btnChA.FlatStyle = FlatStyle.Flat
            frmChA.Visible = True
        End If
    End Sub

    Public Sub btnChB_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnChB.Click
        If btnChB.FlatStyle = FlatStyle.Flat Then
            btnChB.FlatStyle = FlatStyle.System
            frmChB.Visible = False
        Else
            btnChB.FlatStyle = FlatStyle.Flat
            frmChB.Visible = True
        End If
    End Sub

    Private Sub btnCommand_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCommand.Click
        If frmConnect.status <> onLineStatus.onLine Then
            Exit Sub
        End If
        frmCommand.Show()
    End Sub

    ' init datalog filename, set datalog start message
    Private Sub btnDataLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDataLog.Click
        If frmConnect.status <> onLineStatus.onLine Then
            Exit Sub
        End If

        ' open/create datalog file
        If btnDataLog.Text = "Log ON" Then
            startDataLog()
        Else
            stopDataLog()
        End If
    End Sub

    Private Sub btnSwrAlarm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSwrAlarm.Click
        ' InStr returns a position, so any match counts as True. The button text holds the enabled
        ' state.
        If InStr(btnSwrAlarm.Text, "Enable") Then
            btnSwrAlarm.Text = "Disable SWR Alarm"
            ' The mode is re-read because disabling set it to 0.
            swrAlarmMode = registry.ReadRegistry("Main", "SwrAlarmMode", 0)
            enableSwrAlarm()
            Log.logMsg(MessageType.Info, "SWR: alarm enabled.")
        Else
            btnSwrAlarm.Text = "Enable SWR Alarm"
            swrAlarmMode = 0
            tmrSwrAlarm.Enabled = False
            Log.logMsg(MessageType.Info, "SWR: alarm disabled.")
        End If
    End Sub

    Private Sub tsmSetUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmSetUp.Click
        ' The alarm stays off while the setup dialog is open. On return it is started without
        ' checking SWR, and the next normal reading stops it.
        stopSwrAlarm()
        frmSetUp.ShowDialog()
        If frmConnect.status = onLineStatus.onLine Then
            enableSwrAlarm()
        End If
    End Sub

    Private Sub tsmAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmAbout.Click
        frmAbout.ShowDialog()
    End Sub

    Private Sub tsmExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmExit.Click
        Me.Close()
    End Sub

    Private Sub tsmSleep_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmSleep.Click
        If frmConnect.status = onLineStatus.onLine Then
            Log.logMsg(MessageType.Info, "SWR: Switch OFF SWM unit.")
            ' Once the unit is switched off, status is set to 0 so FormClosing does not try
            ' stopConnection on it; receiving stops and the port closes here instead, without a
            ' command.
            frmConnect.sendCMD(CMD_GOTO_SLEEP)
            frmConnect.status = onLineStatus.offLine
            frmConnect.comm.pauseRX()
            frmConnect.comm.ClosePort()
        End If
        Me.Close()
    End Sub

    Private Sub tsmLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmLog.Click
        ' The menu and the button share the button's text-based state.
        btnDataLog_Click(Me, e)
    End Sub

    '-----------------------------------------------------------------------------------------------
    ''' <summary>
    ''' This allows different threads to invoke calls to controls on the form.
    ''' This ensures thread-safe method of updating the display
    ''' </summary>
    ''' <param name="action"></param>
    ''' <param name="textToDisplay"></param>
    ''' <remarks></remarks>
    Public Sub MyMarshalToForm(ByVal action As String, ByVal textToDisplay As String)
        Dim args() As Object = {action, textToDisplay}
        Dim d As MarshalToForm

        Try
            'will be marshalled to thread that handle this control
            d = AddressOf AccessForm
            ' Invoke runs AccessForm on the thread that owns the form. It throws when the form
            ' handle does not exist, which the Catch ignores.
            Me.Invoke(d, args)
        Catch ex As Exception
            ' Ignore it, form is not shown
        End Try
    End Sub
    Private Delegate Sub MarshalToForm(ByVal action As String, ByVal textToAdd As String)
    '-----------------------------------------------------------------------------------------------
    ''' <summary>
    ''' This is the function that actually displays text on the form.
    ''' It cannot be called directly, but only by the MarshalToForm method above.
    ''' </summary>
    ''' <param name="action"></param>
    ''' <param name="formText"></param>
    ''' <remarks></remarks>
    Private Sub AccessForm(ByVal action As String, ByVal formText As String)
        Try
            Select Case action
                Case "AddItemToListBox"
                    ' unused
                Case "AddItemToTextBox"
                    ' unused
                Case "EnableCmdOnce"
                    ' unused
                Case "ScrollToBottomOfListBox"
                    ' unused
                Case "TextBoxSelectionStart"
                    ' unused
            End Select
        Catch ee As Exception
            CommonFunctions.DisplayException(Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ee)
            ' Rethrows after displaying the exception so the caller still sees it, with the stack
            ' kept.
            Throw
        End Try
    End Sub
    '-----------------------------------------------------------------------------------------------
    ' tmrDataLog interval order next step to writeDataLog
    '
    Private Sub tmrDataLog_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrDataLog.Tick
        ' The timer is switched off for the duration of the write so ticks cannot overlap.
        ' writeDataLog switches it back on when it is done, also after a skipped row or an error.
        tmrDataLog.Enabled = False
        writeDataLog()
    End Sub
    ' tmrSwrAlarm interval execute alarm depending on alarm mode
    '
    Private Sub tmrSwrAlarm_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrSwrAlarm.Tick
        Dim swrProgramName As String = registry.ReadRegistry("Main", "SwrUserPgm", "C:\Windows\Media\tada.wav")
        ' The counter is never reset by stopSwrAlarm, so it counts ticks across separate alarm
        ' events. The 11th firing sets the mode to 0, so the Select below takes the disabled
        ' branch.
        swrAlarmCounter += 1
        If (swrAlarmCounter > 10) Then
            Log.logMsg(MessageType.Info, "SWR: alarm disabled, counter overflow [" & swrAlarmCounter.ToString() & "].")
            swrAlarmMode = 0
            swrAlarmCounter = 0
            btnSwrAlarm.Text = "Enable SWR Alarm"
        End If
        Log.logMsg(MessageType.Info, "SWR: Alarm engaged, mode[" & swrAlarmMode.ToString() & "].")

        Select Case swrAlarmMode
            Case 0 'disabled
                Log.logMsg(MessageType.Info, "SWR: alarm disabled.")
            Case 1  'message
                ' The mode is cleared before the modal MsgBox because the timer keeps running. A
                ' tick that arrives while the box is open then finds mode 0.
                swrAlarmMode = 0
                MsgBox("SWR ALARM has been engaged (alarm will be disabled).", MsgBoxStyle.Exclamation, "SWR Alarm Engaed")
                btnSwrAlarm.Text = "Enable SWR Alarm"
                Log.logMsg(MessageType.Info, "SWR: alarm disabled.")
            Case 2  'message and reset
                ' The timer stops and, as in mode 1, the mode is cleared while the modal MsgBox is
                ' open, so no reading restarts it; the mode is set again before the restart.
                stopSwrAlarm()
                swrAlarmMode = 0
                MsgBox("SWR ALARM has been engaged [" & swrAlarmCounter.ToString() & "]." & Chr(13) & "Alarm will be restarted.",
                       MsgBoxStyle.Exclamation, "SWR Alarm Engaed")
                swrAlarmMode = 2
                Log.logMsg(MessageType.Info, "SWR: alarm enabled.")
                enableSwrAlarm()
            Case 3  'disable and execute pgm
                ' Mode 3 fires once: the mode is cleared before the program starts, and a failed
                ' start is only logged.
                swrAlarmMode = 0
                btnSwrAlarm.Text = "Enable SWR Alarm"
                Log.logMsg(MessageType.Info, "SWR: disable alarm & execute: [" & swrProgramName & "].")
                Try
                    ' Process.Start opens the file with its associated program, so a sound file
                    ' such as the default path is played rather than executed.
                    System.Diagnostics.Process.Start(swrProgramName)
                Catch ee As Exception
                    Log.logMsg(MessageType.Info, "SWR: execute ERROR [" & ee.Message & "].")
                End Try
            Case 4  'repeted and execute pgm on reset
                Log.logMsg(MessageType.Info, "SWR: enable alarm again & execute [" & swrProgramName & "].")
                Try
                    System.Diagnostics.Process.Start(swrProgramName)
                Catch ee As Exception
                    Log.logMsg(MessageType.Info, "SWR: execute ERROR [" & ee.Message & "].")
                End Try
                enableSwrAlarm()
        End Select
    End Sub
#End Region

#Region " Message Loop Procedure "
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        ' Every message has to reach the base class or the window stops working.
        MyBase.WndProc(m)

    End Sub
#End Region
End Class
