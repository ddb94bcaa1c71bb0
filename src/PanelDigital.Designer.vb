Partial Class PanelDigital

    Friend WithEvents btnMinimize As System.Windows.Forms.Button
    Friend WithEvents btnPwrSwr As System.Windows.Forms.Button

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()

        Me.btnMinimize = New System.Windows.Forms.Button
        Me.btnMinimize.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.btnMinimize.Location = New System.Drawing.Point(172, 10)
        Me.btnMinimize.Name = "btnMinimize"
        Me.btnMinimize.Size = New System.Drawing.Size(20, 20)
        Me.btnMinimize.TabIndex = 0
        Me.btnMinimize.FlatAppearance.BorderSize = 0
        Me.btnMinimize.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Controls.Add(Me.btnMinimize)


        Me.meterPic = New Bitmap(My.Resources.Pannello_Digitale)


        Me.font1 = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point, 0)
        Me.font2 = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point, 0)
        Me.font3 = New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point, 0)


        _brush = Brushes.Black
        brush0 = New SolidBrush(Color.FromArgb(8, 231, 0))

        btnMinimize.BackgroundImage = My.Resources.MinimizeBlack

        PwrBar1 = New PwrBar(13, 13, 154, 34)
        PwrBar1.Scale = PwrBar.scaleType.Scale_100
        PwrBar1.ProgressBarColor = Color.Black
        PwrBar1.Value = 0
        PwrBar1.ValueMax = 0

        Me.BorderStyle = BorderStyle.FixedSingle
        Me.Width = Me.meterPic.Width
        Me.Height = Me.meterPic.Height
        Me.BackgroundImage = Me.meterPic
        ' The clean dial, which refreshMeterPic draws before each channel title.
        Me.img = New Bitmap(Me.meterPic)
        Me.DoubleBuffered = True

        Me.BorderStyle = BorderStyle.None

    End Sub

End Class
