/*
 * Shows the program name, the product version and the serial number stored in the registry, in a
 * fixed dialog that its one OK button closes.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// Program name, version and the stored serial number.
	/// </summary>
	public class About : System.Windows.Forms.Form
	{
		public About()
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
		}

		private void InitializeComponent()
		{
			Label name = new Label(), version = new Label(), serial = new Label();
			Button ok = new Button();
			name.Text = "RENTALIX";
			name.Font = new System.Drawing.Font(this.Font.FontFamily, 14F, System.Drawing.FontStyle.Bold);
			name.SetBounds(12, 12, 300, 28);
			version.Text = "Version " + Application.ProductVersion;
			version.SetBounds(12, 46, 300, 20);
			serial.Text = "Serial number: " + RegistryRelated.GetRENTALIXRegistryItem("LIC:Serial", "").ToString();
			serial.SetBounds(12, 70, 300, 20);
			ok.Text = "OK";
			ok.DialogResult = DialogResult.OK;
			ok.SetBounds(236, 100, 75, 25);
			this.AcceptButton = ok;
			this.CancelButton = ok;
			this.ClientSize = new System.Drawing.Size(324, 136);
			this.Controls.AddRange(new Control[] { name, version, serial, ok });
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Text = "About RENTALIX";
		}
	}
}
