Imports System.Windows.Forms

''' <summary>
''' The connect window and the drivers it picks, against the stand-in unit.
''' </summary>
Public Class ConnectionTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("SWM_HID_LINES", Nothing)
        Environment.SetEnvironmentVariable("SWM_D2XX_LINES", Nothing)
        Log.flagDebug = False
        Ui.Run(AddressOf Ui.ResetForms)
    End Sub

    ' Connects through a new connect window, streams until a frame arrives and closes the
    ' connection; gives the last frame.
    Private Shared Function ConnectAndStream(ByVal foundOn As String) As Byte()
        ' Stays Nothing unless every assertion below passes, since Ui.Run rethrows the first
        ' failure on the calling thread.
        Dim frame() As Byte = Nothing
        Ui.Run(Sub()
                   Dim con As New frmConnect
                   Dim sink As New EventSink(con)
                   con.ShowDialog()
                   ' A found unit leaves status 2; the other tests see 0 after not found or after
                   ' a loss.
                   Assert.Equal(2, con.status)
                   Assert.Equal("SWM unit found on port " & foundOn & ".", con.lblMessage.Text)
                   con.startContinuosRxData()
                   ' WaitFor pumps this thread's messages, which lets the sink, whose handle lives
                   ' on this thread, collect the frames. At least two frames must arrive within 10
                   ' s, and the newest one is kept.
                   Assert.True(Ui.WaitFor(Function() sink.Frames.Count >= 2, 10))
                   frame = sink.Frames.Last()
                   ' The connection is stopped before the window is disposed.
                   con.stopConnection()
                   con.Dispose()
               End Sub)
        Return frame
    End Function

    <Fact>
    Public Sub VcpDriverConnectsStreamsAndLeavesTheUnit()
        ' Start returns the unit itself, so Using holds the running unit and kills its socat
        ' process at the end. The arguments give channel B 250 W forward and 1 W reflected.
        Using unit As StandInUnit = New StandInUnit("COM1").Start("--fwdB", "250", "--revB", "1")
            AppTests.UseUnit("SWM2", "VCP", unit.Line)
            ' Debug on, as the program starts it: the Debug Log window scrolls with each line
            ' while the background reader runs.
            Log.flagDebug = True
            Log.debugLogFileName = Path.Combine(unit.Folder, "debug.log")
            Ui.Run(Sub() Global.SWR_Meter_USB.My.MyProject.Forms.frmLog.Show())
            ' Index 1 reads channel B out of the last streamed frame.
            Dim b As chData = dataRead.readMeter(ConnectAndStream("COM1"), 1)
            Assert.Equal(250.0F, b.wFwd)
            Assert.Equal(10.0F, b.fattScalaWatt)
            Dim got() As String = unit.Received()
            ' Order matters only for the first three commands; :96 may come anywhere after them.
            Assert.Equal({":99", ":95", ":11"}, got.Take(3).ToArray())
            Assert.Contains(":96", got)
        End Using
    End Sub

    <Fact>
    Public Sub D2xxDriverListsTheUnitBySerialNumberAndConnects()
        Using unit As StandInUnit = New StandInUnit("D2XX0").Start("--fwdA", "500", "--revA", "20")
            Environment.SetEnvironmentVariable("SWM_D2XX_LINES", "SWM00001=" & unit.Line)
            ' The port given here is COM1, yet the connection is expected on SWM00001, because the
            ' automatic search below takes its port list from the driver.
            AppTests.UseUnit("SWM2", "D2XX", "COM1")
            ' Automatic search: the port list comes from the driver, not from the machine's ports.
            Call New Registry().WriteRegistry("UsbPort", "AutoSelect", True)
            ' Index 0 reads channel A; 500 W forward must show up as its maximum.
            Dim a As chData = dataRead.readMeter(ConnectAndStream("SWM00001"), 0)
            Assert.Equal(500.0F, a.wFwdMax)
            Assert.Contains(":96", unit.Received())
        End Using
    End Sub

    <Fact>
    Public Sub HidUnitAnswersThroughReportsAndPolls()
        ' Built without starting so that unit.Line exists before it forms the .hid argument. Start
        ' then waits for both the line and the .hid file.
        Using unit As New StandInUnit("HID0")
            unit.Start("--hid", unit.Line & ".hid", "--fwdA", "40", "--revA", "10")
            Environment.SetEnvironmentVariable("SWM_HID_LINES", unit.Line)
            AppTests.UseUnit("SWM3", "HID", "COM1")
            Ui.Run(Sub()
                       Dim con As New frmConnect
                       Dim sink As New EventSink(con)
                       con.ShowDialog()
                       Assert.Equal("SWM unit found on port HID.", con.lblMessage.Text)
                       ' descrFW is filled in by the connect window while it talks to the unit.
                       Assert.Equal("SWM3 USB", descrFW)
                       con.startContinuosRxData()
                       Assert.True(Ui.WaitFor(Function() sink.Frames.Count >= 3, 10))
                       Dim a As chData = dataRead.readMeter(sink.Frames.Last(), 0)
                       Assert.Equal(40.0F, a.wFwd)
                       ' 40 W forward and 10 W reflected give a reflection coefficient of
                       ' sqrt(10/40) = 0.5, so SWR = (1 + 0.5) / (1 − 0.5) = 3.0.
                       Assert.Equal("3.0", Format(a.swrValue, "0.0"))
                       ' A second driver, as another connect window makes, leaves this one's
                       ' polling to it. The last poll ends before the connection closes.
                       Dim other As New SerialHID
                       con.stopContinuosRxData()
                       ' A condition that is never true turns WaitFor into a half-second sleep
                       ' that still pumps messages. This lets a poll already under way finish
                       ' before the polls are counted.
                       Ui.WaitFor(Function() False, 0.5)
                       Dim polls As Integer = unit.Received().Count(Function(c) c = ":12")
                       Ui.WaitFor(Function() False, 0.5)
                       ' The count of :12 polls must not grow over a further half second, even
                       ' though the second SerialHID exists.
                       Assert.Equal(polls, unit.Received().Count(Function(c) c = ":12"))
                       con.stopConnection()
                       con.Dispose()
                   End Sub)
            Dim got() As String = unit.Received()
            ' For HID the fourth command is the first :12 poll.
            Assert.Equal({":99", ":95", ":11", ":12"}, got.Take(4).ToArray())
            Assert.Contains(":96", got)
        End Using
    End Sub

    <Fact>
    Public Sub MissingUnitIsNotFoundContinueStaysOffLineAndRetryFindsIt()
        ' Not started yet, so no line file exists and the search cannot find the unit.
        Using unit As New StandInUnit("COM1")
            AppTests.UseUnit("SWM2", "CDC", unit.Line)
            Ui.Run(Sub()
                       Dim con As New frmConnect
                       ' Searches nested controls too; indexing the result throws if no Retry
                       ' button exists.
                       Dim retry As Button = con.Controls.Find("btnRetry", True)(0)
                       ' Not found offers Continue, Retry and Exit.
                       Ui.ClickWhen(Function() con.btnContinue.Visible AndAlso retry.Visible, con.btnContinue)
                       con.ShowDialog()
                       Assert.Equal("SWM unit not found.", con.lblMessage.Text)
                       Assert.Equal(0, con.status)
                       ' Started between the two dialogs, so that only the retry finds the unit.
                       unit.Start()
                       Ui.ClickWhen(Function() con.Visible, retry)
                       ' The same window is shown again after Retry.
                       con.ShowDialog()
                       Assert.Equal(2, con.status)
                       con.stopConnection()
                       con.Dispose()
                   End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub SilentUnitIsFoundLostByTheAliveCheck()
        Using unit As StandInUnit = New StandInUnit("COM1").Start("--silent-after", "3")
            AppTests.UseUnit("SWM2", "CDC", unit.Line)
            ' Written before the window opens.
            Call New Registry().WriteRegistry("UsbPort", "RetryTime", 1000)
            Ui.Run(Sub()
                       Dim con As New frmConnect
                       Dim sink As New EventSink(con)
                       con.ShowDialog()
                       Assert.Equal(2, con.status)
                       ' Lost is the status passed with connectionLost, turned into text. It reads
                       ' "2" while the window's own status has dropped back to 0.
                       Assert.True(Ui.WaitFor(Function() sink.Lost IsNot Nothing, 15))
                       Assert.Equal("2", sink.Lost)
                       Assert.Equal(0, con.status)
                       con.Dispose()
                   End Sub)
            Assert.Contains(":98", unit.Received())
        End Using
    End Sub

    <Fact>
    Public Sub SerialDriversOutlastSilencesOfTheUnitAndLeaveItOnceClosed()
        ' Each silence of 6.5 s counts two watchdog lapses; the frames between them must clear the
        ' count, or the fourth lapse ends a working connection. The three drivers stream at once.
        Using cdc As StandInUnit = New StandInUnit("COM1").Start("--gaps", "6.5"),
              vcp As StandInUnit = New StandInUnit("COM1").Start("--gaps", "6.5"),
              d2xx As StandInUnit = New StandInUnit("D2XX0").Start("--gaps", "6.5")
            ' Only the D2XX unit needs the mapping; CDC and VCP open their line paths directly.
            Environment.SetEnvironmentVariable("SWM_D2XX_LINES", "SWM00001=" & d2xx.Line)
            Dim cons As New List(Of frmConnect)
            Dim sinks As New List(Of EventSink)
            ' Each pair is a driver and its port. The D2XX driver is addressed by serial number.
            For Each u As String() In {({"CDC", cdc.Line}), ({"VCP", vcp.Line}), ({"D2XX", "SWM00001"})}
                AppTests.UseUnit("SWM2", u(0), u(1))
                Ui.Run(Sub()
                           cons.Add(New frmConnect)
                           sinks.Add(New EventSink(cons.Last()))
                           cons.Last().ShowDialog()
                           Assert.Equal(2, cons.Last().status)
                       End Sub)
            Next
            Ui.Run(Sub()
                       cons.ForEach(Sub(c) c.startContinuosRxData())
                       ' Over 15 s, with a 6.5 s silence in it, no sink may report a loss.
                       Assert.False(Ui.WaitFor(Function() sinks.Any(Function(s) s.Lost IsNot Nothing), 15))
                       Assert.All(sinks, Sub(s) Assert.NotEmpty(s.Frames))
                       ' CDC and VCP are closed through the window; D2XX is closed by hand below.
                       cons(0).stopConnection()
                       cons(1).stopConnection()
                       ' Their background readers end: one left running keeps the process alive under Mono.
                       Assert.True(Ui.WaitFor(Function() cons.Take(2).All(Function(c) Not CType(c.comm.GetType().GetField("_bt", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(c.comm), Threading.Thread).IsAlive), 5))
                       ' As Switch OFF does.
                       cons(2).sendCMD(":90" & vbCr)
                       ' Receiving is paused before the port closes.
                       cons(2).comm.pauseRX()
                       cons(2).comm.ClosePort()
                       ' A watchdog left running would report a loss, or open the line again.
                       Assert.False(Ui.WaitFor(Function() sinks.Any(Function(s) s.Lost IsNot Nothing), 7))
                       ' Windows are disposed only after the 7 s check, so a watchdog still
                       ' running would have had time to report.
                       cons.ForEach(Sub(c) c.Dispose())
                   End Sub)
            Assert.Contains(":96", cdc.Received())
            Assert.Contains(":96", vcp.Received())
            ' :90 must be the last command the D2XX unit got, so nothing reached it after the
            ' close.
            Assert.Equal(":90", d2xx.Received().Last())
        End Using
    End Sub

    <Fact>
    Public Sub HidReadOfASilentUnitEndsAtTheTimeout()
        Using unit As New StandInUnit("HID0")
            ' A silent-after count of 0 means the unit never answers.
            unit.Start("--hid", unit.Line & ".hid", "--silent-after", "0")
            Environment.SetEnvironmentVariable("SWM_HID_LINES", unit.Line)
            Ui.Run(Sub()
                       Dim hid As New SerialHID
                       Assert.True(hid.FindTheHid())
                       Assert.True(hid.WriteData(":99" & vbCr))
                       ' The read that timed out holds up no later one.
                       Dim read As Task(Of String) = Task.Run(Function() hid.readLine() & hid.readLine())
                       Assert.True(Ui.WaitFor(Function() read.IsCompleted, 8))
                       hid.ClosePort()
                   End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub WriteThatSendsNothingReportsFailure()
        Using line As StandInUnit = New StandInUnit("COM1").Start(), d2xxLine As StandInUnit = New StandInUnit("D2XX0").Start()
            ' A hex message that is odd once its spaces are gone.
            Dim vcp As New SerialVCP With {.PortName = line.Line, .CurrentTransmissionType = SerialBaseClass.TransmissionType.Hex}
            Assert.True(vcp.OpenPort())
            ' With its spaces gone "3A 3" is "3A3", three hex digits. WriteData must give False
            ' and not send a partial byte.
            Assert.False(vcp.WriteData("3A 3"))
            vcp.ClosePort()
            ' A handle gone invalid is opened again, but the message is not written.
            Environment.SetEnvironmentVariable("SWM_D2XX_LINES", "SWM00001=" & d2xxLine.Line)
            Dim d2xx As New SerialD2XX With {.PortName = "SWM00001"}
            Assert.True(d2xx.OpenPort())
            ' Closing leaves the handle invalid for the write below. The port is closed a second
            ' time afterwards, since the write opens it again.
            d2xx.ClosePort()
            Assert.False(d2xx.WriteData(":98" & vbCr))
            d2xx.ClosePort()
        End Using
    End Sub

End Class
