/*
 * Shows the calibration data in a file probe by probe. The constructor builds a CalibrationInfo
 * from the file name, and the Load handler fills the drop-down list and selects the first probe.
 * Each change of selection stores the matching ProbeInfo, locks the list, shows a wait cursor and
 * starts a 100 ms timer. The timer's tick writes that probe's parameters into the read-only text
 * box and unlocks the list. LayoutSize runs once at construction and again on every resize, so the
 * panel, list and text box follow the window size.
 */
#region using

using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using com.PrineRex.Utilities;

#endregion

namespace com.PrineRex.RENTALIX
{
    public class CalibrationExplorer : System.Windows.Forms.Form
    {
        #region locals

        /// <summary>
        /// Filled by PopulateProbeDropDown in the same call that fills the list; the selection
        /// handler reads it by the list's selected index, so its order must match the list items.
        /// </summary>
        private ProbeInfo[] _probeinfo; 
        private ProbeInfo _selectedprobeinfo;
        private CalibrationInfo _calinfo;
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label labelSelProbe;
        private System.Windows.Forms.ComboBox comboBoxProbes;
        private System.Windows.Forms.Timer timerSelectProbe;
        private System.Windows.Forms.TextBox textBox1;
        private System.Windows.Forms.Panel panelWolfDialog;
        #endregion



        #region constructor
        public CalibrationExplorer(string filename, string caption)
        {
            // Controls must exist before any of the settings below touch them.
            InitializeComponent();
            FormsRelated.StandardFormSettings(this);
            this.WindowState = System.Windows.Forms.FormWindowState.Normal;
            this.ControlBox = true;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable;
            this.Size = new Size(640, 480);
            // Sizes the controls to the 640x480 window now, since the Resize handler is only
            // attached on the next line.
            LayoutSize();
            this.Resize += new EventHandler(CalibrationExplorer_Resize);
            comboBoxProbes.DropDownStyle = ComboBoxStyle.DropDownList;
            this.Text = caption;
            // Stays as the text until a probe's parameters are shown, for instance when the file
            // gives no probes.
            this.textBox1.Text = "Please wait....";
            _calinfo = new CalibrationInfo(filename);
        }
        #endregion

        #region form event handlers

        private void CalibrationExplorer_Resize(object sender, EventArgs e)
        {
            LayoutSize();
        }
        #endregion
        /// <summary>
        /// Keeps a 5 pixel margin. For example, a client area of 600x400 gives a 590x390 panel, a
        /// list and text width of 570, and a text height of 319 below the text box's top of 66.
        /// </summary>
        public void LayoutSize()
        {
            //Take 5 pix from all 4 sides
            int margin = 5;
            System.Drawing.Size sz = this.ClientSize;
            sz.Width = sz.Width - (margin * 2);
            sz.Height = sz.Height - (margin * 2);
            this.panelWolfDialog.Size = sz;

            int actualwid = sz.Width - 20;
            this.comboBoxProbes.Width = actualwid;
           
            this.textBox1.Width=actualwid;

            // Measured from the text box's top so its bottom ends one margin above the panel's
            // bottom.
            int hitfortext = sz.Height - this.textBox1.Top - margin;
            this.textBox1.Height= hitfortext;

        }


        #region private methods
       
        private void DisplayError(string err)
        {
            MessageBox.Show(this, err, "Calibration",
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
       
        void DisplayProbes()
        {
            comboBoxProbes.Items.Clear();
            _calinfo.PopulateProbeDropDown(ref comboBoxProbes, out _probeinfo);
            // With an empty list no index is set, so the selection handler and timer never run.
            if (comboBoxProbes.Items.Count > 0)
            {
                // Setting the index raises SelectedIndexChanged, which starts loading the first
                // probe's parameters.
                comboBoxProbes.SelectedIndex = 0;                
            }            
        }

       

        private void comboBoxProbes_SelectedIndexChanged_1(object sender, EventArgs e)
        {
            int sel = comboBoxProbes.SelectedIndex;
            _selectedprobeinfo = _probeinfo[sel];
            comboBoxProbes.Enabled = false;
            Cursor.Current = Cursors.WaitCursor;
            // The timer lets this handler return so the disabled list and wait cursor show before
            // the text box is filled on the tick.
            timerSelectProbe.Interval = 100;
            timerSelectProbe.Enabled = true;
        }
        void DisplayParameters()
        {
            try
            {
                _calinfo.PopulateTextControl(textBox1, _selectedprobeinfo.id, -1);
                textBox1.BackColor = Color.White;
            }
            catch (Exception)
            {
                // The tick still re-enables the list afterwards, so another probe can be chosen.
                DisplayError("Unable to display calibration info.");
            }
        }


        #endregion

        private void CalibrationExplorer_Load(object sender, EventArgs e)
        {
            DisplayProbes();
        }

        private void timerSelectProbe_Tick(object sender, EventArgs e)
        {
             // Stopped first so each selection fills the text box once.
             timerSelectProbe.Enabled = false;
             DisplayParameters();
             Cursor.Current = Cursors.Default;
             comboBoxProbes.Enabled = true;
        }

        private void buttonClose_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.OK;
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
               
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        /// <summary>
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CalibrationExplorer));
            this.labelSelProbe = new System.Windows.Forms.Label();
            this.comboBoxProbes = new System.Windows.Forms.ComboBox();
            this.timerSelectProbe = new System.Windows.Forms.Timer(this.components);
            this.textBox1 = new System.Windows.Forms.TextBox();
            this.panelWolfDialog = new System.Windows.Forms.Panel();
            this.panelWolfDialog.SuspendLayout();
            this.SuspendLayout();
            // 
            // labelSelProbe
            // 
            this.labelSelProbe.Font = new System.Drawing.Font("Tahoma", 9F);
            this.labelSelProbe.Location = new System.Drawing.Point(5, 6);
            this.labelSelProbe.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labelSelProbe.Name = "labelSelProbe";
            this.labelSelProbe.Size = new System.Drawing.Size(238, 20);
            this.labelSelProbe.TabIndex = 0;
            this.labelSelProbe.Text = "Select Probe";
            // 
            // comboBoxProbes
            // 
            this.comboBoxProbes.Location = new System.Drawing.Point(5, 30);
            this.comboBoxProbes.Margin = new System.Windows.Forms.Padding(4);
            this.comboBoxProbes.Name = "comboBoxProbes";
            this.comboBoxProbes.Size = new System.Drawing.Size(275, 24);
            this.comboBoxProbes.TabIndex = 5;
            this.comboBoxProbes.SelectedIndexChanged += new System.EventHandler(this.comboBoxProbes_SelectedIndexChanged_1);
            // 
            // timerSelectProbe
            // 
            this.timerSelectProbe.Tick += new System.EventHandler(this.timerSelectProbe_Tick);
            // 
            // textBox1
            // 
            this.textBox1.Location = new System.Drawing.Point(5, 66);
            this.textBox1.Margin = new System.Windows.Forms.Padding(4);
            this.textBox1.Multiline = true;
            this.textBox1.Name = "textBox1";
            this.textBox1.ReadOnly = true;
            this.textBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.textBox1.Size = new System.Drawing.Size(275, 259);
            this.textBox1.TabIndex = 11;
            // 
            // panelWolfDialog
            // 
            this.panelWolfDialog.Controls.Add(this.labelSelProbe);
            this.panelWolfDialog.Controls.Add(this.textBox1);
            this.panelWolfDialog.Controls.Add(this.comboBoxProbes);
            this.panelWolfDialog.Location = new System.Drawing.Point(4, 4);
            this.panelWolfDialog.Margin = new System.Windows.Forms.Padding(4);
            this.panelWolfDialog.Name = "panelWolfDialog";
            this.panelWolfDialog.Size = new System.Drawing.Size(285, 330);
            this.panelWolfDialog.TabIndex = 0;
            // 
            // CalibrationExplorer
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(120F, 120F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(292, 336);
            this.Controls.Add(this.panelWolfDialog);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new System.Windows.Forms.Padding(4);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "CalibrationExplorer";
            this.Text = "CalibrationExplorer";
            this.Load += new System.EventHandler(this.CalibrationExplorer_Load);
            this.panelWolfDialog.ResumeLayout(false);
            this.panelWolfDialog.PerformLayout();
            this.ResumeLayout(false);

		}
		#endregion
    }
}
