namespace com.PrineRex.WolfPlayerPC
{
    partial class PlayerForm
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
        /// Required method for Designer support.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PlayerForm));
            this.mediaPlayer1 = new VisioForge.Controls.WinForms.MediaPlayer();
            this.menuStrip1 = new System.Windows.Forms.MenuStrip();
            this.stopToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.deleteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.timerStart = new System.Windows.Forms.Timer(this.components);
            this.mediaPlayer1.SuspendLayout();
            this.menuStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // mediaPlayer1
            // 
            this.mediaPlayer1.AForge_Motion_Detection_DetectorType = default(VisioForge.Types.AFMotionDetectorType);
            this.mediaPlayer1.AForge_Motion_Detection_DifferenceThreshold = 0;
            this.mediaPlayer1.AForge_Motion_Detection_Enabled = false;
            this.mediaPlayer1.AForge_Motion_Detection_GridHeight = 0;
            this.mediaPlayer1.AForge_Motion_Detection_GridWidth = 0;
            this.mediaPlayer1.AForge_Motion_Detection_HighlightColor = System.Drawing.Color.Empty;
            this.mediaPlayer1.AForge_Motion_Detection_HighlightMotionGrid = false;
            this.mediaPlayer1.AForge_Motion_Detection_HighlightMotionRegions = false;
            this.mediaPlayer1.AForge_Motion_Detection_KeepObjectsEdges = false;
            this.mediaPlayer1.AForge_Motion_Detection_MinObjectsHeight = 0;
            this.mediaPlayer1.AForge_Motion_Detection_MinObjectsWidth = 0;
            this.mediaPlayer1.AForge_Motion_Detection_MotionAmountToHighlight = 0F;
            this.mediaPlayer1.AForge_Motion_Detection_ProcessorType = default(VisioForge.Types.AFMotionProcessorType);
            this.mediaPlayer1.AForge_Motion_Detection_SuppressNoise = false;
            this.mediaPlayer1.Audio_Effects_Enabled = false;
            this.mediaPlayer1.Audio_Enhancer_Enabled = false;
            this.mediaPlayer1.Audio_Output_Device = "";
            this.mediaPlayer1.Audio_OutputDevice = "";
            this.mediaPlayer1.Audio_PlayAudio = true;
            this.mediaPlayer1.Audio_Sample_Grabber_Enabled = false;
            this.mediaPlayer1.Audio_VUMeter_Enabled = false;
            this.mediaPlayer1.Audio_VUMeter_Pro_Enabled = false;
            this.mediaPlayer1.Audio_VUMeter_Pro_Volume = 0;
            this.mediaPlayer1.BackColor = System.Drawing.Color.Black;
            this.mediaPlayer1.Barcode_Reader_Enabled = false;
            this.mediaPlayer1.Barcode_Reader_Type = default(VisioForge.Types.VFBarcodeType);
            this.mediaPlayer1.ChromaKey_Color = VisioForge.Types.VFChromaColor.Green;
            this.mediaPlayer1.ChromaKey_ContrastHigh = 70;
            this.mediaPlayer1.ChromaKey_ContrastLow = 110;
            this.mediaPlayer1.ChromaKey_Enabled = false;
            this.mediaPlayer1.ChromaKey_ImageFilename = null;
            this.mediaPlayer1.Controls.Add(this.menuStrip1);
            this.mediaPlayer1.Custom_Audio_Decoder = null;
            this.mediaPlayer1.Custom_Splitter = null;
            this.mediaPlayer1.Custom_Video_Decoder = null;
            this.mediaPlayer1.Debug_DeepCleanUp = false;
            this.mediaPlayer1.Debug_Dir = null;
            this.mediaPlayer1.Debug_Mode = false;
            this.mediaPlayer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mediaPlayer1.Encryption_LicenseKey = null;
            this.mediaPlayer1.Encryption_Password = null;
            this.mediaPlayer1.FilenamesOrURL = ((System.Collections.Generic.List<string>)(resources.GetObject("mediaPlayer1.FilenamesOrURL")));
            this.mediaPlayer1.Frame_Save_Resize = false;
            this.mediaPlayer1.Frame_Save_Resize_Height = 0;
            this.mediaPlayer1.Frame_Save_Resize_Width = 0;
            this.mediaPlayer1.Frame_Save_ZoomRatio = 0D;
            this.mediaPlayer1.Info_UseLibMediaInfo = false;
            this.mediaPlayer1.Location = new System.Drawing.Point(0, 0);
            this.mediaPlayer1.Loop = false;
            this.mediaPlayer1.MaximalSpeedPlayback = false;
            this.mediaPlayer1.MotionDetection_Compare_Blue = false;
            this.mediaPlayer1.MotionDetection_Compare_Green = false;
            this.mediaPlayer1.MotionDetection_Compare_Greyscale = false;
            this.mediaPlayer1.MotionDetection_Compare_Red = false;
            this.mediaPlayer1.MotionDetection_DropFrames_Enabled = false;
            this.mediaPlayer1.MotionDetection_DropFrames_Threshold = 0;
            this.mediaPlayer1.MotionDetection_Enabled = false;
            this.mediaPlayer1.MotionDetection_FrameInterval = 0;
            this.mediaPlayer1.MotionDetection_Highlight_Color = default(VisioForge.Types.VFMotionCHLColor);
            this.mediaPlayer1.MotionDetection_Highlight_Enabled = false;
            this.mediaPlayer1.MotionDetection_Highlight_Threshold = 0;
            this.mediaPlayer1.MotionDetection_Matrix_Height = 0;
            this.mediaPlayer1.MotionDetection_Matrix_Width = 0;
            this.mediaPlayer1.MultiScreen_Enabled = false;
            this.mediaPlayer1.Name = "mediaPlayer1";
            this.mediaPlayer1.ReversePlayback_CacheSize = 0;
            this.mediaPlayer1.ReversePlayback_Enabled = false;
            this.mediaPlayer1.Selection_Active = false;
            this.mediaPlayer1.Selection_Start = 0;
            this.mediaPlayer1.Selection_Stop = 0;
            this.mediaPlayer1.Size = new System.Drawing.Size(812, 627);
            this.mediaPlayer1.Source_Custom_CLSID = null;
            this.mediaPlayer1.Source_Mode = default(VisioForge.Types.VFMediaPlayerSource);
            this.mediaPlayer1.Source_Stream = null;
            this.mediaPlayer1.Source_Stream_AudioPresent = true;
            this.mediaPlayer1.Source_Stream_Size = ((long)(0));
            this.mediaPlayer1.Source_Stream_VideoPresent = true;
            this.mediaPlayer1.TabIndex = 0;
            this.mediaPlayer1.Video_Effects_Enabled = false;
            this.mediaPlayer1.Video_Renderer = default(VisioForge.Types.VFVideoRenderer);
            this.mediaPlayer1.Video_Renderer_Aspect_Ratio_Override = false;
            this.mediaPlayer1.Video_Renderer_Aspect_Ratio_X = 16;
            this.mediaPlayer1.Video_Renderer_Aspect_Ratio_Y = 9;
            this.mediaPlayer1.Video_Renderer_BackgroundColor = System.Drawing.Color.Empty;
            this.mediaPlayer1.Video_Renderer_Deinterlace_Mode = "";
            this.mediaPlayer1.Video_Renderer_Deinterlace_UseDefault = false;
            this.mediaPlayer1.Video_Renderer_Flip_Horizontal = false;
            this.mediaPlayer1.Video_Renderer_Flip_Vertical = false;
            this.mediaPlayer1.Video_Renderer_RotationAngle = 0;
            this.mediaPlayer1.Video_Renderer_Stretch = false;
            this.mediaPlayer1.Video_Renderer_Zoom_Ratio = 0;
            this.mediaPlayer1.Video_Renderer_Zoom_ShiftX = 0;
            this.mediaPlayer1.Video_Renderer_Zoom_ShiftY = 0;
            this.mediaPlayer1.Video_Sample_Grabber_UseForVideoEffects = true;
            this.mediaPlayer1.Video_Stream_Index = 0;
            this.mediaPlayer1.OnStop += new System.EventHandler<VisioForge.Types.StopEventArgs>(this.mediaPlayer1_OnStop);
            // 
            // menuStrip1
            // 
            this.menuStrip1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.menuStrip1.ImageScalingSize = new System.Drawing.Size(48, 48);
            this.menuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.stopToolStripMenuItem,
            this.deleteToolStripMenuItem});
            this.menuStrip1.Location = new System.Drawing.Point(0, 571);
            this.menuStrip1.Name = "menuStrip1";
            this.menuStrip1.Size = new System.Drawing.Size(812, 56);
            this.menuStrip1.TabIndex = 0;
            this.menuStrip1.Text = "menuStrip1";
            // 
            // stopToolStripMenuItem
            // 
            this.stopToolStripMenuItem.Image = global::WolfPlayerPC.Properties.Resources.Stop;
            this.stopToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.FromArgb(((int)(((byte)(149)))), ((int)(((byte)(149)))), ((int)(((byte)(149)))));
            this.stopToolStripMenuItem.Name = "stopToolStripMenuItem";
            this.stopToolStripMenuItem.Size = new System.Drawing.Size(100, 52);
            this.stopToolStripMenuItem.Text = "Stop";
            this.stopToolStripMenuItem.Click += new System.EventHandler(this.stopToolStripMenuItem_Click);
            // 
            // deleteToolStripMenuItem
            // 
            this.deleteToolStripMenuItem.Image = global::WolfPlayerPC.Properties.Resources.trash;
            this.deleteToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.FromArgb(((int)(((byte)(149)))), ((int)(((byte)(149)))), ((int)(((byte)(149)))));
            this.deleteToolStripMenuItem.Name = "deleteToolStripMenuItem";
            this.deleteToolStripMenuItem.Size = new System.Drawing.Size(113, 52);
            this.deleteToolStripMenuItem.Text = "Delete";
            this.deleteToolStripMenuItem.Click += new System.EventHandler(this.deleteToolStripMenuItem_Click);
            // 
            // timerStart
            // 
            this.timerStart.Tick += new System.EventHandler(this.timerStart_Tick);
            // 
            // PlayerForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(812, 627);
            this.Controls.Add(this.mediaPlayer1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MainMenuStrip = this.menuStrip1;
            this.MinimizeBox = false;
            this.Name = "PlayerForm";
            this.Text = "Wolf Player";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.PlayerForm_FormClosing);
            this.mediaPlayer1.ResumeLayout(false);
            this.mediaPlayer1.PerformLayout();
            this.menuStrip1.ResumeLayout(false);
            this.menuStrip1.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private VisioForge.Controls.WinForms.MediaPlayer mediaPlayer1;
        private System.Windows.Forms.Timer timerStart;
        private System.Windows.Forms.MenuStrip menuStrip1;
        private System.Windows.Forms.ToolStripMenuItem stopToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem deleteToolStripMenuItem;
    }
}
