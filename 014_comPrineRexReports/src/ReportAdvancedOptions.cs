/*
 * Dialog that reads the automatic page break flag and the graph scaling when it is built, and
 * writes them back only when OK is clicked, so Cancel writes nothing. Backup and Restore call
 * BackupARG straight away, whatever the dialog returns later.
 */
using System;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Report settings kept in the registry: automatic page breaks (ARGAutoBreaks) and the graph
	/// scaling percentage (ARG_GraphScaling); backup and restore of all report customizations.
	/// </summary>
	public class ReportAdvancedOptions : System.Windows.Forms.Form
	{
		private ErrorLogger _logger;
		private System.Windows.Forms.CheckBox checkBoxAutoBreaks;
		private System.Windows.Forms.Label labelScaling;
		private System.Windows.Forms.NumericUpDown numericScaling;
		private System.Windows.Forms.Button buttonBackup;
		private System.Windows.Forms.Button buttonRestore;
		private System.Windows.Forms.Button buttonOK;
		private System.Windows.Forms.Button buttonCancel;

		public ReportAdvancedOptions(ErrorLogger logger)
		{
			_logger = logger;
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			// The flag is stored as an int and a missing value defaults to 1, so page breaks start
			// switched on.
			checkBoxAutoBreaks.Checked = (int)RegistryRelated.GetRENTALIXRegistryItem("ARGAutoBreaks", 1) != 0;
			// Clamps the stored scaling into the control's 20..100 range, because NumericUpDown
			// rejects values outside it: 150 shows as 100 and 5 shows as 20.
			numericScaling.Value = Math.Max(numericScaling.Minimum, Math.Min(numericScaling.Maximum, GraphSize.GraphScaling));
		}

		private void buttonOK_Click(object sender, EventArgs e)
		{
			try
			{
				RegistryRelated.WriteRENTALIXRegistryItem("ARGAutoBreaks", checkBoxAutoBreaks.Checked ? 1 : 0);
				GraphSize.GraphScaling = (int)numericScaling.Value;
			}
			catch (Exception er)
			{
				// A failed write is only logged, and the dialog still closes with OK.
				_logger.Add("Unable to save options", er, ErrorLogger.ErrorType.Error, "ReportAdvancedOptions");
			}
			DialogResult = System.Windows.Forms.DialogResult.OK;
		}

		private void buttonBackup_Click(object sender, EventArgs e)
		{
			BackupARG.DoBackup(_logger);
		}

		private void buttonRestore_Click(object sender, EventArgs e)
		{
			BackupARG.DoRestore(_logger);
		}

		private void InitializeComponent()
		{
			this.checkBoxAutoBreaks = new System.Windows.Forms.CheckBox();
			this.labelScaling = new System.Windows.Forms.Label();
			this.numericScaling = new System.Windows.Forms.NumericUpDown();
			this.buttonBackup = new System.Windows.Forms.Button();
			this.buttonRestore = new System.Windows.Forms.Button();
			this.buttonOK = new System.Windows.Forms.Button();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			this.checkBoxAutoBreaks.Location = new System.Drawing.Point(15, 15);
			this.checkBoxAutoBreaks.Size = new System.Drawing.Size(360, 24);
			this.checkBoxAutoBreaks.Text = "Start report sections on a new page (automatic page breaks)";
			this.labelScaling.Location = new System.Drawing.Point(15, 52);
			this.labelScaling.Size = new System.Drawing.Size(250, 24);
			this.labelScaling.Text = "Graph size in the report (percent):";
			this.numericScaling.Location = new System.Drawing.Point(275, 50);
			this.numericScaling.Size = new System.Drawing.Size(80, 24);
			this.numericScaling.Minimum = 20;
			this.numericScaling.Maximum = 100;
			this.buttonBackup.Location = new System.Drawing.Point(15, 90);
			this.buttonBackup.Size = new System.Drawing.Size(170, 28);
			this.buttonBackup.Text = "Backup Customizations...";
			this.buttonBackup.Click += new System.EventHandler(this.buttonBackup_Click);
			this.buttonRestore.Location = new System.Drawing.Point(195, 90);
			this.buttonRestore.Size = new System.Drawing.Size(180, 28);
			this.buttonRestore.Text = "Restore Customizations...";
			this.buttonRestore.Click += new System.EventHandler(this.buttonRestore_Click);
			this.buttonOK.Location = new System.Drawing.Point(185, 135);
			this.buttonOK.Size = new System.Drawing.Size(90, 28);
			this.buttonOK.Text = "OK";
			this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
			this.buttonCancel.Location = new System.Drawing.Point(285, 135);
			this.buttonCancel.Size = new System.Drawing.Size(90, 28);
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.AcceptButton = this.buttonOK;
			this.CancelButton = this.buttonCancel;
			this.ClientSize = new System.Drawing.Size(390, 175);
			this.Controls.Add(this.checkBoxAutoBreaks);
			this.Controls.Add(this.labelScaling);
			this.Controls.Add(this.numericScaling);
			this.Controls.Add(this.buttonBackup);
			this.Controls.Add(this.buttonRestore);
			this.Controls.Add(this.buttonOK);
			this.Controls.Add(this.buttonCancel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ReportAdvancedOptions";
			this.Text = "Advanced Options";
			this.ResumeLayout(false);
		}
	}
}
