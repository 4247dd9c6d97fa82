// Stand-in for the VisioForge MediaPlayer control (VisioForge.Controls.WinForms.MediaPlayer).
// A plain renderer: it keeps the settings and the file list it is given, shows the name of the file it
// was asked to play, and plays nothing. It has nothing to unlock: SetLicenseKey neither checks nor keeps a key.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using VisioForge.Types;

namespace VisioForge.Controls.WinForms
{
    public class MediaPlayer : Panel
    {
        private string _state = "Stopped";

        /// <summary>
        /// Nothing in this stub raises OnStop, not even Stop(); the VisioForge control raises it
        /// when playback ends.
        /// </summary>
        public event EventHandler<StopEventArgs> OnStop;

        public List<string> FilenamesOrURL { get; set; } = new List<string>();

        public void SetLicenseKey(string key, string username, string email)
        {
        }

        /// <summary>
        /// Play, Pause, Resume and Stop only set the state word that OnPaint shows and then
        /// repaint; no file is opened or decoded, unlike the VisioForge control, which starts
        /// playback of FilenamesOrURL.
        /// </summary>
        public void Play()
        {
            _state = "Playing";
            Invalidate();
        }

        public void Pause()
        {
            _state = "Paused";
            Invalidate();
        }

        public void Resume()
        {
            _state = "Playing";
            Invalidate();
        }

        public void Stop()
        {
            _state = "Stopped";
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            string name = FilenamesOrURL != null && FilenamesOrURL.Count > 0 ? Path.GetFileName(FilenamesOrURL[0]) : "";
            TextRenderer.DrawText(e.Graphics, name + " (" + _state + ")", Font, ClientRectangle, Color.White,
                TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
        }

        /// <summary>
        /// These settings are only stored and never read by Play or OnPaint, so they change nothing
        /// here, while the VisioForge control applies them to playback.
        /// </summary>
        public AFMotionDetectorType AForge_Motion_Detection_DetectorType { get; set; }
        public int AForge_Motion_Detection_DifferenceThreshold { get; set; }
        public bool AForge_Motion_Detection_Enabled { get; set; }
        public int AForge_Motion_Detection_GridHeight { get; set; }
        public int AForge_Motion_Detection_GridWidth { get; set; }
        public Color AForge_Motion_Detection_HighlightColor { get; set; }
        public bool AForge_Motion_Detection_HighlightMotionGrid { get; set; }
        public bool AForge_Motion_Detection_HighlightMotionRegions { get; set; }
        public bool AForge_Motion_Detection_KeepObjectsEdges { get; set; }
        public int AForge_Motion_Detection_MinObjectsHeight { get; set; }
        public int AForge_Motion_Detection_MinObjectsWidth { get; set; }
        public float AForge_Motion_Detection_MotionAmountToHighlight { get; set; }
        public AFMotionProcessorType AForge_Motion_Detection_ProcessorType { get; set; }
        public bool AForge_Motion_Detection_SuppressNoise { get; set; }
        public bool Audio_Effects_Enabled { get; set; }
        public bool Audio_Enhancer_Enabled { get; set; }
        public string Audio_Output_Device { get; set; }
        public string Audio_OutputDevice { get; set; }
        public bool Audio_PlayAudio { get; set; }
        public bool Audio_Sample_Grabber_Enabled { get; set; }
        public bool Audio_VUMeter_Enabled { get; set; }
        public bool Audio_VUMeter_Pro_Enabled { get; set; }
        public int Audio_VUMeter_Pro_Volume { get; set; }
        public bool Barcode_Reader_Enabled { get; set; }
        public VFBarcodeType Barcode_Reader_Type { get; set; }
        public VFChromaColor ChromaKey_Color { get; set; }
        public int ChromaKey_ContrastHigh { get; set; }
        public int ChromaKey_ContrastLow { get; set; }
        public bool ChromaKey_Enabled { get; set; }
        public string ChromaKey_ImageFilename { get; set; }
        public string Custom_Audio_Decoder { get; set; }
        public string Custom_Splitter { get; set; }
        public string Custom_Video_Decoder { get; set; }
        public bool Debug_DeepCleanUp { get; set; }
        public string Debug_Dir { get; set; }
        public bool Debug_Mode { get; set; }
        public string Encryption_LicenseKey { get; set; }
        public string Encryption_Password { get; set; }
        public bool Frame_Save_Resize { get; set; }
        public int Frame_Save_Resize_Height { get; set; }
        public int Frame_Save_Resize_Width { get; set; }
        public double Frame_Save_ZoomRatio { get; set; }
        public bool Info_UseLibMediaInfo { get; set; }
        public bool Loop { get; set; }
        public bool MaximalSpeedPlayback { get; set; }
        public bool MotionDetection_Compare_Blue { get; set; }
        public bool MotionDetection_Compare_Green { get; set; }
        public bool MotionDetection_Compare_Greyscale { get; set; }
        public bool MotionDetection_Compare_Red { get; set; }
        public bool MotionDetection_DropFrames_Enabled { get; set; }
        public int MotionDetection_DropFrames_Threshold { get; set; }
        public bool MotionDetection_Enabled { get; set; }
        public int MotionDetection_FrameInterval { get; set; }
        public VFMotionCHLColor MotionDetection_Highlight_Color { get; set; }
        public bool MotionDetection_Highlight_Enabled { get; set; }
        public int MotionDetection_Highlight_Threshold { get; set; }
        public int MotionDetection_Matrix_Height { get; set; }
        public int MotionDetection_Matrix_Width { get; set; }
        public bool MultiScreen_Enabled { get; set; }
        public int ReversePlayback_CacheSize { get; set; }
        public bool ReversePlayback_Enabled { get; set; }
        public bool Selection_Active { get; set; }
        public int Selection_Start { get; set; }
        public int Selection_Stop { get; set; }
        public string Source_Custom_CLSID { get; set; }
        public VFMediaPlayerSource Source_Mode { get; set; }
        public Stream Source_Stream { get; set; }
        public bool Source_Stream_AudioPresent { get; set; }
        public long Source_Stream_Size { get; set; }
        public bool Source_Stream_VideoPresent { get; set; }
        public bool Video_Effects_Enabled { get; set; }
        public VFVideoRenderer Video_Renderer { get; set; }
        public bool Video_Renderer_Aspect_Ratio_Override { get; set; }
        public int Video_Renderer_Aspect_Ratio_X { get; set; }
        public int Video_Renderer_Aspect_Ratio_Y { get; set; }
        public Color Video_Renderer_BackgroundColor { get; set; }
        public string Video_Renderer_Deinterlace_Mode { get; set; }
        public bool Video_Renderer_Deinterlace_UseDefault { get; set; }
        public bool Video_Renderer_Flip_Horizontal { get; set; }
        public bool Video_Renderer_Flip_Vertical { get; set; }
        public int Video_Renderer_RotationAngle { get; set; }
        public bool Video_Renderer_Stretch { get; set; }
        public int Video_Renderer_Zoom_Ratio { get; set; }
        public int Video_Renderer_Zoom_ShiftX { get; set; }
        public int Video_Renderer_Zoom_ShiftY { get; set; }
        public bool Video_Sample_Grabber_UseForVideoEffects { get; set; }
        public int Video_Stream_Index { get; set; }
    }
}
