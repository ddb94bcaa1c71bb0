''' <summary>
''' Hosts a PanelSelectBridge used to choose the SWM unit. OK makes the panel store the selection,
''' then restarts the application. Exit only logs that the selection was ignored and closes the
''' form.
''' </summary>
Public Class frmSelectBridge
    Private registry As New Registry
    Private bridge As String = "NONE"
    Friend WithEvents panelBridge As PanelSelectBridge

    Private Sub frmSelectBridge_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
    End Sub

    Private Sub frmSelectBridge_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Log.logTitle("SWM unit selection.")

        panelBridge = New PanelSelectBridge()
        Me.Controls.Add(panelBridge)
        panelBridge.Location = New Point(5, 5)
        panelBridge.Size = New Size(400, 280)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As System.EventArgs) Handles btnOK.Click

        ' The selection is stored before the restart so that the restarted application can use it.
        panelBridge.updateBridgeSelection()
        CommonFunctions.restartApplication()

    End Sub

    Private Sub btnExit_Click(sender As Object, e As System.EventArgs) Handles btnExit.Click
        Log.logMsg(MessageType.Info, "SWM unit selection: IGNORED.")
        Me.Close()
    End Sub

End Class
