<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class formMain
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(formMain))
        Me.btnS7F27 = New System.Windows.Forms.Button
        Me.btnS2F31 = New System.Windows.Forms.Button
        Me.btnS10F1 = New System.Windows.Forms.Button
        Me.btnS10F3 = New System.Windows.Forms.Button
        Me.btnS7F29 = New System.Windows.Forms.Button
        Me.grpS14 = New System.Windows.Forms.GroupBox
        Me.btnS14F11 = New System.Windows.Forms.Button
        Me.btnS14F9 = New System.Windows.Forms.Button
        Me.btnS7F25 = New System.Windows.Forms.Button
        Me.btnS7F23 = New System.Windows.Forms.Button
        Me.btnS7F17 = New System.Windows.Forms.Button
        Me.btnS10F5 = New System.Windows.Forms.Button
        Me.btnS7F19 = New System.Windows.Forms.Button
        Me.grpS10 = New System.Windows.Forms.GroupBox
        Me.btnS6F23 = New System.Windows.Forms.Button
        Me.grpS7 = New System.Windows.Forms.GroupBox
        Me.btnS7F5 = New System.Windows.Forms.Button
        Me.btnS7F3 = New System.Windows.Forms.Button
        Me.btnS7F1 = New System.Windows.Forms.Button
        Me.grpS15 = New System.Windows.Forms.GroupBox
        Me.btnS15F17 = New System.Windows.Forms.Button
        Me.btnS15F13 = New System.Windows.Forms.Button
        Me.btnS15F9 = New System.Windows.Forms.Button
        Me.btnS15F7 = New System.Windows.Forms.Button
        Me.btnS15F5 = New System.Windows.Forms.Button
        Me.btnS15F3 = New System.Windows.Forms.Button
        Me.button3 = New System.Windows.Forms.Button
        Me.btnS16F27 = New System.Windows.Forms.Button
        Me.label2 = New System.Windows.Forms.Label
        Me.button2 = New System.Windows.Forms.Button
        Me.btnS16F19 = New System.Windows.Forms.Button
        Me.label1 = New System.Windows.Forms.Label
        Me.button1 = New System.Windows.Forms.Button
        Me.btnS16F21 = New System.Windows.Forms.Button
        Me.grpS16 = New System.Windows.Forms.GroupBox
        Me.btnS16F17 = New System.Windows.Forms.Button
        Me.btnS16F15 = New System.Windows.Forms.Button
        Me.btnS16F11 = New System.Windows.Forms.Button
        Me.btnS16F5 = New System.Windows.Forms.Button
        Me.btnS6F19 = New System.Windows.Forms.Button
        Me.btnS6F15 = New System.Windows.Forms.Button
        Me.grpS2 = New System.Windows.Forms.GroupBox
        Me.btnS2F49 = New System.Windows.Forms.Button
        Me.btnS2F47 = New System.Windows.Forms.Button
        Me.btnS2F45 = New System.Windows.Forms.Button
        Me.btnS2F43 = New System.Windows.Forms.Button
        Me.btnS2F41 = New System.Windows.Forms.Button
        Me.btnS2F37 = New System.Windows.Forms.Button
        Me.btnS2F35 = New System.Windows.Forms.Button
        Me.btnS2F33 = New System.Windows.Forms.Button
        Me.btnS2F29 = New System.Windows.Forms.Button
        Me.btnS2F23 = New System.Windows.Forms.Button
        Me.btnS2F15 = New System.Windows.Forms.Button
        Me.btnS2F13 = New System.Windows.Forms.Button
        Me.btnS6F11 = New System.Windows.Forms.Button
        Me.btnS1F15 = New System.Windows.Forms.Button
        Me.btnS1F17 = New System.Windows.Forms.Button
        Me.grpS1 = New System.Windows.Forms.GroupBox
        Me.btnS1F13 = New System.Windows.Forms.Button
        Me.btnS1F11 = New System.Windows.Forms.Button
        Me.btnS1F3 = New System.Windows.Forms.Button
        Me.btnS1F1 = New System.Windows.Forms.Button
        Me.menuErase = New System.Windows.Forms.ToolStripMenuItem
        Me.menuFile = New System.Windows.Forms.ToolStripMenuItem
        Me.menuSide = New System.Windows.Forms.ToolStripMenuItem
        Me.menuEQ = New System.Windows.Forms.ToolStripMenuItem
        Me.menuHost = New System.Windows.Forms.ToolStripMenuItem
        Me.txtLog = New System.Windows.Forms.TextBox
        Me.btnS5F5 = New System.Windows.Forms.Button
        Me.btnS5F3 = New System.Windows.Forms.Button
        Me.grpS5 = New System.Windows.Forms.GroupBox
        Me.btnS5F1 = New System.Windows.Forms.Button
        Me.btnS6F1 = New System.Windows.Forms.Button
        Me.btnS3F27 = New System.Windows.Forms.Button
        Me.grpS6 = New System.Windows.Forms.GroupBox
        Me.grpS3 = New System.Windows.Forms.GroupBox
        Me.btnS3F25 = New System.Windows.Forms.Button
        Me.btnS3F23 = New System.Windows.Forms.Button
        Me.btnS3F17 = New System.Windows.Forms.Button
        Me.menuStrip1 = New System.Windows.Forms.MenuStrip
        Me.label3 = New System.Windows.Forms.Label
        Me.grpS14.SuspendLayout()
        Me.grpS10.SuspendLayout()
        Me.grpS7.SuspendLayout()
        Me.grpS15.SuspendLayout()
        Me.grpS16.SuspendLayout()
        Me.grpS2.SuspendLayout()
        Me.grpS1.SuspendLayout()
        Me.grpS5.SuspendLayout()
        Me.grpS6.SuspendLayout()
        Me.grpS3.SuspendLayout()
        Me.menuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnS7F27
        '
        Me.btnS7F27.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS7F27.Location = New System.Drawing.Point(70, 20)
        Me.btnS7F27.Name = "btnS7F27"
        Me.btnS7F27.Size = New System.Drawing.Size(58, 23)
        Me.btnS7F27.TabIndex = 8
        Me.btnS7F27.Text = "S7F27"
        Me.btnS7F27.UseVisualStyleBackColor = False
        '
        'btnS2F31
        '
        Me.btnS2F31.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS2F31.Location = New System.Drawing.Point(6, 134)
        Me.btnS2F31.Name = "btnS2F31"
        Me.btnS2F31.Size = New System.Drawing.Size(58, 23)
        Me.btnS2F31.TabIndex = 4
        Me.btnS2F31.Text = "S2F31"
        Me.btnS2F31.UseVisualStyleBackColor = False
        '
        'btnS10F1
        '
        Me.btnS10F1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS10F1.Location = New System.Drawing.Point(6, 18)
        Me.btnS10F1.Name = "btnS10F1"
        Me.btnS10F1.Size = New System.Drawing.Size(58, 23)
        Me.btnS10F1.TabIndex = 0
        Me.btnS10F1.Text = "S10F1"
        Me.btnS10F1.UseVisualStyleBackColor = False
        '
        'btnS10F3
        '
        Me.btnS10F3.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS10F3.Location = New System.Drawing.Point(6, 47)
        Me.btnS10F3.Name = "btnS10F3"
        Me.btnS10F3.Size = New System.Drawing.Size(58, 23)
        Me.btnS10F3.TabIndex = 1
        Me.btnS10F3.Text = "S10F3"
        Me.btnS10F3.UseVisualStyleBackColor = False
        '
        'btnS7F29
        '
        Me.btnS7F29.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS7F29.Location = New System.Drawing.Point(70, 49)
        Me.btnS7F29.Name = "btnS7F29"
        Me.btnS7F29.Size = New System.Drawing.Size(58, 23)
        Me.btnS7F29.TabIndex = 7
        Me.btnS7F29.Text = "S7F29"
        Me.btnS7F29.UseVisualStyleBackColor = False
        '
        'grpS14
        '
        Me.grpS14.Controls.Add(Me.btnS14F11)
        Me.grpS14.Controls.Add(Me.btnS14F9)
        Me.grpS14.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.grpS14.Location = New System.Drawing.Point(244, 292)
        Me.grpS14.Name = "grpS14"
        Me.grpS14.Size = New System.Drawing.Size(75, 111)
        Me.grpS14.TabIndex = 27
        Me.grpS14.TabStop = False
        Me.grpS14.Text = "S14Fx"
        '
        'btnS14F11
        '
        Me.btnS14F11.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS14F11.Location = New System.Drawing.Point(6, 47)
        Me.btnS14F11.Name = "btnS14F11"
        Me.btnS14F11.Size = New System.Drawing.Size(58, 23)
        Me.btnS14F11.TabIndex = 1
        Me.btnS14F11.Text = "S14F11"
        Me.btnS14F11.UseVisualStyleBackColor = False
        '
        'btnS14F9
        '
        Me.btnS14F9.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS14F9.Location = New System.Drawing.Point(6, 18)
        Me.btnS14F9.Name = "btnS14F9"
        Me.btnS14F9.Size = New System.Drawing.Size(58, 23)
        Me.btnS14F9.TabIndex = 0
        Me.btnS14F9.Text = "S14F9"
        Me.btnS14F9.UseVisualStyleBackColor = False
        '
        'btnS7F25
        '
        Me.btnS7F25.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS7F25.Location = New System.Drawing.Point(8, 192)
        Me.btnS7F25.Name = "btnS7F25"
        Me.btnS7F25.Size = New System.Drawing.Size(58, 23)
        Me.btnS7F25.TabIndex = 6
        Me.btnS7F25.Text = "S7F25"
        Me.btnS7F25.UseVisualStyleBackColor = False
        '
        'btnS7F23
        '
        Me.btnS7F23.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS7F23.Location = New System.Drawing.Point(6, 163)
        Me.btnS7F23.Name = "btnS7F23"
        Me.btnS7F23.Size = New System.Drawing.Size(58, 23)
        Me.btnS7F23.TabIndex = 5
        Me.btnS7F23.Text = "S7F23"
        Me.btnS7F23.UseVisualStyleBackColor = False
        '
        'btnS7F17
        '
        Me.btnS7F17.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS7F17.Location = New System.Drawing.Point(6, 105)
        Me.btnS7F17.Name = "btnS7F17"
        Me.btnS7F17.Size = New System.Drawing.Size(58, 23)
        Me.btnS7F17.TabIndex = 3
        Me.btnS7F17.Text = "S7F17"
        Me.btnS7F17.UseVisualStyleBackColor = False
        '
        'btnS10F5
        '
        Me.btnS10F5.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS10F5.Location = New System.Drawing.Point(6, 76)
        Me.btnS10F5.Name = "btnS10F5"
        Me.btnS10F5.Size = New System.Drawing.Size(58, 23)
        Me.btnS10F5.TabIndex = 2
        Me.btnS10F5.Text = "S10F5"
        Me.btnS10F5.UseVisualStyleBackColor = False
        '
        'btnS7F19
        '
        Me.btnS7F19.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS7F19.Location = New System.Drawing.Point(6, 134)
        Me.btnS7F19.Name = "btnS7F19"
        Me.btnS7F19.Size = New System.Drawing.Size(58, 23)
        Me.btnS7F19.TabIndex = 4
        Me.btnS7F19.Text = "S7F19"
        Me.btnS7F19.UseVisualStyleBackColor = False
        '
        'grpS10
        '
        Me.grpS10.Controls.Add(Me.btnS10F5)
        Me.grpS10.Controls.Add(Me.btnS10F3)
        Me.grpS10.Controls.Add(Me.btnS10F1)
        Me.grpS10.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.grpS10.Location = New System.Drawing.Point(162, 292)
        Me.grpS10.Name = "grpS10"
        Me.grpS10.Size = New System.Drawing.Size(75, 111)
        Me.grpS10.TabIndex = 26
        Me.grpS10.TabStop = False
        Me.grpS10.Text = "S10Fx"
        '
        'btnS6F23
        '
        Me.btnS6F23.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS6F23.Location = New System.Drawing.Point(6, 134)
        Me.btnS6F23.Name = "btnS6F23"
        Me.btnS6F23.Size = New System.Drawing.Size(58, 23)
        Me.btnS6F23.TabIndex = 4
        Me.btnS6F23.Text = "S6F23"
        Me.btnS6F23.UseVisualStyleBackColor = False
        '
        'grpS7
        '
        Me.grpS7.Controls.Add(Me.btnS7F27)
        Me.grpS7.Controls.Add(Me.btnS7F29)
        Me.grpS7.Controls.Add(Me.btnS7F25)
        Me.grpS7.Controls.Add(Me.btnS7F23)
        Me.grpS7.Controls.Add(Me.btnS7F19)
        Me.grpS7.Controls.Add(Me.btnS7F17)
        Me.grpS7.Controls.Add(Me.btnS7F5)
        Me.grpS7.Controls.Add(Me.btnS7F3)
        Me.grpS7.Controls.Add(Me.btnS7F1)
        Me.grpS7.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.grpS7.Location = New System.Drawing.Point(11, 292)
        Me.grpS7.Name = "grpS7"
        Me.grpS7.Size = New System.Drawing.Size(145, 228)
        Me.grpS7.TabIndex = 25
        Me.grpS7.TabStop = False
        Me.grpS7.Text = "S7Fx"
        '
        'btnS7F5
        '
        Me.btnS7F5.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS7F5.Location = New System.Drawing.Point(6, 76)
        Me.btnS7F5.Name = "btnS7F5"
        Me.btnS7F5.Size = New System.Drawing.Size(58, 23)
        Me.btnS7F5.TabIndex = 2
        Me.btnS7F5.Text = "S7F5"
        Me.btnS7F5.UseVisualStyleBackColor = False
        '
        'btnS7F3
        '
        Me.btnS7F3.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS7F3.Location = New System.Drawing.Point(6, 47)
        Me.btnS7F3.Name = "btnS7F3"
        Me.btnS7F3.Size = New System.Drawing.Size(58, 23)
        Me.btnS7F3.TabIndex = 1
        Me.btnS7F3.Text = "S7F3"
        Me.btnS7F3.UseVisualStyleBackColor = False
        '
        'btnS7F1
        '
        Me.btnS7F1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS7F1.Location = New System.Drawing.Point(6, 18)
        Me.btnS7F1.Name = "btnS7F1"
        Me.btnS7F1.Size = New System.Drawing.Size(58, 23)
        Me.btnS7F1.TabIndex = 0
        Me.btnS7F1.Text = "S7F1"
        Me.btnS7F1.UseVisualStyleBackColor = False
        '
        'grpS15
        '
        Me.grpS15.Controls.Add(Me.btnS15F17)
        Me.grpS15.Controls.Add(Me.btnS15F13)
        Me.grpS15.Controls.Add(Me.btnS15F9)
        Me.grpS15.Controls.Add(Me.btnS15F7)
        Me.grpS15.Controls.Add(Me.btnS15F5)
        Me.grpS15.Controls.Add(Me.btnS15F3)
        Me.grpS15.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.grpS15.Location = New System.Drawing.Point(325, 292)
        Me.grpS15.Name = "grpS15"
        Me.grpS15.Size = New System.Drawing.Size(75, 201)
        Me.grpS15.TabIndex = 28
        Me.grpS15.TabStop = False
        Me.grpS15.Text = "S15Fx"
        '
        'btnS15F17
        '
        Me.btnS15F17.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS15F17.Location = New System.Drawing.Point(6, 163)
        Me.btnS15F17.Name = "btnS15F17"
        Me.btnS15F17.Size = New System.Drawing.Size(58, 23)
        Me.btnS15F17.TabIndex = 5
        Me.btnS15F17.Text = "S15F17"
        Me.btnS15F17.UseVisualStyleBackColor = False
        '
        'btnS15F13
        '
        Me.btnS15F13.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS15F13.Location = New System.Drawing.Point(6, 134)
        Me.btnS15F13.Name = "btnS15F13"
        Me.btnS15F13.Size = New System.Drawing.Size(58, 23)
        Me.btnS15F13.TabIndex = 4
        Me.btnS15F13.Text = "S15F13"
        Me.btnS15F13.UseVisualStyleBackColor = False
        '
        'btnS15F9
        '
        Me.btnS15F9.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS15F9.Location = New System.Drawing.Point(6, 105)
        Me.btnS15F9.Name = "btnS15F9"
        Me.btnS15F9.Size = New System.Drawing.Size(58, 23)
        Me.btnS15F9.TabIndex = 3
        Me.btnS15F9.Text = "S15F9"
        Me.btnS15F9.UseVisualStyleBackColor = False
        '
        'btnS15F7
        '
        Me.btnS15F7.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS15F7.Location = New System.Drawing.Point(6, 76)
        Me.btnS15F7.Name = "btnS15F7"
        Me.btnS15F7.Size = New System.Drawing.Size(58, 23)
        Me.btnS15F7.TabIndex = 2
        Me.btnS15F7.Text = "S15F7"
        Me.btnS15F7.UseVisualStyleBackColor = False
        '
        'btnS15F5
        '
        Me.btnS15F5.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS15F5.Location = New System.Drawing.Point(6, 47)
        Me.btnS15F5.Name = "btnS15F5"
        Me.btnS15F5.Size = New System.Drawing.Size(58, 23)
        Me.btnS15F5.TabIndex = 1
        Me.btnS15F5.Text = "S15F5"
        Me.btnS15F5.UseVisualStyleBackColor = False
        '
        'btnS15F3
        '
        Me.btnS15F3.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS15F3.Location = New System.Drawing.Point(6, 18)
        Me.btnS15F3.Name = "btnS15F3"
        Me.btnS15F3.Size = New System.Drawing.Size(58, 23)
        Me.btnS15F3.TabIndex = 0
        Me.btnS15F3.Text = "S15F3"
        Me.btnS15F3.UseVisualStyleBackColor = False
        '
        'button3
        '
        Me.button3.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.button3.Location = New System.Drawing.Point(134, 550)
        Me.button3.Name = "button3"
        Me.button3.Size = New System.Drawing.Size(45, 21)
        Me.button3.TabIndex = 34
        Me.button3.UseVisualStyleBackColor = False
        '
        'btnS16F27
        '
        Me.btnS16F27.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS16F27.Location = New System.Drawing.Point(6, 192)
        Me.btnS16F27.Name = "btnS16F27"
        Me.btnS16F27.Size = New System.Drawing.Size(58, 23)
        Me.btnS16F27.TabIndex = 6
        Me.btnS16F27.Text = "S16F27"
        Me.btnS16F27.UseVisualStyleBackColor = False
        '
        'label2
        '
        Me.label2.AutoSize = True
        Me.label2.Location = New System.Drawing.Point(59, 554)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(29, 12)
        Me.label2.TabIndex = 33
        Me.label2.Text = "装置"
        '
        'button2
        '
        Me.button2.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.button2.Location = New System.Drawing.Point(17, 548)
        Me.button2.Name = "button2"
        Me.button2.Size = New System.Drawing.Size(43, 20)
        Me.button2.TabIndex = 32
        Me.button2.UseVisualStyleBackColor = False
        '
        'btnS16F19
        '
        Me.btnS16F19.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS16F19.Location = New System.Drawing.Point(6, 134)
        Me.btnS16F19.Name = "btnS16F19"
        Me.btnS16F19.Size = New System.Drawing.Size(58, 23)
        Me.btnS16F19.TabIndex = 4
        Me.btnS16F19.Text = "S16F19"
        Me.btnS16F19.UseVisualStyleBackColor = False
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(285, 556)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(59, 12)
        Me.label1.TabIndex = 31
        Me.label1.Text = "装置、ﾎｽﾄ"
        '
        'button1
        '
        Me.button1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.button1.Location = New System.Drawing.Point(250, 551)
        Me.button1.Name = "button1"
        Me.button1.Size = New System.Drawing.Size(31, 20)
        Me.button1.TabIndex = 30
        Me.button1.UseVisualStyleBackColor = False
        '
        'btnS16F21
        '
        Me.btnS16F21.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS16F21.Location = New System.Drawing.Point(6, 163)
        Me.btnS16F21.Name = "btnS16F21"
        Me.btnS16F21.Size = New System.Drawing.Size(58, 23)
        Me.btnS16F21.TabIndex = 5
        Me.btnS16F21.Text = "S16F21"
        Me.btnS16F21.UseVisualStyleBackColor = False
        '
        'grpS16
        '
        Me.grpS16.Controls.Add(Me.btnS16F27)
        Me.grpS16.Controls.Add(Me.btnS16F21)
        Me.grpS16.Controls.Add(Me.btnS16F19)
        Me.grpS16.Controls.Add(Me.btnS16F17)
        Me.grpS16.Controls.Add(Me.btnS16F15)
        Me.grpS16.Controls.Add(Me.btnS16F11)
        Me.grpS16.Controls.Add(Me.btnS16F5)
        Me.grpS16.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.grpS16.Location = New System.Drawing.Point(406, 292)
        Me.grpS16.Name = "grpS16"
        Me.grpS16.Size = New System.Drawing.Size(75, 226)
        Me.grpS16.TabIndex = 29
        Me.grpS16.TabStop = False
        Me.grpS16.Text = "S16Fx"
        '
        'btnS16F17
        '
        Me.btnS16F17.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS16F17.Location = New System.Drawing.Point(6, 105)
        Me.btnS16F17.Name = "btnS16F17"
        Me.btnS16F17.Size = New System.Drawing.Size(58, 23)
        Me.btnS16F17.TabIndex = 3
        Me.btnS16F17.Text = "S16F17"
        Me.btnS16F17.UseVisualStyleBackColor = False
        '
        'btnS16F15
        '
        Me.btnS16F15.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS16F15.Location = New System.Drawing.Point(6, 76)
        Me.btnS16F15.Name = "btnS16F15"
        Me.btnS16F15.Size = New System.Drawing.Size(58, 23)
        Me.btnS16F15.TabIndex = 2
        Me.btnS16F15.Text = "S16F15"
        Me.btnS16F15.UseVisualStyleBackColor = False
        '
        'btnS16F11
        '
        Me.btnS16F11.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS16F11.Location = New System.Drawing.Point(6, 47)
        Me.btnS16F11.Name = "btnS16F11"
        Me.btnS16F11.Size = New System.Drawing.Size(58, 23)
        Me.btnS16F11.TabIndex = 1
        Me.btnS16F11.Text = "S16F11"
        Me.btnS16F11.UseVisualStyleBackColor = False
        '
        'btnS16F5
        '
        Me.btnS16F5.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS16F5.Location = New System.Drawing.Point(6, 18)
        Me.btnS16F5.Name = "btnS16F5"
        Me.btnS16F5.Size = New System.Drawing.Size(58, 23)
        Me.btnS16F5.TabIndex = 0
        Me.btnS16F5.Text = "S16F5"
        Me.btnS16F5.UseVisualStyleBackColor = False
        '
        'btnS6F19
        '
        Me.btnS6F19.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS6F19.Location = New System.Drawing.Point(6, 105)
        Me.btnS6F19.Name = "btnS6F19"
        Me.btnS6F19.Size = New System.Drawing.Size(58, 23)
        Me.btnS6F19.TabIndex = 3
        Me.btnS6F19.Text = "S6F19"
        Me.btnS6F19.UseVisualStyleBackColor = False
        '
        'btnS6F15
        '
        Me.btnS6F15.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS6F15.Location = New System.Drawing.Point(6, 76)
        Me.btnS6F15.Name = "btnS6F15"
        Me.btnS6F15.Size = New System.Drawing.Size(58, 23)
        Me.btnS6F15.TabIndex = 2
        Me.btnS6F15.Text = "S6F15"
        Me.btnS6F15.UseVisualStyleBackColor = False
        '
        'grpS2
        '
        Me.grpS2.Controls.Add(Me.btnS2F49)
        Me.grpS2.Controls.Add(Me.btnS2F47)
        Me.grpS2.Controls.Add(Me.btnS2F45)
        Me.grpS2.Controls.Add(Me.btnS2F43)
        Me.grpS2.Controls.Add(Me.btnS2F41)
        Me.grpS2.Controls.Add(Me.btnS2F37)
        Me.grpS2.Controls.Add(Me.btnS2F35)
        Me.grpS2.Controls.Add(Me.btnS2F33)
        Me.grpS2.Controls.Add(Me.btnS2F31)
        Me.grpS2.Controls.Add(Me.btnS2F29)
        Me.grpS2.Controls.Add(Me.btnS2F23)
        Me.grpS2.Controls.Add(Me.btnS2F15)
        Me.grpS2.Controls.Add(Me.btnS2F13)
        Me.grpS2.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.grpS2.Location = New System.Drawing.Point(93, 42)
        Me.grpS2.Name = "grpS2"
        Me.grpS2.Size = New System.Drawing.Size(144, 226)
        Me.grpS2.TabIndex = 21
        Me.grpS2.TabStop = False
        Me.grpS2.Text = "S2Fx"
        '
        'btnS2F49
        '
        Me.btnS2F49.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS2F49.Location = New System.Drawing.Point(75, 163)
        Me.btnS2F49.Name = "btnS2F49"
        Me.btnS2F49.Size = New System.Drawing.Size(58, 23)
        Me.btnS2F49.TabIndex = 13
        Me.btnS2F49.Text = "S2F49"
        Me.btnS2F49.UseVisualStyleBackColor = False
        '
        'btnS2F47
        '
        Me.btnS2F47.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS2F47.Location = New System.Drawing.Point(77, 134)
        Me.btnS2F47.Name = "btnS2F47"
        Me.btnS2F47.Size = New System.Drawing.Size(58, 23)
        Me.btnS2F47.TabIndex = 12
        Me.btnS2F47.Text = "S2F47"
        Me.btnS2F47.UseVisualStyleBackColor = False
        '
        'btnS2F45
        '
        Me.btnS2F45.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS2F45.Location = New System.Drawing.Point(77, 105)
        Me.btnS2F45.Name = "btnS2F45"
        Me.btnS2F45.Size = New System.Drawing.Size(58, 23)
        Me.btnS2F45.TabIndex = 11
        Me.btnS2F45.Text = "S2F45"
        Me.btnS2F45.UseVisualStyleBackColor = False
        '
        'btnS2F43
        '
        Me.btnS2F43.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS2F43.Location = New System.Drawing.Point(78, 76)
        Me.btnS2F43.Name = "btnS2F43"
        Me.btnS2F43.Size = New System.Drawing.Size(58, 23)
        Me.btnS2F43.TabIndex = 10
        Me.btnS2F43.Text = "S2F43"
        Me.btnS2F43.UseVisualStyleBackColor = False
        '
        'btnS2F41
        '
        Me.btnS2F41.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS2F41.Location = New System.Drawing.Point(77, 47)
        Me.btnS2F41.Name = "btnS2F41"
        Me.btnS2F41.Size = New System.Drawing.Size(58, 23)
        Me.btnS2F41.TabIndex = 9
        Me.btnS2F41.Text = "S2F41"
        Me.btnS2F41.UseVisualStyleBackColor = False
        '
        'btnS2F37
        '
        Me.btnS2F37.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS2F37.Location = New System.Drawing.Point(77, 18)
        Me.btnS2F37.Name = "btnS2F37"
        Me.btnS2F37.Size = New System.Drawing.Size(58, 23)
        Me.btnS2F37.TabIndex = 8
        Me.btnS2F37.Text = "S2F37"
        Me.btnS2F37.UseVisualStyleBackColor = False
        '
        'btnS2F35
        '
        Me.btnS2F35.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS2F35.Location = New System.Drawing.Point(5, 192)
        Me.btnS2F35.Name = "btnS2F35"
        Me.btnS2F35.Size = New System.Drawing.Size(58, 23)
        Me.btnS2F35.TabIndex = 7
        Me.btnS2F35.Text = "S2F35"
        Me.btnS2F35.UseVisualStyleBackColor = False
        '
        'btnS2F33
        '
        Me.btnS2F33.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS2F33.Location = New System.Drawing.Point(6, 163)
        Me.btnS2F33.Name = "btnS2F33"
        Me.btnS2F33.Size = New System.Drawing.Size(58, 23)
        Me.btnS2F33.TabIndex = 5
        Me.btnS2F33.Text = "S2F33"
        Me.btnS2F33.UseVisualStyleBackColor = False
        '
        'btnS2F29
        '
        Me.btnS2F29.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS2F29.Location = New System.Drawing.Point(6, 105)
        Me.btnS2F29.Name = "btnS2F29"
        Me.btnS2F29.Size = New System.Drawing.Size(58, 23)
        Me.btnS2F29.TabIndex = 3
        Me.btnS2F29.Text = "S2F29"
        Me.btnS2F29.UseVisualStyleBackColor = False
        '
        'btnS2F23
        '
        Me.btnS2F23.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS2F23.Location = New System.Drawing.Point(6, 76)
        Me.btnS2F23.Name = "btnS2F23"
        Me.btnS2F23.Size = New System.Drawing.Size(58, 23)
        Me.btnS2F23.TabIndex = 2
        Me.btnS2F23.Text = "S2F23"
        Me.btnS2F23.UseVisualStyleBackColor = False
        '
        'btnS2F15
        '
        Me.btnS2F15.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS2F15.Location = New System.Drawing.Point(6, 47)
        Me.btnS2F15.Name = "btnS2F15"
        Me.btnS2F15.Size = New System.Drawing.Size(58, 23)
        Me.btnS2F15.TabIndex = 1
        Me.btnS2F15.Text = "S2F15"
        Me.btnS2F15.UseVisualStyleBackColor = False
        '
        'btnS2F13
        '
        Me.btnS2F13.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS2F13.Location = New System.Drawing.Point(6, 18)
        Me.btnS2F13.Name = "btnS2F13"
        Me.btnS2F13.Size = New System.Drawing.Size(58, 23)
        Me.btnS2F13.TabIndex = 0
        Me.btnS2F13.Text = "S2F13"
        Me.btnS2F13.UseVisualStyleBackColor = False
        '
        'btnS6F11
        '
        Me.btnS6F11.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS6F11.Location = New System.Drawing.Point(6, 47)
        Me.btnS6F11.Name = "btnS6F11"
        Me.btnS6F11.Size = New System.Drawing.Size(58, 23)
        Me.btnS6F11.TabIndex = 1
        Me.btnS6F11.Text = "S6F11"
        Me.btnS6F11.UseVisualStyleBackColor = False
        '
        'btnS1F15
        '
        Me.btnS1F15.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS1F15.Location = New System.Drawing.Point(6, 134)
        Me.btnS1F15.Name = "btnS1F15"
        Me.btnS1F15.Size = New System.Drawing.Size(58, 23)
        Me.btnS1F15.TabIndex = 4
        Me.btnS1F15.Text = "S1F15"
        Me.btnS1F15.UseVisualStyleBackColor = False
        '
        'btnS1F17
        '
        Me.btnS1F17.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS1F17.Location = New System.Drawing.Point(6, 163)
        Me.btnS1F17.Name = "btnS1F17"
        Me.btnS1F17.Size = New System.Drawing.Size(58, 23)
        Me.btnS1F17.TabIndex = 5
        Me.btnS1F17.Text = "S1F17"
        Me.btnS1F17.UseVisualStyleBackColor = False
        '
        'grpS1
        '
        Me.grpS1.Controls.Add(Me.btnS1F17)
        Me.grpS1.Controls.Add(Me.btnS1F15)
        Me.grpS1.Controls.Add(Me.btnS1F13)
        Me.grpS1.Controls.Add(Me.btnS1F11)
        Me.grpS1.Controls.Add(Me.btnS1F3)
        Me.grpS1.Controls.Add(Me.btnS1F1)
        Me.grpS1.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.grpS1.Location = New System.Drawing.Point(12, 42)
        Me.grpS1.Name = "grpS1"
        Me.grpS1.Size = New System.Drawing.Size(75, 226)
        Me.grpS1.TabIndex = 20
        Me.grpS1.TabStop = False
        Me.grpS1.Text = "S1Fx"
        '
        'btnS1F13
        '
        Me.btnS1F13.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS1F13.Location = New System.Drawing.Point(6, 105)
        Me.btnS1F13.Name = "btnS1F13"
        Me.btnS1F13.Size = New System.Drawing.Size(58, 23)
        Me.btnS1F13.TabIndex = 3
        Me.btnS1F13.Text = "S1F13"
        Me.btnS1F13.UseVisualStyleBackColor = False
        '
        'btnS1F11
        '
        Me.btnS1F11.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS1F11.Location = New System.Drawing.Point(6, 76)
        Me.btnS1F11.Name = "btnS1F11"
        Me.btnS1F11.Size = New System.Drawing.Size(58, 23)
        Me.btnS1F11.TabIndex = 2
        Me.btnS1F11.Text = "S1F11"
        Me.btnS1F11.UseVisualStyleBackColor = False
        '
        'btnS1F3
        '
        Me.btnS1F3.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS1F3.Location = New System.Drawing.Point(6, 47)
        Me.btnS1F3.Name = "btnS1F3"
        Me.btnS1F3.Size = New System.Drawing.Size(58, 23)
        Me.btnS1F3.TabIndex = 1
        Me.btnS1F3.Text = "S1F3"
        Me.btnS1F3.UseVisualStyleBackColor = False
        '
        'btnS1F1
        '
        Me.btnS1F1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS1F1.Location = New System.Drawing.Point(6, 18)
        Me.btnS1F1.Name = "btnS1F1"
        Me.btnS1F1.Size = New System.Drawing.Size(58, 23)
        Me.btnS1F1.TabIndex = 0
        Me.btnS1F1.Text = "S1F1"
        Me.btnS1F1.UseVisualStyleBackColor = False
        '
        'menuErase
        '
        Me.menuErase.Name = "menuErase"
        Me.menuErase.Size = New System.Drawing.Size(72, 20)
        Me.menuErase.Text = "ﾛｸﾞ消去(&E)"
        '
        'menuFile
        '
        Me.menuFile.Name = "menuFile"
        Me.menuFile.Size = New System.Drawing.Size(60, 20)
        Me.menuFile.Text = "ﾌｧｲﾙ(&F)"
        '
        'menuSide
        '
        Me.menuSide.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuEQ, Me.menuHost})
        Me.menuSide.Name = "menuSide"
        Me.menuSide.Size = New System.Drawing.Size(108, 20)
        Me.menuSide.Text = "装置/ﾎｽﾄ選択(&S)"
        '
        'menuEQ
        '
        Me.menuEQ.Name = "menuEQ"
        Me.menuEQ.Size = New System.Drawing.Size(109, 22)
        Me.menuEQ.Text = "装置(&E)"
        '
        'menuHost
        '
        Me.menuHost.Name = "menuHost"
        Me.menuHost.Size = New System.Drawing.Size(109, 22)
        Me.menuHost.Text = "ﾎｽﾄ(&H)"
        '
        'txtLog
        '
        Me.txtLog.Font = New System.Drawing.Font("ＭＳ 明朝", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtLog.Location = New System.Drawing.Point(504, 34)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLog.Size = New System.Drawing.Size(360, 537)
        Me.txtLog.TabIndex = 19
        '
        'btnS5F5
        '
        Me.btnS5F5.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS5F5.Location = New System.Drawing.Point(6, 76)
        Me.btnS5F5.Name = "btnS5F5"
        Me.btnS5F5.Size = New System.Drawing.Size(58, 23)
        Me.btnS5F5.TabIndex = 2
        Me.btnS5F5.Text = "S5F5"
        Me.btnS5F5.UseVisualStyleBackColor = False
        '
        'btnS5F3
        '
        Me.btnS5F3.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS5F3.Location = New System.Drawing.Point(6, 47)
        Me.btnS5F3.Name = "btnS5F3"
        Me.btnS5F3.Size = New System.Drawing.Size(58, 23)
        Me.btnS5F3.TabIndex = 1
        Me.btnS5F3.Text = "S5F3"
        Me.btnS5F3.UseVisualStyleBackColor = False
        '
        'grpS5
        '
        Me.grpS5.Controls.Add(Me.btnS5F5)
        Me.grpS5.Controls.Add(Me.btnS5F3)
        Me.grpS5.Controls.Add(Me.btnS5F1)
        Me.grpS5.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.grpS5.Location = New System.Drawing.Point(325, 42)
        Me.grpS5.Name = "grpS5"
        Me.grpS5.Size = New System.Drawing.Size(75, 110)
        Me.grpS5.TabIndex = 23
        Me.grpS5.TabStop = False
        Me.grpS5.Text = "S5Fx"
        '
        'btnS5F1
        '
        Me.btnS5F1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS5F1.Location = New System.Drawing.Point(6, 18)
        Me.btnS5F1.Name = "btnS5F1"
        Me.btnS5F1.Size = New System.Drawing.Size(58, 23)
        Me.btnS5F1.TabIndex = 0
        Me.btnS5F1.Text = "S5F1"
        Me.btnS5F1.UseVisualStyleBackColor = False
        '
        'btnS6F1
        '
        Me.btnS6F1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnS6F1.Location = New System.Drawing.Point(6, 18)
        Me.btnS6F1.Name = "btnS6F1"
        Me.btnS6F1.Size = New System.Drawing.Size(58, 23)
        Me.btnS6F1.TabIndex = 0
        Me.btnS6F1.Text = "S6F1"
        Me.btnS6F1.UseVisualStyleBackColor = False
        '
        'btnS3F27
        '
        Me.btnS3F27.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS3F27.Location = New System.Drawing.Point(6, 105)
        Me.btnS3F27.Name = "btnS3F27"
        Me.btnS3F27.Size = New System.Drawing.Size(58, 23)
        Me.btnS3F27.TabIndex = 3
        Me.btnS3F27.Text = "S3F27"
        Me.btnS3F27.UseVisualStyleBackColor = False
        '
        'grpS6
        '
        Me.grpS6.Controls.Add(Me.btnS6F23)
        Me.grpS6.Controls.Add(Me.btnS6F19)
        Me.grpS6.Controls.Add(Me.btnS6F15)
        Me.grpS6.Controls.Add(Me.btnS6F11)
        Me.grpS6.Controls.Add(Me.btnS6F1)
        Me.grpS6.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.grpS6.Location = New System.Drawing.Point(406, 42)
        Me.grpS6.Name = "grpS6"
        Me.grpS6.Size = New System.Drawing.Size(75, 173)
        Me.grpS6.TabIndex = 24
        Me.grpS6.TabStop = False
        Me.grpS6.Text = "S6Fx"
        '
        'grpS3
        '
        Me.grpS3.Controls.Add(Me.btnS3F27)
        Me.grpS3.Controls.Add(Me.btnS3F25)
        Me.grpS3.Controls.Add(Me.btnS3F23)
        Me.grpS3.Controls.Add(Me.btnS3F17)
        Me.grpS3.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.grpS3.Location = New System.Drawing.Point(244, 42)
        Me.grpS3.Name = "grpS3"
        Me.grpS3.Size = New System.Drawing.Size(75, 140)
        Me.grpS3.TabIndex = 22
        Me.grpS3.TabStop = False
        Me.grpS3.Text = "S3Fx"
        '
        'btnS3F25
        '
        Me.btnS3F25.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS3F25.Location = New System.Drawing.Point(6, 76)
        Me.btnS3F25.Name = "btnS3F25"
        Me.btnS3F25.Size = New System.Drawing.Size(58, 23)
        Me.btnS3F25.TabIndex = 2
        Me.btnS3F25.Text = "S3F25"
        Me.btnS3F25.UseVisualStyleBackColor = False
        '
        'btnS3F23
        '
        Me.btnS3F23.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS3F23.Location = New System.Drawing.Point(6, 47)
        Me.btnS3F23.Name = "btnS3F23"
        Me.btnS3F23.Size = New System.Drawing.Size(58, 23)
        Me.btnS3F23.TabIndex = 1
        Me.btnS3F23.Text = "S3F23"
        Me.btnS3F23.UseVisualStyleBackColor = False
        '
        'btnS3F17
        '
        Me.btnS3F17.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnS3F17.Location = New System.Drawing.Point(6, 18)
        Me.btnS3F17.Name = "btnS3F17"
        Me.btnS3F17.Size = New System.Drawing.Size(58, 23)
        Me.btnS3F17.TabIndex = 0
        Me.btnS3F17.Text = "S3F17"
        Me.btnS3F17.UseVisualStyleBackColor = False
        '
        'menuStrip1
        '
        Me.menuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuFile, Me.menuErase, Me.menuSide})
        Me.menuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.menuStrip1.Name = "menuStrip1"
        Me.menuStrip1.Size = New System.Drawing.Size(864, 24)
        Me.menuStrip1.TabIndex = 18
        Me.menuStrip1.Text = "menuStrip1"
        '
        'label3
        '
        Me.label3.AutoSize = True
        Me.label3.Location = New System.Drawing.Point(180, 556)
        Me.label3.Name = "label3"
        Me.label3.Size = New System.Drawing.Size(27, 12)
        Me.label3.TabIndex = 35
        Me.label3.Text = "ﾎｽﾄ"
        '
        'formMain
        '
        Me.ClientSize = New System.Drawing.Size(864, 581)
        Me.Controls.Add(Me.grpS14)
        Me.Controls.Add(Me.grpS10)
        Me.Controls.Add(Me.grpS7)
        Me.Controls.Add(Me.grpS15)
        Me.Controls.Add(Me.button3)
        Me.Controls.Add(Me.label2)
        Me.Controls.Add(Me.button2)
        Me.Controls.Add(Me.label1)
        Me.Controls.Add(Me.button1)
        Me.Controls.Add(Me.grpS16)
        Me.Controls.Add(Me.grpS2)
        Me.Controls.Add(Me.grpS1)
        Me.Controls.Add(Me.txtLog)
        Me.Controls.Add(Me.grpS5)
        Me.Controls.Add(Me.grpS6)
        Me.Controls.Add(Me.grpS3)
        Me.Controls.Add(Me.menuStrip1)
        Me.Controls.Add(Me.label3)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "formMain"
        Me.Text = "VB.Net SyvoLinMsgPro デモプログラム"
        Me.grpS14.ResumeLayout(False)
        Me.grpS10.ResumeLayout(False)
        Me.grpS7.ResumeLayout(False)
        Me.grpS15.ResumeLayout(False)
        Me.grpS16.ResumeLayout(False)
        Me.grpS2.ResumeLayout(False)
        Me.grpS1.ResumeLayout(False)
        Me.grpS5.ResumeLayout(False)
        Me.grpS6.ResumeLayout(False)
        Me.grpS3.ResumeLayout(False)
        Me.menuStrip1.ResumeLayout(False)
        Me.menuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private WithEvents btnS7F27 As System.Windows.Forms.Button
    Private WithEvents btnS2F31 As System.Windows.Forms.Button
    Private WithEvents btnS10F1 As System.Windows.Forms.Button
    Private WithEvents btnS10F3 As System.Windows.Forms.Button
    Private WithEvents btnS7F29 As System.Windows.Forms.Button
    Private WithEvents grpS14 As System.Windows.Forms.GroupBox
    Private WithEvents btnS14F11 As System.Windows.Forms.Button
    Private WithEvents btnS14F9 As System.Windows.Forms.Button
    Private WithEvents btnS7F25 As System.Windows.Forms.Button
    Private WithEvents btnS7F23 As System.Windows.Forms.Button
    Private WithEvents btnS7F17 As System.Windows.Forms.Button
    Private WithEvents btnS10F5 As System.Windows.Forms.Button
    Private WithEvents btnS7F19 As System.Windows.Forms.Button
    Private WithEvents grpS10 As System.Windows.Forms.GroupBox
    Private WithEvents btnS6F23 As System.Windows.Forms.Button
    Private WithEvents grpS7 As System.Windows.Forms.GroupBox
    Private WithEvents btnS7F5 As System.Windows.Forms.Button
    Private WithEvents btnS7F3 As System.Windows.Forms.Button
    Private WithEvents btnS7F1 As System.Windows.Forms.Button
    Private WithEvents grpS15 As System.Windows.Forms.GroupBox
    Private WithEvents btnS15F17 As System.Windows.Forms.Button
    Private WithEvents btnS15F13 As System.Windows.Forms.Button
    Private WithEvents btnS15F9 As System.Windows.Forms.Button
    Private WithEvents btnS15F7 As System.Windows.Forms.Button
    Private WithEvents btnS15F5 As System.Windows.Forms.Button
    Private WithEvents btnS15F3 As System.Windows.Forms.Button
    Private WithEvents button3 As System.Windows.Forms.Button
    Private WithEvents btnS16F27 As System.Windows.Forms.Button
    Private WithEvents label2 As System.Windows.Forms.Label
    Private WithEvents button2 As System.Windows.Forms.Button
    Private WithEvents btnS16F19 As System.Windows.Forms.Button
    Private WithEvents label1 As System.Windows.Forms.Label
    Private WithEvents button1 As System.Windows.Forms.Button
    Private WithEvents btnS16F21 As System.Windows.Forms.Button
    Private WithEvents grpS16 As System.Windows.Forms.GroupBox
    Private WithEvents btnS16F17 As System.Windows.Forms.Button
    Private WithEvents btnS16F15 As System.Windows.Forms.Button
    Private WithEvents btnS16F11 As System.Windows.Forms.Button
    Private WithEvents btnS16F5 As System.Windows.Forms.Button
    Private WithEvents btnS6F19 As System.Windows.Forms.Button
    Private WithEvents btnS6F15 As System.Windows.Forms.Button
    Private WithEvents grpS2 As System.Windows.Forms.GroupBox
    Private WithEvents btnS2F49 As System.Windows.Forms.Button
    Private WithEvents btnS2F47 As System.Windows.Forms.Button
    Private WithEvents btnS2F45 As System.Windows.Forms.Button
    Private WithEvents btnS2F43 As System.Windows.Forms.Button
    Private WithEvents btnS2F41 As System.Windows.Forms.Button
    Private WithEvents btnS2F37 As System.Windows.Forms.Button
    Private WithEvents btnS2F35 As System.Windows.Forms.Button
    Private WithEvents btnS2F33 As System.Windows.Forms.Button
    Private WithEvents btnS2F29 As System.Windows.Forms.Button
    Private WithEvents btnS2F23 As System.Windows.Forms.Button
    Private WithEvents btnS2F15 As System.Windows.Forms.Button
    Private WithEvents btnS2F13 As System.Windows.Forms.Button
    Private WithEvents btnS6F11 As System.Windows.Forms.Button
    Private WithEvents btnS1F15 As System.Windows.Forms.Button
    Private WithEvents btnS1F17 As System.Windows.Forms.Button
    Private WithEvents grpS1 As System.Windows.Forms.GroupBox
    Private WithEvents btnS1F13 As System.Windows.Forms.Button
    Private WithEvents btnS1F11 As System.Windows.Forms.Button
    Private WithEvents btnS1F3 As System.Windows.Forms.Button
    Private WithEvents btnS1F1 As System.Windows.Forms.Button
    Private WithEvents menuErase As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents menuFile As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents menuSide As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents menuEQ As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents menuHost As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents txtLog As System.Windows.Forms.TextBox
    Private WithEvents btnS5F5 As System.Windows.Forms.Button
    Private WithEvents btnS5F3 As System.Windows.Forms.Button
    Private WithEvents grpS5 As System.Windows.Forms.GroupBox
    Private WithEvents btnS5F1 As System.Windows.Forms.Button
    Private WithEvents btnS6F1 As System.Windows.Forms.Button
    Private WithEvents btnS3F27 As System.Windows.Forms.Button
    Private WithEvents grpS6 As System.Windows.Forms.GroupBox
    Private WithEvents grpS3 As System.Windows.Forms.GroupBox
    Private WithEvents btnS3F25 As System.Windows.Forms.Button
    Private WithEvents btnS3F23 As System.Windows.Forms.Button
    Private WithEvents btnS3F17 As System.Windows.Forms.Button
    Private WithEvents menuStrip1 As System.Windows.Forms.MenuStrip
    Private WithEvents label3 As System.Windows.Forms.Label

End Class
