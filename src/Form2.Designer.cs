namespace Lorbetra
{
    partial class Form2
    {
        private System.ComponentModel.IContainer components = null;

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form2));
            pictureBox1 = new System.Windows.Forms.PictureBox();
            finishBtn = new Lorbetra.Components.CustomButton();
            playPauseBtn = new Lorbetra.Components.CustomButton();
            micIcon = new System.Windows.Forms.PictureBox();
            speakerIcon = new System.Windows.Forms.PictureBox();
            micVerticalBar = new Lorbetra.Components.CustomAudioBar();
            speakerVerticalBar = new Lorbetra.Components.CustomAudioBar();
            ((System.ComponentModel.ISupportInitialize)pictureBox1).BeginInit();
            ((System.ComponentModel.ISupportInitialize)micIcon).BeginInit();
            ((System.ComponentModel.ISupportInitialize)speakerIcon).BeginInit();
            SuspendLayout();
            // 
            // pictureBox1
            // 
            pictureBox1.BackColor = System.Drawing.Color.Transparent;
            pictureBox1.Image = (System.Drawing.Image)resources.GetObject("pictureBox1.Image");
            pictureBox1.Location = new System.Drawing.Point(105, 20);
            pictureBox1.Margin = new System.Windows.Forms.Padding(12, 6, 6, 6);
            pictureBox1.Name = "pictureBox1";
            pictureBox1.Padding = new System.Windows.Forms.Padding(12, 0, 0, 0);
            pictureBox1.Size = new System.Drawing.Size(43, 23);
            pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            pictureBox1.TabIndex = 0;
            pictureBox1.TabStop = false;
            pictureBox1.Click += pictureBox1_Click;
            // 
            // finishBtn
            // 
            finishBtn.BackColor = System.Drawing.Color.FromArgb(137, 208, 241);
            finishBtn.BackgroundColor = System.Drawing.Color.FromArgb(137, 208, 241);
            finishBtn.BorderRadius = 16;
            finishBtn.Disabled = false;
            finishBtn.FlatAppearance.BorderSize = 0;
            finishBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            finishBtn.Font = new System.Drawing.Font("Roboto SemiBold", 8F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, 0);
            finishBtn.ForeColor = System.Drawing.Color.White;
            finishBtn.Location = new System.Drawing.Point(260, 16);
            finishBtn.Name = "finishBtn";
            finishBtn.Size = new System.Drawing.Size(82, 32);
            finishBtn.TabIndex = 3;
            finishBtn.Text = "Finish";
            finishBtn.UseVisualStyleBackColor = false;
            finishBtn.Click += finishBtn_Click;
            // 
            // playPauseBtn
            // 
            playPauseBtn.BackColor = System.Drawing.Color.Transparent;
            playPauseBtn.BackgroundColor = System.Drawing.Color.Transparent;
            playPauseBtn.BorderColor = System.Drawing.Color.White;
            playPauseBtn.BorderRadius = 16;
            playPauseBtn.BorderSize = 1;
            playPauseBtn.Disabled = false;
            playPauseBtn.FlatAppearance.BorderSize = 0;
            playPauseBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            playPauseBtn.Font = new System.Drawing.Font("Roboto SemiBold", 8F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, 0);
            playPauseBtn.ForeColor = System.Drawing.Color.White;
            playPauseBtn.Location = new System.Drawing.Point(171, 16);
            playPauseBtn.Name = "playPauseBtn";
            playPauseBtn.Size = new System.Drawing.Size(82, 32);
            playPauseBtn.TabIndex = 4;
            playPauseBtn.Text = "Pause";
            playPauseBtn.UseVisualStyleBackColor = false;
            playPauseBtn.Click += playPauseBtn_Click;
            // 
            // micIcon
            // 
            micIcon.BackColor = System.Drawing.Color.Transparent;
            micIcon.Image = Properties.Resources.ic_mic_white;
            micIcon.Location = new System.Drawing.Point(18, 28);
            micIcon.Name = "micIcon";
            micIcon.Size = new System.Drawing.Size(16, 16);
            micIcon.TabIndex = 7;
            micIcon.TabStop = false;
            // 
            // speakerIcon
            // 
            speakerIcon.BackColor = System.Drawing.Color.Transparent;
            speakerIcon.Image = Properties.Resources.ic_speak_white;
            speakerIcon.Location = new System.Drawing.Point(58, 28);
            speakerIcon.Name = "speakerIcon";
            speakerIcon.Size = new System.Drawing.Size(16, 16);
            speakerIcon.TabIndex = 8;
            speakerIcon.TabStop = false;
            // 
            // micVerticalBar
            // 
            micVerticalBar.BackColor = System.Drawing.Color.Transparent;
            micVerticalBar.BarColor = System.Drawing.Color.White;
            micVerticalBar.BottomColor = System.Drawing.Color.FromArgb(137, 208, 241);
            micVerticalBar.CornerRadius = 1;
            micVerticalBar.Level = 1F;
            micVerticalBar.Location = new System.Drawing.Point(37, 18);
            micVerticalBar.Name = "micVerticalBar";
            micVerticalBar.Size = new System.Drawing.Size(10, 25);
            micVerticalBar.TabIndex = 9;
            micVerticalBar.Text = "customAudioBar1";
            micVerticalBar.TopColor = System.Drawing.Color.White;
            // 
            // speakerVerticalBar
            // 
            speakerVerticalBar.BackColor = System.Drawing.Color.Transparent;
            speakerVerticalBar.BarColor = System.Drawing.Color.White;
            speakerVerticalBar.BottomColor = System.Drawing.Color.FromArgb(137, 208, 241);
            speakerVerticalBar.CornerRadius = 1;
            speakerVerticalBar.Level = 1F;
            speakerVerticalBar.Location = new System.Drawing.Point(77, 18);
            speakerVerticalBar.Name = "speakerVerticalBar";
            speakerVerticalBar.Size = new System.Drawing.Size(10, 25);
            speakerVerticalBar.TabIndex = 10;
            speakerVerticalBar.Text = "speakerVerticalBar";
            speakerVerticalBar.TopColor = System.Drawing.Color.White;
            // 
            // Form2
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(120F, 120F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            BackColor = System.Drawing.Color.FromArgb(33, 30, 41);
            ClientSize = new System.Drawing.Size(357, 66);
            Controls.Add(speakerVerticalBar);
            Controls.Add(micVerticalBar);
            Controls.Add(speakerIcon);
            Controls.Add(micIcon);
            Controls.Add(playPauseBtn);
            Controls.Add(finishBtn);
            Controls.Add(pictureBox1);
            Cursor = System.Windows.Forms.Cursors.Hand;
            ForeColor = System.Drawing.Color.Transparent;
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            Location = new System.Drawing.Point(19, 19);
            Margin = new System.Windows.Forms.Padding(6);
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "Form2";
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            Text = "Form2";
            TopMost = true;
            Load += Form2_Load;
            ((System.ComponentModel.ISupportInitialize)pictureBox1).EndInit();
            ((System.ComponentModel.ISupportInitialize)micIcon).EndInit();
            ((System.ComponentModel.ISupportInitialize)speakerIcon).EndInit();
            ResumeLayout(false);
        }

        private System.Windows.Forms.PictureBox pictureBox1;
        private Lorbetra.Components.CustomButton finishBtn;
        private Lorbetra.Components.CustomButton playPauseBtn;
        private System.Windows.Forms.PictureBox micIcon;
        private System.Windows.Forms.PictureBox speakerIcon;
        private Lorbetra.Components.CustomAudioBar micVerticalBar;
        private Lorbetra.Components.CustomAudioBar speakerVerticalBar;
    }
}
