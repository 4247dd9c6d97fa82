/*
 * Shows a fixed message made of RAPI2Wrapper.RAPIMESSAGE plus a power and USB hint; its OK button
 * only closes it.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// Shown when no device answers: what the transfer needs.
	/// </summary>
	public class SyncHelp : System.Windows.Forms.Form
	{
		public SyncHelp()
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
		}

		private void InitializeComponent()
		{
			Label text = new Label();
			Button ok = new Button();
			text.Text = RAPI2Wrapper.RAPIMESSAGE + "Check that the datalogger is powered on and connected to the USB port.";
			text.SetBounds(12, 12, 360, 96);
			ok.Text = "OK";
			ok.DialogResult = DialogResult.OK;
			ok.SetBounds(296, 112, 75, 25);
			this.AcceptButton = ok;
			this.ClientSize = new System.Drawing.Size(384, 148);
			this.Controls.AddRange(new Control[] { text, ok });
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Text = "Connecting to your Datalogger";
		}
	}
}
