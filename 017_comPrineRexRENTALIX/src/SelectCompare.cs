/*
 * Each of the four buttons closes the dialog through its DialogResult alone, with no handler code.
 * Escape and the close box give Cancel.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// Chooses the kind of comparison and answers by its result: Yes compares location files, OK
	/// compares days, Ignore runs automatic statistics, Cancel does nothing.
	/// </summary>
	public class SelectCompare : System.Windows.Forms.Form
	{
		public SelectCompare()
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
		}

		private void InitializeComponent()
		{
			Button files = new Button(), days = new Button(), stats = new Button(), cancel = new Button();
			files.Text = "Compare Location Files";
			files.DialogResult = DialogResult.Yes;
			files.SetBounds(12, 12, 220, 28);
			days.Text = "Compare Days in a Location";
			days.DialogResult = DialogResult.OK;
			days.SetBounds(12, 46, 220, 28);
			stats.Text = "Comparative Statistics";
			stats.DialogResult = DialogResult.Ignore;
			stats.SetBounds(12, 80, 220, 28);
			cancel.Text = "Cancel";
			cancel.DialogResult = DialogResult.Cancel;
			cancel.SetBounds(12, 122, 220, 28);
			this.CancelButton = cancel;
			this.ClientSize = new System.Drawing.Size(244, 162);
			this.Controls.AddRange(new Control[] { files, days, stats, cancel });
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Text = "Compare";
		}
	}
}
