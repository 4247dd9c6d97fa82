/*
 * Asks whether a location is part of a health care facility, with four answers: yes or no for this
 * location, or yes or no for all. Each button passes its answer to Answer, which stores it and
 * sets DialogResult.OK to close the dialog. The caller then reads HeathCare. The control box is
 * hidden, so the buttons are how the user closes the dialog.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Asks whether a location belongs to a health care facility (which changes the limits used),
	/// for this location or for all of them.
	/// </summary>
	public class HealthCarePrompt : System.Windows.Forms.Form
	{
		/// <summary>
		/// No for this location maps to NotSet, the same value as before any answer, so the two
		/// cannot be told apart.
		/// </summary>
		public enum HealthCareStatus { NotSet, YesThis, allHealthCare, noHealthCare };

		private HealthCareStatus _status = HealthCareStatus.NotSet;
		private System.Windows.Forms.Label labelPrompt;
		private System.Windows.Forms.Button buttonYes;
		private System.Windows.Forms.Button buttonNo;
		private System.Windows.Forms.Button buttonYesAll;
		private System.Windows.Forms.Button buttonNoAll;

		public HealthCarePrompt(string path)
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			labelPrompt.Text = "Is the location \"" + StringRelated.SensibleLocationName(path) + "\" part of a health care facility?";
		}

		/// <summary>
		/// The answer; NotSet when answered No for this location only.
		/// </summary>
		public HealthCareStatus HeathCare
		{
			get { return _status; }
		}

		private void Answer(HealthCareStatus status)
		{
			_status = status;
			DialogResult = System.Windows.Forms.DialogResult.OK;
		}

		/// <summary>
		/// Puts every button in one row at y 70. Callers step x by 103, which is the 95 width plus
		/// a gap of 8.
		/// </summary>
		private System.Windows.Forms.Button MakeButton(string text, int x, EventHandler click)
		{
			System.Windows.Forms.Button b = new System.Windows.Forms.Button();
			b.Location = new System.Drawing.Point(x, 70);
			b.Size = new System.Drawing.Size(95, 28);
			b.Text = text;
			b.Click += click;
			this.Controls.Add(b);
			return b;
		}

		private void InitializeComponent()
		{
			this.labelPrompt = new System.Windows.Forms.Label();
			this.SuspendLayout();
			this.labelPrompt.Location = new System.Drawing.Point(15, 15);
			this.labelPrompt.Size = new System.Drawing.Size(410, 45);
			this.Controls.Add(this.labelPrompt);
			this.buttonYes = MakeButton("Yes", 15, delegate { Answer(HealthCareStatus.YesThis); });
			this.buttonNo = MakeButton("No", 118, delegate { Answer(HealthCareStatus.NotSet); });
			this.buttonYesAll = MakeButton("Yes to All", 221, delegate { Answer(HealthCareStatus.allHealthCare); });
			this.buttonNoAll = MakeButton("No to All", 324, delegate { Answer(HealthCareStatus.noHealthCare); });
			this.ClientSize = new System.Drawing.Size(435, 110);
			this.ControlBox = false;
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Name = "HealthCarePrompt";
			this.Text = "Health Care Facility";
			this.ResumeLayout(false);
		}
	}
}
