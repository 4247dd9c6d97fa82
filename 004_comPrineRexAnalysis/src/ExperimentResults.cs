/*
 * Builds one read-only text from the four result stores of an ExperimentData, each under its own
 * heading. The stores themselves, not this text, are written by the Save buttons through
 * WriteResultRTF or WriteResultCSV.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace com.PrineRex.Analysis
{
	/// <summary>
	/// Shows the results of a wizard run (summary, details, warnings and operator data) and saves
	/// them as an RTF document or a CSV file.
	/// </summary>
	public class ExperimentResults : System.Windows.Forms.Form
	{
		private System.Windows.Forms.TextBox textBoxResults;
		private System.Windows.Forms.Button buttonSaveRTF;
		private System.Windows.Forms.Button buttonSaveCSV;
		private System.Windows.Forms.Button buttonClose;
		private ExperimentData _expdata;

		public ExperimentResults(ExperimentData expdata)
		{
			InitializeComponent();
			_expdata = expdata;
			// An empty title falls back to "Results".
			this.Text = expdata.Title.Length > 0 ? expdata.Title : "Results";

			string text = "";
			text += Section("Summary", expdata.ResultsSummary);
			text += Section("Details", expdata.ResultsDetail);
			text += Section("Warnings and Errors", expdata.Warnings);
			text += Section("Operator Data", expdata.HeadingData);
			textBoxResults.Text = text;
			// Moving the caret to the start leaves nothing selected and the text shown from its
			// top.
			textBoxResults.Select(0, 0);
		}

		private static string Section(string heading, ExpDataStore store)
		{
			// A null or empty store adds nothing, not even its heading.
			if (store == null || store.Keys.Count == 0)
				return "";
			string text = heading + "\r\n";
			foreach (string key in store.Keys)
			{
				// Each entry is indented four spaces, and a blank line follows each section.
				text += "    " + store.FormattedData(key, false) + "\r\n";
			}
			return text + "\r\n";
		}

		private void Save(string filter, bool rtf)
		{
			SaveFileDialog dlg = new SaveFileDialog();
			dlg.Filter = filter;
			dlg.RestoreDirectory = true;
			// A cancelled dialog writes nothing.
			if (dlg.ShowDialog() != DialogResult.OK)
				return;
			// Each write method reports success as a bool, and a false result brings up the
			// warning.
			bool ok = rtf ? _expdata.WriteResultRTF(dlg.FileName) : _expdata.WriteResultCSV(dlg.FileName);
			if (!ok)
			{
				MessageBox.Show("The results could not be saved.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		}

		private void buttonSaveRTF_Click(object sender, System.EventArgs e)
		{
			Save("Rich Text (*.rtf)|*.rtf", true);
		}

		private void buttonSaveCSV_Click(object sender, System.EventArgs e)
		{
			Save("CSV (*.csv)|*.csv", false);
		}

		private void buttonClose_Click(object sender, System.EventArgs e)
		{
			Close();
		}

		private void InitializeComponent()
		{
			this.textBoxResults = new System.Windows.Forms.TextBox();
			this.buttonSaveRTF = new System.Windows.Forms.Button();
			this.buttonSaveCSV = new System.Windows.Forms.Button();
			this.buttonClose = new System.Windows.Forms.Button();
			this.SuspendLayout();
			this.textBoxResults.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
				| System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.textBoxResults.Location = new System.Drawing.Point(12, 12);
			this.textBoxResults.Multiline = true;
			this.textBoxResults.ReadOnly = true;
			this.textBoxResults.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			this.textBoxResults.Size = new System.Drawing.Size(460, 300);
			this.buttonSaveRTF.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.buttonSaveRTF.Location = new System.Drawing.Point(12, 322);
			this.buttonSaveRTF.Size = new System.Drawing.Size(110, 25);
			this.buttonSaveRTF.Text = "Save as RTF...";
			this.buttonSaveRTF.Click += new System.EventHandler(this.buttonSaveRTF_Click);
			this.buttonSaveCSV.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.buttonSaveCSV.Location = new System.Drawing.Point(128, 322);
			this.buttonSaveCSV.Size = new System.Drawing.Size(110, 25);
			this.buttonSaveCSV.Text = "Save as CSV...";
			this.buttonSaveCSV.Click += new System.EventHandler(this.buttonSaveCSV_Click);
			this.buttonClose.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.buttonClose.Location = new System.Drawing.Point(397, 322);
			this.buttonClose.Size = new System.Drawing.Size(75, 25);
			this.buttonClose.Text = "Close";
			this.buttonClose.Click += new System.EventHandler(this.buttonClose_Click);
			this.CancelButton = this.buttonClose;
			this.ClientSize = new System.Drawing.Size(484, 359);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
				this.textBoxResults, this.buttonSaveRTF, this.buttonSaveCSV, this.buttonClose});
			this.Name = "ExperimentResults";
			this.ResumeLayout(false);
			this.PerformLayout();
		}
	}
}
