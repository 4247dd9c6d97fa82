/*
 * A wizard dialog that collects options for a site/location detail element of a report. The
 * constructor seeds the graph style and point limit from registry values. When Next is clicked,
 * the form reads every checkbox and radio button into a new Report_Locations and either appends it
 * to the report or replaces an existing entry. It then saves the graph style and limit back to the
 * registry. To edit an existing entry instead of adding one, call SetInPlaceEdit before DoEdit, so
 * the edit index and control values are in place when the dialog opens.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using com.PrineRex.Shared;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Report wizard frame for add location.
	/// </summary>
	public class ReportWiz_AddLocation : Form,IEditableDialog
	{
		private System.Windows.Forms.Button buttonNext;
		private System.Windows.Forms.Button buttonCancel;
		private System.Windows.Forms.CheckBox checkBoxPhoto;
		private System.Windows.Forms.CheckBox checkBoxStats;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.CheckBox checkBoxDrawing;
		private System.Windows.Forms.GroupBox groupBoxAutomatic;
		private System.Windows.Forms.CheckBox checkBoxIncludeGraph;
		private System.ComponentModel.Container components = null;
		private System.Windows.Forms.GroupBox groupBox3;
		private System.Windows.Forms.TextBox textBoxLimit;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.CheckBox checkBoxNotes;
		private System.Windows.Forms.CheckBox checkBoxEvents;
		private System.Windows.Forms.CheckBox checkBoxAvgPoints;
		private System.Windows.Forms.CheckBox checkBoxLimit;
		private System.Windows.Forms.CheckBox checkBoxEventNotes;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.LinkLabel linkLabelHelp;
		private System.Windows.Forms.CheckBox checkBoxWordNotes;
		private System.Windows.Forms.CheckBox checkBoxGraphNote;
		private System.Windows.Forms.CheckBox checkBox3D;
		private System.Windows.Forms.CheckBox checkBoxMarkers;
		private System.Windows.Forms.RadioButton radioButtonStrip;
		private System.Windows.Forms.RadioButton radioButtonScatter;
		private System.Windows.Forms.LinkLabel linkLabelPhotoNote;
		private System.Windows.Forms.LinkLabel linkLabelGraphFileHelp;

		/// <summary>
		/// The report that receives the element when Next is clicked, through Add or Update.
		/// </summary>
		private ReportFile _report;
		private LicenseType _licensemode;
		public LicenseType LicenseMode { get { return _licensemode; } set { _licensemode=value; } }
		/// <summary>
		/// Applicable for situations where a wizard is used for an editing situation.  The
		/// value is the index into the field list where the in-place substitution is to
		/// take place.  A value of less than zero means that the combination of not set and
		/// set to -1 both cause this add to be an add and not an edit.
		/// </summary>
		private int _inplaceedit=-1;

		/// <summary>
		/// Initializes a new instance of the <see cref="ReportWiz_AddLocation"/> class.
		/// </summary>
		/// <param name="report">Report to add locations to.</param>
		/// <param name="lic">License mode to use for the options.</param>
		public ReportWiz_AddLocation(ReportFile report, LicenseType lic)
		{
			_licensemode=lic;
			_report=report;
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);

			// A stored value above zero means strip style. The default of 1 makes strip the choice
			// on first use, and buttonNext_Click writes back 1 or 0.
			bool stripmode=(int)RegistryRelated.GetRENTALIXRegistryItem("ReportWiz_LocationGraphType",1)>0;
			radioButtonStrip.Checked=stripmode;
			radioButtonScatter.Checked=!stripmode;

			// Next stores -1 when no limit is wanted, so a non-positive value clears the box.
			// Setting the text raises textBoxLimit_TextChanged, which checks checkBoxLimit.
			// Unchecking after the text is set keeps the box unchecked in the disabled case.
			int defmax=(int)RegistryRelated.GetRENTALIXRegistryItem("ReportWiz_LocationMaxPoints",25);
			if (defmax>0)
				textBoxLimit.Text=defmax.ToString();
			else
			{
				textBoxLimit.Text="";
				checkBoxLimit.Checked=false;
			}
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.buttonNext = new System.Windows.Forms.Button();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.checkBoxNotes = new System.Windows.Forms.CheckBox();
			this.checkBoxPhoto = new System.Windows.Forms.CheckBox();
			this.checkBoxStats = new System.Windows.Forms.CheckBox();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.linkLabelGraphFileHelp = new System.Windows.Forms.LinkLabel();
			this.linkLabelPhotoNote = new System.Windows.Forms.LinkLabel();
			this.checkBoxGraphNote = new System.Windows.Forms.CheckBox();
			this.checkBoxWordNotes = new System.Windows.Forms.CheckBox();
			this.checkBoxEventNotes = new System.Windows.Forms.CheckBox();
			this.checkBoxDrawing = new System.Windows.Forms.CheckBox();
			this.checkBoxIncludeGraph = new System.Windows.Forms.CheckBox();
			this.groupBoxAutomatic = new System.Windows.Forms.GroupBox();
			this.checkBox3D = new System.Windows.Forms.CheckBox();
			this.checkBoxMarkers = new System.Windows.Forms.CheckBox();
			this.label1 = new System.Windows.Forms.Label();
			this.radioButtonStrip = new System.Windows.Forms.RadioButton();
			this.radioButtonScatter = new System.Windows.Forms.RadioButton();
			this.checkBoxEvents = new System.Windows.Forms.CheckBox();
			this.groupBox3 = new System.Windows.Forms.GroupBox();
			this.checkBoxLimit = new System.Windows.Forms.CheckBox();
			this.checkBoxAvgPoints = new System.Windows.Forms.CheckBox();
			this.label2 = new System.Windows.Forms.Label();
			this.textBoxLimit = new System.Windows.Forms.TextBox();
			this.linkLabelHelp = new System.Windows.Forms.LinkLabel();
			this.groupBox1.SuspendLayout();
			this.groupBoxAutomatic.SuspendLayout();
			this.groupBox3.SuspendLayout();
			this.SuspendLayout();
			// 
			// buttonNext
			// 
			this.buttonNext.Location = new System.Drawing.Point(500, 457);
			this.buttonNext.Name = "buttonNext";
			this.buttonNext.Size = new System.Drawing.Size(108, 60);
			this.buttonNext.TabIndex = 4;
			this.buttonNext.Text = "Next >>";
			this.buttonNext.Click += new System.EventHandler(this.buttonNext_Click);
			// 
			// buttonCancel
			// 
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.buttonCancel.Location = new System.Drawing.Point(404, 457);
			this.buttonCancel.Name = "buttonCancel";
			this.buttonCancel.Size = new System.Drawing.Size(90, 60);
			this.buttonCancel.TabIndex = 5;
			this.buttonCancel.Text = "Cancel";
			// 
			// checkBoxNotes
			// 
			this.checkBoxNotes.Location = new System.Drawing.Point(14, 28);
			this.checkBoxNotes.Name = "checkBoxNotes";
			this.checkBoxNotes.Size = new System.Drawing.Size(125, 27);
			this.checkBoxNotes.TabIndex = 0;
			this.checkBoxNotes.Text = "Text Notes";
			// 
			// checkBoxPhoto
			// 
			this.checkBoxPhoto.Location = new System.Drawing.Point(154, 28);
			this.checkBoxPhoto.Name = "checkBoxPhoto";
			this.checkBoxPhoto.Size = new System.Drawing.Size(115, 27);
			this.checkBoxPhoto.TabIndex = 1;
			this.checkBoxPhoto.Text = "Photo Notes";
			// 
			// checkBoxStats
			// 
			this.checkBoxStats.Location = new System.Drawing.Point(293, 65);
			this.checkBoxStats.Name = "checkBoxStats";
			this.checkBoxStats.Size = new System.Drawing.Size(125, 27);
			this.checkBoxStats.TabIndex = 6;
			this.checkBoxStats.Text = "Trend Log Stats";
			// 
			// groupBox1
			// 
			this.groupBox1.Controls.Add(this.linkLabelGraphFileHelp);
			this.groupBox1.Controls.Add(this.linkLabelPhotoNote);
			this.groupBox1.Controls.Add(this.checkBoxGraphNote);
			this.groupBox1.Controls.Add(this.checkBoxWordNotes);
			this.groupBox1.Controls.Add(this.checkBoxEventNotes);
			this.groupBox1.Controls.Add(this.checkBoxPhoto);
			this.groupBox1.Controls.Add(this.checkBoxStats);
			this.groupBox1.Controls.Add(this.checkBoxDrawing);
			this.groupBox1.Controls.Add(this.checkBoxNotes);
			this.groupBox1.Location = new System.Drawing.Point(19, 138);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.Size = new System.Drawing.Size(591, 117);
			this.groupBox1.TabIndex = 1;
			this.groupBox1.TabStop = false;
			this.groupBox1.Text = "Include Site / Location Elements";
			// 
			// linkLabelGraphFileHelp
			// 
			this.linkLabelGraphFileHelp.AutoSize = true;
			this.linkLabelGraphFileHelp.Location = new System.Drawing.Point(528, 33);
			this.linkLabelGraphFileHelp.Name = "linkLabelGraphFileHelp";
			this.linkLabelGraphFileHelp.Size = new System.Drawing.Size(16, 17);
			this.linkLabelGraphFileHelp.TabIndex = 9;
			this.linkLabelGraphFileHelp.TabStop = true;
			this.linkLabelGraphFileHelp.Text = "?";
			this.linkLabelGraphFileHelp.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelGraphFileHelp_LinkClicked);
			// 
			// linkLabelPhotoNote
			// 
			this.linkLabelPhotoNote.AutoSize = true;
			this.linkLabelPhotoNote.Location = new System.Drawing.Point(251, 33);
			this.linkLabelPhotoNote.Name = "linkLabelPhotoNote";
			this.linkLabelPhotoNote.Size = new System.Drawing.Size(16, 17);
			this.linkLabelPhotoNote.TabIndex = 8;
			this.linkLabelPhotoNote.TabStop = true;
			this.linkLabelPhotoNote.Text = "?";
			this.linkLabelPhotoNote.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelPhotoNote_LinkClicked);
			// 
			// checkBoxGraphNote
			// 
			this.checkBoxGraphNote.Location = new System.Drawing.Point(437, 28);
			this.checkBoxGraphNote.Name = "checkBoxGraphNote";
			this.checkBoxGraphNote.Size = new System.Drawing.Size(103, 27);
			this.checkBoxGraphNote.TabIndex = 3;
			this.checkBoxGraphNote.Text = "Graph Files";
			// 
			// checkBoxWordNotes
			// 
			this.checkBoxWordNotes.Location = new System.Drawing.Point(14, 65);
			this.checkBoxWordNotes.Name = "checkBoxWordNotes";
			this.checkBoxWordNotes.Size = new System.Drawing.Size(125, 27);
			this.checkBoxWordNotes.TabIndex = 4;
			this.checkBoxWordNotes.Text = "Field Forms";
			// 
			// checkBoxEventNotes
			// 
			this.checkBoxEventNotes.Location = new System.Drawing.Point(293, 28);
			this.checkBoxEventNotes.Name = "checkBoxEventNotes";
			this.checkBoxEventNotes.Size = new System.Drawing.Size(125, 27);
			this.checkBoxEventNotes.TabIndex = 2;
			this.checkBoxEventNotes.Text = "Event Notes";
			// 
			// checkBoxDrawing
			// 
			this.checkBoxDrawing.Location = new System.Drawing.Point(154, 65);
			this.checkBoxDrawing.Name = "checkBoxDrawing";
			this.checkBoxDrawing.Size = new System.Drawing.Size(124, 27);
			this.checkBoxDrawing.TabIndex = 5;
			this.checkBoxDrawing.Text = "Drawing Notes";
			// 
			// checkBoxIncludeGraph
			// 
			this.checkBoxIncludeGraph.AutoSize = true;
			this.checkBoxIncludeGraph.Location = new System.Drawing.Point(19, 28);
			this.checkBoxIncludeGraph.Name = "checkBoxIncludeGraph";
			this.checkBoxIncludeGraph.Size = new System.Drawing.Size(232, 21);
			this.checkBoxIncludeGraph.TabIndex = 0;
			this.checkBoxIncludeGraph.Text = "Include Graph for trend log data";
			// 
			// groupBoxAutomatic
			// 
			this.groupBoxAutomatic.Controls.Add(this.checkBox3D);
			this.groupBoxAutomatic.Controls.Add(this.checkBoxMarkers);
			this.groupBoxAutomatic.Controls.Add(this.label1);
			this.groupBoxAutomatic.Controls.Add(this.radioButtonStrip);
			this.groupBoxAutomatic.Controls.Add(this.radioButtonScatter);
			this.groupBoxAutomatic.Controls.Add(this.checkBoxEvents);
			this.groupBoxAutomatic.Controls.Add(this.checkBoxIncludeGraph);
			this.groupBoxAutomatic.Location = new System.Drawing.Point(19, 265);
			this.groupBoxAutomatic.Name = "groupBoxAutomatic";
			this.groupBoxAutomatic.Size = new System.Drawing.Size(591, 173);
			this.groupBoxAutomatic.TabIndex = 3;
			this.groupBoxAutomatic.TabStop = false;
			this.groupBoxAutomatic.Text = "Automatic Graphing";
			// 
			// checkBox3D
			// 
			this.checkBox3D.AutoSize = true;
			this.checkBox3D.Location = new System.Drawing.Point(317, 129);
			this.checkBox3D.Name = "checkBox3D";
			this.checkBox3D.Size = new System.Drawing.Size(122, 21);
			this.checkBox3D.TabIndex = 6;
			this.checkBox3D.Text = "Display as 3-D";
			// 
			// checkBoxMarkers
			// 
			this.checkBoxMarkers.AutoSize = true;
			this.checkBoxMarkers.Location = new System.Drawing.Point(317, 96);
			this.checkBoxMarkers.Name = "checkBoxMarkers";
			this.checkBoxMarkers.Size = new System.Drawing.Size(119, 21);
			this.checkBoxMarkers.TabIndex = 4;
			this.checkBoxMarkers.Text = "Show Markers";
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(313, 32);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(63, 23);
			this.label1.TabIndex = 4;
			this.label1.Text = "Style:";
			// 
			// radioButtonStrip
			// 
			this.radioButtonStrip.AutoSize = true;
			this.radioButtonStrip.Location = new System.Drawing.Point(379, 60);
			this.radioButtonStrip.Name = "radioButtonStrip";
			this.radioButtonStrip.Size = new System.Drawing.Size(171, 21);
			this.radioButtonStrip.TabIndex = 2;
			this.radioButtonStrip.Text = "Strip (multi-parameter)";
			// 
			// radioButtonScatter
			// 
			this.radioButtonScatter.AutoSize = true;
			this.radioButtonScatter.Location = new System.Drawing.Point(379, 32);
			this.radioButtonScatter.Name = "radioButtonScatter";
			this.radioButtonScatter.Size = new System.Drawing.Size(180, 21);
			this.radioButtonScatter.TabIndex = 1;
			this.radioButtonScatter.Text = "Trend (multi-parameter)";
			// 
			// checkBoxEvents
			// 
			this.checkBoxEvents.AutoSize = true;
			this.checkBoxEvents.Location = new System.Drawing.Point(19, 96);
			this.checkBoxEvents.Name = "checkBoxEvents";
			this.checkBoxEvents.Size = new System.Drawing.Size(156, 21);
			this.checkBoxEvents.TabIndex = 3;
			this.checkBoxEvents.Text = "Include Event Notes";
			// 
			// groupBox3
			// 
			this.groupBox3.Controls.Add(this.checkBoxLimit);
			this.groupBox3.Controls.Add(this.checkBoxAvgPoints);
			this.groupBox3.Controls.Add(this.label2);
			this.groupBox3.Controls.Add(this.textBoxLimit);
			this.groupBox3.Location = new System.Drawing.Point(19, 14);
			this.groupBox3.Name = "groupBox3";
			this.groupBox3.Size = new System.Drawing.Size(591, 111);
			this.groupBox3.TabIndex = 0;
			this.groupBox3.TabStop = false;
			this.groupBox3.Text = "Limit Points";
			// 
			// checkBoxLimit
			// 
			this.checkBoxLimit.AutoSize = true;
			this.checkBoxLimit.Location = new System.Drawing.Point(14, 27);
			this.checkBoxLimit.Name = "checkBoxLimit";
			this.checkBoxLimit.Size = new System.Drawing.Size(324, 21);
			this.checkBoxLimit.TabIndex = 0;
			this.checkBoxLimit.Text = "Limit display of location detail to a maximum of ";
			// 
			// checkBoxAvgPoints
			// 
			this.checkBoxAvgPoints.AutoSize = true;
			this.checkBoxAvgPoints.Location = new System.Drawing.Point(58, 65);
			this.checkBoxAvgPoints.Name = "checkBoxAvgPoints";
			this.checkBoxAvgPoints.Size = new System.Drawing.Size(212, 21);
			this.checkBoxAvgPoints.TabIndex = 3;
			this.checkBoxAvgPoints.Text = "Average the reduced values.";
			// 
			// label2
			// 
			this.label2.AutoSize = true;
			this.label2.Location = new System.Drawing.Point(403, 29);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(162, 17);
			this.label2.TabIndex = 2;
			this.label2.Text = "rows by down-sampling. ";
			this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// textBoxLimit
			// 
			this.textBoxLimit.Location = new System.Drawing.Point(338, 24);
			this.textBoxLimit.Name = "textBoxLimit";
			this.textBoxLimit.Size = new System.Drawing.Size(58, 22);
			this.textBoxLimit.TabIndex = 1;
			this.textBoxLimit.TextChanged += new System.EventHandler(this.textBoxLimit_TextChanged);
			// 
			// linkLabelHelp
			// 
			this.linkLabelHelp.AutoSize = true;
			this.linkLabelHelp.Location = new System.Drawing.Point(19, 457);
			this.linkLabelHelp.Name = "linkLabelHelp";
			this.linkLabelHelp.Size = new System.Drawing.Size(119, 17);
			this.linkLabelHelp.TabIndex = 0;
			this.linkLabelHelp.TabStop = true;
			this.linkLabelHelp.Text = "Need some help?";
			this.linkLabelHelp.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelHelp_LinkClicked);
			// 
			// ReportWiz_AddLocation
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
			this.ClientSize = new System.Drawing.Size(625, 529);
			this.ControlBox = false;
			this.Controls.Add(this.linkLabelHelp);
			this.Controls.Add(this.groupBox3);
			this.Controls.Add(this.buttonCancel);
			this.Controls.Add(this.buttonNext);
			this.Controls.Add(this.groupBox1);
			this.Controls.Add(this.groupBoxAutomatic);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Name = "ReportWiz_AddLocation";
			this.Text = "Add Site/Location Detail";
			this.groupBox1.ResumeLayout(false);
			this.groupBox1.PerformLayout();
			this.groupBoxAutomatic.ResumeLayout(false);
			this.groupBoxAutomatic.PerformLayout();
			this.groupBox3.ResumeLayout(false);
			this.groupBox3.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion

		/// <summary>
		/// Called when [button next click].
		/// </summary>
		/// <param name="sender">Object sending this message.</param>
		/// <param name="e">Event arguments.</param>
		private void buttonNext_Click(object sender, System.EventArgs e)
		{
			// -1 stands for no limit and is what reaches Report_Locations unless a valid number is
			// parsed.
			int limit=-1;
			if (checkBoxLimit.Checked)
			{
				try
				{
					// A parse failure leaves limit at -1, so the range check below is skipped. For
					// example, "abc" gives no limit and no warning, while "0" or "250" parse and
					// trigger the warning.
					limit=int.Parse(textBoxLimit.Text);
				}
				catch{}
				if (limit>=0)
				{
					if (limit<1||limit>200)
					{
						MessageBox.Show("Invalid limit number, please enter a number from 1 to 200.","Limit",MessageBoxButtons.OK,MessageBoxIcon.Warning);
						limit=-1;
						// Returning here keeps the dialog open with nothing added to the report
						// and nothing written to the registry.
						return;
					}
				}
			}
			// XY is the fallback whenever the strip button is not checked.
			Report_Locations_Storage.ChartType ct=Report_Locations_Storage.ChartType.XY;
			if (radioButtonStrip.Checked)
				ct=Report_Locations_Storage.ChartType.Strip;
			Report_Locations newfield=new Report_Locations(
				limit,checkBoxAvgPoints.Checked,checkBoxNotes.Checked,
				checkBoxPhoto.Checked,checkBoxDrawing.Checked,
				checkBoxStats.Checked,checkBoxIncludeGraph.Checked,
				checkBoxEvents.Checked,checkBoxWordNotes.Checked,
				checkBoxGraphNote.Checked,checkBoxMarkers.Checked,
				checkBox3D.Checked,ct);
			// Only a non-negative index recorded by SetInPlaceEdit turns this into a replacement;
			// the initial -1 means append.
			if (_inplaceedit>=0)
				_report.Update(newfield,_inplaceedit);
			else
				_report.Add(newfield);

			if (ct==Report_Locations_Storage.ChartType.Strip)
				RegistryRelated.WriteRENTALIXRegistryItem("ReportWiz_LocationGraphType",1);
			else
				RegistryRelated.WriteRENTALIXRegistryItem("ReportWiz_LocationGraphType",0);
			// Writing -1 when no limit is set makes the next constructor clear the box and leave
			// it unchecked.
			RegistryRelated.WriteRENTALIXRegistryItem("ReportWiz_LocationMaxPoints",limit);
			// Assigning DialogResult closes the modal dialog, and ShowDialog in DoEdit returns Yes
			// to the caller.
			DialogResult=DialogResult.Yes;
		}

		/// <summary>
		/// Called when [text box limit changed].
		/// </summary>
		/// <param name="sender">Object sending this message.</param>
		/// <param name="e">Event arguments.</param>
		private void textBoxLimit_TextChanged(object sender, System.EventArgs e)
		{
			// Any text change checks the limit box, including text set from code in the
			// constructor or SetInPlaceEdit.
			checkBoxLimit.Checked=true;
		}

		/// <summary>
		/// Called when [link label help link clicked].
		/// </summary>
		/// <param name="sender">Object sending this message.</param>
		/// <param name="e">E.</param>
		private void linkLabelHelp_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			// The string picks the help topic, and Show opens the assistant without blocking this
			// dialog.
			Assistant helpme=new Assistant("help_addlocation");
			helpme.Show();
		}

		/// <summary>
		/// Called when [link label photo note link clicked].
		/// </summary>
		/// <param name="sender">Object sending this message.</param>
		/// <param name="e">E.</param>
		private void linkLabelPhotoNote_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			Assistant helpme=new Assistant("help_photonotes");
			helpme.Show();
		}

		/// <summary>
		/// Called when [link label graph file help link clicked].
		/// </summary>
		/// <param name="sender">Object sending this message.</param>
		/// <param name="e">E.</param>
		private void linkLabelGraphFileHelp_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			Assistant helpme=new Assistant("help_graphfiles");
			helpme.Show();
		}

		/// <summary>
		/// Implement for in-place editing of a report item.
		/// </summary>
		/// <param name="data">Data to edit.</param>
		/// <param name="replacepos">Position to replace.</param>
		public void SetInPlaceEdit(IReportData data,int replacepos)
		{
			//Remember this for use later when performing
			//the save operation so we know that we're 
			//replacing an existing value.
			_inplaceedit=replacepos;
			// The edit index is recorded before the cast, so if the cast fails the controls keep
			// their defaults and Next still replaces the entry at replacepos. Filling textBoxLimit
			// raises TextChanged and checks checkBoxLimit even when the stored limit is -1. Next
			// then parses "-1" back to -1.
			try
			{
				//Cast the generic object pointer to the
				//actual type we know it to be.
				Report_Locations_Storage rls=(Report_Locations_Storage)data;

				//Initialize the state of the controls to
				//reflect the existing configuration.
				textBoxLimit.Text=rls.limit.ToString();
				checkBoxAvgPoints.Checked=rls.avgpoints;
				checkBoxNotes.Checked=rls.textnotes;
				checkBoxPhoto.Checked=rls.photonotes;
				checkBoxDrawing.Checked=rls.drawingnotes;
				checkBoxStats.Checked=rls.statistics;
				checkBoxIncludeGraph.Checked=rls.chart;
				checkBoxEvents.Checked=rls.events;
				checkBoxWordNotes.Checked=rls.wordnotes;
				checkBoxGraphNote.Checked=rls.graphnotes;
				checkBoxMarkers.Checked=rls.markers;
				checkBox3D.Checked=rls.threed;
				// The two radio buttons are set independently, so a chart type that is neither
				// Strip nor XY leaves both unchecked, which Next treats as XY.
				radioButtonStrip.Checked=(rls.charttype==Report_Locations_Storage.ChartType.Strip);
				radioButtonScatter.Checked=(rls.charttype==Report_Locations_Storage.ChartType.XY);
			}
			catch{}
		}

		/// <summary>
		/// Required as part of IEditableDialog.
		/// </summary>
		public void DoEdit()
		{
			// Runs modally; the caller reads Yes after a completed Next and Cancel from the Cancel
			// button.
			ShowDialog();
		}
	}
}
