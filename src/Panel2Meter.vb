' Draws a power and SWR meter for one channel. refreshMeterPic composes a static background in
' meterPic. redraw copies meterPic, then adds the scale factor, peak forward and reverse watts,
' SWR text, an alarm lamp and three needle lines. Each tmrRedrawMeter tick runs updateMeter, which
' moves two displayed forward powers toward the live channelData.wFwd and then repaints: wFwdBlack
' drives the black needle and wFwdRed the red peak needle. Falling values step down through
' tmrDownBlack and tmrDownRed. tmrPeakDelay holds the red peak before it may decay.
Imports System.Drawing.Drawing2D

Public Class Panel2Meter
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

  Private needlePwrMaxLine As Needle.dataNeedle
  Private needleSwrLine As Needle.dataNeedle
 
  Private meterPic As Bitmap
  Private newMeterpic As Bitmap

  Private font1 As Font
  Private font2 As Font
  Private font3 As Font
  Private brush0 As Brush
  Private brush1 As Brush
  Private brush2 As Brush
  Private brush3 As Brush
  Private brush4 As Brush
  Private _brush As Brush

  ''' <summary>
  ''' Displayed forward watts for the red peak needle and the black needle; each rises at once with
  ''' live power and falls back in timed steps.
  ''' </summary>
  Private wFwdRed As Single
  Private wFwdBlack As Single

  Private _meterType As Integer

  ' Defines the event.  
  Public Event minimize()

  Public Sub New()
    ' This call is required by the designer.
    ' Add any initialization after the InitializeComponent() call.
    MyBase.New()
    channelData.setDefault
    InitializeComponent()
    ' redraw starts every frame from meterPic, so the background must exist first; the needles
    ' start at scale value 0.
    refreshMeterPic()
    needlePwrLine = needlePwr.drawNeedle(0)
    needleSwrLine = needleSwr.drawNeedle(0)
    redraw()

  End Sub

    Public Sub New(ByVal meterType As Integer, ByVal channelNumber As Integer)
        ' This call is required by the designer.

        ' Add any initialization after the InitializeComponent() call.
        channelData.setDefault
        ' Set before refreshMeterPic, which reads the description through channelNumber, that is
        ' chNumber.
        chNumber = channelNumber
        _meterType = meterType
        InitializeComponent()
        refreshMeterPic()
    End Sub

  Private Sub refreshMeterPic()

    Dim g As Graphics

    g = Graphics.FromImage(meterPic)
    g.DrawImage(img, 0, 0)
    g.DrawString(dataRead.channelConfig(channelNumber).channelDescription, font1, brush0, 25, 130)

    ' Disegna sfondo
    Dim rct As New Rectangle(150, 130, 160, 20)
    ' Every frame starts from meterPic, so this box erases the previous peak and SWR texts that
    ' redraw prints at x 153, 215 and 250.
    g.FillRectangle(brush2, rct)
    g.DrawRectangle(Pens.DarkBlue, rct)

    g.Dispose()
  End Sub

  Public Overrides Sub redraw()
    Dim bufGraph As BufferedGraphics
    Dim bufGraphContext As BufferedGraphicsContext

    Dim penBlack As New Pen(Color.Black, 2)
    Dim penRed As New Pen(Color.Red, 2)
    Dim target As Graphics = Me.CreateGraphics


    ' Drawing goes to an off-screen buffer that Render copies to the panel in one step.
    bufGraphContext = BufferedGraphicsManager.Current
    bufGraph = bufGraphContext.Allocate(target, Me.DisplayRectangle)

    bufGraph.Graphics.DrawImage(meterPic, 0, 0)


    ' Stampa fattore di scala
    bufGraph.Graphics.DrawString("x" & channelData.fattScalaWatt.ToString, font1, brush1, 100, 80)

    ' Stampa valore di picco 
    Dim str As String
    Dim strWr As String
    ' Below a scale factor of 1, peaks get one decimal, padded to width 5: 2.4 gives "  2.4W".
    ' Otherwise they are whole watts: 850 gives "  850W".
    If channelData.fattScalaWatt < 1.0F Then
      str = String.Format("{0,5:g}W", Format(channelData.wFwdMax, "0.0"))
      strWr = String.Format("{0,3:G}W", Format(channelData.wRevMax, "0.0"))
    Else
      str = String.Format("{0,5:G}W", Format(channelData.wFwdMax, "#,##0"))
      strWr = String.Format("{0,3:G}W", Format(channelData.wRevMax, "##0"))
    End If
    bufGraph.Graphics.DrawString(str, font2, brush3, 153, 132)
    bufGraph.Graphics.DrawString(strWr, font3, brush3, 215, 136)

    'Stampa valore SWR
    Dim imgRed As Bitmap
    Dim res As Bitmap
    If channelData.swrAlarm <> 0 Then
      res = My.Resources.red_on
      imgRed = New Bitmap(res)
      _brush = Brushes.Red
    Else
      res = My.Resources.red_off
      imgRed = New Bitmap(res)
      _brush = brush3
    End If
    bufGraph.Graphics.DrawImage(imgRed, 215, 15, 20, 20)
    imgRed.Dispose()
    res.Dispose()
    If channelData.swrValue >= 5 Then
      str = "HIG"
    Else
      ' Without a forward peak there is no ratio to show, so dashes are printed.
      If channelData.wFwdMax = 0 Then
        str = "---"
      Else
        str = "1:" & Format(channelData.swrValue, FORMAT_SWR)
      End If
    End If
    bufGraph.Graphics.DrawString(str, font2, _brush, 250, 132)

    ' The red peak line is drawn first so the black needle stays on top where they overlap.
    bufGraph.Graphics.DrawLine(penRed, needlePwrMaxLine.x1, needlePwrMaxLine.y1, needlePwrMaxLine.x2, needlePwrMaxLine.y2)
    bufGraph.Graphics.DrawLine(penBlack, needlePwrLine.x1, needlePwrLine.y1, needlePwrLine.x2, needlePwrLine.y2)
    bufGraph.Graphics.DrawLine(penBlack, needleSwrLine.x1, needleSwrLine.y1, needleSwrLine.x2, needleSwrLine.y2)
    bufGraph.Render()
    bufGraph.Dispose()
    bufGraphContext.Dispose()
    target.Dispose()
    penBlack.Dispose()
    penRed.Dispose()

  End Sub

  Private Sub updateMeter()

      ' Aggiorna tachimetro e valore di picco
      If dataRead.channelConfig(chNumber).peakDown = 0 Then
        ' Down of peak
        wFwdRed = channelData.wFwd
        ' With peakDown 0 the peak needle simply follows live power.
        tmrDownRed.Stop()
      Else
        ' Above full scale (100 × fattScalaWatt, 1000 W at factor 10) the peak resets to live
        ' power and starts decaying; Exit Sub skips the black needle and the repaint this tick.
        If wFwdRed > channelData.fattScalaWatt * 100 Then
          wFwdRed = channelData.wFwd
          tmrDownRed.Start()
          tmrPeakDelay.Stop()
          Exit Sub
        End If

        ' A new peak restarts the hold; while tmrPeakDelay runs, decay stays stopped, and after
        ' its tick the next update starts decay.
        If channelData.wFwd > wFwdRed Then
          tmrDownRed.Stop()
          tmrPeakDelay.Stop()
          wFwdRed = channelData.wFwd
          tmrPeakDelay.Start()
        Else
          If tmrPeakDelay.Enabled = True Then
            tmrDownRed.Stop()
          Else
            tmrDownRed.Start()
          End If
        End If
      End If  ' Finisce down = 0

      If wFwdBlack > channelData.fattScalaWatt * 100 Then
        wFwdBlack = channelData.wFwd
        tmrDownBlack.Start()
        Exit Sub
      End If

      ' The black needle has no hold and decays as soon as power stops rising.
      If channelData.wFwd > wFwdBlack Then
        tmrDownBlack.Stop()
        wFwdBlack = channelData.wFwd
      Else
        tmrDownBlack.Start()
      End If

    ' Needles take scale units: 500 W at factor 10 gives 50; SWR gets swrValue − 1, so a ratio of
    ' 1 sits at 0.
    needlePwrLine = needlePwr.drawNeedle(wFwdBlack / channelData.fattScalaWatt)
    needlePwrMaxLine = needlePwr.drawNeedle(wFwdRed / channelData.fattScalaWatt)
    needleSwrLine = needleSwr.drawNeedle(channelData.swrValue - 1)
    redraw()
  End Sub

  Public Overrides Property meterData() As chData
    Get
      Return channelData
    End Get
    Set(ByVal value As chData)
      ' Only stores the data; needles move on the next timer tick.
      channelData = value
    End Set
  End Property

  Public Overrides Property channelNumber As Integer
    Get
      Return chNumber
    End Get
    Set(ByVal value As Integer)
      chNumber = value
      refreshMeterPic()
    End Set
  End Property


  ' Raise event minimize when user click buttonClose
  Public Overrides Sub processingEventMinimize(ByVal sender As Object, ByVal parameter As Integer)
    OnProcessingEventMinimize(Me, 0)
  End Sub

  Private Sub btnMinimize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMinimize.Click
    processingEventMinimize(Me, 0)
  End Sub

  Private Sub tmrPeakDelay_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrPeakDelay.Tick
    tmrPeakDelay.Stop()
    tmrDownRed.Stop()
  End Sub

  Private Sub tmrDownRed_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrDownRed.Tick
    tmrDownRed.Stop()
    If wFwdRed = channelData.wFwd Then Exit Sub

    ' One step of peakDown × fattScalaWatt, rounded to 0.1 W: 300 W, peakDown 2, factor 10 gives
    ' 280 W. Below live power it clamps and stops; otherwise the timer restarts for another step.
    wFwdRed = Math.Round(wFwdRed - dataRead.channelConfig(chNumber).peakDown * channelData.fattScalaWatt, 1)
    If wFwdRed < channelData.wFwd Then
      wFwdRed = channelData.wFwd
    Else
      tmrDownRed.Start()
    End If

  End Sub

  Private Sub tmrDownBlack_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrDownBlack.Tick
    tmrDownBlack.Stop()
    If wFwdBlack = channelData.wFwd Then Exit Sub

    wFwdBlack = Math.Round(wFwdBlack - dataRead.channelConfig(chNumber).peakDown * channelData.fattScalaWatt, 1)
    ' With peakDown zero there is no step, so the needle meets the live power at once.
    If wFwdBlack < channelData.wFwd OrElse dataRead.channelConfig(chNumber).peakDown = 0 Then
      wFwdBlack = channelData.wFwd
    Else
      tmrDownBlack.Start()
    End If
  End Sub


  Private Sub tmrRedrawMeter_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrRedrawMeter.Tick
    updateMeter()
  End Sub

End Class
