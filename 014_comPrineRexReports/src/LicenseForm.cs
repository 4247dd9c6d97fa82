/*
 * Modal dialog that shows the given serial prefilled and hands back the typed serial and key with
 * surrounding spaces trimmed; OK and Cancel, also reached by Enter and Esc, close it with the
 * matching DialogResult.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Asks for the serial number and licence key of the Advanced Report Generator. It only takes
	/// what the user types; the caller checks the pair.
	/// </summary>
	public class LicenseForm : System.Windows.Forms.Form
	{
		private TextBox textBoxSerial;
		private TextBox textBoxKey;

		public LicenseForm(string serial)
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			textBoxSerial.Text = serial;
		}

		public string Serial
		{
			get { return textBoxSerial.Text.Trim(); }
		}

		public string Key
		{
			get { return textBoxKey.Text.Trim(); }
		}

		private void InitializeComponent()
		{
			Label text = new Label(), l1 = new Label(), l2 = new Label();
			Button ok = new Button(), cancel = new Button();
			this.textBoxSerial = new TextBox();
			this.textBoxKey = new TextBox();
			text.Text = "Enter the serial number and licence key you received with the Advanced Report Generator.";
			text.SetBounds(12, 10, 330, 34);
			l1.Text = "Serial number:"; l1.SetBounds(12, 52, 100, 20);
			l2.Text = "Licence key:"; l2.SetBounds(12, 82, 100, 20);
			this.textBoxSerial.SetBounds(116, 50, 226, 20);
			this.textBoxKey.SetBounds(116, 80, 226, 20);
			ok.Text = "OK";
			ok.DialogResult = DialogResult.OK;
			ok.SetBounds(186, 116, 75, 25);
			cancel.Text = "Cancel";
			cancel.DialogResult = DialogResult.Cancel;
			cancel.SetBounds(268, 116, 75, 25);
			this.AcceptButton = ok;
			this.CancelButton = cancel;
			this.ClientSize = new System.Drawing.Size(356, 152);
			this.Controls.AddRange(new Control[] { text, l1, l2, textBoxSerial, textBoxKey, ok, cancel });
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Text = "Advanced Report Generator Licence";
		}
	}
}
