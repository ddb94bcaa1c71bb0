''' <summary>
''' Creates a PanelSelectBridge when the form loads and places it at the top-left corner with a
''' fixed size.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        panelBridge = New PanelSelectBridge
        Me.Controls.Add(panelBridge)

        panelBridge.Location = New Point(0, 0)
        panelBridge.Size = New Size(369, 407)

    End Sub
End Class
