namespace Gravity
{
    partial class GravityProgram
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.controlPanel = new System.Windows.Forms.Panel();
            this.groupBox4 = new System.Windows.Forms.GroupBox();
            this.CreateFileTextBox = new System.Windows.Forms.TextBox();
            this.CreationTypeComboBox = new System.Windows.Forms.ComboBox();
            this.label7 = new System.Windows.Forms.Label();
            this.CreateButton = new System.Windows.Forms.Button();
            this.ParticlesToCreateTextBox = new System.Windows.Forms.TextBox();
            this.label6 = new System.Windows.Forms.Label();
            this.CreateFromFileButton = new System.Windows.Forms.Button();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.PauseButton = new System.Windows.Forms.Button();
            this.SimulSpeedTrackBar = new System.Windows.Forms.TrackBar();
            this.label3 = new System.Windows.Forms.Label();
            this.TracesLengthTextBox = new System.Windows.Forms.TextBox();
            this.label5 = new System.Windows.Forms.Label();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.FollowPartileButton = new System.Windows.Forms.Button();
            this.FollowedParticleTextBox = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.ResetCameraButton = new System.Windows.Forms.Button();
            this.autoCenterCheckBox = new System.Windows.Forms.CheckBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.label4 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.particlesLabel = new System.Windows.Forms.Label();
            this.stepsLabel = new System.Windows.Forms.Label();
            this.PicturePanel = new System.Windows.Forms.Panel();
            this.openFileDialog = new System.Windows.Forms.OpenFileDialog();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.controlPanel.SuspendLayout();
            this.groupBox4.SuspendLayout();
            this.groupBox3.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.SimulSpeedTrackBar)).BeginInit();
            this.groupBox2.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.PicturePanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // pictureBox1
            // 
            this.pictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.pictureBox1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pictureBox1.Location = new System.Drawing.Point(0, 0);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(1022, 681);
            this.pictureBox1.TabIndex = 0;
            this.pictureBox1.TabStop = false;
            this.pictureBox1.MouseMove += new System.Windows.Forms.MouseEventHandler(this.pictureBox1_MouseMove);
            this.pictureBox1.MouseDown += new System.Windows.Forms.MouseEventHandler(this.pictureBox1_MouseDown);
            // 
            // timer1
            // 
            this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
            // 
            // controlPanel
            // 
            this.controlPanel.Controls.Add(this.groupBox4);
            this.controlPanel.Controls.Add(this.groupBox3);
            this.controlPanel.Controls.Add(this.groupBox2);
            this.controlPanel.Controls.Add(this.groupBox1);
            this.controlPanel.Dock = System.Windows.Forms.DockStyle.Left;
            this.controlPanel.Location = new System.Drawing.Point(0, 0);
            this.controlPanel.Name = "controlPanel";
            this.controlPanel.Size = new System.Drawing.Size(200, 681);
            this.controlPanel.TabIndex = 1;
            // 
            // groupBox4
            // 
            this.groupBox4.Controls.Add(this.CreateFileTextBox);
            this.groupBox4.Controls.Add(this.CreationTypeComboBox);
            this.groupBox4.Controls.Add(this.label7);
            this.groupBox4.Controls.Add(this.CreateButton);
            this.groupBox4.Controls.Add(this.ParticlesToCreateTextBox);
            this.groupBox4.Controls.Add(this.label6);
            this.groupBox4.Controls.Add(this.CreateFromFileButton);
            this.groupBox4.Location = new System.Drawing.Point(3, 388);
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.Size = new System.Drawing.Size(191, 172);
            this.groupBox4.TabIndex = 9;
            this.groupBox4.TabStop = false;
            this.groupBox4.Text = "Create new:";
            // 
            // CreateFileTextBox
            // 
            this.CreateFileTextBox.Location = new System.Drawing.Point(9, 19);
            this.CreateFileTextBox.Name = "CreateFileTextBox";
            this.CreateFileTextBox.Size = new System.Drawing.Size(174, 20);
            this.CreateFileTextBox.TabIndex = 12;
            this.CreateFileTextBox.Click += new System.EventHandler(this.CreateFileTextBox_Click);
            // 
            // CreationTypeComboBox
            // 
            this.CreationTypeComboBox.FormattingEnabled = true;
            this.CreationTypeComboBox.Items.AddRange(new object[] {
            "Central",
            "Two centres",
            "Distributed",
            "Stationary"});
            this.CreationTypeComboBox.Location = new System.Drawing.Point(95, 110);
            this.CreationTypeComboBox.Name = "CreationTypeComboBox";
            this.CreationTypeComboBox.Size = new System.Drawing.Size(92, 21);
            this.CreationTypeComboBox.TabIndex = 12;
            this.CreationTypeComboBox.Text = "Distributed";
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(7, 113);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(72, 13);
            this.label7.TabIndex = 9;
            this.label7.Text = "Creation type:";
            // 
            // CreateButton
            // 
            this.CreateButton.Location = new System.Drawing.Point(10, 139);
            this.CreateButton.Name = "CreateButton";
            this.CreateButton.Size = new System.Drawing.Size(115, 23);
            this.CreateButton.TabIndex = 8;
            this.CreateButton.Text = "Create";
            this.CreateButton.UseVisualStyleBackColor = true;
            this.CreateButton.Click += new System.EventHandler(this.CreateButton_Click);
            // 
            // ParticlesToCreateTextBox
            // 
            this.ParticlesToCreateTextBox.Location = new System.Drawing.Point(95, 80);
            this.ParticlesToCreateTextBox.Name = "ParticlesToCreateTextBox";
            this.ParticlesToCreateTextBox.Size = new System.Drawing.Size(92, 20);
            this.ParticlesToCreateTextBox.TabIndex = 7;
            this.ParticlesToCreateTextBox.Text = "10";
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(7, 83);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(50, 13);
            this.label6.TabIndex = 6;
            this.label6.Text = "Particles:";
            // 
            // CreateFromFileButton
            // 
            this.CreateFromFileButton.Location = new System.Drawing.Point(9, 45);
            this.CreateFromFileButton.Name = "CreateFromFileButton";
            this.CreateFromFileButton.Size = new System.Drawing.Size(115, 23);
            this.CreateFromFileButton.TabIndex = 5;
            this.CreateFromFileButton.Text = "Create from file";
            this.CreateFromFileButton.UseVisualStyleBackColor = true;
            this.CreateFromFileButton.Click += new System.EventHandler(this.CreateFromFileButton_Click);
            // 
            // groupBox3
            // 
            this.groupBox3.Controls.Add(this.PauseButton);
            this.groupBox3.Controls.Add(this.SimulSpeedTrackBar);
            this.groupBox3.Controls.Add(this.label3);
            this.groupBox3.Controls.Add(this.TracesLengthTextBox);
            this.groupBox3.Controls.Add(this.label5);
            this.groupBox3.Location = new System.Drawing.Point(3, 228);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new System.Drawing.Size(191, 154);
            this.groupBox3.TabIndex = 7;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = "Simulation options";
            // 
            // PauseButton
            // 
            this.PauseButton.Location = new System.Drawing.Point(6, 125);
            this.PauseButton.Name = "PauseButton";
            this.PauseButton.Size = new System.Drawing.Size(115, 23);
            this.PauseButton.TabIndex = 9;
            this.PauseButton.Text = "Pause / Resume";
            this.PauseButton.UseVisualStyleBackColor = true;
            this.PauseButton.Click += new System.EventHandler(this.PauseButton_Click);
            // 
            // SimulSpeedTrackBar
            // 
            this.SimulSpeedTrackBar.Location = new System.Drawing.Point(10, 74);
            this.SimulSpeedTrackBar.Name = "SimulSpeedTrackBar";
            this.SimulSpeedTrackBar.Size = new System.Drawing.Size(173, 45);
            this.SimulSpeedTrackBar.TabIndex = 11;
            this.SimulSpeedTrackBar.Value = 5;
            this.SimulSpeedTrackBar.ValueChanged += new System.EventHandler(this.SimulSpeedTrackBar_ValueChanged);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(7, 47);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(90, 13);
            this.label3.TabIndex = 10;
            this.label3.Text = "Simulation speed:";
            // 
            // TracesLengthTextBox
            // 
            this.TracesLengthTextBox.Location = new System.Drawing.Point(91, 18);
            this.TracesLengthTextBox.Name = "TracesLengthTextBox";
            this.TracesLengthTextBox.Size = new System.Drawing.Size(92, 20);
            this.TracesLengthTextBox.TabIndex = 9;
            this.TracesLengthTextBox.Text = "50";
            this.TracesLengthTextBox.TextChanged += new System.EventHandler(this.TracesLengthTextBox_TextChanged);
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(6, 21);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(75, 13);
            this.label5.TabIndex = 0;
            this.label5.Text = "Traces length:";
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.FollowPartileButton);
            this.groupBox2.Controls.Add(this.FollowedParticleTextBox);
            this.groupBox2.Controls.Add(this.label2);
            this.groupBox2.Controls.Add(this.ResetCameraButton);
            this.groupBox2.Controls.Add(this.autoCenterCheckBox);
            this.groupBox2.Location = new System.Drawing.Point(3, 93);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(191, 129);
            this.groupBox2.TabIndex = 7;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "Camera options";
            // 
            // FollowPartileButton
            // 
            this.FollowPartileButton.Location = new System.Drawing.Point(7, 100);
            this.FollowPartileButton.Name = "FollowPartileButton";
            this.FollowPartileButton.Size = new System.Drawing.Size(115, 23);
            this.FollowPartileButton.TabIndex = 8;
            this.FollowPartileButton.Text = "Folow particle";
            this.FollowPartileButton.UseVisualStyleBackColor = true;
            this.FollowPartileButton.Click += new System.EventHandler(this.FollowPartileButton_Click);
            // 
            // FollowedParticleTextBox
            // 
            this.FollowedParticleTextBox.Location = new System.Drawing.Point(91, 74);
            this.FollowedParticleTextBox.Name = "FollowedParticleTextBox";
            this.FollowedParticleTextBox.Size = new System.Drawing.Size(93, 20);
            this.FollowedParticleTextBox.TabIndex = 7;
            this.FollowedParticleTextBox.Text = "0";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(3, 77);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(83, 13);
            this.label2.TabIndex = 6;
            this.label2.Text = "Particle number:";
            // 
            // ResetCameraButton
            // 
            this.ResetCameraButton.Location = new System.Drawing.Point(10, 42);
            this.ResetCameraButton.Name = "ResetCameraButton";
            this.ResetCameraButton.Size = new System.Drawing.Size(115, 23);
            this.ResetCameraButton.TabIndex = 5;
            this.ResetCameraButton.Text = "Reset camera";
            this.ResetCameraButton.UseVisualStyleBackColor = true;
            this.ResetCameraButton.Click += new System.EventHandler(this.ResetCameraButton_Click);
            // 
            // autoCenterCheckBox
            // 
            this.autoCenterCheckBox.AutoSize = true;
            this.autoCenterCheckBox.Checked = true;
            this.autoCenterCheckBox.CheckState = System.Windows.Forms.CheckState.Checked;
            this.autoCenterCheckBox.Location = new System.Drawing.Point(6, 19);
            this.autoCenterCheckBox.Name = "autoCenterCheckBox";
            this.autoCenterCheckBox.Size = new System.Drawing.Size(119, 17);
            this.autoCenterCheckBox.TabIndex = 4;
            this.autoCenterCheckBox.Text = "Auto center camera";
            this.autoCenterCheckBox.UseVisualStyleBackColor = true;
            this.autoCenterCheckBox.CheckedChanged += new System.EventHandler(this.autoCenterCheckBox_CheckedChanged);
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.label4);
            this.groupBox1.Controls.Add(this.label1);
            this.groupBox1.Controls.Add(this.particlesLabel);
            this.groupBox1.Controls.Add(this.stepsLabel);
            this.groupBox1.Location = new System.Drawing.Point(3, 3);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(191, 84);
            this.groupBox1.TabIndex = 6;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Status";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(6, 49);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(37, 13);
            this.label4.TabIndex = 2;
            this.label4.Text = "Steps:";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(6, 25);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(50, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "Particles:";
            // 
            // particlesLabel
            // 
            this.particlesLabel.AutoSize = true;
            this.particlesLabel.Location = new System.Drawing.Point(88, 25);
            this.particlesLabel.Name = "particlesLabel";
            this.particlesLabel.Size = new System.Drawing.Size(13, 13);
            this.particlesLabel.TabIndex = 1;
            this.particlesLabel.Text = "0";
            // 
            // stepsLabel
            // 
            this.stepsLabel.AutoSize = true;
            this.stepsLabel.Location = new System.Drawing.Point(88, 49);
            this.stepsLabel.Name = "stepsLabel";
            this.stepsLabel.Size = new System.Drawing.Size(13, 13);
            this.stepsLabel.TabIndex = 3;
            this.stepsLabel.Text = "0";
            // 
            // PicturePanel
            // 
            this.PicturePanel.Controls.Add(this.pictureBox1);
            this.PicturePanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.PicturePanel.Location = new System.Drawing.Point(200, 0);
            this.PicturePanel.Name = "PicturePanel";
            this.PicturePanel.Size = new System.Drawing.Size(1022, 681);
            this.PicturePanel.TabIndex = 2;
            // 
            // openFileDialog
            // 
            this.openFileDialog.FileName = "openFileDialog1";
            this.openFileDialog.Filter = "Text file|*.txt|All files|*.*";
            this.openFileDialog.FileOk += new System.ComponentModel.CancelEventHandler(this.openFileDialog_FileOk);
            // 
            // GravityProgram
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.ClientSize = new System.Drawing.Size(1222, 681);
            this.Controls.Add(this.PicturePanel);
            this.Controls.Add(this.controlPanel);
            this.DoubleBuffered = true;
            this.Name = "GravityProgram";
            this.Text = "Form1";
            this.WindowState = System.Windows.Forms.FormWindowState.Maximized;
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.controlPanel.ResumeLayout(false);
            this.groupBox4.ResumeLayout(false);
            this.groupBox4.PerformLayout();
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.SimulSpeedTrackBar)).EndInit();
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.PicturePanel.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion

        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.Timer timer1;
        private System.Windows.Forms.Panel controlPanel;
        private System.Windows.Forms.Panel PicturePanel;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label particlesLabel;
        private System.Windows.Forms.Label stepsLabel;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.Button FollowPartileButton;
        private System.Windows.Forms.TextBox FollowedParticleTextBox;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Button ResetCameraButton;
        private System.Windows.Forms.CheckBox autoCenterCheckBox;
        private System.Windows.Forms.GroupBox groupBox3;
        private System.Windows.Forms.TextBox TracesLengthTextBox;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.GroupBox groupBox4;
        private System.Windows.Forms.Button CreateButton;
        private System.Windows.Forms.TextBox ParticlesToCreateTextBox;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Button CreateFromFileButton;
        private System.Windows.Forms.Button PauseButton;
        private System.Windows.Forms.TrackBar SimulSpeedTrackBar;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.ComboBox CreationTypeComboBox;
        private System.Windows.Forms.TextBox CreateFileTextBox;
        private System.Windows.Forms.OpenFileDialog openFileDialog;

    }
}
