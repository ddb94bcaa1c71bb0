Imports System.Reflection
Imports System.Windows.Forms
Imports Forms = SWR_Meter_USB.My.MyProject

''' <summary>
''' The program as a whole, through its main window, against the stand-in unit.
''' </summary>
Public Class AppTests

    ' The program opens COM1 as the file COM1 in its working folder, so the unit's line there is
    ' the forced port.
    Friend Shared Sub UseUnit(ByVal bridge As String, ByVal driver As String, ByVal line As String)
        ' Only the file name of the line becomes the forced port; a rooted line also becomes the
        ' working folder, so the program opening that name reaches the unit's line. For example,
        ' "/tmp/u1/COM1" sets the folder "/tmp/u1" and the port "COM1", while a bare "COM1" leaves
        ' the folder as it is.
        Dim port As String = Path.GetFileName(line)
        If Path.IsPathRooted(line) Then
            Environment.CurrentDirectory = Path.GetDirectoryName(line)
        End If
        ' Automatic port search is turned off, so only ForcedPort is tried with the given bridge
        ' and driver. Every test that calls this leaves these settings behind for the next one.
        Dim reg As New Registry
        reg.WriteRegistry("Main", "Bridge", bridge)
        reg.WriteRegistry("UsbPort", "UsbDrive", driver)
        reg.WriteRegistry("UsbPort", "AutoSelect", False)
        reg.WriteRegistry("UsbPort", "ForcedPort", port)
        reg.WriteRegistry("UsbPort", "RetryTime", 2000)
    End Sub

    ' Starts the main window on the unit (SWM2, CDC), runs the action and exits.
    Private Shared Sub WithMainWindow(ByVal unit As StandInUnit, ByVal action As Action(Of frmMain))
        ' The bridge is always SWM2 over CDC, so the unit passed in must be a serial one, not
        ' started with --hid.
        UseUnit("SWM2", "CDC", unit.Line)
        Try
            ' The window must already read "On Line" when Show returns, before the action runs.
            ' ResetForms sits in Finally so it runs even when an assertion inside the action
            ' throws.
            Ui.Run(Sub()
                       Dim main As frmMain = Forms.Forms.frmMain
                       main.Show()
                       Assert.Equal("On Line", main.tssOnLine.Text)
                       action(main)
                       main.Close()
                   End Sub)
        Finally
            Ui.Run(AddressOf Ui.ResetForms)
        End Try
    End Sub

    <Fact>
    Public Sub StartShowsReadingsOnAirAndDataLogThenExitLeavesTheUnit()
        ' Channel A gets 100 W forward and 11 W reflected, so the frames carry the words 1000 and
        ' 110 in tenths. SWR = (1+0.332)/(1-0.332) ≈ 1.99, which stays below the default 3.00, so
        ' no alarm bit is set.
        Using unit As StandInUnit = New StandInUnit("COM1").Start("--fwdA", "100", "--revA", "11")
            Dim reg As New Registry
            reg.WriteRegistry("Main", "OnAirVisible", True)
            reg.WriteRegistry("Main", "DataLogPath", unit.Folder)
            reg.WriteRegistry("Main", "DataTime", 200)
            Dim csv As String = Path.Combine(unit.Folder, "SwrMeter.csv")
            WithMainWindow(unit, Sub(main)
                                     ' Steady power makes the peaks equal the readings. Channel B
                                     ' gets no power, so its peak stays 0.
                                     Assert.True(Ui.WaitFor(Function() Forms.Forms.frmChA.panelChA.meterData.wFwdMax = 100, 10))
                                     Assert.Equal(11.0F, Forms.Forms.frmChA.panelChA.meterData.wRevMax)
                                     Assert.Equal(0.0F, Forms.Forms.frmChB.panelChB.meterData.wFwdMax)
                                     Assert.Equal(Drawing.Color.Red, Forms.Forms.frmOnAir.BackColor)
                                     main.btnDataLog.PerformClick()
                                     ' Waiting for at least three lines means the header plus two
                                     ' rows; the second click then stops the log.
                                     Assert.True(Ui.WaitFor(Function() File.Exists(csv) AndAlso File.ReadAllLines(csv).Length >= 3, 10))
                                     main.btnDataLog.PerformClick()
                                 End Sub)
            Dim got() As String = unit.Received()
            ' At start the program sends, in this order, identity, take control, configuration,
            ' scale codes and then streaming. Leaving sends ":96" (exit control) somewhere later.
            Assert.Equal({":99", ":95", ":16", ":17", ":11"}, got.Take(5).ToArray())
            Assert.Contains(":96", got)
            Dim rows() As String = File.ReadAllLines(csv)
            Assert.Equal("DateTime;PwrDirA;PwrRefA;PwrDirMaxA;PwrRefMaxA;PwrDirB;PwrRefB;PwrDirMaxB;PwrRefMaxB", rows(0))
            ' The first field, the time, is skipped; the other fields repeat the powers and peaks
            ' of both channels.
            Assert.Equal({"100", "11", "100", "11", "0", "0", "0", "0"}, rows(1).Split(";"c).Skip(1).ToArray())
            Assert.Equal("True", reg.ReadRegistry("ChA", "Visible", False).ToString())
        End Using
    End Sub

    <Fact>
    Public Sub DataLogGoesOnAfterRowsWithoutPowerAndAfterTheFileWasHeld()
        Using unit As New StandInUnit("COM1")
            Dim power As String = Path.Combine(unit.Folder, "power.txt")
            ' Channel A starts with no power. The unit re-reads this file about every 200 ms, so a
            ' later write changes the readings without a restart.
            File.WriteAllText(power, "A 0 0")
            unit.Start("--input", power)
            Dim reg As New Registry
            reg.WriteRegistry("Main", "DataLogPath", unit.Folder)
            reg.WriteRegistry("Main", "DataTime", 200)
            ' The setting is put back in Finally so that later tests do not run with it.
            reg.WriteRegistry("Main", "DataPwrZero", True)
            Dim csv As String = Path.Combine(unit.Folder, "SwrMeter.csv")
            Dim rows As Func(Of Integer) = Function() File.ReadAllLines(csv).Length
            Try
                WithMainWindow(unit, Sub(main)
                                         main.btnDataLog.PerformClick()
                                         ' A condition that is never true turns WaitFor into a
                                         ' one-second pause. Logging then runs through rows with
                                         ' zero power before any power arrives.
                                         Ui.WaitFor(Function() False, 1)
                                         File.WriteAllText(power, "A 100 11")
                                         Assert.True(Ui.WaitFor(Function() rows() >= 2, 10))
                                         ' Held by another program for a while: rows follow once it lets go.
                                         Using other As New FileStream(csv, FileMode.Open, FileAccess.Read, FileShare.None)
                                             Ui.WaitFor(Function() False, 1)
                                         End Using
                                         Dim n As Integer = rows()
                                         Assert.True(Ui.WaitFor(Function() rows() > n, 10))
                                         main.btnDataLog.PerformClick()
                                     End Sub)
            Finally
                reg.WriteRegistry("Main", "DataPwrZero", False)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ExitAndSwitchOffWithDebugOnAsksTheUnitNothingMoreAndClosesTheDebugLog()
        ' HID mode: the unit writes its attributes beside its line. SWM_HID_LINES lists that line,
        ' so the device search finds it. "COM1" is not rooted, so UseUnit leaves the working
        ' folder alone.
        Using unit As New StandInUnit("HID0")
            unit.Start("--hid", unit.Line & ".hid", "--fwdA", "40", "--revA", "10")
            Environment.SetEnvironmentVariable("SWM_HID_LINES", unit.Line)
            UseUnit("SWM3", "HID", "COM1")
            Dim reg As New Registry
            reg.WriteRegistry("Main", "Debug", True)
            reg.WriteRegistry("Main", "DebugLogPath", unit.Folder)
            Try
                Ui.Run(Sub()
                           Forms.Forms.frmMain.Show()
                           ' HID mode has no streaming, so this reading can only arrive through
                           ' ":12" polls.
                           Assert.True(Ui.WaitFor(Function() Forms.Forms.frmChA.panelChA.meterData.wFwdMax = 40, 10))
                           ' Sleep is expected to make ":90" the last command the unit ever
                           ' receives, which the check after Finally asserts.
                           Forms.Forms.frmMain.tsmSleep.PerformClick()
                           ' Left open, the window would make a late line from another thread wait
                           ' for a message loop that has ended.
                           Assert.Empty(Application.OpenForms.OfType(Of frmLog)())
                           ' This half-second pause gives any late poll time to reach the unit
                           ' before Received is checked.
                           Ui.WaitFor(Function() False, 0.5)
                       End Sub)
            Finally
                reg.WriteRegistry("Main", "Debug", False)
                ' Both the stored setting and Log.flagDebug are cleared, and the HID line list is
                ' removed, so later serial tests find no HID device.
                Log.flagDebug = False
                Environment.SetEnvironmentVariable("SWM_HID_LINES", Nothing)
                Ui.Run(AddressOf Ui.ResetForms)
            End Try
            ' Switched off, the unit is polled no more.
            Assert.Equal(":90", unit.Received().Last())
        End Using
    End Sub

    <Fact>
    Public Sub ConnectButtonShowsTheChannelWindowsAgain()
        ' With AutoConnect off, the window opens without connecting. The channel windows must be
        ' visible both before and after the Connect button is pressed.
        Using unit As StandInUnit = New StandInUnit("COM1").Start()
            UseUnit("SWM2", "CDC", unit.Line)
            Dim reg As New Registry
            reg.WriteRegistry("UsbPort", "AutoConnect", False)
            Try
                Ui.Run(Sub()
                           Dim main As frmMain = Forms.Forms.frmMain
                           main.Show()
                           Assert.True(Forms.Forms.frmChA.Visible)
                           main.btnConnect.PerformClick()
                           Assert.Equal("On Line", main.tssOnLine.Text)
                           Assert.True(Forms.Forms.frmChA.Visible)
                           Assert.True(Forms.Forms.frmChB.Visible)
                           main.Close()
                       End Sub)
            Finally
                reg.WriteRegistry("UsbPort", "AutoConnect", True)
                Ui.Run(AddressOf Ui.ResetForms)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub OnAirSignStaysTheDelayAfterANewCall()
        Dim reg As New Registry
        ' OnAirDelay is 2 and is set back to 1 in Finally.
        reg.WriteRegistry("Main", "OnAirDelay", 2)
        Try
            Ui.Run(Sub()
                       Dim sign As frmOnAir = Forms.Forms.frmOnAir
                       sign.Show()
                       ' The first call must fall back to light gray within 5 s. A second call one
                       ' second later must then keep the sign lit for more than 1.5 s, so the
                       ' delay starts over from each call.
                       sign.OnAir(True)
                       Assert.True(Ui.WaitFor(Function() sign.BackColor = Drawing.Color.LightGray, 5))
                       Ui.WaitFor(Function() False, 1)
                       sign.OnAir(True)
                       Assert.False(Ui.WaitFor(Function() sign.BackColor = Drawing.Color.LightGray, 1.5))
                       sign.Close()
                   End Sub)
        Finally
            reg.WriteRegistry("Main", "OnAirDelay", 1)
            Ui.Run(AddressOf Ui.ResetForms)
        End Try
    End Sub

    <Fact>
    Public Sub SwrAlarmRunsTheProgramOnceAfterTheDelay()
        ' Channel B gets 50 W forward and 30 W reflected, so SWR = (1+0.775)/(1-0.775) ≈ 7.9 >
        ' 3.00. Every frame therefore carries alarm bit 1 while the test runs.
        Using unit As StandInUnit = New StandInUnit("COM1").Start("--fwdB", "50", "--revB", "30")
            Dim script As String = Path.Combine(unit.Folder, "alarm.sh")
            Dim mark As String = Path.Combine(unit.Folder, "alarm.out")
            File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo alarm >> " & mark & vbLf)
            ' The script is made executable so the program can start it; each run of it appends
            ' one "alarm" line.
            Process.Start("chmod", "+x " & script).WaitForExit()
            Dim reg As New Registry
            reg.WriteRegistry("Main", "SwrAlarmMode", 3)
            reg.WriteRegistry("Main", "SwrAlarmDelay", 1)
            reg.WriteRegistry("Main", "SwrUserPgm", script)
            WithMainWindow(unit, Sub(main)
                                     Assert.True(Ui.WaitFor(Function() Forms.Forms.frmChB.panelChB.meterData.swrAlarm = 1, 10))
                                     Assert.True(Ui.WaitFor(Function() main.btnSwrAlarm.Text = "Enable SWR Alarm", 5))
                                     Ui.WaitFor(Function() False, 2)
                                 End Sub)
            ' The alarm lasts well past the one-second delay, yet the file must hold exactly one
            ' line, so the program ran only once.
            Assert.Equal({"alarm"}, File.ReadAllLines(mark))
        End Using
    End Sub

    <Fact>
    Public Sub CommandWindowAndAboutShowTheUnitAndSendCommands()
        ' The unit sends 01.07 at characters 19..23 of its identity line, and About must show it.
        Using unit As StandInUnit = New StandInUnit("COM1").Start("--fw", "01.07")
            WithMainWindow(unit, Sub(main)
                                     main.btnCommand.PerformClick()
                                     Dim cmd As frmCommand = Forms.Forms.frmCommand
                                     ' The default scale codes 1414 give A scale1 code 1 (100 W)
                                     ' and B scale2 code 4 (1000 W), shown as "1KW". Range mode 0
                                     ' is auto.
                                     Assert.Equal("100W", cmd.rbScaleA1.Text)
                                     Assert.Equal("1KW", cmd.rbScaleB2.Text)
                                     Assert.True(cmd.rbScaleAauto.Checked)
                                     Assert.False(cmd.grbLCD.Visible)
                                     ' These clicks are expected to send ":01" (display mode) and
                                     ' then ":35" (channel B on scale2), which the pattern below
                                     ' checks in that order.
                                     cmd.btnSwrA.PerformClick()
                                     cmd.rbScaleB2.PerformClick()
                                     cmd.Close()
                                     Ui.ClickWhen(Function() Forms.Forms.frmAbout.Visible, Forms.Forms.frmAbout.btnOK)
                                     main.tsmAbout.PerformClick()
                                     Assert.Contains("S/W v02.06", Forms.Forms.frmAbout.lblAbout.Text)
                                     Assert.Contains("SWM2 RS232 F/W v01.07", Forms.Forms.frmAbout.lblAbout.Text)
                                 End Sub)
            Dim got As String = String.Join(" ", unit.Received())
            ' A command whose answer is lost is sent again, as sendAck retries, and a sync (:11) may
            ' come between.
            Assert.Matches(":01( :01)*( :11)+ :35( :35)*( :11)+", got)
        End Using
    End Sub

    <Fact>
    Public Sub SetupShowsTheUnitAndSaveSendsWhatChanged()
        Using unit As StandInUnit = New StandInUnit("COM1").Start()
            WithMainWindow(unit, Sub(main)
                                     Dim setup As frmSetUp = Forms.Forms.frmSetUp
                                     setup.Show()
                                     ' These values come from the unit's ":16" defaults: delay1 32
                                     ' and maxSWR A 300.
                                     Assert.Equal(32D, setup.nudDelay1.Value)
                                     Assert.Equal(300D, setup.PanelSetUpChannel0.nudMaxSwr.Value)
                                     Assert.Equal("1KW", setup.PanelSetUpChannel1.cbScaleMult2.Text)
                                     Assert.Equal("S/W v02.06  -  SWM2 RS232 F/W v01.05", setup.lblSWversion.Text)
                                     ' The preset is expected to send delay1 16 and delay2 256.
                                     ' Max SWR 250 is sent as ":2100250", and 250 W is code 7,
                                     ' which makes the scale codes 1474. nFwdMin is unchanged, so
                                     ' ":2000025" must not be sent.
                                     setup.btnPresetFast.PerformClick()
                                     setup.PanelSetUpChannel0.nudMaxSwr.Value = 250
                                     setup.PanelSetUpChannel1.cbScaleMult1.Text = "250W"
                                     ' Save without the restart that follows it.
                                     GetType(frmSetUp).GetMethod("updateParameters", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(setup, Nothing)
                                     setup.Close()
                                     ' The configuration is read back from the unit itself, so it
                                     ' shows that the unit stored the new values.
                                     dataRead.readBridgeConfig(Forms.Forms.frmConnect.sendAndReceive(":16" & vbCr))
                                     Assert.Equal(16, dataRead.meterConfig.wDelay1)
                                     Assert.Equal(250, dataRead.channelConfig(0).maxSWR)
                                 End Sub)
            Dim got() As String = unit.Received()
            Assert.Contains(":2300016", got)
            Assert.Contains(":2400256", got)
            Assert.Contains(":2100250", got)
            Assert.Contains(":371474", got)
            Assert.DoesNotContain(":2000025", got)
            Assert.Equal("SWM2", New Registry().ReadRegistry("Main", "Bridge", "NONE"))
        End Using
    End Sub

End Class
