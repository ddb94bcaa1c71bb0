Partial Class PanelSelectBridge

    Friend WithEvents pbSWM2 As System.Windows.Forms.PictureBox
    Friend WithEvents pbSWM3 As System.Windows.Forms.PictureBox
    Friend WithEvents pbNone As System.Windows.Forms.PictureBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents rbNone As System.Windows.Forms.RadioButton
    Friend WithEvents rbSWM3 As System.Windows.Forms.RadioButton
    Friend WithEvents rbSWM2 As System.Windows.Forms.RadioButton
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnExit As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pbSWM2 = New System.Windows.Forms.PictureBox
        Me.pbSWM3 = New System.Windows.Forms.PictureBox
        Me.pbNone = New System.Windows.Forms.PictureBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.rbNone = New System.Windows.Forms.RadioButton
        Me.rbSWM3 = New System.Windows.Forms.RadioButton
        Me.rbSWM2 = New System.Windows.Forms.RadioButton
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnExit = New System.Windows.Forms.Button
        CType(Me.pbSWM2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbSWM3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbNone, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pbSWM2
        '
        Me.pbSWM2.BackgroundImage = My.Resources.Resources.swm2
        Me.pbSWM2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pbSWM2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbSWM2.InitialImage = Nothing
        Me.pbSWM2.Location = New System.Drawing.Point(12, 18)
        Me.pbSWM2.Name = "pbSWM2"
        Me.pbSWM2.Size = New System.Drawing.Size(130, 75)
        Me.pbSWM2.TabIndex = 0
        Me.pbSWM2.TabStop = False
        '
        'pbSWM3
        '
        Me.pbSWM3.BackgroundImage = My.Resources.Resources.swm3
        Me.pbSWM3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pbSWM3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbSWM3.InitialImage = Nothing
        Me.pbSWM3.Location = New System.Drawing.Point(12, 103)
        Me.pbSWM3.Name = "pbSWM3"
        Me.pbSWM3.Size = New System.Drawing.Size(130, 75)
        Me.pbSWM3.TabIndex = 1
        Me.pbSWM3.TabStop = False
        '
        'pbNone
        '
        Me.pbNone.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbNone.InitialImage = Nothing
        Me.pbNone.Location = New System.Drawing.Point(12, 188)
        Me.pbNone.Name = "pbNone"
        Me.pbNone.Size = New System.Drawing.Size(130, 75)
        Me.pbNone.TabIndex = 2
        Me.pbNone.TabStop = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rbNone)
        Me.GroupBox1.Controls.Add(Me.rbSWM3)
        Me.GroupBox1.Controls.Add(Me.rbSWM2)
        Me.GroupBox1.Controls.Add(Me.pbNone)
        Me.GroupBox1.Controls.Add(Me.pbSWM3)
        Me.GroupBox1.Controls.Add(Me.pbSWM2)
        Me.GroupBox1.Font = New System.Drawing.Font("Tahoma", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.GroupBox1.Size = New System.Drawing.Size(350, 275)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Please select your SWM unit"
        '
        'rbNone
        '
        Me.rbNone.AutoSize = True
        Me.rbNone.Checked = True
        Me.rbNone.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbNone.Location = New System.Drawing.Point(161, 213)
        Me.rbNone.Name = "rbNone"
        Me.rbNone.Size = New System.Drawing.Size(104, 23)
        Me.rbNone.TabIndex = 8
        Me.rbNone.TabStop = True
        Me.rbNone.Text = "none"
        Me.rbNone.UseVisualStyleBackColor = True
        '
        'rbSWM3
        '
        Me.rbSWM3.AutoSize = True
        Me.rbSWM3.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbSWM3.Location = New System.Drawing.Point(161, 123)
        Me.rbSWM3.Name = "rbSWM3"
        Me.rbSWM3.Size = New System.Drawing.Size(127, 23)
        Me.rbSWM3.TabIndex = 7
        Me.rbSWM3.Text = "SWM3 - USB"
        Me.rbSWM3.UseVisualStyleBackColor = True
        '
        'rbSWM2
        '
        Me.rbSWM2.AutoSize = True
        Me.rbSWM2.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbSWM2.Location = New System.Drawing.Point(161, 43)
        Me.rbSWM2.Name = "rbSWM2"
        Me.rbSWM2.Size = New System.Drawing.Size(146, 23)
        Me.rbSWM2.TabIndex = 6
        Me.rbSWM2.Text = "SWM2 - RS232"
        Me.rbSWM2.UseVisualStyleBackColor = True
        '
        'PanelSelectBridge
        '
        Me.Controls.Add(Me.GroupBox1)
        CType(Me.pbSWM2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbSWM3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbNone, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
