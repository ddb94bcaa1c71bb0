Imports System.Windows.Forms
Imports Forms = SWR_Meter_USB.My.MyProject

''' <summary>
''' The program as a whole, through its main window, against the stand-in unit.
''' </summary>
Public Class AppTests

    Friend Shared Sub UseUnit(ByVal bridge As String, ByVal driver As String, ByVal port As String)
        Dim reg As New Registry
        reg.WriteRegistry("Main", "Bridge", bridge)
        reg.WriteRegistry("UsbPort", "UsbDrive", driver)
        reg.WriteRegistry("UsbPort", "AutoSelect", False)
        reg.WriteRegistry("UsbPort", "ForcedPort", port)
        reg.WriteRegistry("UsbPort", "RetryTime", 2000)
    End Sub

    <Fact>
    Public Sub StartShowsReadingsOnAirAndDataLogThenExitLeavesTheUnit()
        Using unit As StandInUnit = New StandInUnit("COM1").Start("--fwdA", "100", "--revA", "11")
            UseUnit("SWM2", "CDC", unit.Line)
            Dim reg As New Registry
            reg.WriteRegistry("Main", "OnAirVisible", True)
            reg.WriteRegistry("Main", "DataLogPath", unit.Folder)
            reg.WriteRegistry("Main", "DataTime", 200)
            Dim csv As String = Path.Combine(unit.Folder, "SwrMeter.csv")
            Try
                Ui.Run(Sub()
                           Dim main As frmMain = Forms.Forms.frmMain
                           main.Show()
                           Assert.Equal("On Line", main.tssOnLine.Text)
                           Assert.True(Ui.WaitFor(Function() Forms.Forms.frmChA.panelChA.meterData.wFwdMax = 100, 10))
                           Assert.Equal(11.0F, Forms.Forms.frmChA.panelChA.meterData.wRevMax)
                           Assert.Equal(0.0F, Forms.Forms.frmChB.panelChB.meterData.wFwdMax)
                           Assert.Equal(Drawing.Color.Red, Forms.Forms.frmOnAir.BackColor)
                           main.btnDataLog.PerformClick()
                           Assert.True(Ui.WaitFor(Function() File.Exists(csv) AndAlso File.ReadAllLines(csv).Length >= 3, 10))
                           main.btnDataLog.PerformClick()
                           main.Close()
                       End Sub)
            Finally
                Ui.Run(AddressOf Ui.ResetForms)
            End Try
            Dim got() As String = unit.Received()
            Assert.Equal({":99", ":95", ":16", ":17", ":11"}, got.Take(5).ToArray())
            Assert.Contains(":96", got)
            Dim rows() As String = File.ReadAllLines(csv)
            Assert.Equal("DateTime;PwrDirA;PwrRefA;PwrDirMaxA;PwrRefMaxA;PwrDirB;PwrRefB;PwrDirMaxB;PwrRefMaxB", rows(0))
            Assert.Equal({"100", "11", "100", "11", "0", "0", "0", "0"}, rows(1).Split(";"c).Skip(1).ToArray())
            Assert.Equal("True", reg.ReadRegistry("ChA", "Visible", False).ToString())
        End Using
    End Sub

End Class
