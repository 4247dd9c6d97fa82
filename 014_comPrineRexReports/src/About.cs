/*
 * Shows the product name and the version number of the assembly that holds this form. OK closes it
 * with DialogResult.OK.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// The report generator's about box.
	/// </summary>
	public class About : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label labelAbout;
		private System.Windows.Forms.Button buttonOK;

		public About()
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			labelAbout.Text = "Advanced Report Generator\n\nVersion " + typeof(About).Assembly.GetName().Version.ToString();
		}

		private void InitializeComponent()
		{
			this.labelAbout = new System.Windows.Forms.Label();
			this.buttonOK = new System.Windows.Forms.Button();
			this.SuspendLayout();
			this.labelAbout.Location = new System.Drawing.Point(15, 15);
			this.labelAbout.Size = new System.Drawing.Size(300, 80);
			this.labelAbout.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			this.buttonOK.Location = new System.Drawing.Point(120, 105);
			this.buttonOK.Size = new System.Drawing.Size(90, 28);
			this.buttonOK.Text = "OK";
			this.buttonOK.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.AcceptButton = this.buttonOK;
			this.ClientSize = new System.Drawing.Size(330, 145);
			this.Controls.Add(this.labelAbout);
			this.Controls.Add(this.buttonOK);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "About";
			this.Text = "About";
			this.ResumeLayout(false);
		}
	}
}
