using System;
using System.Data;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// Shows the table's first time and asks what it should have been; SelectedSpan is the
	/// difference, which DataRelated.AdjustTime adds to every row.
	/// </summary>
	public class FixTime : System.Windows.Forms.Form
	{
		private DateTimePicker pickerCorrect;
		private Label labelFirst;
		private Button buttonOK;
		private Button buttonCancel;
		private DateTime _first = DateTime.Now;

		public FixTime(DataTable table)
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			if (table.Rows.Count > 0 && table.Rows[0][0] is DateTime)
				_first = (DateTime)table.Rows[0][0];
			string fmt = TimeFormat.FormatString(TimeFormat.TimeDetailsType.All);
			labelFirst.Text = "First sample: " + _first.ToString(fmt);
			pickerCorrect.CustomFormat = fmt;
			pickerCorrect.Value = _first;
		}

		public TimeSpan SelectedSpan
		{
			get { return pickerCorrect.Value - _first; }
		}

		private void InitializeComponent()
		{
			Label l1 = new Label();
			this.labelFirst = new Label();
			this.pickerCorrect = new DateTimePicker();
			this.buttonOK = new Button();
			this.buttonCancel = new Button();
			this.labelFirst.SetBounds(12, 12, 300, 20);
			l1.Text = "Correct time of the first sample:";
			l1.SetBounds(12, 40, 300, 20);
			this.pickerCorrect.Format = DateTimePickerFormat.Custom;
			this.pickerCorrect.ShowUpDown = true;
			this.pickerCorrect.SetBounds(12, 62, 220, 20);
			this.buttonOK.Text = "OK";
			this.buttonOK.DialogResult = DialogResult.OK;
			this.buttonOK.SetBounds(156, 98, 75, 25);
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.DialogResult = DialogResult.Cancel;
			this.buttonCancel.SetBounds(238, 98, 75, 25);
			this.AcceptButton = this.buttonOK;
			this.CancelButton = this.buttonCancel;
			this.ClientSize = new System.Drawing.Size(326, 134);
			this.Controls.AddRange(new Control[] { labelFirst, l1, pickerCorrect, buttonOK, buttonCancel });
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Text = "Correct Time";
		}
	}
}
