/*
 * Each button writes one registry value and then closes the dialog: OK after marking the product
 * registered, Cancel after storing a snooze date. Closing the window any other way writes nothing
 * and also gives Cancel.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// The registration reminder. "Already registered" stores ProductRegistered = 1, which ends the
	/// reminders; "Remind me later" snoozes them for a week (RegisterRemindSnooze).
	/// </summary>
	public class Register : System.Windows.Forms.Form
	{
		public Register()
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
		}

		private void InitializeComponent()
		{
			Label text = new Label();
			Button done = new Button(), later = new Button();
			text.Text = "Please register your product with PrineRex to receive updates and support.";
			text.SetBounds(12, 12, 320, 40);
			done.Text = "Already Registered";
			done.SetBounds(12, 64, 150, 25);
			done.Click += new EventHandler(this.done_Click);
			later.Text = "Remind Me Later";
			later.SetBounds(182, 64, 150, 25);
			later.Click += new EventHandler(this.later_Click);
			this.ClientSize = new System.Drawing.Size(344, 100);
			this.Controls.AddRange(new Control[] { text, done, later });
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Text = "Register your Product";
		}

		private void done_Click(object sender, EventArgs e)
		{
			RegistryRelated.WriteRENTALIXRegistryItem("ProductRegistered", 1);
			this.DialogResult = DialogResult.OK;
		}

		private void later_Click(object sender, EventArgs e)
		{
			// The date is stored as text in the d-MMM-yyyy pattern, using the current culture's
			// month abbreviations.
			RegistryRelated.WriteRENTALIXRegistryItem("RegisterRemindSnooze", DateTime.Now.AddDays(7).ToString("d-MMM-yyyy"));
			this.DialogResult = DialogResult.Cancel;
		}
	}
}
