''' <summary>
''' Shows a meter for one channel whose needles move only when meterData is set. The meterData
''' setter stores the data and sets the power needle from wFwdMax / fattScalaWatt. It sets the SWR
''' needle from swrValue − 1, then repaints right away. redraw layers meterPic, the scale factor,
''' the peak texts, the SWR text and both needles in an off-screen buffer. The SWR text turns red
''' while swrAlarm is nonzero. refreshMeterPic bakes the channel description and the text box into
''' meterPic, and it runs again when channelNumber changes.
''' </summary>
Public Class PanelCrossNeedles
  Inherits panelBaseClass
  Private img As Image
  Private cx As Single
  Private cy As Single
  Private sl As Integer
  Private mDeg As Integer
  Private r21 As Double
  Private rsl As Double
  Private min As Double
  Private meterValue As Double
  Private chNumber As Integer
  Private channelData As chData
  Private needlePwr As Needle
  Private needleSwr As Needle
  Private needlePwrLine As Needle.dataNeedle
  Private needleSwrLine As Needle.dataNeedle
  Private meterPic As Bitmap
  Private newMeterpic As Bitmap

  Private font1 As Font
  Private font2 As Font
  Private font3 As Font
  Private _brush As Brush
  Private brush0 As Brush
  Private brush1 As Brush
  Private brush2 As Brush
  Private brush3 As Brush

  Private _meterType As Integer

  ' Defines the event.  
  Public Event minimize()

  Public Sub New()
    ' This call is required by the designer.
    ' Add any initialization after the InitializeComponent() call.
    MyBase.New()
    channelData.setDefault
    InitializeComponent()

  End Sub

  Public Sub New(ByVal meterType As Integer, ByVal channelNumber As Integer)
    ' This call is required by the designer.

    ' Add any initialization after the InitializeComponent() call.
    channelData.setDefault
    ' Kept for the channelNumber getter and for refreshMeterPic, which reads the description
    ' through it.
    chNumber = channelNumber
    _meterType = meterType
    InitializeComponent()

  End Sub

  Private Sub refreshMeterPic()

    Dim g As Graphics

    g = Graphics.FromImage(meterPic)
    g.DrawImage(img, 0, 0)
    g.DrawString(dataRead.channelConfig(channelNumber).channelDescription, font1, brush0, 25, 130)

    ' Disegna sfondo
    Dim rct As New Rectangle(150, 130, 160, 20)
    ' Each frame starts from meterPic, so this box clears the texts of the previous frame.
    g.FillRectangle(brush2, rct)
    g.DrawRectangle(Pens.DarkBlue, rct)

    g.Dispose()
  End Sub


  Public Overrides Sub redraw()
    Dim bufGraph As BufferedGraphics
    Dim bufGraphContext As BufferedGraphicsContext

    Dim penBlack As New Pen(Color.Black, 2)
    Dim target As Graphics = Me.CreateGraphics
    bufGraphContext = BufferedGraphicsManager.Current
    bufGraph = bufGraphContext.Allocate(target, Me.DisplayRectangle)

    bufGraph.Graphics.DrawImage(meterPic, 0, 0)

    ' Verifica se in allarme
    If channelData.swrAlarm <> 0 Then
      _brush = Brushes.Red
    Else
      _brush = Brushes.Black
    End If

    ' Stampa fattore di scala
    bufGraph.Graphics.DrawString("x" & channelData.fattScalaWatt.ToString, font1, brush1, 100, 80)

    ' Stampa valore di picco 
    Dim str As String
    Dim strWr As String
    ' Peak texts are printed only while live forward power is above 0, so an idle panel shows an
    ' empty box.
    If channelData.wFwd > 0 Then
      If channelData.fattScalaWatt < 1.0F Then
        ' Below factor 1 a peak of 2.4 gives "  2.4W"; otherwise whole watts, for example "
        ' 850W".
        str = String.Format("{0,5:g}W", Format(channelData.wFwdMax, "0.0"))
        strWr = String.Format("{0,3:G}W", Format(channelData.wRevMax, "0.0"))
      Else
        str = String.Format("{0,5:G}W", Format(channelData.wFwdMax, "#,##0"))
        strWr = String.Format("{0,3:G}W", Format(channelData.wRevMax, "##0"))
      End If
      bufGraph.Graphics.DrawString(str, font2, brush3, 150, 132)
      bufGraph.Graphics.DrawString(strWr, font3, brush3, 215, 138)
    End If

    'Stampa valore SWR
    If channelData.swrValue >= 5 Then
      str = "HIG"
    Else
      ' Any ratio below 5 is printed, even when no power is flowing.
      str = "1:" & Format(channelData.swrValue, FORMAT_SWR)
    End If
    bufGraph.Graphics.DrawString(str, font2, _brush, 250, 132)
    bufGraph.Graphics.DrawLine(penBlack, needlePwrLine.x1, needlePwrLine.y1, needlePwrLine.x2, needlePwrLine.y2)
    bufGraph.Graphics.DrawLine(penBlack, needleSwrLine.x1, needleSwrLine.y1, needleSwrLine.x2, needleSwrLine.y2)
    bufGraph.Render()
    bufGraph.Dispose()
    bufGraphContext.Dispose()
    target.Dispose()
    penBlack.Dispose()

  End Sub

  Public Overrides Property meterData() As chData
    Get
      Return channelData
    End Get
    Set(ByVal value As chData)
      channelData = value
      ' Scale units, not watts: a 450 W peak at factor 10 gives 45, and an SWR of 1.5 gives 0.5.
      needlePwrLine = needlePwr.drawNeedle(value.wFwdMax / value.fattScalaWatt)
      needleSwrLine = needleSwr.drawNeedle(value.swrValue - 1)
      redraw()
    End Set
  End Property

  Public Overrides Property channelNumber As Integer
    Get
      Return chNumber
    End Get
    Set(ByVal value As Integer)
      chNumber = value
      ' Redraws the background so it carries the new channel's description.
      refreshMeterPic()
    End Set
  End Property


  'Raise event minimize when user click buttonClose
  Public Overrides Sub processingEventMinimize(ByVal sender As Object, ByVal parameter As Integer)
    OnProcessingEventMinimize(Me, 0)
  End Sub

  'Raise event minimize when user click buttonClose
  Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
    ' The button goes through the same path as other callers, ending in minimizeParent on the base
    ' class.
    processingEventMinimize(Me, 0)
  End Sub

End Class
