/*
 * Collects the output file name, folder and format for a generated report, builds the full path,
 * and closes with Yes once validation passes and any overwrite is confirmed. The constructor
 * proposes a name from the description plus the current date and time, and it restores the last
 * folder and format from the registry. DoNext can be reached through Next, Enter or the automatic
 * timer. It validates the name, saves the format choice and sets _fullwordname, which WordName
 * returns.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using com.PrineRex.Utilities;

//wizard reportwizard_SaveReport

namespace com.PrineRex.Reports {
	/// <summary>
	/// Summary description for ReportWiz_SaveReport.
	/// </summary>
	public class ReportWiz_SaveReport : System.Windows.Forms.Form {
		private System.Windows.Forms.Button buttonCancel;
		private System.Windows.Forms.Button buttonNext;
		private System.Windows.Forms.TextBox textBoxWordName;
		private System.Windows.Forms.Label labelOutputDir;
		private System.Windows.Forms.Button buttonOutput;
		private System.Windows.Forms.Label labelFileName;
		private System.Windows.Forms.Label labelInstructs1;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.RadioButton radioButtonWord;
		private System.Windows.Forms.RadioButton radioButtonRTF;
		private System.Windows.Forms.LinkLabel linkLabelAssist;
		private System.Windows.Forms.LinkLabel linkLabelAdvanced;
		private System.Windows.Forms.Timer timerAutomatic;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;

		/// <summary>
		/// Full output path built by DoNext; empty until DoNext first runs.
		/// </summary>
		public string _fullwordname = "";
		public string _outputdir = "";

		public ReportWiz_SaveReport(string descript, bool auto) {
			// Required for Windows Form Designer support
			//
			InitializeComponent();
			com.PrineRex.Utilities.FormsRelated.StandardFormSettings(this);

			string defaul = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);

			_outputdir = (string)RegistryRelated.GetRENTALIXRegistryItem("Directory:WordOutput", defaul);

			// The folder ends in a backslash here and in buttonOutput_Click, so DoNext can append
			// a plain name directly.
			if(!_outputdir.EndsWith("\\")) {
				_outputdir += "\\";
			}

			labelOutputDir.Text = _outputdir;

			string fn = "";
			if(descript != null && descript.Length > 0) {
				fn = descript;
			} else {
				fn = "ARG Report";
			}
			fn += " ";
			fn += System.DateTime.Now.ToLongDateString();
			fn += " ";
			// Hour is not padded but minute is, so 9:05 gives "905" and 14:07 gives "1407".
			fn += System.DateTime.Now.Hour.ToString();
			int m = System.DateTime.Now.Minute;
			if(m < 10) {
				fn += "0";
			}
			fn += m.ToString();

			textBoxWordName.Text = fn;

			// Stored format 0 selects RTF, while 1 and 2 select .doc; 2 is also the default when
			// nothing is stored. Any other value checks neither button, and DoNext then falls back
			// to .doc.
			int savetype = (int)RegistryRelated.GetRENTALIXRegistryItem("ARGOutputFormat", 2);

			if(savetype == 0) {
				radioButtonRTF.Checked = true;
			}
			if(savetype == 1) {
				radioButtonWord.Checked = true;
			}
			if(savetype == 2) {
				radioButtonWord.Checked = true;
			}

			UpdateLabels();
			// In automatic mode the timer's first tick submits the proposed name through DoNext
			// without user input.
			if(auto) {
				timerAutomatic.Enabled = true;
			}
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing) {
			if( disposing ) {
				if(components != null)
					components.Dispose();
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.buttonNext = new System.Windows.Forms.Button();
			this.labelFileName = new System.Windows.Forms.Label();
			this.textBoxWordName = new System.Windows.Forms.TextBox();
			this.labelInstructs1 = new System.Windows.Forms.Label();
			this.buttonOutput = new System.Windows.Forms.Button();
			this.labelOutputDir = new System.Windows.Forms.Label();
			this.label2 = new System.Windows.Forms.Label();
			this.radioButtonWord = new System.Windows.Forms.RadioButton();
			this.radioButtonRTF = new System.Windows.Forms.RadioButton();
			this.linkLabelAssist = new System.Windows.Forms.LinkLabel();
			this.linkLabelAdvanced = new System.Windows.Forms.LinkLabel();
			this.timerAutomatic = new System.Windows.Forms.Timer(this.components);
			this.SuspendLayout();
			// 
			// buttonCancel
			// 
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.buttonCancel.Location = new System.Drawing.Point(469, 230);
			this.buttonCancel.Name = "buttonCancel";
			this.buttonCancel.Size = new System.Drawing.Size(105, 41);
			this.buttonCancel.TabIndex = 3;
			this.buttonCancel.Text = "Cancel";
			// 
			// buttonNext
			// 
			this.buttonNext.Location = new System.Drawing.Point(597, 231);
			this.buttonNext.Name = "buttonNext";
			this.buttonNext.Size = new System.Drawing.Size(103, 41);
			this.buttonNext.TabIndex = 4;
			this.buttonNext.Text = "Next >>";
			this.buttonNext.Click += new System.EventHandler(this.buttonNext_Click);
			// 
			// labelFileName
			// 
			this.labelFileName.Location = new System.Drawing.Point(28, 81);
			this.labelFileName.Name = "labelFileName";
			this.labelFileName.Size = new System.Drawing.Size(130, 27);
			this.labelFileName.TabIndex = 11;
			this.labelFileName.Text = "WORD File Name:";
			this.labelFileName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// textBoxWordName
			// 
			this.textBoxWordName.Location = new System.Drawing.Point(225, 83);
			this.textBoxWordName.Name = "textBoxWordName";
			this.textBoxWordName.Size = new System.Drawing.Size(483, 22);
			this.textBoxWordName.TabIndex = 0;
			this.textBoxWordName.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.ReportWiz_SaveReport_KeyPress);
			// 
			// labelInstructs1
			// 
			this.labelInstructs1.Location = new System.Drawing.Point(19, 50);
			this.labelInstructs1.Name = "labelInstructs1";
			this.labelInstructs1.Size = new System.Drawing.Size(681, 22);
			this.labelInstructs1.TabIndex = 10;
			this.labelInstructs1.Text = "Please select a name for the WORD file that will be generated.";
			// 
			// buttonOutput
			// 
			this.buttonOutput.Location = new System.Drawing.Point(24, 125);
			this.buttonOutput.Name = "buttonOutput";
			this.buttonOutput.Size = new System.Drawing.Size(181, 38);
			this.buttonOutput.TabIndex = 5;
			this.buttonOutput.Text = "Output Directory";
			this.buttonOutput.Click += new System.EventHandler(this.buttonOutput_Click);
			// 
			// labelOutputDir
			// 
			this.labelOutputDir.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.labelOutputDir.Location = new System.Drawing.Point(225, 120);
			this.labelOutputDir.Name = "labelOutputDir";
			this.labelOutputDir.Size = new System.Drawing.Size(483, 60);
			this.labelOutputDir.TabIndex = 6;
			// 
			// label2
			// 
			this.label2.Location = new System.Drawing.Point(19, 14);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(167, 23);
			this.label2.TabIndex = 7;
			this.label2.Text = "Select output format: ";
			this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// radioButtonWord
			// 
			this.radioButtonWord.Location = new System.Drawing.Point(225, 14);
			this.radioButtonWord.Name = "radioButtonWord";
			this.radioButtonWord.Size = new System.Drawing.Size(93, 23);
			this.radioButtonWord.TabIndex = 8;
			this.radioButtonWord.Text = "Word";
			this.radioButtonWord.CheckedChanged += new System.EventHandler(this.radioButtonWord_CheckedChanged);
			// 
			// radioButtonRTF
			// 
			this.radioButtonRTF.Location = new System.Drawing.Point(333, 15);
			this.radioButtonRTF.Name = "radioButtonRTF";
			this.radioButtonRTF.Size = new System.Drawing.Size(88, 23);
			this.radioButtonRTF.TabIndex = 9;
			this.radioButtonRTF.Text = "RTF";
			this.radioButtonRTF.CheckedChanged += new System.EventHandler(this.radioButtonRTF_CheckedChanged);
			// 
			// linkLabelAssist
			// 
			this.linkLabelAssist.Location = new System.Drawing.Point(14, 235);
			this.linkLabelAssist.Name = "linkLabelAssist";
			this.linkLabelAssist.Size = new System.Drawing.Size(191, 19);
			this.linkLabelAssist.TabIndex = 14;
			this.linkLabelAssist.TabStop = true;
			this.linkLabelAssist.Text = "Need some help?";
			this.linkLabelAssist.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelAssist_LinkClicked);
			// 
			// linkLabelAdvanced
			// 
			this.linkLabelAdvanced.AutoSize = true;
			this.linkLabelAdvanced.Location = new System.Drawing.Point(259, 235);
			this.linkLabelAdvanced.Name = "linkLabelAdvanced";
			this.linkLabelAdvanced.Size = new System.Drawing.Size(126, 17);
			this.linkLabelAdvanced.TabIndex = 15;
			this.linkLabelAdvanced.TabStop = true;
			this.linkLabelAdvanced.Text = "Advanced Settings";
			this.linkLabelAdvanced.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelAdvanced_LinkClicked);
			// 
			// timerAutomatic
			// 
			this.timerAutomatic.Tick += new System.EventHandler(this.timerAutomatic_Tick);
			// 
			// ReportWiz_SaveReport
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
			this.ClientSize = new System.Drawing.Size(728, 287);
			this.ControlBox = false;
			this.Controls.Add(this.linkLabelAdvanced);
			this.Controls.Add(this.linkLabelAssist);
			this.Controls.Add(this.radioButtonRTF);
			this.Controls.Add(this.radioButtonWord);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.labelOutputDir);
			this.Controls.Add(this.buttonOutput);
			this.Controls.Add(this.labelInstructs1);
			this.Controls.Add(this.textBoxWordName);
			this.Controls.Add(this.labelFileName);
			this.Controls.Add(this.buttonCancel);
			this.Controls.Add(this.buttonNext);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Location = new System.Drawing.Point(10, 10);
			this.Name = "ReportWiz_SaveReport";
			this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
			this.Text = "Save Report";
			this.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.ReportWiz_SaveReport_KeyPress);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion

		private void buttonNext_Click(object sender, System.EventArgs e) {
			DoNext();
		}

		private void DoNext(){
			int savetype = 1; string buttFilter = ".doc";
			if(radioButtonRTF.Checked) {
				buttFilter = ".rtf";
				savetype = 0;
			}

			// The format is saved before validation, so the choice is kept even if the save is
			// then refused.
			RegistryRelated.WriteRENTALIXRegistryItem("ARGOutputFormat", savetype);

			string wordfilename = textBoxWordName.Text;
			string errors = "";
			// Each later failing check overwrites errors, so only the last problem found is
			// reported.
			if(wordfilename.Length <= 0) {
				errors = "Please enter a name for the report.";
			}

			if(!System.IO.Directory.Exists(_outputdir)) {
				errors = "Output folder does not exist. Please choose an alternate Output Directory.";
			}

			char[] invalid = {'*', '.', '?', '<', '>','/' , '\\', ':', '"'};

			if(wordfilename.LastIndexOfAny(invalid) >= 0) {
				errors = "Report name cannot contain *?.<>/\\ characters.";
			}
			if(wordfilename.LastIndexOfAny(invalid) >= 0) {
				errors = "Report name cannot contain *?.<>/\\ characters.";
			}

			// A plain name is joined to the folder, e.g. "C:\Out\" plus "Sales 1407" gives
			// "C:\Out\Sales 1407.doc" once the missing extension is added. _fullwordname is set
			// here even when the errors check below then stops the save.
			if(wordfilename.IndexOf('\\') < 0) {
				_fullwordname = _outputdir + wordfilename;
			} else {
				_fullwordname = wordfilename;
			}
			if(!_fullwordname.EndsWith(buttFilter)) {
				_fullwordname += buttFilter;
			}
			if( errors.Length > 0) {
				System.Windows.Forms.MessageBox.Show(errors, "Save Report", System.Windows.Forms.MessageBoxButtons.OK,System.Windows.Forms.MessageBoxIcon.Exclamation);
				return ;
			}

			bool exists = System.IO.File.Exists(_fullwordname);

			// On Yes the existing file is deleted at once; No or Cancel return and keep the dialog
			// open for another name.
			if( exists ) {
				DialogResult dl = System.Windows.Forms.MessageBox.Show(_fullwordname + " already exists. Would you like to overwrite it?", "Save Report", System.Windows.Forms.MessageBoxButtons.YesNoCancel,System.Windows.Forms.MessageBoxIcon.Question);

				if(dl == DialogResult.Yes) {
					try {
						System.IO.File.Delete(_fullwordname);
					} catch {
						System.Windows.Forms.MessageBox.Show("File can not be deleted! Make sure the file is not open and try again or save to another filename.", "Save Report", System.Windows.Forms.MessageBoxButtons.OK,System.Windows.Forms.MessageBoxIcon.Exclamation);
						return;
					}
				} else {
					return ;
				}
			}
			DialogResult = DialogResult.Yes;
		}

		private void buttonOutput_Click(object sender, System.EventArgs e) {
			FolderBrowserDialog dlg = new FolderBrowserDialog();

			dlg.Description = "Select folder to output your report.";
			dlg.ShowNewFolderButton = true;

			DialogResult res = dlg.ShowDialog();
			if(DialogResult.OK == res) {
				_outputdir = dlg.SelectedPath;
				if(!_outputdir.EndsWith("\\")) {
					_outputdir += "\\";
				}
				// The chosen folder is saved to the registry at once, even if this dialog is later
				// cancelled.
				RegistryRelated.WriteRENTALIXRegistryItem("Directory:WordOutput", _outputdir);
				labelOutputDir.Text = _outputdir;


			}

		}

		private void radioButtonWord_CheckedChanged(object sender, System.EventArgs e) {
			UpdateLabels();
		}

		private void radioButtonRTF_CheckedChanged(object sender, System.EventArgs e) {
			UpdateLabels();
		}

		/// <summary>
		/// Both checks run independently; with neither button checked the labels keep their current
		/// text.
		/// </summary>
		private void UpdateLabels() {
			if(radioButtonWord.Checked) {
				labelInstructs1.Text = "Please select a name for the WORD file that will be generated.";
				labelFileName.Text = "WORD File Name";
			}
			if(radioButtonRTF.Checked) {
				labelInstructs1.Text = "Please select a name for the RTF file that will be generated.";
				labelFileName.Text = "RTF File Name";
			}
		}

		private void linkLabelAssist_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e) {
			Assistant assistant = new Assistant("help_save");
			assistant.ShowDialog();
		}

		private void ReportWiz_SaveReport_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e) {
			// Wired to both the name box and the form, so pressing Enter in the name box runs the
			// same validation as Next.
			if(e.KeyChar == (char)Keys.Enter) {
				DoNext();
			}
		}

		public string WordName {
			get { return _fullwordname; }
		}

		private void linkLabelAdvanced_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e) {
			ReportAdvancedOptions adv = new ReportAdvancedOptions( new ErrorLogger(false));
			adv.ShowDialog();
		}

		private void timerAutomatic_Tick(object sender, System.EventArgs e) {
			// The timer is stopped first, so a failed validation, whose message box keeps messages
			// flowing, is not retried by further ticks.
			timerAutomatic.Enabled = false;
			DoNext();
		}
	}
}
