/*
 * Shows a fixed-size dialog that acts as the hub for global report-template setup: each button or
 * link opens its own editor or dialog modally, and this form keeps no state between those calls.
 * The constructor has to run InitializeComponent first, because it creates the labels whose text
 * it then replaces. Page Setup is the one handler that copies settings both ways: it copies
 * margins and orientation from a ReportFile's Setup into a PageSettings, and copies them back only
 * when the user confirms.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Reports;
using com.PrineRex.Graph;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Reports setup user interface. Allows editing of the currents and defaults.
	/// </summary>
	public class SetupReport : System.Windows.Forms.Form
	{
        private System.ComponentModel.IContainer components;
        private Button buttonCompany;
        private Button buttonTips;
        private Button buttonEquipment;
        /// <summary>
        /// The Close button has no click handler. Its DialogResult of OK ends the form when it is
        /// shown modally.
        /// </summary>
        private Button button1;
        private Label label1;
        private Label labelCompany;
        private Label labelSensorTips;
        private Label labelTextBlocks;
        private Label labelAlarms;
        private Button buttonAlarms;
        private Label labelEquip;
        private Button buttonText;
        private Label labelWarning;
        private LinkLabel linkLabelAdvOptions;
        private LinkLabel linkLabelPageSetup;

		/// <summary>
		/// Construtor.
		/// </summary>
		public SetupReport()
		{
			// This call must come first, because it creates every control that the lines below and
			// the handlers use. Touching a control before it would hit a null field.
			InitializeComponent();

			FormsRelated.StandardFormSettings(this);
            // These assignments replace the placeholder text that the designer gives the
            // description labels. The text shown at run time comes from here, not from
            // InitializeComponent.
            labelAlarms.Text = "Create Sets of Alarms to automatically add alarm lines and zones to generated graphs.";
            labelCompany.Text = "Enter information about YOUR company, including a Cover Page, Logo, Staff Bios, Mission Statement and Background Information.";
            labelSensorTips.Text = "View and Edit Sensor Tips for parameters displayed in your report. You may also add your own Sensor Tips.";
            labelTextBlocks.Text= "View and Edit Text Blocks to be included in your report. You may also create your own categories.";
            labelEquip.Text = "Setup and Edit Equipment used in your Survey to be included in your report.";

            // This replaces the text that InitializeComponent loads from the resource file for
            // this label.
            labelWarning.Text = "NOTE: Use this setup section to make global changes to elements used to build report templates. "
                                + "Any items edited or deleted from these sections will be permanently removed from your system.  "
                                + "To remove items from a template, edit the specific report template. ";

		}

        /// <summary>
        /// Open company info editor.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void buttonCompany_Click(object sender, EventArgs e)
        {
            ReportWiz_CompanyInfo frm = new ReportWiz_CompanyInfo(null, ReportWiz_CompanyInfo.EditMode.Setup);
            frm.ShowDialog();
        }

        /// <summary>
        /// Open sensortips editor.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void buttonTips_Click(object sender, EventArgs e)
        {
            SensorTips.ShowEditor();
        }

        /// <summary>
        /// Open equipment editor.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void buttonEquipment_Click(object sender, EventArgs e)
        {
            Equipment.ShowEditor();
        }

        /// <summary>
        /// Open alarm editor.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void buttonAlarms_Click(object sender, EventArgs e)
        {
            EditAlarm dlg = new EditAlarm(null);
            dlg.ShowDialog();
        }

        private void buttonText_Click(object sender, EventArgs e)
        {
            TextTypeSelector dlg = new TextTypeSelector();
            // Cancelling the selector returns without opening any editor. Any other result goes on
            // to the editor.
            if (DialogResult.Cancel == dlg.ShowDialog())
                return;
            // The argument is true only when the Prompted mode was picked. Every other mode passes
            // false.
            TextManager.ShowEditor(dlg.TextMode==TextTypeSelector.TextModeType.Prompted);
        }

        private void linkLabelAdvOptions_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            ReportAdvancedOptions ReportAdvOptions = new ReportAdvancedOptions(new ErrorLogger(false));
            ReportAdvOptions.ShowDialog();
        }

        private void linkLabelPageSetup_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            PageSetupDialog dlg = new PageSetupDialog();

            // A new ReportFile is built on each click, so the dialog starts from its Setup values
            // at that moment.
            ReportFile _reportfile = new ReportFile(new ErrorLogger(false));
            System.Drawing.Printing.PageSettings _ps = new System.Drawing.Printing.PageSettings();
            // Seeding the dialog this way makes it open on the stored margins and orientation
            // rather than on printer defaults.
            _ps.Margins = _reportfile.Setup.PageMargins;
            _ps.Landscape  = _reportfile.Setup.Landscape;
            dlg.PageSettings = _ps;
            // Only OK writes the edited margins and orientation back. Cancel leaves Setup
            // unchanged.
            if (DialogResult.OK == dlg.ShowDialog())
            {
                _reportfile.Setup.PageMargins = dlg.PageSettings.Margins;
                _reportfile.Setup.Landscape = dlg.PageSettings.Landscape;
            }
        }
        #region Windows Form Designer generated code
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // The null check keeps Dispose from failing when no container was created.
                if (components != null)
                {
                    components.Dispose();
                }
            }
            // The base Form gets to release its own resources whether or not disposing is true.
            base.Dispose(disposing);
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SetupReport));
            this.buttonCompany = new System.Windows.Forms.Button();
            this.buttonTips = new System.Windows.Forms.Button();
            this.buttonEquipment = new System.Windows.Forms.Button();
            this.button1 = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.labelCompany = new System.Windows.Forms.Label();
            this.labelSensorTips = new System.Windows.Forms.Label();
            this.labelTextBlocks = new System.Windows.Forms.Label();
            this.labelAlarms = new System.Windows.Forms.Label();
            this.buttonAlarms = new System.Windows.Forms.Button();
            this.labelEquip = new System.Windows.Forms.Label();
            this.buttonText = new System.Windows.Forms.Button();
            this.labelWarning = new System.Windows.Forms.Label();
            this.linkLabelAdvOptions = new System.Windows.Forms.LinkLabel();
            this.linkLabelPageSetup = new System.Windows.Forms.LinkLabel();
            this.SuspendLayout();
            // 
            // buttonCompany
            // 
            this.buttonCompany.Location = new System.Drawing.Point(16, 58);
            this.buttonCompany.Margin = new System.Windows.Forms.Padding(4);
            this.buttonCompany.Name = "buttonCompany";
            this.buttonCompany.Size = new System.Drawing.Size(128, 74);
            this.buttonCompany.TabIndex = 1;
            this.buttonCompany.Text = "Company";
            this.buttonCompany.Click += new System.EventHandler(this.buttonCompany_Click);
            // 
            // buttonTips
            // 
            this.buttonTips.Location = new System.Drawing.Point(16, 240);
            this.buttonTips.Margin = new System.Windows.Forms.Padding(4);
            this.buttonTips.Name = "buttonTips";
            this.buttonTips.Size = new System.Drawing.Size(128, 74);
            this.buttonTips.TabIndex = 3;
            this.buttonTips.Text = "Sensor Tips";
            this.buttonTips.Click += new System.EventHandler(this.buttonTips_Click);
            // 
            // buttonEquipment
            // 
            this.buttonEquipment.Location = new System.Drawing.Point(16, 331);
            this.buttonEquipment.Margin = new System.Windows.Forms.Padding(4);
            this.buttonEquipment.Name = "buttonEquipment";
            this.buttonEquipment.Size = new System.Drawing.Size(128, 74);
            this.buttonEquipment.TabIndex = 4;
            this.buttonEquipment.Text = "Equipment";
            this.buttonEquipment.Click += new System.EventHandler(this.buttonEquipment_Click);
            // 
            // button1
            // 
            this.button1.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.button1.Location = new System.Drawing.Point(623, 548);
            this.button1.Margin = new System.Windows.Forms.Padding(4);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(145, 66);
            this.button1.TabIndex = 30;
            this.button1.Text = "Close";
            this.button1.UseVisualStyleBackColor = true;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(16, 18);
            this.label1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(486, 17);
            this.label1.TabIndex = 23;
            this.label1.Text = "Use the setup section to configure various aspects of your report templates.";
            // 
            // labelCompany
            // 
            this.labelCompany.Location = new System.Drawing.Point(168, 58);
            this.labelCompany.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labelCompany.Name = "labelCompany";
            this.labelCompany.Size = new System.Drawing.Size(427, 74);
            this.labelCompany.TabIndex = 24;
            this.labelCompany.Text = "Enter information about YOUR company, including a Cover Page, Logo, Staff Bios, M" +
    "ission Statement and Background Information.";
            this.labelCompany.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // labelSensorTips
            // 
            this.labelSensorTips.Location = new System.Drawing.Point(168, 240);
            this.labelSensorTips.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labelSensorTips.Name = "labelSensorTips";
            this.labelSensorTips.Size = new System.Drawing.Size(427, 74);
            this.labelSensorTips.TabIndex = 25;
            this.labelSensorTips.Text = "View, Edit or Create Sensor Tips ";
            this.labelSensorTips.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // labelTextBlocks
            // 
            this.labelTextBlocks.Location = new System.Drawing.Point(168, 149);
            this.labelTextBlocks.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labelTextBlocks.Name = "labelTextBlocks";
            this.labelTextBlocks.Size = new System.Drawing.Size(427, 74);
            this.labelTextBlocks.TabIndex = 26;
            this.labelTextBlocks.Text = "View, Edit or Create Sensor Tips ";
            this.labelTextBlocks.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // labelAlarms
            // 
            this.labelAlarms.Location = new System.Drawing.Point(168, 422);
            this.labelAlarms.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labelAlarms.Name = "labelAlarms";
            this.labelAlarms.Size = new System.Drawing.Size(427, 74);
            this.labelAlarms.TabIndex = 27;
            this.labelAlarms.Text = "View, Edit or Create Sensor Tips ";
            this.labelAlarms.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // buttonAlarms
            // 
            this.buttonAlarms.Location = new System.Drawing.Point(16, 422);
            this.buttonAlarms.Margin = new System.Windows.Forms.Padding(4);
            this.buttonAlarms.Name = "buttonAlarms";
            this.buttonAlarms.Size = new System.Drawing.Size(128, 74);
            this.buttonAlarms.TabIndex = 5;
            this.buttonAlarms.Text = "Alarms";
            this.buttonAlarms.Click += new System.EventHandler(this.buttonAlarms_Click);
            // 
            // labelEquip
            // 
            this.labelEquip.Location = new System.Drawing.Point(168, 331);
            this.labelEquip.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labelEquip.Name = "labelEquip";
            this.labelEquip.Size = new System.Drawing.Size(427, 74);
            this.labelEquip.TabIndex = 29;
            this.labelEquip.Text = "View, Edit or Create Sensor Tips ";
            this.labelEquip.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // buttonText
            // 
            this.buttonText.Location = new System.Drawing.Point(16, 149);
            this.buttonText.Margin = new System.Windows.Forms.Padding(4);
            this.buttonText.Name = "buttonText";
            this.buttonText.Size = new System.Drawing.Size(128, 74);
            this.buttonText.TabIndex = 2;
            this.buttonText.Text = "Text";
            this.buttonText.Click += new System.EventHandler(this.buttonText_Click);
            // 
            // labelWarning
            // 
            this.labelWarning.ForeColor = System.Drawing.Color.DarkRed;
            this.labelWarning.Location = new System.Drawing.Point(16, 548);
            this.labelWarning.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labelWarning.Name = "labelWarning";
            this.labelWarning.Size = new System.Drawing.Size(599, 66);
            this.labelWarning.TabIndex = 31;
            this.labelWarning.Text = resources.GetString("labelWarning.Text");
            this.labelWarning.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            // 
            // linkLabelAdvOptions
            // 
            this.linkLabelAdvOptions.AutoSize = true;
            this.linkLabelAdvOptions.Location = new System.Drawing.Point(16, 519);
            this.linkLabelAdvOptions.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.linkLabelAdvOptions.Name = "linkLabelAdvOptions";
            this.linkLabelAdvOptions.Size = new System.Drawing.Size(124, 17);
            this.linkLabelAdvOptions.TabIndex = 32;
            this.linkLabelAdvOptions.TabStop = true;
            this.linkLabelAdvOptions.Text = "Advanced Options";
            this.linkLabelAdvOptions.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelAdvOptions_LinkClicked);
            // 
            // linkLabelPageSetup
            // 
            this.linkLabelPageSetup.AutoSize = true;
            this.linkLabelPageSetup.Location = new System.Drawing.Point(196, 519);
            this.linkLabelPageSetup.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.linkLabelPageSetup.Name = "linkLabelPageSetup";
            this.linkLabelPageSetup.Size = new System.Drawing.Size(82, 17);
            this.linkLabelPageSetup.TabIndex = 33;
            this.linkLabelPageSetup.TabStop = true;
            this.linkLabelPageSetup.Text = "Page Setup";
            this.linkLabelPageSetup.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelPageSetup_LinkClicked);
            // 
            // SetupReport
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(787, 661);
            this.ControlBox = false;
            this.Controls.Add(this.linkLabelPageSetup);
            this.Controls.Add(this.linkLabelAdvOptions);
            this.Controls.Add(this.labelWarning);
            this.Controls.Add(this.button1);
            this.Controls.Add(this.buttonText);
            this.Controls.Add(this.labelEquip);
            this.Controls.Add(this.buttonAlarms);
            this.Controls.Add(this.labelAlarms);
            this.Controls.Add(this.labelTextBlocks);
            this.Controls.Add(this.labelSensorTips);
            this.Controls.Add(this.labelCompany);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.buttonEquipment);
            this.Controls.Add(this.buttonCompany);
            this.Controls.Add(this.buttonTips);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Margin = new System.Windows.Forms.Padding(4);
            this.Name = "SetupReport";
            this.Text = "Setup Report";
            this.ResumeLayout(false);
            this.PerformLayout();

		}
		#endregion

    }
}
