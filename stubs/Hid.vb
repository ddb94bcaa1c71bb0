' Stand-in for Hid, the wrapper of hid.dll (HidD_* and HidP_* calls) that SerialHID uses; hid.dll
' does not exist here. It keeps only what SerialHID calls. The device behind a handle describes
' itself in the file <linepath>.hid that it writes beside its line, with the lines
' vendor=04D8, product=FE01, version=0100 (hex) and input=65, output=65 (report lengths in bytes,
' report ID included); usagepage= and usage= (hex) may follow. Reports are read and written on
' the line as they are.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

Public Class Hid

    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDD_ATTRIBUTES
        Public Size As Int32
        Public VendorID As UInt16
        Public ProductID As UInt16
        Public VersionNumber As UInt16
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDP_CAPS
        Public Usage As Int16
        Public UsagePage As Int16
        Public InputReportByteLength As Int16
        Public OutputReportByteLength As Int16
        Public FeatureReportByteLength As Int16
    End Structure

    Public DeviceAttributes As HIDD_ATTRIBUTES
    Public Capabilities As HIDP_CAPS

    <DllImport("libc")>
    Private Shared Function tcflush(ByVal fd As Integer, ByVal queueSelector As Integer) As Integer
    End Function

    ''' <summary>
    ''' The GUID of the HID device interface class.
    ''' </summary>
    Public Shared Sub HidD_GetHidGuid(ByRef HidGuid As Guid)
        HidGuid = New Guid("4d1e55b2-f16f-11cf-88cb-001111000030")
    End Sub

    ''' <summary>
    ''' Vendor ID, product ID and version of the device behind the handle; False if the handle's
    ''' path has no description file beside it.
    ''' </summary>
    Public Shared Function HidD_GetAttributes(ByVal HidDeviceObject As SafeFileHandle, ByRef Attributes As HIDD_ATTRIBUTES) As Boolean
        Dim values As Dictionary(Of String, String) = ReadDescription(HidDeviceObject)
        If values Is Nothing Then Return False
        Try
            Attributes.VendorID = Convert.ToUInt16(values("vendor"), 16)
            Attributes.ProductID = Convert.ToUInt16(values("product"), 16)
            Attributes.VersionNumber = Convert.ToUInt16(values("version"), 16)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Report lengths (and usage, when given) of the device behind the handle; all zero if it has
    ''' no description.
    ''' </summary>
    Public Function GetDeviceCapabilities(ByVal hidHandle As SafeFileHandle) As HIDP_CAPS
        Dim caps As New HIDP_CAPS
        Dim values As Dictionary(Of String, String) = ReadDescription(hidHandle)
        If values Is Nothing Then Return caps
        If values.ContainsKey("input") Then caps.InputReportByteLength = CShort(values("input"))
        If values.ContainsKey("output") Then caps.OutputReportByteLength = CShort(values("output"))
        If values.ContainsKey("usagepage") Then caps.UsagePage = Convert.ToInt16(values("usagepage"), 16)
        If values.ContainsKey("usage") Then caps.Usage = Convert.ToInt16(values("usage"), 16)
        Return caps
    End Function

    ''' <summary>
    ''' Names the top-level collection: mouse and keyboard (generic desktop page 1, usages 2 and 6)
    ''' are opened exclusively by the system; anything else is given by its numbers.
    ''' </summary>
    Public Function GetHidUsage(ByVal MyCapabilities As HIDP_CAPS) As String
        If MyCapabilities.UsagePage = 1 AndAlso MyCapabilities.Usage = 2 Then Return "mouse"
        If MyCapabilities.UsagePage = 1 AndAlso MyCapabilities.Usage = 6 Then Return "keyboard"
        Return "usage page " & Hex(MyCapabilities.UsagePage And &HFFFF).PadLeft(4, "0"c) & " usage " & Hex(MyCapabilities.Usage And &HFFFF).PadLeft(4, "0"c)
    End Function

    ''' <summary>
    ''' Windows keeps 32 input reports per open handle unless told otherwise; the line has no such
    ''' limit, so the default is given for any open handle.
    ''' </summary>
    Public Function GetNumberOfInputBuffers(ByVal hidDeviceObject As SafeFileHandle, ByRef numberOfInputBuffers As Integer) As Boolean
        If hidDeviceObject Is Nothing OrElse hidDeviceObject.IsInvalid OrElse hidDeviceObject.IsClosed Then Return False
        numberOfInputBuffers = 32
        Return True
    End Function

    ''' <summary>
    ''' Drops the input that is waiting on the line (tcflush TCIFLUSH on the handle's descriptor,
    ''' which under Mono is the handle's value). A line that is not a terminal has nothing to drop.
    ''' </summary>
    Public Function FlushQueue(ByVal hidHandle As SafeFileHandle) As Boolean
        If hidHandle Is Nothing OrElse hidHandle.IsInvalid OrElse hidHandle.IsClosed Then Return False
        Try
            tcflush(hidHandle.DangerousGetHandle().ToInt32(), 0)
        Catch ex As Exception
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes one output report on the handle.
    ''' </summary>
    Public Function SendOutputReportViaControlTransfer(ByVal hidHandle As SafeFileHandle, ByVal outputReportBuffer() As Byte) As Boolean
        Try
            ' A stream made on a handle does not own it: closing the stream leaves the handle open.
            Using stream As New FileStream(hidHandle, FileAccess.Write, 1, False)
                stream.Write(outputReportBuffer, 0, outputReportBuffer.Length)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads one input report from the handle into inputReportBuffer (blocking until it comes).
    ''' </summary>
    Public Function GetInputReportViaControlTransfer(ByVal hidHandle As SafeFileHandle, ByRef inputReportBuffer() As Byte) As Boolean
        Try
            Using stream As New FileStream(hidHandle, FileAccess.Read, 1, False)
                Return stream.Read(inputReportBuffer, 0, inputReportBuffer.Length) > 0
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The name=value lines of the description file beside the handle's path, or Nothing.
    ''' </summary>
    Private Shared Function ReadDescription(ByVal handle As SafeFileHandle) As Dictionary(Of String, String)
        Dim path As String = FileIO.PathOfHandle(handle)
        If path Is Nothing OrElse Not File.Exists(path & ".hid") Then Return Nothing
        Dim values As New Dictionary(Of String, String)
        Try
            For Each line As String In File.ReadAllLines(path & ".hid")
                Dim equal As Integer = line.IndexOf("="c)
                If equal > 0 Then values(line.Substring(0, equal).Trim().ToLower()) = line.Substring(equal + 1).Trim()
            Next
        Catch ex As Exception
            Return Nothing
        End Try
        Return values
    End Function

End Class
