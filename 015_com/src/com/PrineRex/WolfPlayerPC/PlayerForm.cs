/*
 * Plays one video file given to the constructor in a window and closes when playback stops. A
 * one-shot timer tick restores the last window bounds from the registry, checks that the file
 * exists, loads it into the media player and starts playback. Every close path (playback stop, the
 * Stop item, a missing file, an error or a finished delete) runs FormClosing, which writes the
 * bounds back under the same four registry keys. Delete pauses playback, asks twice, and only
 * removes the file after two Yes answers.
 */
using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices.ComTypes;
using System.Windows.Forms;
using com.PrineRex.Utilities;
using com.PrineRex.GarreLioUserInterface;
using VisioForge.Types;


namespace com.PrineRex.WolfPlayerPC
{
    public partial class PlayerForm : Form
    {

        private WolfErrorLog _errorlog;
        private string _playfile;
        /// <summary>
        /// Shared by the timer handler, which reads XPOS, YPOS, XSZ and YSZ, and by FormClosing,
        /// which writes them, so the window reopens where it was last closed.
        /// </summary>
        private WolfRegistry _registy = new WolfRegistry("WOLFPLAYER");

        #region constructor

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="file">the file to play</param>
        public PlayerForm(string file)
        {
            _playfile = file;

            InitializeComponent();

            mediaPlayer1.SetLicenseKey("YOUR-LICENSE-KEY", "Alex Sample", "licensee@company.example");

            this.Text = "WolfPlayer";

            string templog = DirectoryRelated.MakeTempFile("WolfPlayer.txt");
            _errorlog = new WolfErrorLog(WolfErrorLog.LogMessageLevel.Diagnostic, templog, "WolfPlayer");
            _errorlog.CleanUp();
            _errorlog.Log(WolfErrorLog.ErrorMessageLevel.Info, "Start WolfPlayer: " + file);

            // Loading and playing are deferred to the first Tick, which runs on the UI thread once
            // the message loop is running.
            timerStart.Enabled = true;

            this.Resize += new System.EventHandler(this.PlayerForm_Resize);
        }

        #endregion
        private void PlayerForm_Resize(object sender, System.EventArgs e)
        {
            // Keeps the player clear of the bottom-docked menu strip: a 812x627 client area with a
            // 56-pixel strip gives the player 812x571.
            this.mediaPlayer1.Size = new Size(ClientSize.Width, ClientSize.Height - this.menuStrip1.Height);
        }


        #region other events

        private void mediaPlayer1_OnStop(object sender, VisioForge.Types.StopEventArgs e)
        {
            // The window lives only as long as playback, so any stop event ends it.
            this.Close();
        }


        #endregion

        private void timerStart_Tick(object sender, EventArgs e)
        {
            // Disabled first so this setup runs once, even when the code below throws.
            this.timerStart.Enabled = false;

            try
            {
                // The defaults 30,30 and 660x490 apply when nothing is saved yet; a stored value
                // that does not unbox to int throws into the catch below and closes the form.
                int xpos = (int)_registy.GetRegistryItem("XPOS", 30);
                int ypos = (int)_registy.GetRegistryItem("YPOS", 30);
                int xsz = (int)_registy.GetRegistryItem("XSZ", 660);
                int ysz = (int)_registy.GetRegistryItem("YSZ", 490);
                Size = new Size(xsz, ysz);
                this.Location = new Point(xpos, ypos);
                
                // A missing file closes the window without a log entry.
                if (!System.IO.File.Exists(_playfile))
                {
                    this.Close();
                    return;
                }

                // Reset
                this.mediaPlayer1.Stop();

                // set source file
                this.mediaPlayer1.FilenamesOrURL.Clear();

                // play the video
                this.mediaPlayer1.FilenamesOrURL.Add(_playfile);
                this.mediaPlayer1.Video_Renderer = default(VFVideoRenderer);
                this.mediaPlayer1.Source_Mode = default(VFMediaPlayerSource);
                this.mediaPlayer1.Debug_Mode = false;
                // Zoom ratio 1 replaces the designer value of 0 before Play.
                this.mediaPlayer1.Video_Renderer_Zoom_Ratio = 1;
                this.mediaPlayer1.Video_Renderer_Zoom_ShiftX = 0;
                this.mediaPlayer1.Video_Renderer_Zoom_ShiftY = 0;
                this.mediaPlayer1.Size = new Size(ClientSize.Width, ClientSize.Height - this.menuStrip1.Height);
                this.mediaPlayer1.Play();
            }
            catch (Exception f)
            {
                // The error is logged before closing, and closing still saves the bounds through
                // FormClosing.
                _errorlog.Log(WolfErrorLog.ErrorMessageLevel.Error, "Fatal", f);
                this.Close();
            }
        }

        private void PlayerForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // While minimized, Bounds holds the minimized rectangle, so RestoreBounds is saved
            // instead to keep the normal position and size.
            Rectangle bounds = WindowState == FormWindowState.Minimized ? RestoreBounds : Bounds;
            _registy.WriteRegistryItem("XPOS", bounds.X);
            _registy.WriteRegistryItem("YPOS", bounds.Y);
            _registy.WriteRegistryItem("XSZ", bounds.Width);
            _registy.WriteRegistryItem("YSZ", bounds.Height);
        }

        private void stopToolStripMenuItem_Click(object sender, EventArgs e)
        {
            this.mediaPlayer1.Stop();
            Close();
        }

        private void deleteToolStripMenuItem_Click(object sender, EventArgs e)
        {
            this.mediaPlayer1.Pause();
            // Button3 (Cancel) is the default, so pressing Enter does not confirm; any answer
            // other than Yes resumes the paused video.
            if (DialogResult.Yes != MessageBox.Show("Would you like to delete this video? There is no undo. Continue?", "Delete",
                MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3))
            {
                this.mediaPlayer1.Resume();
                return; // abort
            }
            if (DialogResult.Yes != MessageBox.Show("Really sure you want to delete the video?", "Delete",
                MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3))
            {
                this.mediaPlayer1.Resume();
                return; // abort
            }

            this.mediaPlayer1.Stop();
            try
            {
                FileInfo fi = new FileInfo(_playfile);
                // Clearing attributes such as read-only first lets Delete remove the file instead
                // of throwing.
                fi.Attributes = FileAttributes.Normal;
                fi.Delete();
                VoiceOver.Play(VoiceOver.VoiceOverTypes.Erase, true);
            }
            catch
            {
                MessageBox.Show("Unable to delete video file!", "Error",
                MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
            finally
            {
                // Runs whether the delete succeeded or failed, so the form never stays open on a
                // deleted or failed file.
                this.Close();
            }
        }
    }
}
