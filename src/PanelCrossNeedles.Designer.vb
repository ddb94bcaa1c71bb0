Partial Class PanelCrossNeedles
  Inherits panelBaseClass

  'Required by the Component Designer
  Private components As System.ComponentModel.IContainer

  Friend WithEvents Button1 As System.Windows.Forms.Button

  Private Sub InitializeComponent()
    ' Disegna contorno
    If _meterType = 0 Then
      meterPic = New Bitmap(My.Resources._2Meter_Ambra)
      font1 = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point, 0)
      font2 = New Font("Lucida Console", 12, FontStyle.Bold, GraphicsUnit.Point, 0)
      font3 = New Font("Lucida Console", 8, FontStyle.Bold, GraphicsUnit.Point, 0)
      brush0 = Brushes.GreenYellow
      brush1 = Brushes.Black
      brush2 = Brushes.GreenYellow
      brush3 = Brushes.Blue
    Else
      meterPic = New Bitmap(My.Resources._2Meter_Classic)
      font1 = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point, 0)
      font2 = New Font("Lucida Console", 12, FontStyle.Bold, GraphicsUnit.Point, 0)
      font3 = New Font("Lucida Console", 8, FontStyle.Bold, GraphicsUnit.Point, 0)
      brush0 = Brushes.Blue
      brush1 = Brushes.Black
      brush2 = Brushes.White
      brush3 = Brushes.Blue
    End If

    Me.DoubleBuffered = True
    Me.BorderStyle = BorderStyle.FixedSingle
    Me.Width = meterPic.Width
    Me.Height = meterPic.Height
    Me.BackgroundImage = meterPic
    ' The clean dial, which refreshMeterPic draws before each channel title.
    img = New Bitmap(meterPic)

    Me.DoubleBuffered = True
    Me.BorderStyle = BorderStyle.None

    Button1 = New System.Windows.Forms.Button()
    Me.Button1.Cursor = System.Windows.Forms.Cursors.Arrow
    Me.Button1.Location = New System.Drawing.Point(410, 130)
    Me.Button1.Name = "Button1"
    Me.Button1.Size = New System.Drawing.Size(20, 20)
    Me.Button1.TabIndex = 0
    Me.Button1.Text = "Button1"
    Me.Button1.UseVisualStyleBackColor = True
    Me.Controls.Add(Button1)

    ' Ridisegna meter
    needlePwr = New Needle(3, 0, 100, 6, 23.65, 120, 115, 130, 17)
    needleSwr = New Needle(3, 0, 4, 6.05, 23.75, 120, 340, 130, 17)
    redraw()

  End Sub
End Class
