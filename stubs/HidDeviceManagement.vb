' Stand-in for HidDeviceManagement, the wrapper of setupapi.dll's device search and of user32's
' device notifications that SerialHID uses; neither exists here. It keeps only what SerialHID calls.
' The HID devices present are the lines named by the environment variable SWM_HID_LINES, paths
' separated by ';' (e.g. "/work/main/run/HID0").
Imports System.IO
Imports System.Runtime.InteropServices

Public Class HidDeviceManagement

    ''' <summary>
    ''' Fills devicePathName with the HID lines that exist, in the order listed; the slots after
    ''' them are left as they are. True if any was found.
    ''' </summary>
    Public Function FindDeviceFromGuid(ByVal myGuid As Guid, ByRef devicePathName() As String) As Boolean
        Dim count As Integer = 0
        Dim lines As String = Environment.GetEnvironmentVariable("SWM_HID_LINES")
        If lines Is Nothing Then Return False
        For Each line As String In lines.Split(";"c)
            line = line.Trim()
            If line <> "" AndAlso File.Exists(line) AndAlso count < devicePathName.Length Then
                devicePathName(count) = line
                count += 1
            End If
        Next
        Return count > 0
    End Function

    ''' <summary>
    ''' No device notifications exist here, so none will arrive: registering succeeds while the
    ''' device's line exists, and the notification handle stays zero.
    ''' </summary>
    Public Function RegisterForDeviceNotifications(ByVal devicePathName As String, ByVal formHandle As IntPtr, ByVal classGuid As Guid, ByRef deviceNotificationHandle As IntPtr) As Boolean
        deviceNotificationHandle = IntPtr.Zero
        Return Not String.IsNullOrEmpty(devicePathName) AndAlso File.Exists(devicePathName)
    End Function

    ''' <summary>
    ''' True if a WM_DEVICECHANGE message names the device: its LParam points to a
    ''' DEV_BROADCAST_DEVICEINTERFACE (size, device type 5, reserved, class GUID, then the
    ''' UTF-16 device name at offset 28).
    ''' </summary>
    Public Function DeviceNameMatch(ByVal m As Message, ByVal mydevicePathName As String) As Boolean
        If m.LParam = IntPtr.Zero OrElse mydevicePathName Is Nothing Then Return False
        If Marshal.ReadInt32(m.LParam, 4) <> 5 Then Return False
        Dim deviceName As String = Marshal.PtrToStringUni(IntPtr.Add(m.LParam, 28))
        Return String.Compare(deviceName, mydevicePathName, True) = 0
    End Function

End Class
