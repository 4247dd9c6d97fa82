/*
 * Lets the user choose how a report is started and exposes that choice as Action once the dialog
 * closes. The template list is filled from ReportTemplateManager and shows each item by its desc.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// First page of the report wizard: a quick one-sheet report from a location file (QUICK), a
	/// report from a saved template (FIRST, with SelectedTemplate, or null to pick one in the
	/// designer) or a new report (SECOND). Cancel gives CANCEL.
	/// </summary>
	public class ReportWiz_Start : System.Windows.Forms.Form
	{
		public enum StartActions
		{
			CANCEL,
			QUICK,
			FIRST,
			SECOND
		}

		private RadioButton radioQuick;
		private RadioButton radioTemplate;
		private RadioButton radioNew;
		private ListBox listTemplates;
		private StartActions _action = StartActions.CANCEL;
		private LicenseType _license;

		public ReportWiz_Start(LicenseType lic)
		{
			_license = lic;
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			listTemplates.Items.AddRange(ReportTemplateManager.GetTemplates());
			listTemplates.FormattingEnabled = true;
			// The Format handler shows the template description instead of ToString text; any item
			// that is not a ReportTemplateInfo makes the cast throw.
			listTemplates.Format += delegate(object s, ListControlConvertEventArgs e) { e.Value = ((ReportTemplateInfo)e.ListItem).desc; };
		}

		public StartActions Action
		{
			get { return _action; }
		}

		public ReportTemplateInfo SelectedTemplate
		{
			// Returns null unless the template option was chosen, and also null when no list item
			// is selected.
			get { return _action == StartActions.FIRST ? listTemplates.SelectedItem as ReportTemplateInfo : null; }
		}

		private void InitializeComponent()
		{
			Button next = new Button(), cancel = new Button();
			this.radioQuick = new RadioButton();
			this.radioTemplate = new RadioButton();
			this.radioNew = new RadioButton();
			this.listTemplates = new ListBox();
			this.radioQuick.Text = "Quick report: one sheet from a location file";
			this.radioQuick.Checked = true;
			this.radioQuick.SetBounds(12, 12, 340, 22);
			this.radioTemplate.Text = "Report from a saved template:";
			this.radioTemplate.SetBounds(12, 40, 340, 22);
			this.listTemplates.SetBounds(32, 64, 320, 100);
			this.listTemplates.SelectedIndexChanged += delegate { radioTemplate.Checked = true; };
			this.radioNew.Text = "Create a new report";
			this.radioNew.SetBounds(12, 172, 340, 22);
			next.Text = "Next >";
			next.SetBounds(196, 208, 75, 25);
			next.Click += new EventHandler(this.next_Click);
			cancel.Text = "Cancel";
			cancel.DialogResult = DialogResult.Cancel;
			cancel.SetBounds(278, 208, 75, 25);
			this.AcceptButton = next;
			this.CancelButton = cancel;
			this.ClientSize = new System.Drawing.Size(366, 244);
			this.Controls.AddRange(new Control[] { radioQuick, radioTemplate, listTemplates, radioNew, next, cancel });
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Text = "Advanced Report Generator";
		}

		private void next_Click(object sender, EventArgs e)
		{
			// The radio buttons share the form as their container, so at most one is checked;
			// Cancel never runs this and leaves CANCEL.
			if (radioQuick.Checked) _action = StartActions.QUICK;
			if (radioTemplate.Checked) _action = StartActions.FIRST;
			if (radioNew.Checked) _action = StartActions.SECOND;
			this.DialogResult = DialogResult.OK;
		}
	}
}
