/*
 * Lists the given site names in a fixed drop-down and takes a new name. The caller reads OldSite
 * and NewSite after the dialog returns OK.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// Picks one of the device's sites and a new name; the caller copies the site's locations
	/// under the new name into the upload grid.
	/// </summary>
	public class DuplicateSiteForm : System.Windows.Forms.Form
	{
		private ComboBox comboSites;
		private TextBox textNewSite;

		public DuplicateSiteForm(string[] sites)
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			comboSites.Items.AddRange(sites);
			// With an empty array nothing is selected, so OldSite stays "" and OK refuses to
			// close.
			if (sites.Length > 0)
				comboSites.SelectedIndex = 0;
		}

		public string OldSite
		{
			get { return comboSites.Text; }
		}

		public string NewSite
		{
			get { return textNewSite.Text.Trim(); }
		}

		private void InitializeComponent()
		{
			Label l1 = new Label(), l2 = new Label();
			Button ok = new Button(), cancel = new Button();
			this.comboSites = new ComboBox();
			this.textNewSite = new TextBox();
			l1.Text = "Site to duplicate:"; l1.SetBounds(12, 14, 110, 20);
			l2.Text = "New site name:"; l2.SetBounds(12, 44, 110, 20);
			this.comboSites.DropDownStyle = ComboBoxStyle.DropDownList;
			this.comboSites.SetBounds(126, 12, 200, 21);
			this.textNewSite.SetBounds(126, 42, 200, 20);
			ok.Text = "OK";
			ok.SetBounds(170, 78, 75, 25);
			ok.Click += new EventHandler(this.ok_Click);
			cancel.Text = "Cancel";
			cancel.DialogResult = DialogResult.Cancel;
			cancel.SetBounds(252, 78, 75, 25);
			this.AcceptButton = ok;
			this.CancelButton = cancel;
			this.ClientSize = new System.Drawing.Size(340, 114);
			this.Controls.AddRange(new Control[] { l1, l2, comboSites, textNewSite, ok, cancel });
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Text = "Duplicate Site Structure";
		}

		private void ok_Click(object sender, EventArgs e)
		{
			if (OldSite.Length == 0 || NewSite.Length == 0)
			{
				MessageBox.Show("Please select a site and enter a new site name.", "Duplicate Site", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				return;
			}
			// The OK button carries no DialogResult of its own, so setting it here is the only way
			// the dialog closes with OK, and invalid input keeps it open.
			this.DialogResult = DialogResult.OK;
		}
	}
}
