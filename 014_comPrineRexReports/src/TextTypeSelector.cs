/*
 * A dialog with two radio buttons that chooses between recurring and prompted text. Recurring
 * starts checked, and OK and Cancel close it through their DialogResult values. TextMode maps any
 * state other than Prompted being checked to Recurring.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Asks whether a text block is recurring (the same text in every report) or prompted (picked
	/// from a category when the report is generated).
	/// </summary>
	public class TextTypeSelector : System.Windows.Forms.Form
	{
		public enum TextModeType { Recurring, Prompted };

		private System.Windows.Forms.RadioButton radioButtonRecurring;
		private System.Windows.Forms.RadioButton radioButtonPrompted;
		private System.Windows.Forms.Button buttonOK;
		private System.Windows.Forms.Button buttonCancel;

		public TextTypeSelector()
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
		}

		public TextModeType TextMode
		{
			get { return radioButtonPrompted.Checked ? TextModeType.Prompted : TextModeType.Recurring; }
		}

		private void InitializeComponent()
		{
			this.radioButtonRecurring = new System.Windows.Forms.RadioButton();
			this.radioButtonPrompted = new System.Windows.Forms.RadioButton();
			this.buttonOK = new System.Windows.Forms.Button();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			this.radioButtonRecurring.Location = new System.Drawing.Point(20, 15);
			this.radioButtonRecurring.Size = new System.Drawing.Size(380, 40);
			this.radioButtonRecurring.Text = "Recurring Text: the same text block appears in every report.";
			this.radioButtonRecurring.Checked = true;
			this.radioButtonPrompted.Location = new System.Drawing.Point(20, 60);
			this.radioButtonPrompted.Size = new System.Drawing.Size(380, 40);
			this.radioButtonPrompted.Text = "Prompted Text: a text block of a category is chosen when the report is generated.";
			this.buttonOK.Location = new System.Drawing.Point(210, 115);
			this.buttonOK.Size = new System.Drawing.Size(90, 28);
			this.buttonOK.Text = "OK";
			this.buttonOK.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.buttonCancel.Location = new System.Drawing.Point(310, 115);
			this.buttonCancel.Size = new System.Drawing.Size(90, 28);
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.AcceptButton = this.buttonOK;
			this.CancelButton = this.buttonCancel;
			this.ClientSize = new System.Drawing.Size(420, 155);
			this.Controls.Add(this.radioButtonRecurring);
			this.Controls.Add(this.radioButtonPrompted);
			this.Controls.Add(this.buttonOK);
			this.Controls.Add(this.buttonCancel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "TextTypeSelector";
			this.Text = "Select Text Type";
			this.ResumeLayout(false);
		}
	}
}
