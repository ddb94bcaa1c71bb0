<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCommand
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCommand))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnScale = New System.Windows.Forms.Button()
        Me.btnPwrB = New System.Windows.Forms.Button()
        Me.btnPwrA = New System.Windows.Forms.Button()
        Me.btnAB = New System.Windows.Forms.Button()
        Me.btnSwrB = New System.Windows.Forms.Button()
        Me.btnSwrA = New System.Windows.Forms.Button()
        Me.btnAuto = New System.Windows.Forms.Button()
        Me.gbChannelA = New System.Windows.Forms.GroupBox()
        Me.rbScaleA2 = New System.Windows.Forms.RadioButton()
        Me.rbScaleA1 = New System.Windows.Forms.RadioButton()
        Me.rbScaleAauto = New System.Windows.Forms.RadioButton()
        Me.gbChannelB = New System.Windows.Forms.GroupBox()
        Me.rbScaleB2 = New System.Windows.Forms.RadioButton()
        Me.rbScaleB1 = New System.Windows.Forms.RadioButton()
        Me.rbScaleBAuto = New System.Windows.Forms.RadioButton()
        Me.grbLCD = New System.Windows.Forms.GroupBox()
        Me.btnLCDplus = New System.Windows.Forms.Button()
        Me.btnLCDminus = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.gbChannelA.SuspendLayout()
        Me.gbChannelB.SuspendLayout()
        Me.grbLCD.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnScale)
        Me.GroupBox1.Controls.Add(Me.btnPwrB)
        Me.GroupBox1.Controls.Add(Me.btnPwrA)
        Me.GroupBox1.Controls.Add(Me.btnAB)
        Me.GroupBox1.Controls.Add(Me.btnSwrB)
        Me.GroupBox1.Controls.Add(Me.btnSwrA)
        Me.GroupBox1.Controls.Add(Me.btnAuto)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(102, 281)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Mode"
        '
        'btnScale
        '
        Me.btnScale.Location = New System.Drawing.Point(16, 220)
        Me.btnScale.Name = "btnScale"
        Me.btnScale.Size = New System.Drawing.Size(70, 27)
        Me.btnScale.TabIndex = 6
        Me.btnScale.Text = "Scale"
        Me.btnScale.UseVisualStyleBackColor = True
        '
        'btnPwrB
        '
        Me.btnPwrB.Location = New System.Drawing.Point(16, 172)
        Me.btnPwrB.Name = "btnPwrB"
        Me.btnPwrB.Size = New System.Drawing.Size(70, 27)
        Me.btnPwrB.TabIndex = 5
        Me.btnPwrB.Text = "Pwr B"
        Me.btnPwrB.UseVisualStyleBackColor = True
        '
        'btnPwrA
        '
        Me.btnPwrA.Location = New System.Drawing.Point(16, 142)
        Me.btnPwrA.Name = "btnPwrA"
        Me.btnPwrA.Size = New System.Drawing.Size(70, 27)
        Me.btnPwrA.TabIndex = 4
        Me.btnPwrA.Text = "Pwr A"
        Me.btnPwrA.UseVisualStyleBackColor = True
        '
        'btnAB
        '
        Me.btnAB.Location = New System.Drawing.Point(16, 112)
        Me.btnAB.Name = "btnAB"
        Me.btnAB.Size = New System.Drawing.Size(70, 27)
        Me.btnAB.TabIndex = 3
        Me.btnAB.Text = "A + B"
        Me.btnAB.UseVisualStyleBackColor = True
        '
        'btnSwrB
        '
        Me.btnSwrB.Location = New System.Drawing.Point(16, 82)
        Me.btnSwrB.Name = "btnSwrB"
        Me.btnSwrB.Size = New System.Drawing.Size(70, 27)
        Me.btnSwrB.TabIndex = 2
        Me.btnSwrB.Text = "SWR B"
        Me.btnSwrB.UseVisualStyleBackColor = True
        '
        'btnSwrA
        '
        Me.btnSwrA.Location = New System.Drawing.Point(16, 52)
        Me.btnSwrA.Name = "btnSwrA"
        Me.btnSwrA.Size = New System.Drawing.Size(70, 27)
        Me.btnSwrA.TabIndex = 1
        Me.btnSwrA.Text = "SWR A"
        Me.btnSwrA.UseVisualStyleBackColor = True
        '
        'btnAuto
        '
        Me.btnAuto.Location = New System.Drawing.Point(16, 22)
        Me.btnAuto.Name = "btnAuto"
        Me.btnAuto.Size = New System.Drawing.Size(70, 27)
        Me.btnAuto.TabIndex = 0
        Me.btnAuto.Text = "Auto"
        Me.btnAuto.UseVisualStyleBackColor = True
        '
        'gbChannelA
        '
        Me.gbChannelA.Controls.Add(Me.rbScaleA2)
        Me.gbChannelA.Controls.Add(Me.rbScaleA1)
        Me.gbChannelA.Controls.Add(Me.rbScaleAauto)
        Me.gbChannelA.Location = New System.Drawing.Point(135, 12)
        Me.gbChannelA.Name = "gbChannelA"
        Me.gbChannelA.Size = New System.Drawing.Size(102, 113)
        Me.gbChannelA.TabIndex = 1
        Me.gbChannelA.TabStop = False
        Me.gbChannelA.Text = "Channel A"
        '
        'rbScaleA2
        '
        Me.rbScaleA2.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbScaleA2.Location = New System.Drawing.Point(16, 79)
        Me.rbScaleA2.Name = "rbScaleA2"
        Me.rbScaleA2.Size = New System.Drawing.Size(70, 27)
        Me.rbScaleA2.TabIndex = 7
        Me.rbScaleA2.TabStop = True
        Me.rbScaleA2.Text = "Scale2"
        Me.rbScaleA2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rbScaleA2.UseVisualStyleBackColor = True
        '
        'rbScaleA1
        '
        Me.rbScaleA1.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbScaleA1.Location = New System.Drawing.Point(16, 48)
        Me.rbScaleA1.Name = "rbScaleA1"
        Me.rbScaleA1.Size = New System.Drawing.Size(70, 27)
        Me.rbScaleA1.TabIndex = 6
        Me.rbScaleA1.TabStop = True
        Me.rbScaleA1.Text = "Scale1"
        Me.rbScaleA1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rbScaleA1.UseVisualStyleBackColor = True
        '
        'rbScaleAauto
        '
        Me.rbScaleAauto.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbScaleAauto.Location = New System.Drawing.Point(16, 17)
        Me.rbScaleAauto.Name = "rbScaleAauto"
        Me.rbScaleAauto.Size = New System.Drawing.Size(70, 27)
        Me.rbScaleAauto.TabIndex = 5
        Me.rbScaleAauto.TabStop = True
        Me.rbScaleAauto.Text = "AUTO"
        Me.rbScaleAauto.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rbScaleAauto.UseVisualStyleBackColor = True
        '
        'gbChannelB
        '
        Me.gbChannelB.Controls.Add(Me.rbScaleB2)
        Me.gbChannelB.Controls.Add(Me.rbScaleB1)
        Me.gbChannelB.Controls.Add(Me.rbScaleBAuto)
        Me.gbChannelB.Location = New System.Drawing.Point(135, 131)
        Me.gbChannelB.Name = "gbChannelB"
        Me.gbChannelB.Size = New System.Drawing.Size(102, 113)
        Me.gbChannelB.TabIndex = 2
        Me.gbChannelB.TabStop = False
        Me.gbChannelB.Text = "Channel B"
        '
        'rbScaleB2
        '
        Me.rbScaleB2.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbScaleB2.Location = New System.Drawing.Point(16, 81)
        Me.rbScaleB2.Name = "rbScaleB2"
        Me.rbScaleB2.Size = New System.Drawing.Size(70, 27)
        Me.rbScaleB2.TabIndex = 4
        Me.rbScaleB2.TabStop = True
        Me.rbScaleB2.Text = "Scale2"
        Me.rbScaleB2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rbScaleB2.UseVisualStyleBackColor = True
        '
        'rbScaleB1
        '
        Me.rbScaleB1.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbScaleB1.Location = New System.Drawing.Point(16, 50)
        Me.rbScaleB1.Name = "rbScaleB1"
        Me.rbScaleB1.Size = New System.Drawing.Size(70, 27)
        Me.rbScaleB1.TabIndex = 3
        Me.rbScaleB1.TabStop = True
        Me.rbScaleB1.Text = "Scale1"
        Me.rbScaleB1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rbScaleB1.UseVisualStyleBackColor = True
        '
        'rbScaleBAuto
        '
        Me.rbScaleBAuto.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbScaleBAuto.Location = New System.Drawing.Point(16, 19)
        Me.rbScaleBAuto.Name = "rbScaleBAuto"
        Me.rbScaleBAuto.Size = New System.Drawing.Size(70, 27)
        Me.rbScaleBAuto.TabIndex = 2
        Me.rbScaleBAuto.TabStop = True
        Me.rbScaleBAuto.Text = "AUTO"
        Me.rbScaleBAuto.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rbScaleBAuto.UseVisualStyleBackColor = True
        '
        'grbLCD
        '
        Me.grbLCD.Controls.Add(Me.btnLCDplus)
        Me.grbLCD.Controls.Add(Me.btnLCDminus)
        Me.grbLCD.Location = New System.Drawing.Point(135, 250)
        Me.grbLCD.Name = "grbLCD"
        Me.grbLCD.Size = New System.Drawing.Size(102, 43)
        Me.grbLCD.TabIndex = 3
        Me.grbLCD.TabStop = False
        Me.grbLCD.Text = "LCD"
        '
        'btnLCDplus
        '
        Me.btnLCDplus.Location = New System.Drawing.Point(53, 17)
        Me.btnLCDplus.Name = "btnLCDplus"
        Me.btnLCDplus.Size = New System.Drawing.Size(33, 20)
        Me.btnLCDplus.TabIndex = 4
        Me.btnLCDplus.Text = ">"
        Me.btnLCDplus.UseVisualStyleBackColor = True
        '
        'btnLCDminus
        '
        Me.btnLCDminus.Location = New System.Drawing.Point(16, 17)
        Me.btnLCDminus.Name = "btnLCDminus"
        Me.btnLCDminus.Size = New System.Drawing.Size(33, 20)
        Me.btnLCDminus.TabIndex = 0
        Me.btnLCDminus.Text = "<"
        Me.btnLCDminus.UseVisualStyleBackColor = True
        '
        'frmCommand
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(254, 311)
        Me.Controls.Add(Me.grbLCD)
        Me.Controls.Add(Me.gbChannelB)
        Me.Controls.Add(Me.gbChannelA)
        Me.Controls.Add(Me.GroupBox1)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(260, 335)
        Me.MinimumSize = New System.Drawing.Size(260, 335)
        Me.Name = "frmCommand"
        Me.Text = "Send Command"
        Me.GroupBox1.ResumeLayout(False)
        Me.gbChannelA.ResumeLayout(False)
        Me.gbChannelB.ResumeLayout(False)
        Me.grbLCD.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnAuto As System.Windows.Forms.Button
    Friend WithEvents gbChannelA As System.Windows.Forms.GroupBox
    Friend WithEvents btnScale As System.Windows.Forms.Button
    Friend WithEvents btnPwrB As System.Windows.Forms.Button
    Friend WithEvents btnPwrA As System.Windows.Forms.Button
    Friend WithEvents btnAB As System.Windows.Forms.Button
    Friend WithEvents btnSwrB As System.Windows.Forms.Button
    Friend WithEvents btnSwrA As System.Windows.Forms.Button
    Friend WithEvents gbChannelB As System.Windows.Forms.GroupBox
    Friend WithEvents rbScaleB2 As System.Windows.Forms.RadioButton
    Friend WithEvents rbScaleB1 As System.Windows.Forms.RadioButton
    Friend WithEvents rbScaleBAuto As System.Windows.Forms.RadioButton
    Friend WithEvents rbScaleA2 As System.Windows.Forms.RadioButton
    Friend WithEvents rbScaleA1 As System.Windows.Forms.RadioButton
    Friend WithEvents rbScaleAauto As System.Windows.Forms.RadioButton
    Friend WithEvents grbLCD As System.Windows.Forms.GroupBox
    Friend WithEvents btnLCDminus As System.Windows.Forms.Button
    Friend WithEvents btnLCDplus As System.Windows.Forms.Button
End Class
