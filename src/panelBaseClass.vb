''' <summary>
''' Base for meter panels. Each subclass supplies channel data, a channel number, redraw and a
''' minimize handler. Through OnProcessingEventMinimize, every panel raises the same minimizeParent
''' event.
''' </summary>
Public MustInherit Class panelBaseClass
  Inherits System.Windows.Forms.Panel

  Public MustOverride Property meterData() As chData
  Public MustOverride Property channelNumber() As Integer
  Public Event minimizeParent(ByVal sender As Object, ByVal parameter As Integer)
  Public MustOverride Sub redraw()
  Public MustOverride Sub processingEventMinimize(ByVal sender As Object, ByVal parameter As Integer)

  ' Defines method that raises the event.  
  Protected Overridable Sub OnProcessingEventMinimize(ByVal sender As Object, ByVal parameter As Integer)
    RaiseEvent minimizeParent(sender, parameter)
  End Sub

End Class
