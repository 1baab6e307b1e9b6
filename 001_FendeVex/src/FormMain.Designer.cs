namespace FendeVex
{
    partial class formMain
    {
        /// <summary>
        /// 必要なデザイナ変数です。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// 使用中のリソースをすべてクリーンアップします。
        /// </summary>
        /// <param name="disposing">マネージド リソースを破棄する場合は true を指定し、その他の場合は false を指定します。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region フォーム デザイナで生成されたコード

        /// <summary>
        /// デザイナ サポートに必要なメソッドです。このメソッドの内容を
        /// コード エディタで変更しないでください。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(formMain));
            this.menuStrip1 = new System.Windows.Forms.MenuStrip();
            this.menuFile = new System.Windows.Forms.ToolStripMenuItem();
            this.menuErase = new System.Windows.Forms.ToolStripMenuItem();
            this.menuSide = new System.Windows.Forms.ToolStripMenuItem();
            this.menuEQ = new System.Windows.Forms.ToolStripMenuItem();
            this.menuHost = new System.Windows.Forms.ToolStripMenuItem();
            this.menuHSMSState = new System.Windows.Forms.ToolStripMenuItem();
            this.txtLog = new System.Windows.Forms.TextBox();
            this.grpS1 = new System.Windows.Forms.GroupBox();
            this.btnS1F17 = new System.Windows.Forms.Button();
            this.btnS1F15 = new System.Windows.Forms.Button();
            this.btnS1F13 = new System.Windows.Forms.Button();
            this.btnS1F11 = new System.Windows.Forms.Button();
            this.btnS1F3 = new System.Windows.Forms.Button();
            this.btnS1F1 = new System.Windows.Forms.Button();
            this.grpS2 = new System.Windows.Forms.GroupBox();
            this.btnS2F49 = new System.Windows.Forms.Button();
            this.btnS2F47 = new System.Windows.Forms.Button();
            this.btnS2F45 = new System.Windows.Forms.Button();
            this.btnS2F43 = new System.Windows.Forms.Button();
            this.btnS2F41 = new System.Windows.Forms.Button();
            this.btnS2F37 = new System.Windows.Forms.Button();
            this.btnS2F35 = new System.Windows.Forms.Button();
            this.btnS2F33 = new System.Windows.Forms.Button();
            this.btnS2F31 = new System.Windows.Forms.Button();
            this.btnS2F29 = new System.Windows.Forms.Button();
            this.btnS2F23 = new System.Windows.Forms.Button();
            this.btnS2F15 = new System.Windows.Forms.Button();
            this.btnS2F13 = new System.Windows.Forms.Button();
            this.grpS3 = new System.Windows.Forms.GroupBox();
            this.btnS3F27 = new System.Windows.Forms.Button();
            this.btnS3F25 = new System.Windows.Forms.Button();
            this.btnS3F23 = new System.Windows.Forms.Button();
            this.btnS3F17 = new System.Windows.Forms.Button();
            this.grpS5 = new System.Windows.Forms.GroupBox();
            this.btnS5F5 = new System.Windows.Forms.Button();
            this.btnS5F3 = new System.Windows.Forms.Button();
            this.btnS5F1 = new System.Windows.Forms.Button();
            this.grpS6 = new System.Windows.Forms.GroupBox();
            this.btnS6F23 = new System.Windows.Forms.Button();
            this.btnS6F19 = new System.Windows.Forms.Button();
            this.btnS6F15 = new System.Windows.Forms.Button();
            this.btnS6F11 = new System.Windows.Forms.Button();
            this.btnS6F1 = new System.Windows.Forms.Button();
            this.grpS7 = new System.Windows.Forms.GroupBox();
            this.btnS7F27 = new System.Windows.Forms.Button();
            this.btnS7F29 = new System.Windows.Forms.Button();
            this.btnS7F25 = new System.Windows.Forms.Button();
            this.btnS7F23 = new System.Windows.Forms.Button();
            this.btnS7F19 = new System.Windows.Forms.Button();
            this.btnS7F17 = new System.Windows.Forms.Button();
            this.btnS7F5 = new System.Windows.Forms.Button();
            this.btnS7F3 = new System.Windows.Forms.Button();
            this.btnS7F1 = new System.Windows.Forms.Button();
            this.grpS10 = new System.Windows.Forms.GroupBox();
            this.btnS10F5 = new System.Windows.Forms.Button();
            this.btnS10F3 = new System.Windows.Forms.Button();
            this.btnS10F1 = new System.Windows.Forms.Button();
            this.grpS14 = new System.Windows.Forms.GroupBox();
            this.btnS14F11 = new System.Windows.Forms.Button();
            this.btnS14F9 = new System.Windows.Forms.Button();
            this.grpS15 = new System.Windows.Forms.GroupBox();
            this.btnS15F17 = new System.Windows.Forms.Button();
            this.btnS15F13 = new System.Windows.Forms.Button();
            this.btnS15F9 = new System.Windows.Forms.Button();
            this.btnS15F7 = new System.Windows.Forms.Button();
            this.btnS15F5 = new System.Windows.Forms.Button();
            this.btnS15F3 = new System.Windows.Forms.Button();
            this.grpS16 = new System.Windows.Forms.GroupBox();
            this.btnS16F27 = new System.Windows.Forms.Button();
            this.btnS16F21 = new System.Windows.Forms.Button();
            this.btnS16F19 = new System.Windows.Forms.Button();
            this.btnS16F17 = new System.Windows.Forms.Button();
            this.btnS16F15 = new System.Windows.Forms.Button();
            this.btnS16F11 = new System.Windows.Forms.Button();
            this.btnS16F5 = new System.Windows.Forms.Button();
            this.button1 = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.button2 = new System.Windows.Forms.Button();
            this.label2 = new System.Windows.Forms.Label();
            this.button3 = new System.Windows.Forms.Button();
            this.label3 = new System.Windows.Forms.Label();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.menuStrip1.SuspendLayout();
            this.grpS1.SuspendLayout();
            this.grpS2.SuspendLayout();
            this.grpS3.SuspendLayout();
            this.grpS5.SuspendLayout();
            this.grpS6.SuspendLayout();
            this.grpS7.SuspendLayout();
            this.grpS10.SuspendLayout();
            this.grpS14.SuspendLayout();
            this.grpS15.SuspendLayout();
            this.grpS16.SuspendLayout();
            this.SuspendLayout();
            // 
            // menuStrip1
            // 
            this.menuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuFile,
            this.menuErase,
            this.menuSide,
            this.menuHSMSState});
            this.menuStrip1.Location = new System.Drawing.Point(0, 0);
            this.menuStrip1.Name = "menuStrip1";
            this.menuStrip1.Size = new System.Drawing.Size(864, 24);
            this.menuStrip1.TabIndex = 0;
            this.menuStrip1.Text = "menuStrip1";
            // 
            // menuFile
            // 
            this.menuFile.Name = "menuFile";
            this.menuFile.Size = new System.Drawing.Size(60, 20);
            this.menuFile.Text = "ﾌｧｲﾙ(&F)";
            // 
            // menuErase
            // 
            this.menuErase.Name = "menuErase";
            this.menuErase.Size = new System.Drawing.Size(72, 20);
            this.menuErase.Text = "ﾛｸﾞ消去(&E)";
            this.menuErase.Click += new System.EventHandler(this.menuErase_Click);
            // 
            // menuSide
            // 
            this.menuSide.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuEQ,
            this.menuHost});
            this.menuSide.Name = "menuSide";
            this.menuSide.Size = new System.Drawing.Size(108, 20);
            this.menuSide.Text = "装置/ﾎｽﾄ選択(&S)";
            // 
            // menuEQ
            // 
            this.menuEQ.Name = "menuEQ";
            this.menuEQ.Size = new System.Drawing.Size(109, 22);
            this.menuEQ.Text = "装置(&E)";
            this.menuEQ.Click += new System.EventHandler(this.menuEQ_Click);
            // 
            // menuHost
            // 
            this.menuHost.Name = "menuHost";
            this.menuHost.Size = new System.Drawing.Size(109, 22);
            this.menuHost.Text = "ﾎｽﾄ(&H)";
            this.menuHost.Click += new System.EventHandler(this.menuHost_Click);
            // 
            // menuHSMSState
            // 
            this.menuHSMSState.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(192)))), ((int)(((byte)(0)))));
            this.menuHSMSState.Name = "menuHSMSState";
            this.menuHSMSState.Size = new System.Drawing.Size(72, 20);
            this.menuHSMSState.Text = "● (HSMS)";
            // 
            // txtLog
            // 
            this.txtLog.Font = new System.Drawing.Font("ＭＳ 明朝", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(128)));
            this.txtLog.Location = new System.Drawing.Point(504, 25);
            this.txtLog.Multiline = true;
            this.txtLog.Name = "txtLog";
            this.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            this.txtLog.Size = new System.Drawing.Size(360, 537);
            this.txtLog.TabIndex = 1;
            // 
            // grpS1
            // 
            this.grpS1.Controls.Add(this.btnS1F17);
            this.grpS1.Controls.Add(this.btnS1F15);
            this.grpS1.Controls.Add(this.btnS1F13);
            this.grpS1.Controls.Add(this.btnS1F11);
            this.grpS1.Controls.Add(this.btnS1F3);
            this.grpS1.Controls.Add(this.btnS1F1);
            this.grpS1.Font = new System.Drawing.Font("MS UI Gothic", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(128)));
            this.grpS1.Location = new System.Drawing.Point(12, 33);
            this.grpS1.Name = "grpS1";
            this.grpS1.Size = new System.Drawing.Size(75, 226);
            this.grpS1.TabIndex = 2;
            this.grpS1.TabStop = false;
            this.grpS1.Text = "S1Fx";
            // 
            // btnS1F17
            // 
            this.btnS1F17.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS1F17.Location = new System.Drawing.Point(6, 163);
            this.btnS1F17.Name = "btnS1F17";
            this.btnS1F17.Size = new System.Drawing.Size(58, 23);
            this.btnS1F17.TabIndex = 5;
            this.btnS1F17.Text = "S1F17";
            this.btnS1F17.UseVisualStyleBackColor = false;
            this.btnS1F17.Click += new System.EventHandler(this.btnS1F17_Click);
            // 
            // btnS1F15
            // 
            this.btnS1F15.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS1F15.Location = new System.Drawing.Point(6, 134);
            this.btnS1F15.Name = "btnS1F15";
            this.btnS1F15.Size = new System.Drawing.Size(58, 23);
            this.btnS1F15.TabIndex = 4;
            this.btnS1F15.Text = "S1F15";
            this.btnS1F15.UseVisualStyleBackColor = false;
            this.btnS1F15.Click += new System.EventHandler(this.btnS1F15_Click);
            // 
            // btnS1F13
            // 
            this.btnS1F13.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS1F13.Location = new System.Drawing.Point(6, 105);
            this.btnS1F13.Name = "btnS1F13";
            this.btnS1F13.Size = new System.Drawing.Size(58, 23);
            this.btnS1F13.TabIndex = 3;
            this.btnS1F13.Text = "S1F13";
            this.btnS1F13.UseVisualStyleBackColor = false;
            this.btnS1F13.Click += new System.EventHandler(this.btnS1F13_Click);
            // 
            // btnS1F11
            // 
            this.btnS1F11.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS1F11.Location = new System.Drawing.Point(6, 76);
            this.btnS1F11.Name = "btnS1F11";
            this.btnS1F11.Size = new System.Drawing.Size(58, 23);
            this.btnS1F11.TabIndex = 2;
            this.btnS1F11.Text = "S1F11";
            this.btnS1F11.UseVisualStyleBackColor = false;
            this.btnS1F11.Click += new System.EventHandler(this.btnS1F11_Click);
            // 
            // btnS1F3
            // 
            this.btnS1F3.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS1F3.Location = new System.Drawing.Point(6, 47);
            this.btnS1F3.Name = "btnS1F3";
            this.btnS1F3.Size = new System.Drawing.Size(58, 23);
            this.btnS1F3.TabIndex = 1;
            this.btnS1F3.Text = "S1F3";
            this.btnS1F3.UseVisualStyleBackColor = false;
            this.btnS1F3.Click += new System.EventHandler(this.btnS1F3_Click);
            // 
            // btnS1F1
            // 
            this.btnS1F1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(192)))));
            this.btnS1F1.Location = new System.Drawing.Point(6, 18);
            this.btnS1F1.Name = "btnS1F1";
            this.btnS1F1.Size = new System.Drawing.Size(58, 23);
            this.btnS1F1.TabIndex = 0;
            this.btnS1F1.Text = "S1F1";
            this.btnS1F1.UseVisualStyleBackColor = false;
            this.btnS1F1.Click += new System.EventHandler(this.btnS1F1_Click);
            // 
            // grpS2
            // 
            this.grpS2.Controls.Add(this.btnS2F49);
            this.grpS2.Controls.Add(this.btnS2F47);
            this.grpS2.Controls.Add(this.btnS2F45);
            this.grpS2.Controls.Add(this.btnS2F43);
            this.grpS2.Controls.Add(this.btnS2F41);
            this.grpS2.Controls.Add(this.btnS2F37);
            this.grpS2.Controls.Add(this.btnS2F35);
            this.grpS2.Controls.Add(this.btnS2F33);
            this.grpS2.Controls.Add(this.btnS2F31);
            this.grpS2.Controls.Add(this.btnS2F29);
            this.grpS2.Controls.Add(this.btnS2F23);
            this.grpS2.Controls.Add(this.btnS2F15);
            this.grpS2.Controls.Add(this.btnS2F13);
            this.grpS2.Font = new System.Drawing.Font("MS UI Gothic", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(128)));
            this.grpS2.Location = new System.Drawing.Point(93, 33);
            this.grpS2.Name = "grpS2";
            this.grpS2.Size = new System.Drawing.Size(144, 226);
            this.grpS2.TabIndex = 3;
            this.grpS2.TabStop = false;
            this.grpS2.Text = "S2Fx";
            // 
            // btnS2F49
            // 
            this.btnS2F49.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS2F49.Location = new System.Drawing.Point(75, 163);
            this.btnS2F49.Name = "btnS2F49";
            this.btnS2F49.Size = new System.Drawing.Size(58, 23);
            this.btnS2F49.TabIndex = 13;
            this.btnS2F49.Text = "S2F49";
            this.btnS2F49.UseVisualStyleBackColor = false;
            this.btnS2F49.Click += new System.EventHandler(this.btnS2F49_Click);
            // 
            // btnS2F47
            // 
            this.btnS2F47.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS2F47.Location = new System.Drawing.Point(77, 134);
            this.btnS2F47.Name = "btnS2F47";
            this.btnS2F47.Size = new System.Drawing.Size(58, 23);
            this.btnS2F47.TabIndex = 12;
            this.btnS2F47.Text = "S2F47";
            this.btnS2F47.UseVisualStyleBackColor = false;
            this.btnS2F47.Click += new System.EventHandler(this.btnS2F47_Click);
            // 
            // btnS2F45
            // 
            this.btnS2F45.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS2F45.Location = new System.Drawing.Point(77, 105);
            this.btnS2F45.Name = "btnS2F45";
            this.btnS2F45.Size = new System.Drawing.Size(58, 23);
            this.btnS2F45.TabIndex = 11;
            this.btnS2F45.Text = "S2F45";
            this.btnS2F45.UseVisualStyleBackColor = false;
            this.btnS2F45.Click += new System.EventHandler(this.btnS2F45_Click);
            // 
            // btnS2F43
            // 
            this.btnS2F43.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS2F43.Location = new System.Drawing.Point(78, 76);
            this.btnS2F43.Name = "btnS2F43";
            this.btnS2F43.Size = new System.Drawing.Size(58, 23);
            this.btnS2F43.TabIndex = 10;
            this.btnS2F43.Text = "S2F43";
            this.btnS2F43.UseVisualStyleBackColor = false;
            this.btnS2F43.Click += new System.EventHandler(this.btnS2F43_Click);
            // 
            // btnS2F41
            // 
            this.btnS2F41.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS2F41.Location = new System.Drawing.Point(77, 47);
            this.btnS2F41.Name = "btnS2F41";
            this.btnS2F41.Size = new System.Drawing.Size(58, 23);
            this.btnS2F41.TabIndex = 9;
            this.btnS2F41.Text = "S2F41";
            this.btnS2F41.UseVisualStyleBackColor = false;
            this.btnS2F41.Click += new System.EventHandler(this.btnS2F41_Click);
            // 
            // btnS2F37
            // 
            this.btnS2F37.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS2F37.Location = new System.Drawing.Point(77, 18);
            this.btnS2F37.Name = "btnS2F37";
            this.btnS2F37.Size = new System.Drawing.Size(58, 23);
            this.btnS2F37.TabIndex = 8;
            this.btnS2F37.Text = "S2F37";
            this.btnS2F37.UseVisualStyleBackColor = false;
            this.btnS2F37.Click += new System.EventHandler(this.btnS2F37_Click);
            // 
            // btnS2F35
            // 
            this.btnS2F35.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS2F35.Location = new System.Drawing.Point(5, 192);
            this.btnS2F35.Name = "btnS2F35";
            this.btnS2F35.Size = new System.Drawing.Size(58, 23);
            this.btnS2F35.TabIndex = 7;
            this.btnS2F35.Text = "S2F35";
            this.btnS2F35.UseVisualStyleBackColor = false;
            this.btnS2F35.Click += new System.EventHandler(this.btnS2F35_Click);
            // 
            // btnS2F33
            // 
            this.btnS2F33.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS2F33.Location = new System.Drawing.Point(6, 163);
            this.btnS2F33.Name = "btnS2F33";
            this.btnS2F33.Size = new System.Drawing.Size(58, 23);
            this.btnS2F33.TabIndex = 5;
            this.btnS2F33.Text = "S2F33";
            this.btnS2F33.UseVisualStyleBackColor = false;
            this.btnS2F33.Click += new System.EventHandler(this.btnS2F33_Click);
            // 
            // btnS2F31
            // 
            this.btnS2F31.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS2F31.Location = new System.Drawing.Point(6, 134);
            this.btnS2F31.Name = "btnS2F31";
            this.btnS2F31.Size = new System.Drawing.Size(58, 23);
            this.btnS2F31.TabIndex = 4;
            this.btnS2F31.Text = "S2F31";
            this.btnS2F31.UseVisualStyleBackColor = false;
            this.btnS2F31.Click += new System.EventHandler(this.btnS2F31_Click);
            // 
            // btnS2F29
            // 
            this.btnS2F29.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS2F29.Location = new System.Drawing.Point(6, 105);
            this.btnS2F29.Name = "btnS2F29";
            this.btnS2F29.Size = new System.Drawing.Size(58, 23);
            this.btnS2F29.TabIndex = 3;
            this.btnS2F29.Text = "S2F29";
            this.btnS2F29.UseVisualStyleBackColor = false;
            this.btnS2F29.Click += new System.EventHandler(this.btnS2F29_Click);
            // 
            // btnS2F23
            // 
            this.btnS2F23.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS2F23.Location = new System.Drawing.Point(6, 76);
            this.btnS2F23.Name = "btnS2F23";
            this.btnS2F23.Size = new System.Drawing.Size(58, 23);
            this.btnS2F23.TabIndex = 2;
            this.btnS2F23.Text = "S2F23";
            this.btnS2F23.UseVisualStyleBackColor = false;
            this.btnS2F23.Click += new System.EventHandler(this.btnS2F23_Click);
            // 
            // btnS2F15
            // 
            this.btnS2F15.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS2F15.Location = new System.Drawing.Point(6, 47);
            this.btnS2F15.Name = "btnS2F15";
            this.btnS2F15.Size = new System.Drawing.Size(58, 23);
            this.btnS2F15.TabIndex = 1;
            this.btnS2F15.Text = "S2F15";
            this.btnS2F15.UseVisualStyleBackColor = false;
            this.btnS2F15.Click += new System.EventHandler(this.btnS2F15_Click);
            // 
            // btnS2F13
            // 
            this.btnS2F13.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS2F13.Location = new System.Drawing.Point(6, 18);
            this.btnS2F13.Name = "btnS2F13";
            this.btnS2F13.Size = new System.Drawing.Size(58, 23);
            this.btnS2F13.TabIndex = 0;
            this.btnS2F13.Text = "S2F13";
            this.btnS2F13.UseVisualStyleBackColor = false;
            this.btnS2F13.Click += new System.EventHandler(this.btnS2F13_Click);
            // 
            // grpS3
            // 
            this.grpS3.Controls.Add(this.btnS3F27);
            this.grpS3.Controls.Add(this.btnS3F25);
            this.grpS3.Controls.Add(this.btnS3F23);
            this.grpS3.Controls.Add(this.btnS3F17);
            this.grpS3.Font = new System.Drawing.Font("MS UI Gothic", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(128)));
            this.grpS3.Location = new System.Drawing.Point(244, 33);
            this.grpS3.Name = "grpS3";
            this.grpS3.Size = new System.Drawing.Size(75, 140);
            this.grpS3.TabIndex = 4;
            this.grpS3.TabStop = false;
            this.grpS3.Text = "S3Fx";
            // 
            // btnS3F27
            // 
            this.btnS3F27.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS3F27.Location = new System.Drawing.Point(6, 105);
            this.btnS3F27.Name = "btnS3F27";
            this.btnS3F27.Size = new System.Drawing.Size(58, 23);
            this.btnS3F27.TabIndex = 3;
            this.btnS3F27.Text = "S3F27";
            this.btnS3F27.UseVisualStyleBackColor = false;
            this.btnS3F27.Click += new System.EventHandler(this.btnS3F27_Click);
            // 
            // btnS3F25
            // 
            this.btnS3F25.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS3F25.Location = new System.Drawing.Point(6, 76);
            this.btnS3F25.Name = "btnS3F25";
            this.btnS3F25.Size = new System.Drawing.Size(58, 23);
            this.btnS3F25.TabIndex = 2;
            this.btnS3F25.Text = "S3F25";
            this.btnS3F25.UseVisualStyleBackColor = false;
            this.btnS3F25.Click += new System.EventHandler(this.btnS3F25_Click);
            // 
            // btnS3F23
            // 
            this.btnS3F23.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS3F23.Location = new System.Drawing.Point(6, 47);
            this.btnS3F23.Name = "btnS3F23";
            this.btnS3F23.Size = new System.Drawing.Size(58, 23);
            this.btnS3F23.TabIndex = 1;
            this.btnS3F23.Text = "S3F23";
            this.btnS3F23.UseVisualStyleBackColor = false;
            this.btnS3F23.Click += new System.EventHandler(this.btnS3F23_Click);
            // 
            // btnS3F17
            // 
            this.btnS3F17.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS3F17.Location = new System.Drawing.Point(6, 18);
            this.btnS3F17.Name = "btnS3F17";
            this.btnS3F17.Size = new System.Drawing.Size(58, 23);
            this.btnS3F17.TabIndex = 0;
            this.btnS3F17.Text = "S3F17";
            this.btnS3F17.UseVisualStyleBackColor = false;
            this.btnS3F17.Click += new System.EventHandler(this.btnS3F17_Click);
            // 
            // grpS5
            // 
            this.grpS5.Controls.Add(this.btnS5F5);
            this.grpS5.Controls.Add(this.btnS5F3);
            this.grpS5.Controls.Add(this.btnS5F1);
            this.grpS5.Font = new System.Drawing.Font("MS UI Gothic", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(128)));
            this.grpS5.Location = new System.Drawing.Point(325, 33);
            this.grpS5.Name = "grpS5";
            this.grpS5.Size = new System.Drawing.Size(75, 110);
            this.grpS5.TabIndex = 5;
            this.grpS5.TabStop = false;
            this.grpS5.Text = "S5Fx";
            // 
            // btnS5F5
            // 
            this.btnS5F5.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS5F5.Location = new System.Drawing.Point(6, 76);
            this.btnS5F5.Name = "btnS5F5";
            this.btnS5F5.Size = new System.Drawing.Size(58, 23);
            this.btnS5F5.TabIndex = 2;
            this.btnS5F5.Text = "S5F5";
            this.btnS5F5.UseVisualStyleBackColor = false;
            this.btnS5F5.Click += new System.EventHandler(this.btnS5F5_Click);
            // 
            // btnS5F3
            // 
            this.btnS5F3.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS5F3.Location = new System.Drawing.Point(6, 47);
            this.btnS5F3.Name = "btnS5F3";
            this.btnS5F3.Size = new System.Drawing.Size(58, 23);
            this.btnS5F3.TabIndex = 1;
            this.btnS5F3.Text = "S5F3";
            this.btnS5F3.UseVisualStyleBackColor = false;
            this.btnS5F3.Click += new System.EventHandler(this.btnS5F3_Click);
            // 
            // btnS5F1
            // 
            this.btnS5F1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(192)))), ((int)(((byte)(192)))));
            this.btnS5F1.Location = new System.Drawing.Point(6, 18);
            this.btnS5F1.Name = "btnS5F1";
            this.btnS5F1.Size = new System.Drawing.Size(58, 23);
            this.btnS5F1.TabIndex = 0;
            this.btnS5F1.Text = "S5F1";
            this.btnS5F1.UseVisualStyleBackColor = false;
            this.btnS5F1.Click += new System.EventHandler(this.btnS5F1_Click);
            // 
            // grpS6
            // 
            this.grpS6.Controls.Add(this.btnS6F23);
            this.grpS6.Controls.Add(this.btnS6F19);
            this.grpS6.Controls.Add(this.btnS6F15);
            this.grpS6.Controls.Add(this.btnS6F11);
            this.grpS6.Controls.Add(this.btnS6F1);
            this.grpS6.Font = new System.Drawing.Font("MS UI Gothic", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(128)));
            this.grpS6.Location = new System.Drawing.Point(406, 33);
            this.grpS6.Name = "grpS6";
            this.grpS6.Size = new System.Drawing.Size(75, 173);
            this.grpS6.TabIndex = 6;
            this.grpS6.TabStop = false;
            this.grpS6.Text = "S6Fx";
            // 
            // btnS6F23
            // 
            this.btnS6F23.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS6F23.Location = new System.Drawing.Point(6, 134);
            this.btnS6F23.Name = "btnS6F23";
            this.btnS6F23.Size = new System.Drawing.Size(58, 23);
            this.btnS6F23.TabIndex = 4;
            this.btnS6F23.Text = "S6F23";
            this.btnS6F23.UseVisualStyleBackColor = false;
            this.btnS6F23.Click += new System.EventHandler(this.btnS6F23_Click);
            // 
            // btnS6F19
            // 
            this.btnS6F19.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS6F19.Location = new System.Drawing.Point(6, 105);
            this.btnS6F19.Name = "btnS6F19";
            this.btnS6F19.Size = new System.Drawing.Size(58, 23);
            this.btnS6F19.TabIndex = 3;
            this.btnS6F19.Text = "S6F19";
            this.btnS6F19.UseVisualStyleBackColor = false;
            this.btnS6F19.Click += new System.EventHandler(this.btnS6F19_Click);
            // 
            // btnS6F15
            // 
            this.btnS6F15.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS6F15.Location = new System.Drawing.Point(6, 76);
            this.btnS6F15.Name = "btnS6F15";
            this.btnS6F15.Size = new System.Drawing.Size(58, 23);
            this.btnS6F15.TabIndex = 2;
            this.btnS6F15.Text = "S6F15";
            this.btnS6F15.UseVisualStyleBackColor = false;
            this.btnS6F15.Click += new System.EventHandler(this.btnS6F15_Click);
            // 
            // btnS6F11
            // 
            this.btnS6F11.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(192)))), ((int)(((byte)(192)))));
            this.btnS6F11.Location = new System.Drawing.Point(6, 47);
            this.btnS6F11.Name = "btnS6F11";
            this.btnS6F11.Size = new System.Drawing.Size(58, 23);
            this.btnS6F11.TabIndex = 1;
            this.btnS6F11.Text = "S6F11";
            this.btnS6F11.UseVisualStyleBackColor = false;
            this.btnS6F11.Click += new System.EventHandler(this.btnS6F11_Click);
            // 
            // btnS6F1
            // 
            this.btnS6F1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(192)))), ((int)(((byte)(192)))));
            this.btnS6F1.Location = new System.Drawing.Point(6, 18);
            this.btnS6F1.Name = "btnS6F1";
            this.btnS6F1.Size = new System.Drawing.Size(58, 23);
            this.btnS6F1.TabIndex = 0;
            this.btnS6F1.Text = "S6F1";
            this.btnS6F1.UseVisualStyleBackColor = false;
            this.btnS6F1.Click += new System.EventHandler(this.btnS6F1_Click);
            // 
            // grpS7
            // 
            this.grpS7.Controls.Add(this.btnS7F27);
            this.grpS7.Controls.Add(this.btnS7F29);
            this.grpS7.Controls.Add(this.btnS7F25);
            this.grpS7.Controls.Add(this.btnS7F23);
            this.grpS7.Controls.Add(this.btnS7F19);
            this.grpS7.Controls.Add(this.btnS7F17);
            this.grpS7.Controls.Add(this.btnS7F5);
            this.grpS7.Controls.Add(this.btnS7F3);
            this.grpS7.Controls.Add(this.btnS7F1);
            this.grpS7.Font = new System.Drawing.Font("MS UI Gothic", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(128)));
            this.grpS7.Location = new System.Drawing.Point(11, 283);
            this.grpS7.Name = "grpS7";
            this.grpS7.Size = new System.Drawing.Size(145, 228);
            this.grpS7.TabIndex = 7;
            this.grpS7.TabStop = false;
            this.grpS7.Text = "S7Fx";
            // 
            // btnS7F27
            // 
            this.btnS7F27.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(192)))), ((int)(((byte)(192)))));
            this.btnS7F27.Location = new System.Drawing.Point(70, 20);
            this.btnS7F27.Name = "btnS7F27";
            this.btnS7F27.Size = new System.Drawing.Size(58, 23);
            this.btnS7F27.TabIndex = 8;
            this.btnS7F27.Text = "S7F27";
            this.btnS7F27.UseVisualStyleBackColor = false;
            this.btnS7F27.Click += new System.EventHandler(this.btnS7F27_Click);
            // 
            // btnS7F29
            // 
            this.btnS7F29.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(192)))), ((int)(((byte)(192)))));
            this.btnS7F29.Location = new System.Drawing.Point(70, 49);
            this.btnS7F29.Name = "btnS7F29";
            this.btnS7F29.Size = new System.Drawing.Size(58, 23);
            this.btnS7F29.TabIndex = 7;
            this.btnS7F29.Text = "S7F29";
            this.btnS7F29.UseVisualStyleBackColor = false;
            this.btnS7F29.Click += new System.EventHandler(this.btnS7F29_Click);
            // 
            // btnS7F25
            // 
            this.btnS7F25.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(192)))));
            this.btnS7F25.Location = new System.Drawing.Point(8, 192);
            this.btnS7F25.Name = "btnS7F25";
            this.btnS7F25.Size = new System.Drawing.Size(58, 23);
            this.btnS7F25.TabIndex = 6;
            this.btnS7F25.Text = "S7F25";
            this.btnS7F25.UseVisualStyleBackColor = false;
            this.btnS7F25.Click += new System.EventHandler(this.btnS7F25_Click);
            // 
            // btnS7F23
            // 
            this.btnS7F23.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(192)))));
            this.btnS7F23.Location = new System.Drawing.Point(6, 163);
            this.btnS7F23.Name = "btnS7F23";
            this.btnS7F23.Size = new System.Drawing.Size(58, 23);
            this.btnS7F23.TabIndex = 5;
            this.btnS7F23.Text = "S7F23";
            this.btnS7F23.UseVisualStyleBackColor = false;
            this.btnS7F23.Click += new System.EventHandler(this.btnS7F23_Click);
            // 
            // btnS7F19
            // 
            this.btnS7F19.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS7F19.Location = new System.Drawing.Point(6, 134);
            this.btnS7F19.Name = "btnS7F19";
            this.btnS7F19.Size = new System.Drawing.Size(58, 23);
            this.btnS7F19.TabIndex = 4;
            this.btnS7F19.Text = "S7F19";
            this.btnS7F19.UseVisualStyleBackColor = false;
            this.btnS7F19.Click += new System.EventHandler(this.btnS7F19_Click);
            // 
            // btnS7F17
            // 
            this.btnS7F17.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS7F17.Location = new System.Drawing.Point(6, 105);
            this.btnS7F17.Name = "btnS7F17";
            this.btnS7F17.Size = new System.Drawing.Size(58, 23);
            this.btnS7F17.TabIndex = 3;
            this.btnS7F17.Text = "S7F17";
            this.btnS7F17.UseVisualStyleBackColor = false;
            this.btnS7F17.Click += new System.EventHandler(this.btnS7F17_Click);
            // 
            // btnS7F5
            // 
            this.btnS7F5.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(192)))));
            this.btnS7F5.Location = new System.Drawing.Point(6, 76);
            this.btnS7F5.Name = "btnS7F5";
            this.btnS7F5.Size = new System.Drawing.Size(58, 23);
            this.btnS7F5.TabIndex = 2;
            this.btnS7F5.Text = "S7F5";
            this.btnS7F5.UseVisualStyleBackColor = false;
            this.btnS7F5.Click += new System.EventHandler(this.btnS7F5_Click);
            // 
            // btnS7F3
            // 
            this.btnS7F3.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(192)))));
            this.btnS7F3.Location = new System.Drawing.Point(6, 47);
            this.btnS7F3.Name = "btnS7F3";
            this.btnS7F3.Size = new System.Drawing.Size(58, 23);
            this.btnS7F3.TabIndex = 1;
            this.btnS7F3.Text = "S7F3";
            this.btnS7F3.UseVisualStyleBackColor = false;
            this.btnS7F3.Click += new System.EventHandler(this.btnS7F3_Click);
            // 
            // btnS7F1
            // 
            this.btnS7F1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(192)))));
            this.btnS7F1.Location = new System.Drawing.Point(6, 18);
            this.btnS7F1.Name = "btnS7F1";
            this.btnS7F1.Size = new System.Drawing.Size(58, 23);
            this.btnS7F1.TabIndex = 0;
            this.btnS7F1.Text = "S7F1";
            this.btnS7F1.UseVisualStyleBackColor = false;
            this.btnS7F1.Click += new System.EventHandler(this.btnS7F1_Click);
            // 
            // grpS10
            // 
            this.grpS10.Controls.Add(this.btnS10F5);
            this.grpS10.Controls.Add(this.btnS10F3);
            this.grpS10.Controls.Add(this.btnS10F1);
            this.grpS10.Font = new System.Drawing.Font("MS UI Gothic", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(128)));
            this.grpS10.Location = new System.Drawing.Point(162, 283);
            this.grpS10.Name = "grpS10";
            this.grpS10.Size = new System.Drawing.Size(75, 111);
            this.grpS10.TabIndex = 8;
            this.grpS10.TabStop = false;
            this.grpS10.Text = "S10Fx";
            // 
            // btnS10F5
            // 
            this.btnS10F5.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS10F5.Location = new System.Drawing.Point(6, 76);
            this.btnS10F5.Name = "btnS10F5";
            this.btnS10F5.Size = new System.Drawing.Size(58, 23);
            this.btnS10F5.TabIndex = 2;
            this.btnS10F5.Text = "S10F5";
            this.btnS10F5.UseVisualStyleBackColor = false;
            this.btnS10F5.Click += new System.EventHandler(this.btnS10F5_Click);
            // 
            // btnS10F3
            // 
            this.btnS10F3.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS10F3.Location = new System.Drawing.Point(6, 47);
            this.btnS10F3.Name = "btnS10F3";
            this.btnS10F3.Size = new System.Drawing.Size(58, 23);
            this.btnS10F3.TabIndex = 1;
            this.btnS10F3.Text = "S10F3";
            this.btnS10F3.UseVisualStyleBackColor = false;
            this.btnS10F3.Click += new System.EventHandler(this.btnS10F3_Click);
            // 
            // btnS10F1
            // 
            this.btnS10F1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(192)))), ((int)(((byte)(192)))));
            this.btnS10F1.Location = new System.Drawing.Point(6, 18);
            this.btnS10F1.Name = "btnS10F1";
            this.btnS10F1.Size = new System.Drawing.Size(58, 23);
            this.btnS10F1.TabIndex = 0;
            this.btnS10F1.Text = "S10F1";
            this.btnS10F1.UseVisualStyleBackColor = false;
            this.btnS10F1.Click += new System.EventHandler(this.btnS10F1_Click);
            // 
            // grpS14
            // 
            this.grpS14.Controls.Add(this.btnS14F11);
            this.grpS14.Controls.Add(this.btnS14F9);
            this.grpS14.Font = new System.Drawing.Font("MS UI Gothic", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(128)));
            this.grpS14.Location = new System.Drawing.Point(244, 283);
            this.grpS14.Name = "grpS14";
            this.grpS14.Size = new System.Drawing.Size(75, 111);
            this.grpS14.TabIndex = 9;
            this.grpS14.TabStop = false;
            this.grpS14.Text = "S14Fx";
            // 
            // btnS14F11
            // 
            this.btnS14F11.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS14F11.Location = new System.Drawing.Point(6, 47);
            this.btnS14F11.Name = "btnS14F11";
            this.btnS14F11.Size = new System.Drawing.Size(58, 23);
            this.btnS14F11.TabIndex = 1;
            this.btnS14F11.Text = "S14F11";
            this.btnS14F11.UseVisualStyleBackColor = false;
            this.btnS14F11.Click += new System.EventHandler(this.btnS14F11_Click);
            // 
            // btnS14F9
            // 
            this.btnS14F9.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS14F9.Location = new System.Drawing.Point(6, 18);
            this.btnS14F9.Name = "btnS14F9";
            this.btnS14F9.Size = new System.Drawing.Size(58, 23);
            this.btnS14F9.TabIndex = 0;
            this.btnS14F9.Text = "S14F9";
            this.btnS14F9.UseVisualStyleBackColor = false;
            this.btnS14F9.Click += new System.EventHandler(this.btnS14F9_Click);
            // 
            // grpS15
            // 
            this.grpS15.Controls.Add(this.btnS15F17);
            this.grpS15.Controls.Add(this.btnS15F13);
            this.grpS15.Controls.Add(this.btnS15F9);
            this.grpS15.Controls.Add(this.btnS15F7);
            this.grpS15.Controls.Add(this.btnS15F5);
            this.grpS15.Controls.Add(this.btnS15F3);
            this.grpS15.Font = new System.Drawing.Font("MS UI Gothic", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(128)));
            this.grpS15.Location = new System.Drawing.Point(325, 283);
            this.grpS15.Name = "grpS15";
            this.grpS15.Size = new System.Drawing.Size(75, 201);
            this.grpS15.TabIndex = 10;
            this.grpS15.TabStop = false;
            this.grpS15.Text = "S15Fx";
            // 
            // btnS15F17
            // 
            this.btnS15F17.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(192)))));
            this.btnS15F17.Location = new System.Drawing.Point(6, 163);
            this.btnS15F17.Name = "btnS15F17";
            this.btnS15F17.Size = new System.Drawing.Size(58, 23);
            this.btnS15F17.TabIndex = 5;
            this.btnS15F17.Text = "S15F17";
            this.btnS15F17.UseVisualStyleBackColor = false;
            this.btnS15F17.Click += new System.EventHandler(this.btnS15F17_Click);
            // 
            // btnS15F13
            // 
            this.btnS15F13.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(192)))));
            this.btnS15F13.Location = new System.Drawing.Point(6, 134);
            this.btnS15F13.Name = "btnS15F13";
            this.btnS15F13.Size = new System.Drawing.Size(58, 23);
            this.btnS15F13.TabIndex = 4;
            this.btnS15F13.Text = "S15F13";
            this.btnS15F13.UseVisualStyleBackColor = false;
            this.btnS15F13.Click += new System.EventHandler(this.btnS15F13_Click);
            // 
            // btnS15F9
            // 
            this.btnS15F9.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(192)))));
            this.btnS15F9.Location = new System.Drawing.Point(6, 105);
            this.btnS15F9.Name = "btnS15F9";
            this.btnS15F9.Size = new System.Drawing.Size(58, 23);
            this.btnS15F9.TabIndex = 3;
            this.btnS15F9.Text = "S15F9";
            this.btnS15F9.UseVisualStyleBackColor = false;
            this.btnS15F9.Click += new System.EventHandler(this.btnS15F9_Click);
            // 
            // btnS15F7
            // 
            this.btnS15F7.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(192)))));
            this.btnS15F7.Location = new System.Drawing.Point(6, 76);
            this.btnS15F7.Name = "btnS15F7";
            this.btnS15F7.Size = new System.Drawing.Size(58, 23);
            this.btnS15F7.TabIndex = 2;
            this.btnS15F7.Text = "S15F7";
            this.btnS15F7.UseVisualStyleBackColor = false;
            this.btnS15F7.Click += new System.EventHandler(this.btnS15F7_Click);
            // 
            // btnS15F5
            // 
            this.btnS15F5.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(192)))));
            this.btnS15F5.Location = new System.Drawing.Point(6, 47);
            this.btnS15F5.Name = "btnS15F5";
            this.btnS15F5.Size = new System.Drawing.Size(58, 23);
            this.btnS15F5.TabIndex = 1;
            this.btnS15F5.Text = "S15F5";
            this.btnS15F5.UseVisualStyleBackColor = false;
            this.btnS15F5.Click += new System.EventHandler(this.btnS15F5_Click);
            // 
            // btnS15F3
            // 
            this.btnS15F3.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(192)))));
            this.btnS15F3.Location = new System.Drawing.Point(6, 18);
            this.btnS15F3.Name = "btnS15F3";
            this.btnS15F3.Size = new System.Drawing.Size(58, 23);
            this.btnS15F3.TabIndex = 0;
            this.btnS15F3.Text = "S15F3";
            this.btnS15F3.UseVisualStyleBackColor = false;
            this.btnS15F3.Click += new System.EventHandler(this.btnS15F3_Click);
            // 
            // grpS16
            // 
            this.grpS16.Controls.Add(this.btnS16F27);
            this.grpS16.Controls.Add(this.btnS16F21);
            this.grpS16.Controls.Add(this.btnS16F19);
            this.grpS16.Controls.Add(this.btnS16F17);
            this.grpS16.Controls.Add(this.btnS16F15);
            this.grpS16.Controls.Add(this.btnS16F11);
            this.grpS16.Controls.Add(this.btnS16F5);
            this.grpS16.Font = new System.Drawing.Font("MS UI Gothic", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(128)));
            this.grpS16.Location = new System.Drawing.Point(406, 283);
            this.grpS16.Name = "grpS16";
            this.grpS16.Size = new System.Drawing.Size(75, 226);
            this.grpS16.TabIndex = 11;
            this.grpS16.TabStop = false;
            this.grpS16.Text = "S16Fx";
            // 
            // btnS16F27
            // 
            this.btnS16F27.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS16F27.Location = new System.Drawing.Point(6, 192);
            this.btnS16F27.Name = "btnS16F27";
            this.btnS16F27.Size = new System.Drawing.Size(58, 23);
            this.btnS16F27.TabIndex = 6;
            this.btnS16F27.Text = "S16F27";
            this.btnS16F27.UseVisualStyleBackColor = false;
            this.btnS16F27.Click += new System.EventHandler(this.btnS16F27_Click);
            // 
            // btnS16F21
            // 
            this.btnS16F21.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS16F21.Location = new System.Drawing.Point(6, 163);
            this.btnS16F21.Name = "btnS16F21";
            this.btnS16F21.Size = new System.Drawing.Size(58, 23);
            this.btnS16F21.TabIndex = 5;
            this.btnS16F21.Text = "S16F21";
            this.btnS16F21.UseVisualStyleBackColor = false;
            this.btnS16F21.Click += new System.EventHandler(this.btnS16F21_Click);
            // 
            // btnS16F19
            // 
            this.btnS16F19.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS16F19.Location = new System.Drawing.Point(6, 134);
            this.btnS16F19.Name = "btnS16F19";
            this.btnS16F19.Size = new System.Drawing.Size(58, 23);
            this.btnS16F19.TabIndex = 4;
            this.btnS16F19.Text = "S16F19";
            this.btnS16F19.UseVisualStyleBackColor = false;
            this.btnS16F19.Click += new System.EventHandler(this.btnS16F19_Click);
            // 
            // btnS16F17
            // 
            this.btnS16F17.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS16F17.Location = new System.Drawing.Point(6, 105);
            this.btnS16F17.Name = "btnS16F17";
            this.btnS16F17.Size = new System.Drawing.Size(58, 23);
            this.btnS16F17.TabIndex = 3;
            this.btnS16F17.Text = "S16F17";
            this.btnS16F17.UseVisualStyleBackColor = false;
            this.btnS16F17.Click += new System.EventHandler(this.btnS16F17_Click);
            // 
            // btnS16F15
            // 
            this.btnS16F15.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS16F15.Location = new System.Drawing.Point(6, 76);
            this.btnS16F15.Name = "btnS16F15";
            this.btnS16F15.Size = new System.Drawing.Size(58, 23);
            this.btnS16F15.TabIndex = 2;
            this.btnS16F15.Text = "S16F15";
            this.btnS16F15.UseVisualStyleBackColor = false;
            this.btnS16F15.Click += new System.EventHandler(this.btnS16F15_Click);
            // 
            // btnS16F11
            // 
            this.btnS16F11.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS16F11.Location = new System.Drawing.Point(6, 47);
            this.btnS16F11.Name = "btnS16F11";
            this.btnS16F11.Size = new System.Drawing.Size(58, 23);
            this.btnS16F11.TabIndex = 1;
            this.btnS16F11.Text = "S16F11";
            this.btnS16F11.UseVisualStyleBackColor = false;
            this.btnS16F11.Click += new System.EventHandler(this.btnS16F11_Click);
            // 
            // btnS16F5
            // 
            this.btnS16F5.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.btnS16F5.Location = new System.Drawing.Point(6, 18);
            this.btnS16F5.Name = "btnS16F5";
            this.btnS16F5.Size = new System.Drawing.Size(58, 23);
            this.btnS16F5.TabIndex = 0;
            this.btnS16F5.Text = "S16F5";
            this.btnS16F5.UseVisualStyleBackColor = false;
            this.btnS16F5.Click += new System.EventHandler(this.btnS16F5_Click);
            // 
            // button1
            // 
            this.button1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(192)))));
            this.button1.Location = new System.Drawing.Point(250, 542);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(31, 20);
            this.button1.TabIndex = 12;
            this.button1.UseVisualStyleBackColor = false;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(285, 547);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(59, 12);
            this.label1.TabIndex = 13;
            this.label1.Text = "装置、ﾎｽﾄ";
            // 
            // button2
            // 
            this.button2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(192)))), ((int)(((byte)(192)))));
            this.button2.Location = new System.Drawing.Point(17, 539);
            this.button2.Name = "button2";
            this.button2.Size = new System.Drawing.Size(43, 20);
            this.button2.TabIndex = 14;
            this.button2.UseVisualStyleBackColor = false;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(59, 545);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(29, 12);
            this.label2.TabIndex = 15;
            this.label2.Text = "装置";
            // 
            // button3
            // 
            this.button3.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.button3.Location = new System.Drawing.Point(134, 541);
            this.button3.Name = "button3";
            this.button3.Size = new System.Drawing.Size(45, 21);
            this.button3.TabIndex = 16;
            this.button3.UseVisualStyleBackColor = false;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(180, 547);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(27, 12);
            this.label3.TabIndex = 17;
            this.label3.Text = "ﾎｽﾄ";
            // 
            // timer1
            // 
            this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
            // 
            // formMain
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(864, 580);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.button3);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.button2);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.button1);
            this.Controls.Add(this.grpS16);
            this.Controls.Add(this.grpS15);
            this.Controls.Add(this.grpS14);
            this.Controls.Add(this.grpS10);
            this.Controls.Add(this.grpS7);
            this.Controls.Add(this.grpS6);
            this.Controls.Add(this.grpS5);
            this.Controls.Add(this.grpS3);
            this.Controls.Add(this.grpS2);
            this.Controls.Add(this.grpS1);
            this.Controls.Add(this.txtLog);
            this.Controls.Add(this.menuStrip1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MainMenuStrip = this.menuStrip1;
            this.Name = "formMain";
            this.Text = "C# SyvoLinMsgPro デモプログラム";
            this.Load += new System.EventHandler(this.formMain_Load);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.formMain_FormClosed);
            this.menuStrip1.ResumeLayout(false);
            this.menuStrip1.PerformLayout();
            this.grpS1.ResumeLayout(false);
            this.grpS2.ResumeLayout(false);
            this.grpS3.ResumeLayout(false);
            this.grpS5.ResumeLayout(false);
            this.grpS6.ResumeLayout(false);
            this.grpS7.ResumeLayout(false);
            this.grpS10.ResumeLayout(false);
            this.grpS14.ResumeLayout(false);
            this.grpS15.ResumeLayout(false);
            this.grpS16.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.MenuStrip menuStrip1;
        private System.Windows.Forms.ToolStripMenuItem menuFile;
        private System.Windows.Forms.TextBox txtLog;
        private System.Windows.Forms.ToolStripMenuItem menuErase;
        private System.Windows.Forms.GroupBox grpS1;
        private System.Windows.Forms.Button btnS1F1;
        private System.Windows.Forms.Button btnS1F3;
        private System.Windows.Forms.ToolStripMenuItem menuSide;
        private System.Windows.Forms.ToolStripMenuItem menuEQ;
        private System.Windows.Forms.ToolStripMenuItem menuHost;
        private System.Windows.Forms.Button btnS1F11;
        private System.Windows.Forms.Button btnS1F13;
        private System.Windows.Forms.Button btnS1F17;
        private System.Windows.Forms.Button btnS1F15;
        private System.Windows.Forms.GroupBox grpS2;
        private System.Windows.Forms.Button btnS2F33;
        private System.Windows.Forms.Button btnS2F31;
        private System.Windows.Forms.Button btnS2F29;
        private System.Windows.Forms.Button btnS2F23;
        private System.Windows.Forms.Button btnS2F15;
        private System.Windows.Forms.Button btnS2F13;
        private System.Windows.Forms.Button btnS2F35;
        private System.Windows.Forms.Button btnS2F41;
        private System.Windows.Forms.Button btnS2F37;
        private System.Windows.Forms.Button btnS2F49;
        private System.Windows.Forms.Button btnS2F47;
        private System.Windows.Forms.Button btnS2F45;
        private System.Windows.Forms.Button btnS2F43;
        private System.Windows.Forms.GroupBox grpS3;
        private System.Windows.Forms.Button btnS3F27;
        private System.Windows.Forms.Button btnS3F25;
        private System.Windows.Forms.Button btnS3F23;
        private System.Windows.Forms.Button btnS3F17;
        private System.Windows.Forms.GroupBox grpS5;
        private System.Windows.Forms.Button btnS5F5;
        private System.Windows.Forms.Button btnS5F3;
        private System.Windows.Forms.Button btnS5F1;
        private System.Windows.Forms.GroupBox grpS6;
        private System.Windows.Forms.Button btnS6F23;
        private System.Windows.Forms.Button btnS6F19;
        private System.Windows.Forms.Button btnS6F15;
        private System.Windows.Forms.Button btnS6F11;
        private System.Windows.Forms.Button btnS6F1;
        private System.Windows.Forms.GroupBox grpS7;
        private System.Windows.Forms.Button btnS7F27;
        private System.Windows.Forms.Button btnS7F29;
        private System.Windows.Forms.Button btnS7F25;
        private System.Windows.Forms.Button btnS7F23;
        private System.Windows.Forms.Button btnS7F19;
        private System.Windows.Forms.Button btnS7F17;
        private System.Windows.Forms.Button btnS7F5;
        private System.Windows.Forms.Button btnS7F3;
        private System.Windows.Forms.Button btnS7F1;
        private System.Windows.Forms.GroupBox grpS10;
        private System.Windows.Forms.Button btnS10F5;
        private System.Windows.Forms.Button btnS10F3;
        private System.Windows.Forms.Button btnS10F1;
        private System.Windows.Forms.GroupBox grpS14;
        private System.Windows.Forms.Button btnS14F11;
        private System.Windows.Forms.Button btnS14F9;
        private System.Windows.Forms.GroupBox grpS15;
        private System.Windows.Forms.Button btnS15F17;
        private System.Windows.Forms.Button btnS15F13;
        private System.Windows.Forms.Button btnS15F9;
        private System.Windows.Forms.Button btnS15F7;
        private System.Windows.Forms.Button btnS15F5;
        private System.Windows.Forms.Button btnS15F3;
        private System.Windows.Forms.GroupBox grpS16;
        private System.Windows.Forms.Button btnS16F27;
        private System.Windows.Forms.Button btnS16F21;
        private System.Windows.Forms.Button btnS16F19;
        private System.Windows.Forms.Button btnS16F17;
        private System.Windows.Forms.Button btnS16F15;
        private System.Windows.Forms.Button btnS16F11;
        private System.Windows.Forms.Button btnS16F5;
        private System.Windows.Forms.Button button1;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Button button2;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Button button3;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Timer timer1;
        private System.Windows.Forms.ToolStripMenuItem menuHSMSState;
    }
}
