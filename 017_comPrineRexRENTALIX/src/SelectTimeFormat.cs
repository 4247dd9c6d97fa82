/*
 * Checks the radio button that matches the current time format when the dialog opens. On OK it
 * writes the chosen format string to the registry; Cancel writes nothing.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// Asks for the time format (12-hour, 24-hour or the default) and stores it as OverrideTimeFormat,
	/// as the Options menu does.
	/// </summary>
	public class SelectTimeFormat : System.Windows.Forms.Form
	{
		private RadioButton radio12;
		private RadioButton radio24;
		private RadioButton radioDefault;
		private Button buttonOK;
		private Button buttonCancel;

		public SelectTimeFormat()
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			// If the current format is none of the three types, no radio button starts checked,
			// and OK then stores the empty string, the same as Default.
			TimeFormat.TimeFormatType t = TimeFormat.CurrentFormat();
			radio12.Checked = t == TimeFormat.TimeFormatType.a12Hour;
			radio24.Checked = t == TimeFormat.TimeFormatType.a24Hour;
			radioDefault.Checked = t == TimeFormat.TimeFormatType.Default;
		}

		private void InitializeComponent()
		{
			this.radio12 = new RadioButton();
			this.radio24 = new RadioButton();
			this.radioDefault = new RadioButton();
			this.buttonOK = new Button();
			this.buttonCancel = new Button();
			this.radio12.Text = "12-Hour Clock (1:30:00 PM)";
			this.radio12.SetBounds(16, 12, 240, 24);
			this.radio24.Text = "24-Hour Clock (13:30:00)";
			this.radio24.SetBounds(16, 40, 240, 24);
			this.radioDefault.Text = "Default";
			this.radioDefault.SetBounds(16, 68, 240, 24);
			this.buttonOK.Text = "OK";
			this.buttonOK.SetBounds(100, 104, 75, 25);
			this.buttonOK.Click += new EventHandler(this.buttonOK_Click);
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.DialogResult = DialogResult.Cancel;
			this.buttonCancel.SetBounds(184, 104, 75, 25);
			this.AcceptButton = this.buttonOK;
			this.CancelButton = this.buttonCancel;
			this.ClientSize = new System.Drawing.Size(272, 140);
			this.Controls.AddRange(new Control[] { radio12, radio24, radioDefault, buttonOK, buttonCancel });
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Text = "Time Format";
		}

		private void buttonOK_Click(object sender, EventArgs e)
		{
			// Default stores an empty string, which is the value left when neither clock button is
			// checked.
			string s = "";
			if (radio12.Checked) s = TimeFormat.FormatString(TimeFormat.TimeFormatType.a12Hour);
			if (radio24.Checked) s = TimeFormat.FormatString(TimeFormat.TimeFormatType.a24Hour);
			RegistryRelated.WriteRENTALIXRegistryItem("OverrideTimeFormat", s);
			this.DialogResult = DialogResult.OK;
		}
	}
}
