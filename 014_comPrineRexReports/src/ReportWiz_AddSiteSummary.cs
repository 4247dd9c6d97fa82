/*
 * Collects a headline and four choices of site note kinds, and turns them into a Report_SiteTable
 * element that is either added to the report or written over an existing one. Call SetInPlaceEdit
 * before DoEdit to switch to replace mode and fill the controls from that element's storage.
 * Without that call the form starts with the default headline and all boxes unchecked, and Next
 * adds a new element.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Wizard step that adds (or edits) a Site Summary element, with the kinds of site notes to
	/// include.
	/// </summary>
	public class ReportWiz_AddSiteSummary : System.Windows.Forms.Form, IEditableDialog
	{
		private ReportFile _report;
		/// <summary>
		/// -1 means add; a value of 0 or more is the position that Update replaces, and only
		/// SetInPlaceEdit sets it.
		/// </summary>
		private int _inplaceedit = -1;
		private System.Windows.Forms.Label labelHeadline;
		private System.Windows.Forms.TextBox textBoxHeadline;
		private System.Windows.Forms.CheckBox checkBoxTextNotes;
		private System.Windows.Forms.CheckBox checkBoxPhotoNotes;
		private System.Windows.Forms.CheckBox checkBoxDrawingNotes;
		private System.Windows.Forms.CheckBox checkBoxWordNotes;
		private System.Windows.Forms.Button buttonNext;
		private System.Windows.Forms.Button buttonCancel;

		public ReportWiz_AddSiteSummary(ReportFile report)
		{
			_report = report;
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			textBoxHeadline.Text = "Site/Location Summary";
		}

		public void SetInPlaceEdit(IReportData data, int replacepos)
		{
			_inplaceedit = replacepos;
			// Storage of any other type leaves the controls unchanged, but the replace position is
			// still kept.
			Report_SiteTable_Storage s = data as Report_SiteTable_Storage;
			if (s != null)
			{
				textBoxHeadline.Text = s.headline;
				checkBoxTextNotes.Checked = s.textnotes;
				checkBoxPhotoNotes.Checked = s.photonotes;
				checkBoxDrawingNotes.Checked = s.drawingnotes;
				checkBoxWordNotes.Checked = s.wordnotes;
			}
		}

		public void DoEdit()
		{
			ShowDialog();
		}

		private void buttonNext_Click(object sender, EventArgs e)
		{
			Report_SiteTable element = new Report_SiteTable(textBoxHeadline.Text, checkBoxTextNotes.Checked,
				checkBoxPhotoNotes.Checked, checkBoxDrawingNotes.Checked, checkBoxWordNotes.Checked);
			element.Storage.DataPath = "";
			if (_inplaceedit >= 0)
			{
				_report.Update(element, _inplaceedit);
			}
			else
			{
				_report.Add(element);
			}
			// Setting DialogResult closes the modal dialog opened by DoEdit and returns Yes.
			DialogResult = System.Windows.Forms.DialogResult.Yes;
		}

		/// <summary>
		/// Places a 380 by 24 checkbox at x 15 and the given y and adds it to the form, so callers
		/// only keep the returned reference.
		/// </summary>
		private System.Windows.Forms.CheckBox MakeCheck(string text, int y)
		{
			System.Windows.Forms.CheckBox c = new System.Windows.Forms.CheckBox();
			c.Location = new System.Drawing.Point(15, y);
			c.Size = new System.Drawing.Size(380, 24);
			c.Text = text;
			this.Controls.Add(c);
			return c;
		}

		private void InitializeComponent()
		{
			this.labelHeadline = new System.Windows.Forms.Label();
			this.textBoxHeadline = new System.Windows.Forms.TextBox();
			this.buttonNext = new System.Windows.Forms.Button();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			this.labelHeadline.Location = new System.Drawing.Point(15, 15);
			this.labelHeadline.Size = new System.Drawing.Size(80, 24);
			this.labelHeadline.Text = "Headline:";
			this.textBoxHeadline.Location = new System.Drawing.Point(100, 12);
			this.textBoxHeadline.Size = new System.Drawing.Size(295, 24);
			this.Controls.Add(this.labelHeadline);
			this.Controls.Add(this.textBoxHeadline);
			this.checkBoxTextNotes = MakeCheck("Include Site Text Notes", 50);
			this.checkBoxPhotoNotes = MakeCheck("Include Site Photo Notes", 78);
			this.checkBoxDrawingNotes = MakeCheck("Include Site Drawing Notes", 106);
			this.checkBoxWordNotes = MakeCheck("Include Site Field Forms", 134);
			this.buttonNext.Location = new System.Drawing.Point(205, 170);
			this.buttonNext.Size = new System.Drawing.Size(90, 28);
			this.buttonNext.Text = "Next >";
			this.buttonNext.Click += new System.EventHandler(this.buttonNext_Click);
			this.buttonCancel.Location = new System.Drawing.Point(305, 170);
			this.buttonCancel.Size = new System.Drawing.Size(90, 28);
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.CancelButton = this.buttonCancel;
			this.Controls.Add(this.buttonNext);
			this.Controls.Add(this.buttonCancel);
			this.ClientSize = new System.Drawing.Size(410, 210);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ReportWiz_AddSiteSummary";
			this.Text = "Add Site Summary";
			this.ResumeLayout(false);
		}
	}
}
