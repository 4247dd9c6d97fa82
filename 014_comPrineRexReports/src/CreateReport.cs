/*
 * Lets the user choose how a new report is started, and the caller reads Mode after the dialog
 * closes. The questionnaire option is checked when the form opens.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// How a new report is made: by the expert input, the user input or the questionnaire.
	/// </summary>
	public class CreateReport : System.Windows.Forms.Form
	{
		public enum CreateMode
		{
			InputExpert,
			InputUser,
			InputQuestionaire
		}

		private RadioButton radioExpert;
		private RadioButton radioUser;
		private RadioButton radioQuestionaire;
		private LicenseType _license;

		public CreateReport(LicenseType lic)
		{
			_license = lic;
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
		}

		public CreateMode Mode
		{
			// Expert is the fallback when neither of the other two buttons is checked.
			get
			{
				if (radioUser.Checked) return CreateMode.InputUser;
				if (radioQuestionaire.Checked) return CreateMode.InputQuestionaire;
				return CreateMode.InputExpert;
			}
		}

		private void InitializeComponent()
		{
			Button ok = new Button(), cancel = new Button();
			this.radioExpert = new RadioButton();
			this.radioUser = new RadioButton();
			this.radioQuestionaire = new RadioButton();
			this.radioQuestionaire.Text = "Answer a questionnaire that builds the report";
			this.radioQuestionaire.Checked = true;
			this.radioQuestionaire.SetBounds(12, 12, 320, 22);
			this.radioUser.Text = "Start from a blank report (user)";
			this.radioUser.SetBounds(12, 40, 320, 22);
			this.radioExpert.Text = "Start from a blank report (expert)";
			this.radioExpert.SetBounds(12, 68, 320, 22);
			ok.Text = "OK";
			ok.DialogResult = DialogResult.OK;
			ok.SetBounds(176, 104, 75, 25);
			cancel.Text = "Cancel";
			cancel.DialogResult = DialogResult.Cancel;
			cancel.SetBounds(258, 104, 75, 25);
			this.AcceptButton = ok;
			this.CancelButton = cancel;
			this.ClientSize = new System.Drawing.Size(346, 140);
			this.Controls.AddRange(new Control[] { radioQuestionaire, radioUser, radioExpert, ok, cancel });
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Text = "Create Report";
		}
	}
}
