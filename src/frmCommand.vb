''' <summary>
''' Command window for a two-channel meter. On load it restores its screen position from the
''' registry, labels each channel's scale radio buttons from dataRead.channelConfig and checks the
''' one matching that channel panel's current fsScala; on close it stores the position again. Every
''' button and radio click forwards a command through frmConnect; all but the LCD buttons send it
''' with sendAck and then send CMD_StartData with sendCMD. The LCD group is shown only when the
''' registry's Main/Bridge value is "SWM3".
''' </summary>
Public Class frmCommand

    ''' <summary>
    ''' Shared by Load and saveCommand; both use the "Command" section with the PosX and PosY keys.
    ''' </summary>
    Private registry As New Registry
    Private frmX As Integer
    Private frmY As Integer

    '[Form]--------------------------------------------------------------------------------------
    Private Sub frmCommand_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' The position is stored on every close; saveCommand is Public, so other code can store it
        ' too.
        saveCommand()
    End Sub

    Private Sub frmCommand_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Missing keys default to 0, so on first run the form opens at the screen's top-left
        ' corner.
        frmX = CInt(registry.ReadRegistry("Command", "PosX", 0))
        frmY = CInt(registry.ReadRegistry("Command", "PosY", 0))
        Me.Location = New Point(frmX, frmY)


        gbChannelA.Text = "[A] " & dataRead.channelConfig(0).channelDescription
        rbScaleA1.Text = dataRead.channelConfig(0).scala1Desc
        rbScaleA2.Text = dataRead.channelConfig(0).scala2Desc
        ' fsScala values 0 and 3 both select the auto button; any other value outside 0 to 3
        ' leaves all three channel A buttons unchecked.
        Select Case frmChA.panelChA.meterData.fsScala
            Case 0, 3
                rbScaleAauto.Checked = True
            Case 1
                rbScaleA1.Checked = True
            Case 2
                rbScaleA2.Checked = True
        End Select


        gbChannelB.Text = "[B] " & dataRead.channelConfig(1).channelDescription
        rbScaleB1.Text = dataRead.channelConfig(1).scala1Desc
        rbScaleB2.Text = dataRead.channelConfig(1).scala2Desc
        ' Same mapping as channel A, read from channel B's panel.
        Select Case frmChB.panelChB.meterData.fsScala
            Case 0, 3
                rbScaleBAuto.Checked = True
            Case 1
                rbScaleB1.Checked = True
            Case 2
                rbScaleB2.Checked = True
        End Select

        ' A missing Bridge value reads as "NONE", which also hides the LCD group.
        If registry.ReadRegistry("Main", "Bridge", "NONE") <> "SWM3" Then grbLCD.Visible = False

    End Sub
    '-------------------------------------------------------------------------------


    Public Sub saveCommand()
        ' If either coordinate is negative, both are reset, so a form left at (-20, 300) reopens
        ' at (0, 0) rather than at (0, 300).
        If Me.Location.X < 0 Or Me.Location.Y < 0 Then
            registry.WriteRegistry("Command", "PosX", 0)
            registry.WriteRegistry("Command", "PosY", 0)
        Else
            registry.WriteRegistry("Command", "PosX", Me.Location.X)
            registry.WriteRegistry("Command", "PosY", Me.Location.Y)
        End If
    End Sub

    '[BUTTON]--------------------------------------------------------------------------------------
    Private Sub btnAuto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAuto.Click
        ' The order is the same in each handler below: the channel or mode command goes first
        ' through sendAck, then CMD_StartData through sendCMD.
        frmConnect.sendAck(CMD_AutoChannel)
        frmConnect.sendCMD(CMD_StartData)
    End Sub
    '-------------------------------------------------------------------------------

    Private Sub btnPwrA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPwrA.Click
        frmConnect.sendAck(CMD_PWRA)
        frmConnect.sendCMD(CMD_StartData)
    End Sub

    Private Sub btnPwrB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPwrB.Click
        frmConnect.sendAck(CMD_PWRB)
        frmConnect.sendCMD(CMD_StartData)
    End Sub

    Private Sub btnSwrA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSwrA.Click
        frmConnect.sendAck(CMD_SWRA)
        frmConnect.sendCMD(CMD_StartData)
    End Sub

    Private Sub btnSwrB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSwrB.Click
        frmConnect.sendAck(CMD_SWRB)
        frmConnect.sendCMD(CMD_StartData)
    End Sub

    Private Sub btnAB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAB.Click
        frmConnect.sendAck(CMD_AB)
        frmConnect.sendCMD(CMD_StartData)
    End Sub

    Private Sub btnScale_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnScale.Click
        frmConnect.sendAck(CMD_ScaleMode)
        frmConnect.sendCMD(CMD_StartData)
    End Sub


    ''' <summary>
    ''' These use Click rather than CheckedChanged, so setting Checked in Load does not send any
    ''' scale command to the device.
    ''' </summary>
    Private Sub rbScaleA1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbScaleA1.Click
        frmConnect.sendAck(CMD_Scala100A)
        frmConnect.sendCMD(CMD_StartData)
    End Sub

    Private Sub rbScaleA2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbScaleA2.Click
        frmConnect.sendAck(CMD_Scala1KA)
        frmConnect.sendCMD(CMD_StartData)
    End Sub

    Private Sub rbScaleAauto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbScaleAauto.Click
        frmConnect.sendAck(CMD_ScalaAutoA)
        frmConnect.sendCMD(CMD_StartData)
    End Sub

    Private Sub rbScaleB1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbScaleB1.Click
        frmConnect.sendAck(CMD_Scala100B)
        frmConnect.sendCMD(CMD_StartData)
    End Sub

    Private Sub rbScaleB2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbScaleB2.Click
        frmConnect.sendAck(CMD_Scala1KB)
        frmConnect.sendCMD(CMD_StartData)
    End Sub

    Private Sub rbScaleBAuto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbScaleBAuto.Click
        frmConnect.sendAck(CMD_ScalaAutoB)
        frmConnect.sendCMD(CMD_StartData)
    End Sub

    ''' <summary>
    ''' The LCD buttons send only their own command through sendCMD, with no sendAck and no
    ''' CMD_StartData after it.
    ''' </summary>
    Private Sub btnLCDplus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLCDplus.Click
        frmConnect.sendCMD(CMD_LCDplus)
    End Sub

    Private Sub btnLCDminus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLCDminus.Click
        frmConnect.sendCMD(CMD_LCDminus)
    End Sub
    '-------------------------------------------------------------------------------


End Class
