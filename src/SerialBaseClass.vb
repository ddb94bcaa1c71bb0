''' <summary>
''' Defines the abstract contract for a serial-style link. Derived classes supply the port settings
''' as strings, the current text or hex transmission mode, and the operations to find a device, open
''' and close the port, write, read a line or a counted number of bytes, purge buffers, and pause or
''' resume reception. Received hex data and lost connections reach listeners through the
''' ThreadCompleteHex and ThreadConnectionLost events. Only this class can raise those events, so
''' derived classes call the overridable On methods and also implement the matching Processing
''' handlers.
''' </summary>
Public MustInherit Class SerialBaseClass

    Public Enum TransmissionType
        Text
        Hex
    End Enum

#Region "Get/Set Methods"

    Public MustOverride Property BaudRate() As String
    Public MustOverride Property Parity() As String
    Public MustOverride Property StopBits() As String
    Public MustOverride Property DataBits() As String
    Public MustOverride Property PortName() As String
    Public MustOverride Property CurrentTransmissionType() As TransmissionType

#End Region

#Region "Methods"

    Public MustOverride Sub SetPortNameValues(ByVal obj As ArrayList)
    Public MustOverride Function FindTheHid() As Boolean
    Public MustOverride Function OpenPort() As Boolean
    Public MustOverride Sub ClosePort()
    Public MustOverride Function WriteData(ByVal msg As String) As Boolean
    Public MustOverride Function readLine() As String
    Public MustOverride Function readBytes(ByVal bytesNr As Integer, ByVal comBuffer() As Byte) As Boolean
    Public MustOverride Sub purgeBuffer(ByVal buffer As Integer)
    Public MustOverride Sub pauseRX()
    Public MustOverride Sub resumeRX()

#End Region

#Region "Events"

    Public Event ThreadCompleteHex(ByVal sender As Object, ByVal bufferRX() As Byte)
    Protected Overridable Sub OnProcessingEventHex(ByVal sender As Object, ByVal bufferRX() As Byte)
        RaiseEvent ThreadCompleteHex(sender, bufferRX)
    End Sub
    Public MustOverride Sub ProcessingEventHex(ByVal sender As Object, ByVal bufferRX() As Byte)

    Public Event ThreadConnectionLost(ByVal sender As Object, ByVal status As String)
    Protected Overridable Sub OnProcessingConnectionLost(ByVal sender As Object, ByVal status As String)
        RaiseEvent ThreadConnectionLost(sender, status)
    End Sub
    Public MustOverride Sub ProcessingConnectionLost(ByVal sender As Object, ByVal status As String)

#End Region

End Class
