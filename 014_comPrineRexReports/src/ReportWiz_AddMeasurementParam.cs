/*
 * Dialog that builds a Report_MeasurementTable from the headline, the checked parameters and the
 * bar chart option. It appends the element to the report or, after SetInPlaceEdit, puts it in
 * place of the element at the given position. Next closes with Yes, and Cancel leaves the report
 * unchanged.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using com.PrineRex.Graph;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Wizard step that adds (or edits) a Measurement Parameter element: the parameters to tabulate
	/// (none checked means all measured ones).
	/// </summary>
	public class ReportWiz_AddMeasurementParam : System.Windows.Forms.Form, IEditableDialog
	{
		private ReportFile _report;
		/// <summary>
		/// -1 means append; SetInPlaceEdit sets the position to replace.
		/// </summary>
		private int _inplaceedit = -1;
		private System.Windows.Forms.Label labelInstructions;
		private System.Windows.Forms.TextBox textBoxHeadline;
		private System.Windows.Forms.CheckedListBox checkedListBoxParams;
		private System.Windows.Forms.CheckBox checkBoxBarChart;
		private System.Windows.Forms.Button buttonNext;
		private System.Windows.Forms.Button buttonCancel;

		public ReportWiz_AddMeasurementParam(ReportFile report)
		{
			_report = report;
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			textBoxHeadline.Text = "Detailed Measurement/Parameter Info";
			try
			{
				// If the parameter lookup throws, the list stays empty, and only parameters
				// restored by SetInPlaceEdit can be checked.
				checkedListBoxParams.Items.AddRange(AutoAxisStandards.GetAlphabetizedParameters(new ArrayList()));
			}
			catch { }
		}

		/// <summary>
		/// Must be called before DoEdit. Data of another storage type only sets the position to
		/// replace.
		/// </summary>
		public void SetInPlaceEdit(IReportData data, int replacepos)
		{
			_inplaceedit = replacepos;
			Report_MeasurementTable_Storage_New s = data as Report_MeasurementTable_Storage_New;
			if (s != null)
			{
				textBoxHeadline.Text = s.headline;
				checkBoxBarChart.Checked = s.includebarchart;
				if (s.tips != null)
				{
					foreach (string p in s.tips)
					{
						int i = checkedListBoxParams.Items.IndexOf(p);
						// A stored parameter missing from the list is appended so that it stays
						// checked instead of being lost.
						if (i < 0)
						{
							i = checkedListBoxParams.Items.Add(p);
						}
						checkedListBoxParams.SetItemChecked(i, true);
					}
				}
			}
		}

		public void DoEdit()
		{
			ShowDialog();
		}

		private void buttonNext_Click(object sender, EventArgs e)
		{
			// Copies the checked items in list order.
			string[] selected = new string[checkedListBoxParams.CheckedItems.Count];
			for (int i = 0; i < selected.Length; i++)
			{
				selected[i] = checkedListBoxParams.CheckedItems[i].ToString();
			}
			Report_MeasurementTable element = new Report_MeasurementTable(selected, checkBoxBarChart.Checked);
			element.Storage.HeadLine = textBoxHeadline.Text;
			if (_inplaceedit >= 0)
			{
				_report.Update(element, _inplaceedit);
			}
			else
			{
				_report.Add(element);
			}
			DialogResult = System.Windows.Forms.DialogResult.Yes;
		}

		private void InitializeComponent()
		{
			this.labelInstructions = new System.Windows.Forms.Label();
			this.textBoxHeadline = new System.Windows.Forms.TextBox();
			this.checkedListBoxParams = new System.Windows.Forms.CheckedListBox();
			this.checkBoxBarChart = new System.Windows.Forms.CheckBox();
			this.buttonNext = new System.Windows.Forms.Button();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			this.labelInstructions.Location = new System.Drawing.Point(15, 10);
			this.labelInstructions.Size = new System.Drawing.Size(380, 40);
			this.labelInstructions.Text = "Enter a headline and check the parameters to tabulate. With none checked, every measured parameter is included.";
			this.textBoxHeadline.Location = new System.Drawing.Point(15, 55);
			this.textBoxHeadline.Size = new System.Drawing.Size(380, 24);
			this.checkedListBoxParams.Location = new System.Drawing.Point(15, 88);
			this.checkedListBoxParams.Size = new System.Drawing.Size(380, 200);
			this.checkedListBoxParams.CheckOnClick = true;
			this.checkBoxBarChart.Location = new System.Drawing.Point(15, 295);
			this.checkBoxBarChart.Size = new System.Drawing.Size(380, 24);
			this.checkBoxBarChart.Text = "Include a bar chart";
			this.buttonNext.Location = new System.Drawing.Point(205, 330);
			this.buttonNext.Size = new System.Drawing.Size(90, 28);
			this.buttonNext.Text = "Next >";
			this.buttonNext.Click += new System.EventHandler(this.buttonNext_Click);
			this.buttonCancel.Location = new System.Drawing.Point(305, 330);
			this.buttonCancel.Size = new System.Drawing.Size(90, 28);
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.CancelButton = this.buttonCancel;
			this.Controls.Add(this.labelInstructions);
			this.Controls.Add(this.textBoxHeadline);
			this.Controls.Add(this.checkedListBoxParams);
			this.Controls.Add(this.checkBoxBarChart);
			this.Controls.Add(this.buttonNext);
			this.Controls.Add(this.buttonCancel);
			this.ClientSize = new System.Drawing.Size(410, 370);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ReportWiz_AddMeasurementParam";
			this.Text = "Add Measurement Parameters";
			this.ResumeLayout(false);
		}
	}
}
