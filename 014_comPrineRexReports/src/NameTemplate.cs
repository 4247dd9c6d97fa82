/*
 * Dialog that asks for a template description, prefilled from the constructor argument. OK is
 * accepted only when the text is not blank, Cancel returns through the button's designer-set
 * DialogResult, and Description gives back the text as typed.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using com.PrineRex.Utilities;


namespace com.PrineRex.Reports
{
	/// <summary>
	/// Summary description for NameTemplate.
	/// </summary>
	public class NameTemplate : System.Windows.Forms.Form
	{
		private System.Windows.Forms.TextBox textBoxDescription;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Button buttonOK;
		private System.Windows.Forms.Button button1;
		private System.Windows.Forms.Label labelInstructions;
		private System.ComponentModel.Container components;

		public NameTemplate(string start)
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);

			// The text passed in becomes the editable starting value, so an existing description
			// can be changed rather than retyped.
			textBoxDescription.Text = start;
		}

		public string Description
		{
			// Returns the raw text; leading and trailing spaces are not trimmed, although the OK
			// check trims.
			get {return textBoxDescription.Text;}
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
			this.textBoxDescription = new System.Windows.Forms.TextBox();
			this.label1 = new System.Windows.Forms.Label();
			this.buttonOK = new System.Windows.Forms.Button();
			this.button1 = new System.Windows.Forms.Button();
			this.labelInstructions = new System.Windows.Forms.Label();
			this.SuspendLayout();
			// 
			// textBoxDescription
			// 
			this.textBoxDescription.Location = new System.Drawing.Point(10, 51);
			this.textBoxDescription.Name = "textBoxDescription";
			this.textBoxDescription.Size = new System.Drawing.Size(478, 22);
			this.textBoxDescription.TabIndex = 0;
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(10, 14);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(240, 26);
			this.label1.TabIndex = 1;
			this.label1.Text = "Enter a description for this template: ";
			this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// buttonOK
			// 
			this.buttonOK.Location = new System.Drawing.Point(398, 152);
			this.buttonOK.Name = "buttonOK";
			this.buttonOK.Size = new System.Drawing.Size(90, 41);
			this.buttonOK.TabIndex = 2;
			this.buttonOK.Text = "OK";
			this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
			// 
			// button1
			// 
			this.button1.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.button1.Location = new System.Drawing.Point(277, 152);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(90, 41);
			this.button1.TabIndex = 3;
			this.button1.Text = "Cancel";
			// 
			// labelInstructions
			// 
			this.labelInstructions.Location = new System.Drawing.Point(14, 93);
			this.labelInstructions.Name = "labelInstructions";
			this.labelInstructions.Size = new System.Drawing.Size(474, 41);
			this.labelInstructions.TabIndex = 4;
			this.labelInstructions.Text = "The next time you want to generate a report using this template, use the GENERATE" +
				" button from the main menu and select this report.";
			// 
			// NameTemplate
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
			this.ClientSize = new System.Drawing.Size(517, 218);
			this.ControlBox = false;
			this.Controls.Add(this.labelInstructions);
			this.Controls.Add(this.button1);
			this.Controls.Add(this.buttonOK);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.textBoxDescription);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Name = "NameTemplate";
			this.Text = "Save Template";
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion

		private void buttonOK_Click(object sender, System.EventArgs e)
		{
			// Whitespace-only input counts as empty, so the dialog stays open with a warning and
			// only non-blank text can close it with OK.
			if (textBoxDescription.Text.Trim().Length == 0)
			{
				MessageBox.Show("Please enter a description.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
				return;
			}
			this.DialogResult = DialogResult.OK;
		}

	}
}
