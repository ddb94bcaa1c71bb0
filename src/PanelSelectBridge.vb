''' <summary>
''' Lets the user pick the bridge unit (none, SWM2 or SWM3) with radio buttons that start from the
''' value saved in the registry. updateBridgeSelection saves the choice and the USB driver type it
''' implies.
''' </summary>
Public Class PanelSelectBridge
    Inherits System.Windows.Forms.Panel


    Private regSettings As Registry = New Registry()


    Private bridge As String = "NONE"
    Private driverUSB As String

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        rbSWM2.Text = DESC_ID_1
        rbSWM3.Text = DESC_ID_2

        ' A missing value reads as "NONE", and an empty or unknown value also falls back to the
        ' None button.
        bridge = regSettings.ReadRegistry("Main", "Bridge", "NONE")
        Select Case bridge
            Case "NONE", ""
                rbNone.Checked = True
            Case "SWM2"
                rbSWM2.Checked = True
            Case "SWM3"
                rbSWM3.Checked = True
            Case Else
                rbNone.Checked = True

        End Select


    End Sub

    ''' <summary>
    ''' Maps the checked button to a bridge name and driver (SWM2 to CDC, SWM3 to HID). If no button
    ''' is checked, both fields keep their previous values. Both registry keys are written and the
    ''' choice is logged before the driver name is returned.
    ''' </summary>
    Public Function updateBridgeSelection() As String


        If rbNone.Checked Then
            bridge = "NONE"
            driverUSB = "NONE"
        ElseIf rbSWM2.Checked Then
            bridge = "SWM2"
            driverUSB = "CDC"
        ElseIf rbSWM3.Checked Then
            bridge = "SWM3"
            driverUSB = "HID"
        End If

        ' Save update bridge and registry
        regSettings.WriteRegistry("Main", "Bridge", bridge)
        regSettings.WriteRegistry("UsbPort", "UsbDrive", driverUSB)

        Log.logMsg(MessageType.Info, "SET: SWM unit selection updated [" & bridge & "] [" & driverUSB & "].")

        Return driverUSB


    End Function


End Class
