''' <summary>
''' Window of one channel's meter. It holds the panel style that Setup stores in the channel's
''' Meter setting, in ComboMeter's order, and keeps its place in the settings.
''' </summary>
Public MustInherit Class frmChannel
    Inherits System.Windows.Forms.Form

    Private registry As New Registry
    Private section As String
    Protected panel As panelBaseClass

    Protected Sub New(ByVal channelNumber As Integer)
        section = If(channelNumber = 0, "ChA", "ChB")
        Dim meter As Integer = CInt(registry.ReadRegistry(section, "Meter", 0))
        Select Case meter
            Case 0, 1
                panel = New Panel2Meter(meter, channelNumber)
            Case 2, 3
                panel = New Panel1Meter(meter, channelNumber)
            Case Else
                panel = New PanelDigital(channelNumber)
        End Select
        AddHandler panel.minimizeParent, AddressOf panelMinimize
        Me.Controls.Add(panel)
        panel.Location = New Point(0, 0)
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.ControlBox = False
        Me.ShowInTaskbar = False
        Me.Text = dataRead.channelConfig(channelNumber).channelDescription
        Me.ClientSize = panel.Size
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(registry.ReadRegistry(section, "PosX", 0), registry.ReadRegistry(section, "PosY", 0))
        Me.TopMost = registry.ReadRegistry(section, "OnTop", False)
    End Sub

    ' The panel's minimize button hides the window as the main window's channel button does.
    Protected MustOverride Sub panelMinimize(ByVal sender As Object, ByVal parameter As Integer)

    Protected Sub save()
        ' A window never shown, as when the program restarts before reading the unit, keeps what
        ' is stored.
        If Not Me.IsHandleCreated Then
            Exit Sub
        End If
        If Me.WindowState <> FormWindowState.Minimized Then
            registry.WriteRegistry(section, "PosX", Me.Location.X)
            registry.WriteRegistry(section, "PosY", Me.Location.Y)
        End If
        registry.WriteRegistry(section, "Visible", Me.Visible)
    End Sub

End Class
