/*
 * Lets the user edit the caption and time stamp stored for one photo or video file through Notes.
 * The constructor reads the current caption and time stamp with the call that matches the mode. A
 * time stamp of DateTime.MinValue counts as missing; one is then estimated from the file's own
 * times, and the picker is always made editable. Picker changes update the stored time stamp. OK
 * trims the text, writes caption and time stamp back in the same mode and closes with
 * DialogResult.OK, while Cancel writes nothing.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using com.PrineRex.Utilities;
using com.PrineRex.FileLocation;

namespace com.PrineRex.RENTALIX
{
    public class Caption : System.Windows.Forms.Form
    {
        private string _photofile;
        private string _caption = "";
        private string _selectedcaption = "";
        /// <summary>
        /// DateTime.MinValue here means no time stamp was found with the caption.
        /// </summary>
        private DateTime _timestamp = DateTime.MinValue;
        private bool _videomode;

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Panel panelWolfDialog;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.DateTimePicker dateTimePicker1;
        private Label lblTaken;
        private TextBox textBox1;
        private Label lblInstructs;

        /// <summary>
        /// Holds the trimmed caption only after OK; it stays empty after Cancel.
        /// </summary>
        public string Value
        { 
            get {return _selectedcaption;}
            
        }
             

        public Caption(string photofile, bool videomode, bool canedittimestamp)
        {
            _photofile = photofile;
            _videomode = videomode;
            InitializeComponent();
            btnCancel.Text = "Cancel";
            btnOK.Text = "OK";
            if (videomode)
            {
                _caption = Notes.GetVideoCaption(_photofile, out _timestamp);
            }
            else
            {
                _caption = Notes.GetPhotoCaption(_photofile, out _timestamp);
            }
            textBox1.Text = _caption;

            if(videomode)
            {
                lblInstructs.Text = "Enter caption for Video ";
            }
            else
            {
                lblInstructs.Text = "Enter caption for Photo ";
            }

            dateTimePicker1.Format = DateTimePickerFormat.Custom;
            dateTimePicker1.CustomFormat = "dd-MMM-yy  hh:mm tt";

            lblTaken.Text = "Taken/ Attached on :";
            // A stored time stamp is shown as is, and the caller's canedittimestamp decides
            // whether it can be changed.
            if (_timestamp != DateTime.MinValue)
            {                
                dateTimePicker1.Value = _timestamp;
            }
            else
            {
                // Kept when the file does not exist or its times cannot be read.
                _timestamp = DateTime.Now;
                lblTaken.Text = "Please set time stamp:";
                System.IO.FileInfo finfo = new System.IO.FileInfo(_photofile);
                if (finfo.Exists)
                {
                    try
                    {
                        //Basically Exif/ metadata timestamp is missing, make a guess based on actual file timestamps
                        DateTime anchor = new DateTime(1990, 1, 1);
                        
                        _timestamp = finfo.CreationTime;
                        // A creation time before 1 January 1990, for example one from 1985, gives
                        // way to the last write time, which is used without that check.
                        if (_timestamp<DateTime.MinValue || _timestamp>DateTime.MaxValue || _timestamp<anchor)
                        {
                            _timestamp = finfo.LastWriteTime;
                        }
                        lblTaken.Text = "Estimated time stamp:";
                    }
                    catch
                    {
                        _timestamp = DateTime.Now;
                        lblTaken.Text = "Please set time stamp:";
                    }
                    
                }
                // A missing time stamp must be set, so the picker is editable whatever the caller
                // passed.
                canedittimestamp = true;
                dateTimePicker1.Value = _timestamp;
            }
            dateTimePicker1.Enabled = canedittimestamp;
            // Attached after the initial Value is set, so only user changes reach the handler;
            // _timestamp already holds that initial value.
            dateTimePicker1.ValueChanged += DateTimePicker1_ValueChanged;
        }

        private void DateTimePicker1_ValueChanged(object sender, EventArgs e)
        {
            _timestamp = dateTimePicker1.Value;
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
           this.DialogResult = DialogResult.Cancel;
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            DoOK();
        }

        private void DoOK()
        {
            // Written with _timestamp, which holds the picker's latest value, or the estimate if
            // the picker was never changed.
            _selectedcaption = textBox1.Text.Trim();
            if (_videomode)
            {
                Notes.WriteVideoCaption(_photofile, _selectedcaption, _timestamp);
            }
            else
            {
                Notes.WritePhotoCaption(_photofile, _selectedcaption,_timestamp);
            }
            this.DialogResult = DialogResult.OK;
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
            this.panelWolfDialog = new System.Windows.Forms.Panel();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnOK = new System.Windows.Forms.Button();
            this.dateTimePicker1 = new System.Windows.Forms.DateTimePicker();
            this.lblTaken = new System.Windows.Forms.Label();
            this.textBox1 = new System.Windows.Forms.TextBox();
            this.lblInstructs = new System.Windows.Forms.Label();
            this.panelWolfDialog.SuspendLayout();
            this.SuspendLayout();
            // 
            // panelWolfDialog
            // 
            this.panelWolfDialog.Controls.Add(this.btnCancel);
            this.panelWolfDialog.Controls.Add(this.btnOK);
            this.panelWolfDialog.Controls.Add(this.dateTimePicker1);
            this.panelWolfDialog.Controls.Add(this.lblTaken);
            this.panelWolfDialog.Controls.Add(this.textBox1);
            this.panelWolfDialog.Controls.Add(this.lblInstructs);
            this.panelWolfDialog.Location = new System.Drawing.Point(5, 4);
            this.panelWolfDialog.Margin = new System.Windows.Forms.Padding(4);
            this.panelWolfDialog.Name = "panelWolfDialog";
            this.panelWolfDialog.Size = new System.Drawing.Size(389, 487);
            this.panelWolfDialog.TabIndex = 0;
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(141, 395);
            this.btnCancel.Margin = new System.Windows.Forms.Padding(4);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(104, 76);
            this.btnCancel.TabIndex = 5;
            this.btnCancel.Text = "button2";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(264, 395);
            this.btnOK.Margin = new System.Windows.Forms.Padding(4);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(104, 76);
            this.btnOK.TabIndex = 4;
            this.btnOK.Text = "button1";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // dateTimePicker1
            // 
            this.dateTimePicker1.Location = new System.Drawing.Point(22, 182);
            this.dateTimePicker1.Margin = new System.Windows.Forms.Padding(4);
            this.dateTimePicker1.Name = "dateTimePicker1";
            this.dateTimePicker1.Size = new System.Drawing.Size(344, 22);
            this.dateTimePicker1.TabIndex = 3;
            // 
            // lblTaken
            // 
            this.lblTaken.Location = new System.Drawing.Point(22, 129);
            this.lblTaken.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lblTaken.Name = "lblTaken";
            this.lblTaken.Size = new System.Drawing.Size(344, 25);
            this.lblTaken.TabIndex = 6;
            this.lblTaken.Text = "label1";
            // 
            // textBox1
            // 
            this.textBox1.Location = new System.Drawing.Point(22, 70);
            this.textBox1.Margin = new System.Windows.Forms.Padding(4);
            this.textBox1.Name = "textBox1";
            this.textBox1.Size = new System.Drawing.Size(332, 22);
            this.textBox1.TabIndex = 1;
            // 
            // lblInstructs
            // 
            this.lblInstructs.Location = new System.Drawing.Point(22, 22);
            this.lblInstructs.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lblInstructs.Name = "lblInstructs";
            this.lblInstructs.Size = new System.Drawing.Size(346, 25);
            this.lblInstructs.TabIndex = 7;
            this.lblInstructs.Text = "label1";
            // 
            // Caption
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(120F, 120F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(398, 496);
            this.Controls.Add(this.panelWolfDialog);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Margin = new System.Windows.Forms.Padding(4);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "Caption";
            this.Text = "Caption";
            this.panelWolfDialog.ResumeLayout(false);
            this.panelWolfDialog.PerformLayout();
            this.ResumeLayout(false);

		}
		#endregion


    }
}
