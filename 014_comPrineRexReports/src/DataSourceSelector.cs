/*
 * Wizard step that sets the data path of a ReportFile. The text box starts from the passed
 * location or, when that is null or empty, from the path last saved in the registry. Browsing
 * fills it with a folder that ends in a backslash, or with a location file. Next accepts only a
 * non-empty path that Site.SourceType recognises. It then writes the path and quick mode into the
 * report, saves the path for next time and closes with DialogResult.Yes. Cancel returns Cancel.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.FileLocation;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Wizard step choosing the site folder or location file the report is generated from, and
	/// whether to run in quick mode (no company, substitution or equipment steps).
	/// </summary>
	public class DataSourceSelector : System.Windows.Forms.Form
	{
		private ReportFile _report;
		private System.Windows.Forms.Label labelInstructions;
		private System.Windows.Forms.TextBox textBoxPath;
		private System.Windows.Forms.Button buttonSite;
		private System.Windows.Forms.Button buttonLocation;
		private System.Windows.Forms.CheckBox checkBoxQuick;
		private System.Windows.Forms.Button buttonNext;
		private System.Windows.Forms.Button buttonCancel;

		public DataSourceSelector(ReportFile report, string openlocation)
		{
			_report = report;
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			string start = openlocation;
			if (start == null || start.Length == 0)
			{
				start = (string)RegistryRelated.GetRENTALIXRegistryItem("ReportWiz_DataSource", "");
			}
			textBoxPath.Text = start;
			// Quick mode starts from the report's current value.
			checkBoxQuick.Checked = _report.QuickReportMode;
		}

		private void buttonSite_Click(object sender, EventArgs e)
		{
			FolderBrowserDialog d = new FolderBrowserDialog();
			d.Description = "Select the Site folder to report on.";
			if (d.ShowDialog() == DialogResult.OK)
			{
				// A folder path always ends in a backslash: C:\Sites\A becomes C:\Sites\A\, while
				// a drive root that already ends in one is kept as it is.
				textBoxPath.Text = d.SelectedPath.EndsWith("\\") ? d.SelectedPath : d.SelectedPath + "\\";
			}
		}

		private void buttonLocation_Click(object sender, EventArgs e)
		{
			OpenFileDialog d = new OpenFileDialog();
			d.Filter = "Location files (*.loc;*.lcz;*.lxx)|*.loc;*.lcz;*.lxx|All files (*.*)|*.*";
			if (d.ShowDialog() == DialogResult.OK)
			{
				textBoxPath.Text = d.FileName;
			}
		}

		private void buttonNext_Click(object sender, EventArgs e)
		{
			string path = textBoxPath.Text.Trim();
			if (path.Length == 0 || com.PrineRex.FileLocation.Site.SourceType(path) == com.PrineRex.FileLocation.Site.DataSourceType.Unknown)
			{
				MessageBox.Show("Please select a Site folder or a Location file.", "Data Source", MessageBoxButtons.OK, MessageBoxIcon.Information);
				return;
			}
			_report.DataPath = path;
			_report.QuickReportMode = checkBoxQuick.Checked;
			RegistryRelated.WriteRENTALIXRegistryItem("ReportWiz_DataSource", path);
			DialogResult = System.Windows.Forms.DialogResult.Yes;
		}

		private void InitializeComponent()
		{
			this.labelInstructions = new System.Windows.Forms.Label();
			this.textBoxPath = new System.Windows.Forms.TextBox();
			this.buttonSite = new System.Windows.Forms.Button();
			this.buttonLocation = new System.Windows.Forms.Button();
			this.checkBoxQuick = new System.Windows.Forms.CheckBox();
			this.buttonNext = new System.Windows.Forms.Button();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			this.labelInstructions.Location = new System.Drawing.Point(15, 12);
			this.labelInstructions.Size = new System.Drawing.Size(450, 40);
			this.labelInstructions.Text = "Select the Site (folder) or the Location (file) whose data goes into the report, then press NEXT.";
			this.textBoxPath.Location = new System.Drawing.Point(15, 58);
			this.textBoxPath.Size = new System.Drawing.Size(450, 24);
			this.buttonSite.Location = new System.Drawing.Point(15, 92);
			this.buttonSite.Size = new System.Drawing.Size(140, 28);
			this.buttonSite.Text = "Select Site...";
			this.buttonSite.Click += new System.EventHandler(this.buttonSite_Click);
			this.buttonLocation.Location = new System.Drawing.Point(165, 92);
			this.buttonLocation.Size = new System.Drawing.Size(140, 28);
			this.buttonLocation.Text = "Select Location...";
			this.buttonLocation.Click += new System.EventHandler(this.buttonLocation_Click);
			this.checkBoxQuick.Location = new System.Drawing.Point(15, 130);
			this.checkBoxQuick.Size = new System.Drawing.Size(450, 24);
			this.checkBoxQuick.Text = "Quick Mode (skip company info, text variables and equipment)";
			this.buttonNext.Location = new System.Drawing.Point(275, 165);
			this.buttonNext.Size = new System.Drawing.Size(90, 28);
			this.buttonNext.Text = "Next >";
			this.buttonNext.Click += new System.EventHandler(this.buttonNext_Click);
			this.buttonCancel.Location = new System.Drawing.Point(375, 165);
			this.buttonCancel.Size = new System.Drawing.Size(90, 28);
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.AcceptButton = this.buttonNext;
			this.CancelButton = this.buttonCancel;
			this.ClientSize = new System.Drawing.Size(480, 205);
			this.Controls.Add(this.labelInstructions);
			this.Controls.Add(this.textBoxPath);
			this.Controls.Add(this.buttonSite);
			this.Controls.Add(this.buttonLocation);
			this.Controls.Add(this.checkBoxQuick);
			this.Controls.Add(this.buttonNext);
			this.Controls.Add(this.buttonCancel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "DataSourceSelector";
			this.Text = "Report Data Source";
			this.ResumeLayout(false);
		}
	}
}
