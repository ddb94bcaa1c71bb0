' Draws a channel's digital meter panel: a cached background bitmap holds the meter image and the
' channel description, and each redraw paints that background into an off-screen buffer. It then
' adds the alarm lamp, the power bar, the forward and reverse peak watts and the SWR text, and
' shows the result in one step. Assigning meterData triggers a redraw. Changing channelNumber
' rebuilds only the background, which appears on the next redraw.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Public Class PanelDigital
    Inherits panelBaseClass


    'Picture
    Dim img As Image
    'Center of the circle
    Dim cx As Single
    Dim cy As Single
    Dim sl As Integer
    Dim mDeg As Integer
    Dim r21 As Double
    Dim rsl As Double
    Dim min As Double
    Private meterValue As Double


    Public Sub New()

        channelData.setDefault()

        Me.InitializeComponent()

        refreshMeterPic()


        redraw()

    End Sub

    Public Sub New(ByVal channelNumber As Integer)

        ' The channel number must be set before refreshMeterPic, which reads the description
        ' through channelNumber.
        chNumber = channelNumber

        channelData.setDefault()

        Me.InitializeComponent()

        refreshMeterPic()
        redraw()

    End Sub

    Private chNumber As Integer

    Private channelData As data.chData

    Private needlePwr As Needle
    Private needleSwr As Needle
    Private needlePwrLine As Needle.dataNeedle
    Private needleSwrLine As Needle.dataNeedle


    'Picture bitmap
    Private meterPic As Bitmap

    'Fonts
    Dim font1 As Font
    Dim font2 As Font
    Dim font3 As Font
    Dim _brush As SolidBrush
    Dim brush0 As SolidBrush

    ''' <summary>
    ''' Composes the static layer once per channel (meter image plus channel description at 10,80)
    ''' so redraw only has to blit it instead of redrawing the text each time.
    ''' </summary>
    Private Sub refreshMeterPic()

        Dim g As Graphics
        g = Graphics.FromImage(Me.meterPic)

        ' then draw the meter itself
        g.DrawImage(Me.img, 0, 0)

        g.DrawString(dataRead.channelConfig(channelNumber).channelDescription, Me.font1, Me.brush0, 10, 80)

        g.Dispose()

    End Sub

    Public Overrides Sub redraw()


        ' For double buffering
        Dim bufGraph As BufferedGraphics
        Dim bufGraphContext As BufferedGraphicsContext
        ' Paints into an off-screen buffer sized to the display rectangle, then shows it with
        ' Render, so the panel never appears half drawn.
        bufGraphContext = BufferedGraphicsManager.Current
        Dim target As Graphics = Me.CreateGraphics
        bufGraph = bufGraphContext.Allocate(target, Me.DisplayRectangle)

        ' Draw background (refresh background)
        bufGraph.Graphics.DrawImage(Me.meterPic, 0, 0)

        'Write the Power
        Dim mpwr As String
        Dim mrev As String


        'Alarm Point
        If Me.channelData.swrAlarm <> 0 Then
            Using res As Bitmap = My.Resources.red_on, lamp As Bitmap = New Bitmap(res)
                Me.PwrBar1.ProgressBarColor = Color.Red
                _brush = Brushes.Red
                bufGraph.Graphics.DrawImage(lamp, 172, 55, 20, 20)
            End Using
        Else
            Using res As Bitmap = My.Resources.red_off, lamp As Bitmap = New Bitmap(res)
                Me.PwrBar1.ProgressBarColor = Color.Black
                _brush = Brushes.Black
                bufGraph.Graphics.DrawImage(lamp, 172, 55, 20, 20)
            End Using
        End If

        ' CInt rounds to the nearest integer with ties to even, so 12.5 W reaches the bar as 12
        ' and 13.5 W as 14.
        Me.PwrBar1.Scale = Me.channelData.scala
        Me.PwrBar1.drawBar(bufGraph.Graphics, CInt(Me.channelData.wFwd), CInt(Me.channelData.wFwdMax))



        ' A scale factor below 1 keeps one decimal, so 12.34 becomes " 12.3W" after right-padding
        ' to five characters. Otherwise whole watts with a thousands separator are shown.
        If Me.channelData.fattScalaWatt < 1 Then
            mpwr = String.Format("{0,5:g}W", Format(Me.channelData.wFwdMax, "0.0"))
            mrev = String.Format("{0,3:G}W", Format(Me.channelData.wRevMax, "0.0"))
        Else
            mpwr = String.Format("{0,5:G}W", Format(Me.channelData.wFwdMax, "#,##0"))
            mrev = String.Format("{0,3:G}W", Format(Me.channelData.wRevMax, "##0"))
        End If


        bufGraph.Graphics.DrawString(mpwr, Me.font2, Me._brush, 10, 55)
        bufGraph.Graphics.DrawString(mrev, Me.font3, Me._brush, 70, 59)


        ' The order matters: an SWR of 5 or more shows "HIG" even with no forward power. Zero
        ' forward peak shows "---" because no ratio can be shown.
        If Me.channelData.swrValue >= 5.0F Then
            mpwr = "HIG"
        ElseIf Me.channelData.wFwdMax = 0 Then
            mpwr = "---"
        Else
            mpwr = "1:" + Format(Me.channelData.swrValue, FORMAT_SWR)
        End If

        bufGraph.Graphics.DrawString(mpwr, Me.font2, Me._brush, 120, 55)


        bufGraph.Render()

        'Destry the Graphics object
        bufGraph.Dispose()

        'Destroy the context object
        bufGraphContext.Dispose()

        target.Dispose()

    End Sub

    ''' <summary>
    ''' Setting the data is the refresh path, because each assignment repaints the panel at once.
    ''' </summary>
    Public Overrides Property meterData() As data.chData
        Get
            Return Me.channelData
        End Get
        Set(ByVal Value As data.chData)

            Me.channelData = Value
            Me.redraw()

        End Set
    End Property

    ''' <summary>
    ''' The setter rebuilds the background for the new channel's description but does not repaint.
    ''' </summary>
    Public Overrides Property channelNumber() As Integer
        Get

            Return Me.chNumber

        End Get
        Set(ByVal Value As Integer)
            Me.chNumber = Value
            Me.refreshMeterPic()
        End Set
    End Property
    ''' <summary>
    ''' Both arguments are ignored. The base-class event is always raised with this panel and 0.
    ''' </summary>
    Public Overrides Sub processingEventMinimize(ByVal sender As Object, ByVal parameter As Integer)

        Me.OnProcessingEventMinimize(Me, 0)
    End Sub

    Private Sub btnMinimize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMinimize.Click
        processingEventMinimize(Me, 0)
    End Sub

    ' Power/Swr button

    Private flagPwr As Boolean = True
    Private PwrBar1 As PwrBar


    ''' <summary>
    ''' Toggles the flag and swaps the button's image and caption. redraw does not read flagPwr.
    ''' </summary>
    Private Sub btnPwrSwr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPwrSwr.Click

        If Me.flagPwr = True Then
            Me.flagPwr = False
            Me.btnPwrSwr.BackgroundImage = My.Resources.btnGreen
            Me.btnPwrSwr.Text = "FWD"
        Else
            Me.flagPwr = True
            Me.btnPwrSwr.BackgroundImage = My.Resources.btnRed
            Me.btnPwrSwr.Text = "SWR"
        End If


    End Sub


    Private _meterType As Integer

End Class
