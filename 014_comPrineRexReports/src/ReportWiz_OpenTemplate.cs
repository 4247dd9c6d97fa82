/*
 * Shows the available report templates by description and lets the user either load one into the
 * supplied ReportFile or delete one from disk. LoadTemplateList fills the list box and the
 * _templatelist path array in the same order, so a list index is also an index into _templatelist.
 * DoSelect and DoDelete both rely on that alignment, and DoDelete rebuilds both after removing a
 * file. The dialog closes with Yes after a load that reports no failure, and with Cancel
 * otherwise.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using com.PrineRex.Utilities;

using System.IO;


//wizard reportwizard_OpenTemplate

namespace com.PrineRex.Reports {
	/// <summary>
	/// Summary description for ReportWiz_OpenTemplate.
	/// </summary>
	public class ReportWiz_OpenTemplate : System.Windows.Forms.Form {
		private System.Windows.Forms.ListBox listBoxTemplates;
		private System.Windows.Forms.Button buttonNext;
		private System.Windows.Forms.Label labelInstructions;
		private System.Windows.Forms.Button buttonExpert;
		private System.Windows.Forms.Button buttonDelete;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		private com.PrineRex.Utilities.ErrorLogger _logger;

		/// <summary>
		/// Template file paths, one per list box entry at the same index; null when no templates
		/// were found.
		/// </summary>
		private string[] _templatelist;

		/// <summary>
		/// Passed in by the caller; DoSelect calls its Load with the chosen path, so whatever Load
		/// fills in is visible through the caller's own reference.
		/// </summary>
		ReportFile _report = null;

		public ReportWiz_OpenTemplate(ReportFile report, string instructs, com.PrineRex.Utilities.ErrorLogger logger) {
			_report = report ;
			_logger = logger;
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			com.PrineRex.Utilities.FormsRelated.StandardFormSettings(this);

			// The list is built after InitializeComponent because it writes into listBoxTemplates;
			// the instructions text then replaces the designer placeholder.
			LoadTemplateList();
			labelInstructions.Text = instructs;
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
		private void InitializeComponent() {
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ReportWiz_OpenTemplate));
			this.listBoxTemplates = new System.Windows.Forms.ListBox();
			this.buttonNext = new System.Windows.Forms.Button();
			this.labelInstructions = new System.Windows.Forms.Label();
			this.buttonExpert = new System.Windows.Forms.Button();
			this.buttonDelete = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// listBoxTemplates
			// 
			this.listBoxTemplates.ItemHeight = 16;
			this.listBoxTemplates.Location = new System.Drawing.Point(10, 88);
			this.listBoxTemplates.Name = "listBoxTemplates";
			this.listBoxTemplates.Size = new System.Drawing.Size(542, 244);
			this.listBoxTemplates.TabIndex = 0;
			this.listBoxTemplates.DoubleClick += new System.EventHandler(this.listBoxTemplates_DoubleClick);
			// 
			// buttonNext
			// 
			this.buttonNext.Location = new System.Drawing.Point(444, 388);
			this.buttonNext.Name = "buttonNext";
			this.buttonNext.Size = new System.Drawing.Size(107, 57);
			this.buttonNext.TabIndex = 1;
			this.buttonNext.Text = "Next >>";
			this.buttonNext.Click += new System.EventHandler(this.buttonNext_Click);
			// 
			// labelInstructions
			// 
			this.labelInstructions.Location = new System.Drawing.Point(14, 23);
			this.labelInstructions.Name = "labelInstructions";
			this.labelInstructions.Size = new System.Drawing.Size(533, 55);
			this.labelInstructions.TabIndex = 3;
			this.labelInstructions.Text = "Select";
			// 
			// buttonExpert
			// 
			this.buttonExpert.Location = new System.Drawing.Point(357, 388);
			this.buttonExpert.Name = "buttonExpert";
			this.buttonExpert.Size = new System.Drawing.Size(81, 57);
			this.buttonExpert.TabIndex = 2;
			this.buttonExpert.Text = "Cancel";
			this.buttonExpert.Click += new System.EventHandler(this.buttonExpert_Click);
			// 
			// buttonDelete
			// 
			this.buttonDelete.Location = new System.Drawing.Point(10, 388);
			this.buttonDelete.Name = "buttonDelete";
			this.buttonDelete.Size = new System.Drawing.Size(90, 57);
			this.buttonDelete.TabIndex = 4;
			this.buttonDelete.Text = "Delete";
			this.buttonDelete.Click += new System.EventHandler(this.buttonDelete_Click);
			// 
			// ReportWiz_OpenTemplate
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
			this.ClientSize = new System.Drawing.Size(571, 469);
			this.ControlBox = false;
			this.Controls.Add(this.buttonDelete);
			this.Controls.Add(this.labelInstructions);
			this.Controls.Add(this.buttonExpert);
			this.Controls.Add(this.buttonNext);
			this.Controls.Add(this.listBoxTemplates);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Location = new System.Drawing.Point(10, 10);
			this.Name = "ReportWiz_OpenTemplate";
			this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
			this.Text = "Open Report Template";
			this.ResumeLayout(false);

		}
		#endregion

		protected void LoadTemplateList() {
			// Clearing first lets DoDelete call this again for a full rebuild without duplicating
			// entries.
			listBoxTemplates.Items.Clear();
			try {

				ReportTemplateInfo[] templateinfos = ReportTemplateManager.GetTemplates();
				_templatelist = null;
				// With no templates this returns early, leaving _templatelist null and the list
				// empty, so SelectedIndex stays -1 and DoSelect and DoDelete do nothing.
				if(templateinfos == null || templateinfos.Length == 0) {
					System.Windows.Forms.MessageBox.Show("Advanced Report Generator did not find any templates. Please make sure templates are in the '" + ReportTemplateManager.ReportTemplatePath + "' folder on your system.", "No Templates Found", System.Windows.Forms.MessageBoxButtons.OK,System.Windows.Forms.MessageBoxIcon.Exclamation);
					return ;
				}

				_templatelist = new string[templateinfos.Length];
				// Descriptions go to the list box and paths to _templatelist at the same index,
				// e.g. the third entry shown maps to _templatelist[2].
				for(int i = 0 ; i < templateinfos.Length ; i++) {
					listBoxTemplates.Items.Add(templateinfos[i].desc);
					_templatelist[i] = templateinfos[i].path;
				}
			} catch (Exception er) {
				System.Windows.Forms.MessageBox.Show("Error loading Template Descriptions.", "No Templates Found", System.Windows.Forms.MessageBoxButtons.OK,System.Windows.Forms.MessageBoxIcon.Exclamation);
				_logger.Add("Error loading templates", er, com.PrineRex.Utilities.ErrorLogger.ErrorType.Unknown, "OpenTemplate");
			}
			listBoxTemplates.SelectedIndex = -1;

		}
		private void buttonNext_Click(object sender, System.EventArgs e) {
			DoSelect();
		}

		private void DoSelect() {
			if (listBoxTemplates.SelectedIndex < 0)
				return;
			try {
				int idx = listBoxTemplates.SelectedIndex;
				if(idx >= 0 && idx < _templatelist.Length) {
					// A false return from Load and a thrown exception are handled alike: the user
					// is told and the dialog closes with Cancel.
					if(!_report.Load(_templatelist[idx])) {
						System.Windows.Forms.MessageBox.Show("There was an error loading your report.", "Error", System.Windows.Forms.MessageBoxButtons.OK,System.Windows.Forms.MessageBoxIcon.Exclamation);
						DialogResult = DialogResult.Cancel;
						return;
					}
				}
			} catch(Exception err) {
				_logger.Add("Error loading templates", err, com.PrineRex.Utilities.ErrorLogger.ErrorType.Unknown, "OpenTemplate");
				System.Windows.Forms.MessageBox.Show("There was an error loading your report.", "Error", System.Windows.Forms.MessageBoxButtons.OK,System.Windows.Forms.MessageBoxIcon.Exclamation);
				DialogResult = DialogResult.Cancel;
				return;
			}
			// Setting DialogResult closes the modal form and hands Yes to the caller.
			DialogResult = DialogResult.Yes;
		}

		private void buttonExpert_Click(object sender, System.EventArgs e) {
			DialogResult = DialogResult.Cancel;
		}

		private void buttonDelete_Click(object sender, System.EventArgs e) {
			DoDelete();
		}

		private void DoDelete() {
			string fildesc = "";
			int idx = listBoxTemplates.SelectedIndex;
			// Nothing happens without a selection; the prompt shows the description read from the
			// template file, and only a Yes answer deletes it.
			if(idx >= 0) {
				fildesc = ReportFile.GetDescription(_templatelist[idx]);
				DialogResult res = MessageBox.Show("Are you sure you want to delete template \"" + fildesc + "\" ?", "Delete Template",MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
				if(res == DialogResult.Yes) {
					File.Delete(_templatelist[idx]);
					// Rebuilding keeps list indices and _templatelist aligned once the deleted
					// entry is gone.
					LoadTemplateList();
				}
			}
		}

		private void listBoxTemplates_DoubleClick(object sender, System.EventArgs e) {
			// Double-clicking an entry acts like pressing Next.
			DoSelect();
		}
	}
}
