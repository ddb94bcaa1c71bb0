Partial Class Panel1Meter

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents btnMinimize As System.Windows.Forms.Button
    Friend WithEvents btnPwrSwr As System.Windows.Forms.Button
    Friend WithEvents tmrPeakDelay As System.Windows.Forms.Timer
    Friend WithEvents tmrDownRed As System.Windows.Forms.Timer
    Friend WithEvents tmrDownBlack As System.Windows.Forms.Timer
    Friend WithEvents tmrRedrawMeter As System.Windows.Forms.Timer

    Private Sub InitializeComponent()
        Me.tmrPeakDelay = New System.Windows.Forms.Timer()
        If dataRead.channelConfig(chNumber).peakDelay > 0 Then
            Me.tmrPeakDelay.Interval = dataRead.channelConfig(chNumber).peakDelay * 500
            Me.tmrPeakDelay.Enabled = True
        Else
            Me.tmrPeakDelay.Enabled = False
        End If
        Me.tmrDownRed = New System.Windows.Forms.Timer()
        Me.tmrDownRed.Interval = 20
        Me.tmrDownRed.Enabled = False
        Me.tmrDownBlack = New System.Windows.Forms.Timer()
        Me.tmrDownBlack.Interval = 20
        Me.tmrDownBlack.Enabled = False
        Me.tmrRedrawMeter = New System.Windows.Forms.Timer()
        Me.tmrRedrawMeter.Interval = 10
        Me.tmrRedrawMeter.Enabled = True
        Me.btnMinimize = New System.Windows.Forms.Button
        Me.btnMinimize.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.btnMinimize.Location = New Point(272, 10)
        Me.btnMinimize.Name = "me.btnMinimize"
        Me.btnMinimize.Size = New Size(20, 20)
        Me.btnMinimize.TabIndex = 0
        Me.btnMinimize.FlatAppearance.BorderSize = 0
        Me.btnMinimize.FlatStyle = Windows.Forms.FlatStyle.Flat
        Me.btnPwrSwr = New System.Windows.Forms.Button
        Me.btnPwrSwr.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.btnPwrSwr.Location = New Point(255, 176)
        Me.btnPwrSwr.Name = "me.btnPwrSwr"
        Me.btnPwrSwr.Size = New Size(36, 20)
        Me.btnPwrSwr.Font = New System.Drawing.Font("Tahoma", 6.0!)
        Me.btnPwrSwr.TabIndex = 0
        Me.btnPwrSwr.BackgroundImage = My.Resources.btnRed
        Me.btnPwrSwr.Text = "SWR"
        Me.btnPwrSwr.FlatAppearance.BorderSize = 0
        Me.btnPwrSwr.FlatStyle = Windows.Forms.FlatStyle.Flat
        Me.Controls.Add(Me.btnMinimize)
        Me.Controls.Add(Me.btnPwrSwr)
        '' inizializzazione oggetto meter
        _brush = System.Drawing.Brushes.Black
        If _meterType = 2 Then
            meterPic = New System.Drawing.Bitmap(My.Resources._1Meter_Ambra_Sfumato)
            font1 = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point, 0)
            font2 = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point, 0)
            font3 = New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point, 0)
            brush0 = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(8, 231, 0))
            brush1 = System.Drawing.Brushes.Black
            brush2 = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(8, 231, 0))
            brush3 = System.Drawing.Brushes.Blue
            btnMinimize.BackgroundImage = My.Resources.MinimizeBlack
        Else
            meterPic = New System.Drawing.Bitmap(My.Resources._1Meter_Classic)
            font1 = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point, 0)
            font2 = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point, 0)
            font3 = New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point, 0)
            brush0 = System.Drawing.Brushes.Blue
            brush1 = System.Drawing.Brushes.Black
            brush2 = System.Drawing.Brushes.White
            brush3 = System.Drawing.Brushes.Blue
            btnMinimize.BackgroundImage = My.Resources.MinimizeWhite
        End If
        Me.DoubleBuffered = True
        Me.Width = meterPic.Width
        Me.Height = meterPic.Height
        Me.BackgroundImage = meterPic
        ' The clean dial, which refreshMeterPic draws before each channel title.
        img = New System.Drawing.Bitmap(meterPic)
        Me.BorderStyle = BorderStyle.None
        ' oggetto needle: (MeterType,Min,Max,Min angolo, Max angolo,Angolo,CX,CY,Lunghezza)
        needlePwr = New Needle(3, 0, 100, 6.25, 23.75, 165, 149, 178, 28)
        needleSwr = New Needle(3, 1, 5, 6.25, 23.75, 165, 149, 178, 28)
    End Sub

End Class
