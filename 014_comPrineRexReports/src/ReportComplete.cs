/*
 * Dialog shown after a report is written: it shows the saved path and can hand the report, or the
 * folder that holds it, to the shell to open.
 */
using System;
using System.IO;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Tells where the generated report was saved and offers to open it or its folder.
	/// </summary>
	public class ReportComplete : System.Windows.Forms.Form
	{
		private string _filename;
		private System.Windows.Forms.Label labelInfo;
		private System.Windows.Forms.Button buttonOpen;
		private System.Windows.Forms.Button buttonFolder;
		private System.Windows.Forms.Button buttonClose;

		public ReportComplete(string filename)
		{
			_filename = filename;
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			labelInfo.Text = "Your report was saved as:\n\n" + filename;
		}

		/// <summary>
		/// On success the dialog closes with OK. On failure it shows a warning and stays open, so
		/// the user can try the other button or Close.
		/// </summary>
		private void Open(string what)
		{
			try
			{
				System.Diagnostics.Process.Start(what);
				DialogResult = System.Windows.Forms.DialogResult.OK;
			}
			catch (Exception)
			{
				MessageBox.Show("Unable to open " + what, "Report", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		}

		private void buttonOpen_Click(object sender, EventArgs e)
		{
			Open(_filename);
		}

		private void buttonFolder_Click(object sender, EventArgs e)
		{
			Open(Path.GetDirectoryName(_filename));
		}

		private void InitializeComponent()
		{
			this.labelInfo = new System.Windows.Forms.Label();
			this.buttonOpen = new System.Windows.Forms.Button();
			this.buttonFolder = new System.Windows.Forms.Button();
			this.buttonClose = new System.Windows.Forms.Button();
			this.SuspendLayout();
			this.labelInfo.Location = new System.Drawing.Point(15, 15);
			this.labelInfo.Size = new System.Drawing.Size(420, 90);
			this.buttonOpen.Location = new System.Drawing.Point(15, 115);
			this.buttonOpen.Size = new System.Drawing.Size(130, 28);
			this.buttonOpen.Text = "Open Report";
			this.buttonOpen.Click += new System.EventHandler(this.buttonOpen_Click);
			this.buttonFolder.Location = new System.Drawing.Point(155, 115);
			this.buttonFolder.Size = new System.Drawing.Size(130, 28);
			this.buttonFolder.Text = "Open Folder";
			this.buttonFolder.Click += new System.EventHandler(this.buttonFolder_Click);
			this.buttonClose.Location = new System.Drawing.Point(305, 115);
			this.buttonClose.Size = new System.Drawing.Size(130, 28);
			this.buttonClose.Text = "Close";
			this.buttonClose.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.AcceptButton = this.buttonClose;
			this.ClientSize = new System.Drawing.Size(450, 155);
			this.Controls.Add(this.labelInfo);
			this.Controls.Add(this.buttonOpen);
			this.Controls.Add(this.buttonFolder);
			this.Controls.Add(this.buttonClose);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ReportComplete";
			this.Text = "Report Complete";
			this.ResumeLayout(false);
		}
	}
}
