/*
 * Shows one text box per substitution key, filled from the report's stored defaults. On Next it
 * writes every box back under its key and saves the substitutions. _keys, _labels and _boxes are
 * parallel arrays matched by index, so all three must keep the same length and order.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Wizard step for the client and site text variables (CLIENTNAME, SITENAME, SITEADDRESS,
	/// SITEINFO); the values are kept with the other substitutions for the next report.
	/// </summary>
	public class ReportWiz_ClientInfo : System.Windows.Forms.Form
	{
		private static readonly string[] _keys = { "CLIENTNAME", "SITENAME", "SITEADDRESS", "SITEINFO" };
		private static readonly string[] _labels = { "Client Name:", "Site Name:", "Site Address:", "Site Information:" };

		private ReportFile _report;
		private System.Windows.Forms.TextBox[] _boxes = new System.Windows.Forms.TextBox[4];
		private System.Windows.Forms.Button buttonNext;
		private System.Windows.Forms.Button buttonCancel;

		public ReportWiz_ClientInfo(ReportFile report)
		{
			_report = report;
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			for (int i = 0; i < _keys.Length; i++)
			{
				// A key with no default gives an empty box instead of null.
				_boxes[i].Text = _report.TextSubstitutions.GetDefault(_keys[i]) ?? "";
			}
		}

		private void buttonNext_Click(object sender, EventArgs e)
		{
			for (int i = 0; i < _keys.Length; i++)
			{
				_report.TextSubstitutions.AddOld(_keys[i], _boxes[i].Text);
			}
			_report.TextSubstitutions.Save();
			DialogResult = System.Windows.Forms.DialogResult.Yes;
		}

		private void InitializeComponent()
		{
			this.SuspendLayout();
			int y = 15;
			for (int i = 0; i < _keys.Length; i++)
			{
				System.Windows.Forms.Label l = new System.Windows.Forms.Label();
				l.Location = new System.Drawing.Point(15, y + 3);
				l.Size = new System.Drawing.Size(120, 24);
				l.Text = _labels[i];
				this.Controls.Add(l);
				_boxes[i] = new System.Windows.Forms.TextBox();
				_boxes[i].Location = new System.Drawing.Point(140, y);
				_boxes[i].Name = "textBox" + _keys[i];
				bool multi = i >= 2;
				_boxes[i].Multiline = multi;
				_boxes[i].Size = new System.Drawing.Size(320, multi ? 60 : 24);
				this.Controls.Add(_boxes[i]);
				y += multi ? 70 : 34;
			}
			this.buttonNext = new System.Windows.Forms.Button();
			this.buttonNext.Location = new System.Drawing.Point(270, y + 5);
			this.buttonNext.Size = new System.Drawing.Size(90, 28);
			this.buttonNext.Text = "Next >";
			this.buttonNext.Click += new System.EventHandler(this.buttonNext_Click);
			this.buttonCancel = new System.Windows.Forms.Button();
			this.buttonCancel.Location = new System.Drawing.Point(370, y + 5);
			this.buttonCancel.Size = new System.Drawing.Size(90, 28);
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.CancelButton = this.buttonCancel;
			this.Controls.Add(this.buttonNext);
			this.Controls.Add(this.buttonCancel);
			this.ClientSize = new System.Drawing.Size(475, y + 45);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ReportWiz_ClientInfo";
			this.Text = "Client and Site Information";
			this.ResumeLayout(false);
		}
	}
}
