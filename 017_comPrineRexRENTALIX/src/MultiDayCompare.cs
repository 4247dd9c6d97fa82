/*
 * Collects a source location file, a time-of-day window and one data column in a modal dialog,
 * then filters and overlays the file's days into a single DataTable. Selecting a file fills the
 * column list and records the path, and choosing a column records its name. OK starts a timer
 * whose tick validates these choices, turns the two time indexes back into times and calls the
 * composite filter. The result is read through the read-only properties, and the dialog closes
 * with OK when there is a result or Cancel when there is none.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Windows.Forms;
using System.IO;
using com.PrineRex.Utilities;
using com.PrineRex.Analysis;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// Summary description for MultiDayCompare.
	/// </summary>
	public class MultiDayCompare : System.Windows.Forms.Form
	{
		#region Variables
		
		private System.Windows.Forms.Label labelStatus;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.ComboBox comboBoxParameter;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.Label labelFile1;
		private System.Windows.Forms.Button buttonCancel;
		private System.Windows.Forms.Button buttonOK;
		private System.Windows.Forms.Button buttonSelect1;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.ComboBox comboBoxTimeStart;
		private System.Windows.Forms.ComboBox comboBoxTimeEnd;
		private System.Windows.Forms.Label label5;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		private ErrorLogger _logger;
		/// <summary>
		/// Time of index 0 in both time lists. The tick adds index times the step to this value, so
		/// the lists and that conversion must share it.
		/// </summary>
		private DateTime _combostarttime = new DateTime(2008, 1, 1, 7, 0, 0);
		private TimeSpan _comboboxspan = new TimeSpan(0, 15, 0);

		private DataTable _table;
		private string _title = "";
		/// <summary>
		/// Stays -1 until a filter run assigns the count returned by the composite.
		/// </summary>
		private int _numdays = -1;
		private string _filename = "";
		private string _paramname = "";
		private System.Windows.Forms.Timer timerProcess;
		private System.Windows.Forms.Label labelFileSpan;

		#endregion

		#region Constructor & Dispose

		public MultiDayCompare(ErrorLogger logger)
		{
			_logger = logger;
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			//
			// Custom
			//
			FormsRelated.StandardFormSettings(this);
			this.labelFile1.Text = "<Please Select a File>";

			// 96 steps of 15 minutes cover one full day, so the lists run from 07:00 AM at index
			// 0, through midnight, to 06:45 AM at index 95.
			DateTime combotime = _combostarttime;
			for(int i = 0; i < 96; i++)
			{
				string tt = combotime.ToString("hh:mm tt");
				this.comboBoxTimeEnd.Items.Add(tt);
				this.comboBoxTimeStart.Items.Add(tt);
				combotime += _comboboxspan;
			}

			this.labelStatus.Text = "When selecting a time range, note that any days which do not contain a full set of points for the range will be excluded from the results. For example, if you select 9am to 5pm for your range and the data for Friday only contains data until 3pm, then Friday will be omitted.";
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#endregion

		#region Properties

		/// <summary>
		/// Empty until a column is chosen from the list.
		/// </summary>
		public string ParameterName
		{
			get{return _paramname;}
		}
		/// <summary>
		/// Null until a filter run, and still null after a run that produced no result.
		/// </summary>
		public DataTable Table
		{
			get{return _table;}
		}
		public string Title
		{
			get { return _title; }
		}
		public int NumDays
		{
			get { return _numdays; }
		}

		#endregion

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.labelStatus = new System.Windows.Forms.Label();
			this.label3 = new System.Windows.Forms.Label();
			this.comboBoxParameter = new System.Windows.Forms.ComboBox();
			this.label4 = new System.Windows.Forms.Label();
			this.labelFile1 = new System.Windows.Forms.Label();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.buttonOK = new System.Windows.Forms.Button();
			this.buttonSelect1 = new System.Windows.Forms.Button();
			this.label2 = new System.Windows.Forms.Label();
			this.comboBoxTimeStart = new System.Windows.Forms.ComboBox();
			this.comboBoxTimeEnd = new System.Windows.Forms.ComboBox();
			this.label5 = new System.Windows.Forms.Label();
			this.timerProcess = new System.Windows.Forms.Timer(this.components);
			this.labelFileSpan = new System.Windows.Forms.Label();
			this.SuspendLayout();
			// 
			// labelStatus
			// 
			this.labelStatus.Location = new System.Drawing.Point(37, 214);
			this.labelStatus.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.labelStatus.Name = "labelStatus";
			this.labelStatus.Size = new System.Drawing.Size(707, 98);
			this.labelStatus.TabIndex = 29;
			this.labelStatus.Text = "Ready.";
			// 
			// label3
			// 
			this.label3.AutoSize = true;
			this.label3.Location = new System.Drawing.Point(33, 164);
			this.label3.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(212, 17);
			this.label3.TabIndex = 28;
			this.label3.Text = "3) Select parameter to compare:";
			// 
			// comboBoxParameter
			// 
			this.comboBoxParameter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBoxParameter.FormattingEnabled = true;
			this.comboBoxParameter.Location = new System.Drawing.Point(259, 160);
			this.comboBoxParameter.Margin = new System.Windows.Forms.Padding(4);
			this.comboBoxParameter.Name = "comboBoxParameter";
			this.comboBoxParameter.Size = new System.Drawing.Size(239, 24);
			this.comboBoxParameter.TabIndex = 27;
			this.comboBoxParameter.SelectedIndexChanged += new System.EventHandler(this.comboBoxParameter_SelectedIndexChanged);
			// 
			// label4
			// 
			this.label4.AutoSize = true;
			this.label4.Location = new System.Drawing.Point(33, 32);
			this.label4.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(151, 17);
			this.label4.TabIndex = 26;
			this.label4.Text = "1) Select Source Data:";
			// 
			// labelFile1
			// 
			this.labelFile1.AutoSize = true;
			this.labelFile1.Location = new System.Drawing.Point(319, 32);
			this.labelFile1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.labelFile1.Name = "labelFile1";
			this.labelFile1.Size = new System.Drawing.Size(96, 17);
			this.labelFile1.TabIndex = 25;
			this.labelFile1.Text = "labelSrcName";
			// 
			// buttonCancel
			// 
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.buttonCancel.Location = new System.Drawing.Point(545, 327);
			this.buttonCancel.Margin = new System.Windows.Forms.Padding(4);
			this.buttonCancel.Name = "buttonCancel";
			this.buttonCancel.Size = new System.Drawing.Size(96, 52);
			this.buttonCancel.TabIndex = 24;
			this.buttonCancel.Text = "Cancel";
			// 
			// buttonOK
			// 
			this.buttonOK.Location = new System.Drawing.Point(649, 327);
			this.buttonOK.Margin = new System.Windows.Forms.Padding(4);
			this.buttonOK.Name = "buttonOK";
			this.buttonOK.Size = new System.Drawing.Size(97, 52);
			this.buttonOK.TabIndex = 23;
			this.buttonOK.Text = "OK";
			this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
			// 
			// buttonSelect1
			// 
			this.buttonSelect1.Location = new System.Drawing.Point(209, 25);
			this.buttonSelect1.Margin = new System.Windows.Forms.Padding(4);
			this.buttonSelect1.Name = "buttonSelect1";
			this.buttonSelect1.Size = new System.Drawing.Size(103, 31);
			this.buttonSelect1.TabIndex = 21;
			this.buttonSelect1.Text = "Select";
			this.buttonSelect1.Click += new System.EventHandler(this.buttonSelect1_Click);
			// 
			// label2
			// 
			this.label2.Location = new System.Drawing.Point(33, 114);
			this.label2.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(164, 22);
			this.label2.TabIndex = 30;
			this.label2.Text = "2) Select Time Range:";
			// 
			// comboBoxTimeStart
			// 
			this.comboBoxTimeStart.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBoxTimeStart.FormattingEnabled = true;
			this.comboBoxTimeStart.Location = new System.Drawing.Point(208, 111);
			this.comboBoxTimeStart.Margin = new System.Windows.Forms.Padding(4);
			this.comboBoxTimeStart.Name = "comboBoxTimeStart";
			this.comboBoxTimeStart.Size = new System.Drawing.Size(119, 24);
			this.comboBoxTimeStart.TabIndex = 31;
			// 
			// comboBoxTimeEnd
			// 
			this.comboBoxTimeEnd.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBoxTimeEnd.FormattingEnabled = true;
			this.comboBoxTimeEnd.Location = new System.Drawing.Point(379, 111);
			this.comboBoxTimeEnd.Margin = new System.Windows.Forms.Padding(4);
			this.comboBoxTimeEnd.Name = "comboBoxTimeEnd";
			this.comboBoxTimeEnd.Size = new System.Drawing.Size(119, 24);
			this.comboBoxTimeEnd.TabIndex = 32;
			// 
			// label5
			// 
			this.label5.Location = new System.Drawing.Point(337, 114);
			this.label5.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.label5.Name = "label5";
			this.label5.Size = new System.Drawing.Size(33, 22);
			this.label5.TabIndex = 33;
			this.label5.Text = "to";
			// 
			// timerProcess
			// 
			this.timerProcess.Tick += new System.EventHandler(this.timerProcess_Tick);
			// 
			// labelFileSpan
			// 
			this.labelFileSpan.AutoSize = true;
			this.labelFileSpan.Location = new System.Drawing.Point(209, 65);
			this.labelFileSpan.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.labelFileSpan.Name = "labelFileSpan";
			this.labelFileSpan.Size = new System.Drawing.Size(0, 17);
			this.labelFileSpan.TabIndex = 34;
			// 
			// MultiDayCompare
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(756, 412);
			this.ControlBox = false;
			this.Controls.Add(this.labelFileSpan);
			this.Controls.Add(this.label5);
			this.Controls.Add(this.comboBoxTimeEnd);
			this.Controls.Add(this.comboBoxTimeStart);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.labelStatus);
			this.Controls.Add(this.label3);
			this.Controls.Add(this.comboBoxParameter);
			this.Controls.Add(this.label4);
			this.Controls.Add(this.labelFile1);
			this.Controls.Add(this.buttonCancel);
			this.Controls.Add(this.buttonOK);
			this.Controls.Add(this.buttonSelect1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Margin = new System.Windows.Forms.Padding(4);
			this.Name = "MultiDayCompare";
			this.Text = "Multiple Day Comparison";
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion

		#region Helper methods

		private void buttonOK_Click(object sender, System.EventArgs e)
		{
			// The work runs on the next timer tick rather than inside the click handler.
			this.timerProcess.Enabled = true;
		}
		private void timerProcess_Tick(object sender, EventArgs e)
		{
			// Disabling first makes the tick run once per OK click.
			this.timerProcess.Enabled = false; //simulate one-shot

			//
			// Validate all data inputs
			//
			if (_filename.Length <= 0)
			{
				MessageBox.Show("Please select a file by using the SELECT button.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
				return;
			}

			if(_paramname.Length <= 0)
			{
				MessageBox.Show("Please select a Parameter to compare from the drop-down list.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
				return;
			}

			int start = this.comboBoxTimeStart.SelectedIndex;
			int end = this.comboBoxTimeEnd.SelectedIndex;
			if(start < 0 || end < 0)
			{
				MessageBox.Show("Please select a target start and end time from the drop-down lists.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
				return;
			}

			// Index times 15 minutes past the base. For example, index 8 gives 120 minutes, so
			// 09:00 AM.
			int minutes = start * (int)_comboboxspan.TotalMinutes;
			TimeSpan ts = new TimeSpan(0, minutes, 0);
			DateTime starttime = _combostarttime + ts;

			minutes = end * (int)_comboboxspan.TotalMinutes;
			ts = new TimeSpan(0, minutes, 0);
			// Indexes 68 and above pass midnight, so endtime then falls on the day after the base
			// date.
			DateTime endtime = _combostarttime + ts;

			// Only equal times are refused. An end earlier in the day than the start crosses
			// midnight; for example, 10:00 PM (index 60) to 01:00 AM (index 72).
			if (endtime.TimeOfDay == starttime.TimeOfDay)
			{
				MessageBox.Show("The end time must occur after the start time.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
				return;
			}


			// Process export based upon selected options
			this.labelStatus.Text = "Processing File...";
			// Set only after validation passes, so rejected input leaves OK usable for another
			// try.
			this.buttonOK.Enabled = false;

            // The title is built before filtering and passed in, so it is set even when the filter
            // yields nothing.
            _title = StringRelated.SensibleLocationName(_filename) + " (" + starttime.ToString("hh:mm tt") + " to " + endtime.ToString("hh:mm tt") + ")";

			int numdays;
            var composite = new FileLocation.Composite(_logger);
			
            DataTable dt = composite.FilterAndOverlay(_filename, _paramname, starttime, endtime, _title, out numdays);

			// Both are stored before the null check, so callers also see the null table and the
			// count from a run that failed.
			_numdays = numdays;
			_table = dt;

			if(dt == null)
			{
				MessageBox.Show("Applied filter did not produce any results. This may be because of the range selected " +
					"or an error may have occurred.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
				// Setting DialogResult on a modal form closes it, so an empty result ends the
				// dialog instead of allowing a retry.
				this.DialogResult = DialogResult.Cancel;
				return;
			}

			this.DialogResult = DialogResult.OK;
		}
		private void buttonSelect1_Click(object sender, System.EventArgs e)
		{
			AddFile();
		}
		private void AddFile()
		{
			string appDataPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
			appDataPath += "\\GarreLio";
			// Browsing starts in the folder saved from the last pick, with GarreLio under the
			// user's documents folder as the default.
			string lastpath = (string)RegistryRelated.GetRENTALIXRegistryItem("LastPath", appDataPath); 

			OpenFileDialog ofd = new OpenFileDialog();
			ofd.Filter = "Location Files (*.loc)|*.loc;*.lcz";
			ofd.FilterIndex = 0;
			ofd.InitialDirectory = lastpath;
			if(ofd.ShowDialog() == DialogResult.OK)
			{
				string filename = ofd.FileName;
				DataTable dt = new com.PrineRex.Shared.Location.Location().SafeReadSingleDataTable(filename);

				DateTime start, end;
				TimeSpan span;
				// Only start and end are shown to the user, and span is not used here.
				DataRelated.TableDateAndSpan(dt, out start, out end, out span);

				int last = filename.LastIndexOfAny(new char[] { '\\', '/' });
				// Keeps the folder part without its trailing separator and saves it as the next
				// starting folder.
				string path = filename.Substring(0, last);

				RegistryRelated.WriteRENTALIXRegistryItem("LastPath", path); //must use \\

				this.comboBoxParameter.Items.Clear();
                // Starts at 1, so the first column is never offered as a parameter.
                for (int i = 1; i < dt.Columns.Count; i++)
				{
					string colname = dt.Columns[i].ColumnName;
					this.comboBoxParameter.Items.Add(colname);
				}

				// The path is stored only after the file has been read and its columns listed.
				_filename = filename;
				this.labelFile1.Text = StringRelated.SensibleLocationName(filename);
			
				string step = "File spans from " + StringRelated.FormatDateTime(start)
					+ " to " + StringRelated.FormatDateTime(end);
				this.labelFileSpan.Text = step;
			}
		}
		#endregion

		private void comboBoxParameter_SelectedIndexChanged(object sender, EventArgs e)
		{
			int selind = this.comboBoxParameter.SelectedIndex;
			// An index of -1 is ignored, so the last chosen name is kept.
			if (selind >= 0)
			{
				_paramname = (string)this.comboBoxParameter.Items[selind];
			}
		}
	}
}
