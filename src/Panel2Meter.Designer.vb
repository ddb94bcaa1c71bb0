Partial Class Panel2Meter
    Inherits SWR_Meter_USB.panelBaseClass

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents btnMinimize As System.Windows.Forms.Button
    Friend WithEvents tmrPeakDelay As System.Windows.Forms.Timer
    Friend WithEvents tmrDownRed As System.Windows.Forms.Timer
    Friend WithEvents tmrDownBlack As System.Windows.Forms.Timer
    Friend WithEvents tmrRedrawMeter As System.Windows.Forms.Timer

    Private Sub InitializeComponent()

        tmrPeakDelay = New System.Windows.Forms.Timer
        If dataRead.channelConfig(chNumber).peakDelay > 0 Then
            tmrPeakDelay.Interval = dataRead.channelConfig(chNumber).peakDelay * 500
            tmrPeakDelay.Enabled = (True)
        Else
            tmrPeakDelay.Enabled = (False)
        End If
        tmrDownRed = New System.Windows.Forms.Timer
        tmrDownRed.Interval = 20
        tmrDownRed.Enabled = (False)
        tmrDownBlack = New System.Windows.Forms.Timer
        tmrDownBlack.Interval = 20
        tmrDownBlack.Enabled = (False)
        tmrRedrawMeter = New Windows.Forms.Timer
        tmrRedrawMeter.Interval = 10
        tmrRedrawMeter.Enabled = (True)

        btnMinimize = New System.Windows.Forms.Button()
        Me.btnMinimize.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.btnMinimize.Location = New System.Drawing.Point(418, 10)
        Me.btnMinimize.Name = "btnMinimize"
        Me.btnMinimize.Size = New System.Drawing.Size(20, 20)
        Me.btnMinimize.TabIndex = 0
        Me.btnMinimize.FlatAppearance.BorderSize = 0
        Me.btnMinimize.FlatStyle = Windows.Forms.FlatStyle.Flat
        Me.Controls.Add(btnMinimize)
        _brush = Brushes.Black

    If _meterType = 0 Then
      meterPic = New Bitmap(My.Resources._2Meter_Ambra_Sfumato)
      font1 = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point, 0)
      font2 = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point, 0)
      font3 = New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point, 0)
      brush0 = New SolidBrush(Color.FromArgb(8, 231, 0))
      brush1 = Brushes.Black
      brush2 = New SolidBrush(Color.FromArgb(8, 231, 0))
      brush3 = Brushes.Blue
      brush4 = Brushes.Red
      btnMinimize.BackgroundImage = My.Resources.MinimizeBlack
    Else
      meterPic = New Bitmap(My.Resources._2Meter_Classic)
      font1 = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point, 0)
      font2 = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point, 0)
      font3 = New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point, 0)
      brush0 = Brushes.Blue
      brush1 = Brushes.Black
      brush2 = Brushes.White
      brush3 = Brushes.Blue
      brush4 = Brushes.Red
      btnMinimize.BackgroundImage = My.Resources.MinimizeWhite
    End If

    Me.DoubleBuffered = True
    Me.DoubleBuffered = True
    Me.BorderStyle = BorderStyle.None
    Me.Width = meterPic.Width
    Me.Height = meterPic.Height
    Me.BackgroundImage = meterPic
    ' The clean dial, which refreshMeterPic draws before each channel title.
    img = New Bitmap(meterPic)


    needlePwr = New Needle(3, 0, 100, 6, 23.65, 120, 115, 130, 17)
    needleSwr = New Needle(3, 0, 4, 6.05, 23.75, 120, 340, 130, 17)

  End Sub
End Class
