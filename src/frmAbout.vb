''' <summary>
''' About box: the program's name and version, and the connected unit's.
''' </summary>
Public Class frmAbout

    Private Sub frmAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblAbout.Text = STR_ID_0 & vbCrLf & "S/W v" & CURRENT_SW & vbCrLf & vbCrLf & _
                        "SWM unit: " & descrFW & " F/W v" & versionFW
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

End Class
