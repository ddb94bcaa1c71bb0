''' <summary>
''' A gauge panel that paints a dial bitmap carrying the channel description, then on every
''' tmrRedrawMeter tick turns channelData into needle line endpoints and paints them off screen
''' before showing the result. The black power needle jumps up to any higher reading at once and
''' falls back through tmrDownBlack. The red needle does the same through tmrDownRed, but after a
''' new peak it first waits for tmrPeakDelay. wFwdRed and wFwdBlack are shared by updateMeter and
''' the timer handlers, yet the needles only move when updateMeter next runs. btnPwrSwr switches the
''' dial between the power needles and the SWR needle.
''' </summary>
Public Class Panel1Meter : Inherits panelBaseClass
    Private img As Image ' immagine quadrante
    Private cx As Single ' Centro asse x
    Private cy As Single ' Centro asse y
    Private sl As Integer ' lunghezza ago
    Private mDeg As Integer ' angolo centrale
    Private r21 As Double ' scala 2-1 spazio
    Private rsl As Double ' lenght
    Private min As Double ' valore minimo
    Private meterValue As Double
    Private chNumber As Integer
    Private channelData As data.chData
    Private needlePwr As Needle
    Private needleSwr As Needle
    Private needlePwrLine As Needle.dataNeedle
    Private needlePwrMaxLine As Needle.dataNeedle
    Private needleSwrLine As Needle.dataNeedle
    Private meterPic As System.Drawing.Bitmap ' immagine vuota
    Private font1 As Font
    Private font2 As Font
    Private font3 As Font
    Private _brush As System.Drawing.SolidBrush
    Private brush0 As System.Drawing.SolidBrush
    Private brush1 As System.Drawing.SolidBrush
    Private brush2 As System.Drawing.SolidBrush
    Private brush3 As System.Drawing.SolidBrush
    Private flagPwr As Boolean = True
    Private _meterType As Integer
    Private wFwdRed As Single
    Private wFwdBlack As Single

    Public Sub New()
        MyBase.New()
        ' Defaults are set before redraw reads swrAlarm, fattScalaWatt and the other readings
        ' below.
        channelData.setDefault()
        _meterType = 2
        Me.InitializeComponent()
        ' Must run before redraw, which copies meterPic as its background.
        refreshMeterPic()
        needlePwrLine = needlePwr.drawNeedle(0)
        needleSwrLine = needleSwr.drawNeedle(0)
        redraw()
    End Sub
    Public Sub New(ByVal meterType As Integer, ByVal channelNumber As Integer)
        MyBase.New()
        channelData.setDefault()
        ' chNumber is set before refreshMeterPic, which reads it through channelNumber to pick the
        ' title text; the parameterless constructor leaves it at 0.
        chNumber = channelNumber
        _meterType = meterType
        Me.InitializeComponent()
        refreshMeterPic()
        needlePwrLine = needlePwr.drawNeedle(0)
        needleSwrLine = needleSwr.drawNeedle(0)
        redraw()
    End Sub
    Private Sub refreshMeterPic()
        Dim meterGraph As Graphics
        ' disegna il meter vuoto
        meterGraph = Graphics.FromImage(meterPic)
        meterGraph.DrawImage(img, 0, 0)
        ' disegna titolo canale
        meterGraph.DrawString(dataRead.channelConfig(channelNumber).channelDescription, font1, brush0, 10, 175)
        ' Backing box for the two numeric readouts that redraw writes at x 148 and x 208, y 177.
        Dim windowTop As New Rectangle(145, 175, 105, 20)
        meterGraph.FillRectangle(brush2, windowTop)
        meterGraph.DrawRectangle(Pens.DarkBlue, windowTop)
        meterGraph.Dispose()
    End Sub
    Public Overrides Sub redraw()
        Dim drPwrMax As New Drawing.Pen(Color.Red, 2)
        Dim drPwr As New Drawing.Pen(Color.Black, 2)
        Dim buff As Drawing.BufferedGraphics
        Dim bufGraphContext As Drawing.BufferedGraphicsContext
        Dim target As Graphics = Me.CreateGraphics()
        bufGraphContext = BufferedGraphicsManager.Current
        ' A buffer is allocated, rendered and disposed on every call, so nothing drawn earlier
        ' carries over except what meterPic already holds.
        buff = bufGraphContext.Allocate(target, Me.DisplayRectangle)
        buff.Graphics.DrawImage(meterPic, 0, 0)
        Dim wattValueString As String
        ' Any nonzero swrAlarm lights the lamp and also turns both numeric readouts red, since
        ' _brush is used for both below.
        If channelData.swrAlarm <> 0 Then
            Using res As System.Drawing.Bitmap = My.Resources.red_on, img As New Bitmap(res)
                _brush = Brushes.Red
                buff.Graphics.DrawImage(img, 265, 135, 20, 20)
            End Using
        Else
            Using res As System.Drawing.Bitmap = My.Resources.red_off, img As New Bitmap(res)
                _brush = brush3
                buff.Graphics.DrawImage(img, 265, 135, 20, 20)
            End Using
        End If
        ' visualizza numerico
        If channelData.fattScalaWatt < 1 Then
            wattValueString = String.Format("{0,5:g}W", Format(channelData.wFwdMax, "0.0"))
        Else
            wattValueString = String.Format("{0,5:G}W", Format(channelData.wFwdMax, "#,##0"))
        End If
        buff.Graphics.DrawString(wattValueString, font2, _brush, 148, 177)

        ' HIG is tested first, so an SWR of 5 or more shows HIG even with no forward power.
        If channelData.swrValue >= 5 Then
            wattValueString = "HIG"
        ElseIf channelData.wFwdMax = 0 Then
            wattValueString = "---"
        Else
            wattValueString = "1:" & Format(channelData.swrValue, FORMAT_SWR)
        End If
        buff.Graphics.DrawString(wattValueString, font2, _brush, 208, 177)
        If flagPwr Then
            buff.Graphics.DrawString("FWD WATT x" & channelData.fattScalaWatt.ToString, font1, brush1, 100, 100)
            ' The red peak line is drawn first, so the black live line lies on top where they
            ' overlap.
            buff.Graphics.DrawLine(drPwrMax, needlePwrMaxLine.x1, needlePwrMaxLine.y1, needlePwrMaxLine.x2, needlePwrMaxLine.y2)
            buff.Graphics.DrawLine(drPwr, needlePwrLine.x1, needlePwrLine.y1, needlePwrLine.x2, needlePwrLine.y2)
        Else
            buff.Graphics.DrawString("SWR", font1, brush1, 125, 100)
            buff.Graphics.DrawLine(drPwr, needleSwrLine.x1, needleSwrLine.y1, needleSwrLine.x2, needleSwrLine.y2)
        End If
        buff.Render()
        buff.Dispose()
        bufGraphContext.Dispose()
        target.Dispose()
        drPwrMax.Dispose()
        drPwr.Dispose()
    End Sub
    Private Sub updateMeter()
        ' Gestione formula di discesa ago rosso
        If dataRead.channelConfig(chNumber).peakDown = 0.0 Then
            ' discesa ago rosso non previsto
            wFwdRed = channelData.wFwd
            tmrDownRed.Stop()
        Else
            ' discesa ago rosso previsto
            If wFwdRed > (channelData.fattScalaWatt * 100) Then
                'reset valore massimo per quotazione analogica fuori scala
                wFwdRed = channelData.wFwd
                tmrDownRed.Start()
                tmrPeakDelay.Stop()
                Exit Sub
            Else
                ' A new peak is captured and tmrPeakDelay restarts, holding the red needle until
                ' that timer ticks.
                If channelData.wFwd > wFwdRed Then
                    tmrDownRed.Stop()
                    tmrPeakDelay.Stop()
                    wFwdRed = channelData.wFwd
                    tmrPeakDelay.Start()
                Else
                    ' During the hold, decay stays off; after the hold has ended, decay is started
                    ' again on each tick.
                    If tmrPeakDelay.Enabled = True Then
                        tmrDownRed.Stop()
                    Else
                        tmrDownRed.Start()
                    End If
                End If
            End If
        End If
        ' Gestione formula di discesa ago nero
        If wFwdBlack > (channelData.fattScalaWatt * 100) Then
            'reset valore massimo per quotazione analogica fuori scala
            wFwdBlack = channelData.wFwd
            tmrDownBlack.Start()
            Exit Sub
        Else
            If channelData.wFwd > wFwdBlack Then
                tmrDownBlack.Stop()
                wFwdBlack = channelData.wFwd
            Else
                tmrDownBlack.Start()
            End If
        End If
        ' Aggiornamento Needle
        needlePwrLine = needlePwr.drawNeedle(wFwdBlack / channelData.fattScalaWatt)
        needlePwrMaxLine = needlePwr.drawNeedle(wFwdRed / channelData.fattScalaWatt)
        needleSwrLine = needleSwr.drawNeedle(channelData.swrValue - 1)
        redraw()
    End Sub
    Public Overrides Property meterData() As SWR_Meter_USB.data.chData
        Get
            Return channelData
        End Get
        Set(ByVal Value As data.chData)
            ' Only stores the data; the needles move on the next tmrRedrawMeter tick.
            channelData = Value
        End Set
    End Property
    Public Overrides Property channelNumber() As Integer
        Get
            Return chNumber
        End Get
        Set(ByVal Value As Integer)
            ' The dial bitmap is rebuilt so the title shows the new channel's description.
            chNumber = Value
            refreshMeterPic()
        End Set
    End Property
    Public Overrides Sub processingEventMinimize(ByVal [sender] As Object, ByVal [parameter] As Integer)
        OnProcessingEventMinimize(Me, 0)
    End Sub

    Private Sub btnMinimize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMinimize.Click
        processingEventMinimize(Me, 0)
    End Sub

    ''' <summary>
    ''' The button text names the mode a click will switch to, not the mode now shown.
    ''' </summary>
    Private Sub btnPwrSwr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPwrSwr.Click
        ' Action button change secondary symbol visualization
        If flagPwr Then
            ' Change secondary symbol
            flagPwr = False
            btnPwrSwr.BackgroundImage = My.Resources.btnGreen
            btnPwrSwr.Text = "FWD"
        Else
            flagPwr = True
            btnPwrSwr.BackgroundImage = My.Resources.btnRed
            btnPwrSwr.Text = "SWR"
        End If
    End Sub

    Private Sub tmrPeakDelay_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrPeakDelay.Tick
        ' gestione discesa dell'ago rosso 
        tmrPeakDelay.Stop()
        tmrDownRed.Stop()
    End Sub

    Private Sub tmrDownRed_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrDownRed.Tick
        ' gestione discesa dell'ago rosso 
        tmrDownRed.Stop()
        ' Nothing to lower, and the timer stays stopped until updateMeter starts it again.
        If wFwdRed = channelData.wFwd Then Exit Sub
        ' Each tick lowers the peak by peakDown * fattScalaWatt, rounded to 0.1, and the loop
        ' continues while it stays above live power. For example, with peakDown 0.5, scale 10 and
        ' live 72 W, the needle goes from 80 to 75, then 70 clamps to 72.
        wFwdRed = Math.Round(wFwdRed - (dataRead.channelConfig(chNumber).peakDown * channelData.fattScalaWatt), 1)
        If wFwdRed < channelData.wFwd Then
            wFwdRed = channelData.wFwd
        Else
            tmrDownRed.Start()
        End If
    End Sub

    Private Sub tmrDownBlack_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrDownBlack.Tick
        ' gestione discesa dell'ago nero 
        tmrDownBlack.Stop()
        ' viene ritriggerato dentro a updateMeter
        If wFwdBlack = channelData.wFwd Then Exit Sub
        ' Same stepping as the red needle, with no hold delay before it.
        wFwdBlack = Math.Round(wFwdBlack - (dataRead.channelConfig(chNumber).peakDown * channelData.fattScalaWatt), 1)
        ' With peakDown zero there is no step, so the needle meets the live power at once.
        If wFwdBlack < channelData.wFwd OrElse dataRead.channelConfig(chNumber).peakDown = 0 Then
            wFwdBlack = channelData.wFwd
        Else
            tmrDownBlack.Start()
        End If
    End Sub

    Private Sub tmrRedrawMeter_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrRedrawMeter.Tick
        ' tutti gli ago vengono aggiornati e ridisegnati
        updateMeter()
    End Sub
End Class
