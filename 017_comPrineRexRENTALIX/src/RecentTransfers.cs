/*
 * Lists the recently transferred file paths read from the registry, preselects the first, and
 * closes with OK only while an entry is selected, so TheSelection then holds a path. A double
 * click also closes with OK.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// Lists the recently transferred files (the "RecentTransfers" registry value, paths joined by
	/// '?', as TransferForm saves it) and returns the chosen one.
	/// </summary>
	public class RecentTransfers : System.Windows.Forms.Form
	{
		private ListBox listFiles;

		public RecentTransfers()
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			string s = (string)RegistryRelated.GetRENTALIXRegistryItem("RecentTransfers", "");
			if (s.Length > 0)
				listFiles.Items.AddRange(s.Split('?'));
			if (listFiles.Items.Count > 0)
				listFiles.SelectedIndex = 0;
		}

		public string TheSelection
		{
			get { return (string)listFiles.SelectedItem; }
		}

		private void InitializeComponent()
		{
			Button ok = new Button(), cancel = new Button();
			this.listFiles = new ListBox();
			this.listFiles.SetBounds(12, 12, 460, 180);
			this.listFiles.DoubleClick += new EventHandler(this.ok_Click);
			ok.Text = "Open";
			ok.SetBounds(316, 202, 75, 25);
			ok.Click += new EventHandler(this.ok_Click);
			cancel.Text = "Cancel";
			cancel.DialogResult = DialogResult.Cancel;
			cancel.SetBounds(398, 202, 75, 25);
			this.AcceptButton = ok;
			this.CancelButton = cancel;
			this.ClientSize = new System.Drawing.Size(484, 238);
			this.Controls.AddRange(new Control[] { listFiles, ok, cancel });
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Text = "Recent Transfers";
		}

		private void ok_Click(object sender, EventArgs e)
		{
			if (listFiles.SelectedIndex >= 0)
				this.DialogResult = DialogResult.OK;
		}
	}
}
