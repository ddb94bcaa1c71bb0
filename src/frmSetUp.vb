
''' <summary>
''' Lets the user view and edit the meter settings, filling the controls on load from the shared
''' meterConfig and channelConfig values and from registry keys under Main, ChA, ChB and UsbPort.
''' readParameters runs once from the load handler. updateParameters runs only from the Save button:
''' it compares each unit parameter with its shared value, stores and sends each one that changed,
''' then writes the other settings to the registry. Every unit command goes through sendIfOnLine, so
''' off line only the shared values and the registry change. Save then restarts and ends the
''' process, Exit closes without writing, and Default deletes the registry and ends.
''' </summary>
Public Class frmSetUp
    Private registry As Registry = New Registry()
    ''' <summary>
    ''' Holds the forced port name from the registry in the form COM plus a number; readParameters
    ''' turns the digits after the third character into nudUSBport's value.
    ''' </summary>
    Private myPortName As String = "COM1"
    Private openSet As Boolean
    ''' <summary>
    ''' Created in code by the load handler and placed on the Bridge tab; updateParameters calls its
    ''' updateBridgeSelection when saving.
    ''' </summary>
    Friend WithEvents panelBridge As PanelSelectBridge

    Private Sub frmSetUp_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Logged on every Me.Close, including the Cancel path of the load handler and the Exit
        ' button.
        Call logTitle("Exit SETUP mode")
    End Sub


    Private Sub frmSetUp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call logTitle("Start SETUP mode")
        lblPortInUse.Text = ""
        ' The panel is built here rather than in the designer, with a fixed position and size in
        ' pixels inside tbpBridge.
        panelBridge = New PanelSelectBridge
        tbpBridge.Controls.Add(panelBridge)
        panelBridge.Location = New Point(10, 10)
        panelBridge.Size = New Size(400, 350)

        ' Off line means the unit is not connected. The unit-parameter groups are disabled, so
        ' values that could not be sent cannot be edited.
        If (frmConnect.status = onLineStatus.offLine) Then
            gbBridgeParameters.Enabled = False
            Me.PanelSetUpChannel0.gbBridgeParameters.Enabled = False
            Me.PanelSetUpChannel1.gbBridgeParameters.Enabled = False
            ' Cancel closes the form before readParameters runs, so no control is filled; OK keeps
            ' the form open with the unit groups disabled and logs a warning.
            If MsgBox("The SWM unit is not connected." & vbCr & _
            "The SWM unit Parameters could be initialized at default values." & _
             vbCr, vbExclamation + vbOKCancel, "SWR Meter") = MsgBoxResult.Cancel Then
                Me.Close()
                ' Needed because Close does not stop the rest of this handler from running.
                Exit Sub
            End If

            Call logMsg(MessageType.Warning, "SET: NOT CONNECTED, continue SETUP mode")
        Else
            lblPortInUse.Text = "Connected to port: " & frmConnect.portInUse
        End If
        ' Runs whether on line or off line, so off line the controls still show the last stored
        ' meterConfig and channelConfig values.
        readParameters()

        lblSWversion.Text = "S/W v" & CURRENT_SW & "  -  " & descrFW & " F/W v" & versionFW

        ' Must follow readParameters, which loads ckbDebug from the Debug registry key; the Debug
        ' tab is removed unless that flag is set.
        If Not ckbDebug.Checked Then
            tcSetUp.Controls.Remove(tbpDebug)
        End If
    End Sub


    '=================================================================================================== 
    ' update the comunication port list 
    Private portList As New ArrayList
    ''' <summary>
    ''' Replaces both the list box and portList with the list returned by frmConnect.readPortList
    ''' and logs the names joined by spaces, e.g. COM3 and COM4 give "COM3 COM4 ".
    ''' </summary>
    Private Sub updateMyPortList()
        Dim temp = ""

        lbPort.Items.Clear()
        portList.Clear()
        portList = frmConnect.readPortList()

        For Each item As String In portList
            lbPort.Items.Add(item)
            temp = temp + item + " "
        Next
        Call logMsg(MessageType.Info, "SET: Port list: " & temp)
    End Sub

    '------------------------------------------------------------------------------------- 
    Private Function numeroScala(ByVal descrScala As String) As String
        ' Scans column 0 of pwrScaleArray for the description and returns column 1 of that row as
        ' text; the first matching row wins, and if no row matches the result is "1".
        For i = 0 To pwrScaleArray.GetUpperBound(0)
            If descrScala = pwrScaleArray(i, 0) Then
                Return (pwrScaleArray(i, 1).ToString())
            End If
        Next
        Return ("1")
    End Function


    ''' <summary>
    ''' Unit values come from meterConfig and channelConfig; everything else comes from the
    ''' registry, each call passing a section, a key and the default value given as third argument.
    ''' </summary>
    Private Sub readParameters()
        nudDelay1.Value = meterConfig.wDelay1
        nudDelay2.Value = meterConfig.wDelay2
        nudnFwdMin.Value = meterConfig.nFwdMin
        cbMinimize.Checked = registry.ReadRegistry("Main", "SwrMinimized", False)
        cbOnTop.Checked = registry.ReadRegistry("Main", "SwrOnTop", False)
        cbAlarmMode.SelectedIndex = registry.ReadRegistry("Main", "SwrAlarmMode", 0)
        ' Copies the combo box's SelectedText into its Text after the index is set.
        cbAlarmMode.Text = cbAlarmMode.SelectedText
        nudAlarmDelay.Value = registry.ReadRegistry("Main", "SwrAlarmDelay", 3)
        tbSwrUserPgm.Text = registry.ReadRegistry("Main", "SwrUserPgm", "C:\Windows\Media\tada.wav")
        nudScaleDelay.Value = meterConfig.scalaDelay
        cbOnAir.Checked = registry.ReadRegistry("Main", "OnAirVisible", False)
        nudDelayOnAir.Value = registry.ReadRegistry("Main", "OnAirDelay", 1)
        cbOnAirBlink.Checked = registry.ReadRegistry("Main", "OnAirBlink", False)

        ' channel A
        PanelSetUpChannel0.Location = New Point(0, 0)
        ' Channel A uses registry section ChA and channelConfig(0); channel B below mirrors it
        ' with ChB and channelConfig(1).
        PanelSetUpChannel0.tbChannelDesc.Text = registry.ReadRegistry("ChA", "Name", "Channel A")
        PanelSetUpChannel0.cbScaleMult1.Text = channelConfig(0).scala1Desc
        PanelSetUpChannel0.cbScaleMult2.Text = channelConfig(0).scala2Desc
        PanelSetUpChannel0.nudMaxSwr.Value = channelConfig(0).maxSWR
        PanelSetUpChannel0.nudScaleMax.Value = channelConfig(0).wScalaMax
        PanelSetUpChannel0.nudScaleMin.Value = channelConfig(0).wScalaMin
        PanelSetUpChannel0.cbOnTop.Checked = registry.ReadRegistry("ChA", "OnTop", False)
        ' Only the value 512 checks the expand box; any other value leaves it unchecked, and
        ' updateParameters writes back only 512 or 0.
        If channelConfig(0).scalaExp = 512 Then
            PanelSetUpChannel0.cbExpandBar.Checked = True
        Else
            PanelSetUpChannel0.cbExpandBar.Checked = False
        End If
        PanelSetUpChannel0.comboGui.SelectedIndex = registry.ReadRegistry("ChA", "Meter", 0)
        PanelSetUpChannel0.nudPeakDelay.Value = registry.ReadRegistry("ChA", "PeakDelay", 1)
        PanelSetUpChannel0.nudPeakDown.Value = registry.ReadRegistry("ChA", "PeakDown", 5)

        ' channel B
        PanelSetUpChannel1.Location = New Point(0, 0)
        PanelSetUpChannel1.tbChannelDesc.Text = registry.ReadRegistry("ChB", "Name", "Channel B")
        PanelSetUpChannel1.cbScaleMult1.Text = channelConfig(1).scala1Desc
        PanelSetUpChannel1.cbScaleMult2.Text = channelConfig(1).scala2Desc
        PanelSetUpChannel1.nudMaxSwr.Value = channelConfig(1).maxSWR
        PanelSetUpChannel1.nudScaleMax.Value = channelConfig(1).wScalaMax
        PanelSetUpChannel1.nudScaleMin.Value = channelConfig(1).wScalaMin
        PanelSetUpChannel1.cbOnTop.Checked = registry.ReadRegistry("ChB", "OnTop", False)
        If channelConfig(1).scalaExp = 512 Then
            PanelSetUpChannel1.cbExpandBar.Checked = True
        Else
            PanelSetUpChannel1.cbExpandBar.Checked = False
        End If
        PanelSetUpChannel1.comboGui.SelectedIndex = registry.ReadRegistry("ChB", "Meter", 0)
        PanelSetUpChannel1.nudPeakDelay.Value = registry.ReadRegistry("ChB", "PeakDelay", 1)
        PanelSetUpChannel1.nudPeakDown.Value = registry.ReadRegistry("ChB", "PeakDown", 5)

        ' Data Log Path
        txtDataLogPath.Text = registry.ReadRegistry("Main", "DataLogPath", getdataDir())
        lblDataLogPath.Text = "[" & DATA_LOG_FILENAME & "] file path"
        cbDataLogPwrZero.Checked = registry.ReadRegistry("Main", "DataPwrZero", False)
        cbDataLogClearFile.Checked = registry.ReadRegistry("Main", "DataClear", False)
        nudDataLogTime.Value = registry.ReadRegistry("Main", "DataTime", 1000)

        'usbPort 
        Dim myPort As Integer
        ' Example: "COM12" gives Substring(3, 2) = "12", so myPort is 12; a result of 0 or less
        ' becomes 1 so nudUSBport never gets zero.
        myPortName = registry.ReadRegistry("UsbPort", "ForcedPort", "COM1")
        myPort = Int(myPortName.Substring(3, myPortName.Length - 3))
        If myPort <= 0 Then
            myPort = 1
        End If
        nudUSBport.Value = myPort
        ' The two radio buttons are set as opposites from the single AutoSelect key.
        rbtnAutoSelect.Checked = registry.ReadRegistry("UsbPort", "AutoSelect", True)
        rbtnForced.Checked = Not rbtnAutoSelect.Checked

        nudTimeout.Value = registry.ReadRegistry("UsbPort", "RetryTime", 2000)
        ToolTip.SetToolTip(nudTimeout, "If the SWM unit connection has been lost," & vbCr & "this is the delay time before to try to reconnect.")
        ' The port list is refreshed each time the form loads, as well as by btnPortList.
        updateMyPortList()
        chbAutoConnect.Checked = registry.ReadRegistry("UsbPort", "AutoConnect", True)

        ' DEBUG
        ckbDebug.Checked = registry.ReadRegistry("Main", "Debug", False)
        txtDebugLogPath.Text = registry.ReadRegistry("Main", "DebugLogPath", getdataDir())
        lblDebugLogPath.Text = "[" & DEBUG_LOG_FILENAME & "] file path"

    End Sub

    '------------------------------------------------------------------------------------- 
    Private Sub updateParameters()
        ' Commands are only transmitted on line (see sendIfOnLine). The continuous receive is
        ' stopped before any of them is sent.
        If frmConnect.status = onLineStatus.onLine Then
            frmConnect.stopContinuosRxData()
        End If
        ' Built only when a scale multiplier changes, from four numeroScala results.
        Dim tx As String = ""
        ' Each unit parameter follows the same steps: compare the control with the shared value,
        ' store the new value, then send the command prefix, the value formatted with FORMAT_Z5
        ' and a carriage return; unchanged values are not sent.
        If nudDelay1.Value <> meterConfig.wDelay1 Then
            meterConfig.wDelay1 = CInt(nudDelay1.Value)
            sendIfOnLine(CMD_SetDelay1 & Format(meterConfig.wDelay1, FORMAT_Z5) & vbCr)
        End If

        If nudDelay2.Value <> meterConfig.wDelay2 Then
            meterConfig.wDelay2 = CInt(nudDelay2.Value)
            sendIfOnLine(CMD_SetDelay2 & Format(meterConfig.wDelay2, FORMAT_Z5) & vbCr)
        End If

        If nudnFwdMin.Value <> meterConfig.nFwdMin Then
            meterConfig.nFwdMin = CInt(nudnFwdMin.Value)
            sendIfOnLine(CMD_SetnFwdMin & Format(meterConfig.nFwdMin, FORMAT_Z5) & vbCr)
        End If

        If nudScaleDelay.Value <> meterConfig.scalaDelay Then
            meterConfig.scalaDelay = CInt(nudScaleDelay.Value)
            sendIfOnLine(CMD_SetScaleDelay & Format(meterConfig.scalaDelay, FORMAT_Z5) & vbCr)
        End If

        ' Registry settings are written on every save, changed or not.
        registry.WriteRegistry("Main", "SwrMinimized", cbMinimize.Checked)
        registry.WriteRegistry("Main", "SwrOnTop", cbOnTop.Checked)
        registry.WriteRegistry("Main", "SwrAlarmMode", cbAlarmMode.SelectedIndex)
        registry.WriteRegistry("Main", "SwrAlarmDelay", nudAlarmDelay.Value)
        registry.WriteRegistry("Main", "SwrUserPgm", tbSwrUserPgm.Text)
        registry.WriteRegistry("Main", "OnAirVisible", cbOnAir.Checked)
        registry.WriteRegistry("Main", "OnAirDelay", nudDelayOnAir.Value)
        registry.WriteRegistry("Main", "OnAirBlink", cbOnAirBlink.Checked)

        ' channel A
        registry.WriteRegistry("ChA", "Name", PanelSetUpChannel0.tbChannelDesc.Text)
        registry.WriteRegistry("ChA", "OnTop", PanelSetUpChannel0.cbOnTop.Checked)
        If PanelSetUpChannel0.nudMaxSwr.Value <> channelConfig(0).maxSWR Then
            channelConfig(0).maxSWR = CInt(PanelSetUpChannel0.nudMaxSwr.Value)
            sendIfOnLine(CMD_SetSwrMaxA & Format(channelConfig(0).maxSWR, FORMAT_Z5) & vbCr)
        End If

        If PanelSetUpChannel0.nudScaleMin.Value <> channelConfig(0).wScalaMin Then
            channelConfig(0).wScalaMin = CInt(PanelSetUpChannel0.nudScaleMin.Value)
            ' The unit receives the scale limits multiplied by 10 while channelConfig keeps the
            ' plain value, e.g. a minimum of 5 is stored as 5 and sent as 50.
            sendIfOnLine(CMD_SetScaleMinA & Format(channelConfig(0).wScalaMin * 10, FORMAT_Z5) & vbCr)
        End If

        If PanelSetUpChannel0.nudScaleMax.Value <> channelConfig(0).wScalaMax Then
            channelConfig(0).wScalaMax = CInt(PanelSetUpChannel0.nudScaleMax.Value)
            sendIfOnLine(CMD_SetScaleMaxA & Format(channelConfig(0).wScalaMax * 10, FORMAT_Z5) & vbCr)
        End If
        If PanelSetUpChannel0.cbExpandBar.Checked Then
            channelConfig(0).scalaExp = 512
        Else
            channelConfig(0).scalaExp = 0
        End If
        ' Unlike the parameters above, the expand-bar command is sent on every save even when the
        ' box was not changed.
        sendIfOnLine(CMD_ScalaExpA & Format(channelConfig(0).scalaExp, FORMAT_Z5) & vbCr)
        registry.WriteRegistry("ChA", "Meter", PanelSetUpChannel0.comboGui.SelectedIndex)
        registry.WriteRegistry("ChA", "PeakDelay", PanelSetUpChannel0.nudPeakDelay.Value)
        registry.WriteRegistry("ChA", "PeakDown", PanelSetUpChannel0.nudPeakDown.Value)

        ' channel B
        registry.WriteRegistry("ChB", "Name", PanelSetUpChannel1.tbChannelDesc.Text)
        registry.WriteRegistry("ChB", "OnTop", PanelSetUpChannel1.cbOnTop.Checked)
        If PanelSetUpChannel1.nudMaxSwr.Value <> channelConfig(1).maxSWR Then
            channelConfig(1).maxSWR = CInt(PanelSetUpChannel1.nudMaxSwr.Value)
            sendIfOnLine(CMD_SetSwrMaxB & Format(channelConfig(1).maxSWR, FORMAT_Z5) & vbCr)
        End If

        If PanelSetUpChannel1.nudScaleMin.Value <> channelConfig(1).wScalaMin Then
            channelConfig(1).wScalaMin = CInt(PanelSetUpChannel1.nudScaleMin.Value)
            sendIfOnLine(CMD_SetScaleMinB & Format(channelConfig(1).wScalaMin * 10, FORMAT_Z5) & vbCr)
        End If

        If PanelSetUpChannel1.nudScaleMax.Value <> channelConfig(1).wScalaMax Then
            channelConfig(1).wScalaMax = CInt(PanelSetUpChannel1.nudScaleMax.Value)
            sendIfOnLine(CMD_SetScaleMaxB & Format(channelConfig(1).wScalaMax * 10, FORMAT_Z5) & vbCr)
        End If
        If PanelSetUpChannel1.cbExpandBar.Checked Then
            channelConfig(1).scalaExp = 512
        Else
            channelConfig(1).scalaExp = 0
        End If
        sendIfOnLine(CMD_ScalaExpB & Format(channelConfig(1).scalaExp, FORMAT_Z5) & vbCr)
        registry.WriteRegistry("ChB", "Meter", PanelSetUpChannel1.comboGui.SelectedIndex)
        registry.WriteRegistry("ChB", "PeakDelay", PanelSetUpChannel1.nudPeakDelay.Value)
        registry.WriteRegistry("ChB", "PeakDown", PanelSetUpChannel1.nudPeakDown.Value)

        ' If any of the four multiplier descriptions differs, all four are sent together in the
        ' order A1, A2, B1, B2; e.g. lookups returning "1", "10", "1" and "1" give tx = "11011".
        ' The channelConfig descriptions are not updated here.
        If PanelSetUpChannel0.cbScaleMult1.Text <> channelConfig(0).scala1Desc Or _
            PanelSetUpChannel0.cbScaleMult2.Text <> channelConfig(0).scala2Desc Or _
            PanelSetUpChannel1.cbScaleMult1.Text <> channelConfig(1).scala1Desc Or _
            PanelSetUpChannel1.cbScaleMult2.Text <> channelConfig(1).scala2Desc Then
            tx = numeroScala(PanelSetUpChannel0.cbScaleMult1.Text)
            tx = tx + numeroScala(PanelSetUpChannel0.cbScaleMult2.Text)
            tx = tx + numeroScala(PanelSetUpChannel1.cbScaleMult1.Text)
            tx = tx + numeroScala(PanelSetUpChannel1.cbScaleMult2.Text)
            sendIfOnLine(CMD_TxScaleMultiplier & tx & vbCr)
        End If

        ' Data log path
        registry.WriteRegistry("Main", "DataLogPath", txtDataLogPath.Text)
        registry.WriteRegistry("Main", "DataPwrZero", cbDataLogPwrZero.Checked)
        registry.WriteRegistry("Main", "DataClear", cbDataLogClearFile.Checked)
        registry.WriteRegistry("Main", "DataTime", nudDataLogTime.Value)

        'usbPorta
        registry.WriteRegistry("UsbPort", "RetryTime", nudTimeout.Value)
        ' Stored as "COM" plus the number, the form readParameters parses back.
        registry.WriteRegistry("UsbPort", "ForcedPort", "COM" + nudUSBport.Value.ToString)
        registry.WriteRegistry("UsbPort", "AutoSelect", rbtnAutoSelect.Checked)
        registry.WriteRegistry("UsbPort", "AutoConnect", chbAutoConnect.Checked)

        ' DEBUG
        panelBridge.updateBridgeSelection()
        registry.WriteRegistry("Main", "Debug", ckbDebug.Checked)
        registry.WriteRegistry("Main", "DebugLogPath", txtDebugLogPath.Text)
        Call logTitle("SETUP parameters saved")

    End Sub

    '=================================================================================================== 
    Private Sub sendIfOnLine(ByVal command As String)
        ' Off line the command is dropped without notice; callers have already changed the shared
        ' value, so it is kept in memory but not on the unit.
        If frmConnect.status = onLineStatus.onLine Then
            frmConnect.sendAck(command)
        End If
    End Sub

    '-------------------------------------------------------------------------------------
    ' salva i parametri su registro di windows e restart programma 
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' Off line the user is only warned: updateParameters still runs, changing the shared
        ' values and writing the registry, and just the unit commands are skipped.
        If (frmConnect.status = onLineStatus.offLine) Then
            MsgBox("The SWM unit is not connected." & vbCr & _
             "The on line parameters will be NOT SAVED.", vbExclamation, "SWR Meter")
            Call logMsg(MessageType.Warning, "SET: SWM unit not Connected, on line parameters NOT SAVED.")
        End If
        updateParameters()
        ' The End statement after restartApplication stops this process at once, so no code after
        ' the save runs in it.
        restartApplication()

        End
    End Sub

    '-------------------------------------------------------------------------------------
    ' chiude senza salvare  
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        ' Closes without saving. meterConfig and channelConfig are only changed by
        ' updateParameters, so nothing edited here is kept. Closing first lets Mono enable the
        ' other windows again, as disposing alone does not.
        Me.Close()
        Me.Dispose()
    End Sub

    '=================================================================================================== 
    Private Sub btnPortList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPortList.Click
        updateMyPortList()
    End Sub

    Private Sub btnDebugLogPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDebugLogPath.Click
        ' The same dialog serves both path buttons; it opens at the current text box path and
        ' changes the text only on OK.
        With FolderBrowserDialog1
            .RootFolder = Environment.SpecialFolder.Desktop
            .SelectedPath = txtDebugLogPath.Text
            .Description = "Select the log file directory"
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                txtDebugLogPath.Text = .SelectedPath
            End If
        End With
    End Sub

    Private Sub btnDataLogPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDataLogPath.Click
        With FolderBrowserDialog1
            .RootFolder = Environment.SpecialFolder.Desktop
            .SelectedPath = txtDataLogPath.Text
            .Description = "Select the log file directory"
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                txtDataLogPath.Text = .SelectedPath
            End If
        End With

    End Sub

    Private Sub btnDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefault.Click
        ' Cancel leaves everything unchanged; OK logs, calls DeleteRegistry with both arguments
        ' Nothing and ends the process without saving any edits made on the form.
        If MsgBox("Current configuration and parameters will be discharged." & vbCr & _
               "Default values will be restored and application terminated." & vbCr & _
               "Please confirm.", vbCritical + vbOKCancel, "SetUp - Restore defaults") = vbCancel Then
            Exit Sub
        End If
        Call logMsg(MessageType.Info, "SET: delete windows registry.")
        registry.DeleteRegistry(Nothing, Nothing)
        Call logTitle("Exit SETUP and END program")
        End
    End Sub


    Private Sub btnPresetFast_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPresetFast.Click
        ' The presets only set the controls; nothing reaches the unit until Save. Fast, medium and
        ' slow use Delay1 16, 32 and 64 and Delay2 256, 512 and 512, with nFwdMin 25 in each.
        nudDelay1.Value = 16
        nudDelay2.Value = 256
        nudnFwdMin.Value = 25
    End Sub

    Private Sub btnPresetMedium_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPresetMedium.Click
        nudDelay1.Value = 32
        nudDelay2.Value = 512
        nudnFwdMin.Value = 25
    End Sub

    Private Sub btnPresetSlow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPresetSlow.Click
        nudDelay1.Value = 64
        nudDelay2.Value = 512
        nudnFwdMin.Value = 25
    End Sub

    Private Sub btnSwrUserPgm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSwrUserPgm.Click
        ' The dialog opens on the current file name, which readParameters defaults to a sound file
        ' under the Windows media folder.
        With OpenFileDialog1
            .Filter = "All files (*.*)|*.*"
            .FilterIndex = 1
            .Title = "SWR Alarm program to run"
            .FileName = tbSwrUserPgm.Text
        End With
        ' The text box changes only on OK and the chosen name is logged; it reaches the registry
        ' only when Save is pressed.
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Try
                Dim pgmName As String
                pgmName = OpenFileDialog1.FileName
                tbSwrUserPgm.Text = pgmName
                Call logMsg(MessageType.Info, "SET: Alarm pgm to run: " & pgmName)
            Catch ex As Exception
                Call logMsg(MessageType.Info, "SET: Alarm pgm to run ERROR " & ex.Message)
            End Try
        End If
    End Sub


End Class
