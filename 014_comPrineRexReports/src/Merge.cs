/*
 * Lets the user pick or clear a document that later reports are merged into. The path is stored in
 * the Merge:FileName registry item that Generator's worker reads. Select writes the chosen path,
 * Clear writes an empty string, and UpdateLabels rereads the item after each change to show which
 * case applies; Close only returns OK.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Summary description for Merge.
	/// </summary>
	public class Merge : System.Windows.Forms.Form
	{
		private System.ComponentModel.IContainer components;

		public Merge()
		{
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);

			labelInstruction.Text = "ARG Reports can be merged into existing documents. If your company has its own letterhead, footers, headers, watermark, etc, they can be used to format your ARG document.";
			UpdateLabels();
		}


		private System.Windows.Forms.Button button1;
		private System.Windows.Forms.Button buttonSelect;

		private void buttonSelect_Click(object sender, System.EventArgs e)
		{
			string docspath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
			
			OpenFileDialog ofd = new OpenFileDialog();
			ofd.Filter = "Word Documents |*.doc;*docx|Rich Text Format (*.rtf)|*.rtf";
			ofd.FilterIndex = 0;
			ofd.InitialDirectory = docspath;

			if (ofd.ShowDialog() == DialogResult.OK)
			{
				string filename = ofd.FileName;
				// The item is written only when the dialog returns OK, so cancelling the file
				// picker keeps the previous selection.
				RegistryRelated.WriteRENTALIXRegistryItem("Merge:FileName", filename);
				UpdateLabels();
			}		
		}

		private void UpdateLabels()
		{
			string mergename = (string)RegistryRelated.GetRENTALIXRegistryItem("Merge:FileName", "");
			// The "" default makes an unset item read as empty, which the generator also treats as
			// "no merge document".
			if (mergename.Length > 0)
			{
				labelMerge.Text = "Report will be merged with '" + mergename + "'.";
			}
			else
			{
				labelMerge.Text = "No document is selected. Report will be generated into a blank document.";
			}
		}
		private System.Windows.Forms.Button buttonClear;

		private void buttonClear_Click(object sender, System.EventArgs e)
		{
			string empty = "";
			// Stored as an empty string rather than deleted; Generator's worker maps it to a blank
			// document.
			RegistryRelated.WriteRENTALIXRegistryItem("Merge:FileName", empty);
			UpdateLabels();
		}

		private System.Windows.Forms.Label labelInstruction;
		private System.Windows.Forms.Label labelMerge;

		private void button1_Click(object sender, System.EventArgs e)
		{
			DialogResult = DialogResult.OK;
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
                System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Merge));
                this.button1 = new System.Windows.Forms.Button();
                this.buttonSelect = new System.Windows.Forms.Button();
                this.buttonClear = new System.Windows.Forms.Button();
                this.labelInstruction = new System.Windows.Forms.Label();
                this.labelMerge = new System.Windows.Forms.Label();
                this.SuspendLayout();

                // button1
                //
                this.button1.Location = new System.Drawing.Point(380, 243);
                this.button1.Margin = new System.Windows.Forms.Padding(4);
                this.button1.Name = "button1";
                this.button1.Size = new System.Drawing.Size(100, 47);
                this.button1.TabIndex = 0;
                this.button1.Text = "Close";
                this.button1.UseVisualStyleBackColor = true;
                this.button1.Click += new System.EventHandler(this.button1_Click);

                // buttonSelect
                //
                this.buttonSelect.Location = new System.Drawing.Point(16, 115);
                this.buttonSelect.Margin = new System.Windows.Forms.Padding(4);
                this.buttonSelect.Name = "buttonSelect";
                this.buttonSelect.Size = new System.Drawing.Size(100, 47);
                this.buttonSelect.TabIndex = 1;
                this.buttonSelect.Text = "Select";
                this.buttonSelect.UseVisualStyleBackColor = true;
                this.buttonSelect.Click += new System.EventHandler(this.buttonSelect_Click);

                // buttonClear
                //
                this.buttonClear.Location = new System.Drawing.Point(16, 170);
                this.buttonClear.Margin = new System.Windows.Forms.Padding(4);
                this.buttonClear.Name = "buttonClear";
                this.buttonClear.Size = new System.Drawing.Size(100, 47);
                this.buttonClear.TabIndex = 2;
                this.buttonClear.Text = "Clear";
                this.buttonClear.UseVisualStyleBackColor = true;
                this.buttonClear.Click += new System.EventHandler(this.buttonClear_Click);

                // labelInstruction
                //
                this.labelInstruction.Location = new System.Drawing.Point(12, 11);
                this.labelInstruction.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
                this.labelInstruction.Name = "labelInstruction";
                this.labelInstruction.Size = new System.Drawing.Size(468, 96);
                this.labelInstruction.TabIndex = 3;
                this.labelInstruction.Text = "Text";

                // labelMerge
                //
                this.labelMerge.Location = new System.Drawing.Point(136, 117);
                this.labelMerge.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
                this.labelMerge.Name = "labelMerge";
                this.labelMerge.Size = new System.Drawing.Size(344, 97);
                this.labelMerge.TabIndex = 4;
                this.labelMerge.Text = "label1";
                this.labelMerge.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;

                // Merge
                //
                this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
                this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
                this.ClientSize = new System.Drawing.Size(502, 303);
                this.ControlBox = false;
                this.Controls.Add(this.labelMerge);
                this.Controls.Add(this.labelInstruction);
                this.Controls.Add(this.buttonClear);
                this.Controls.Add(this.buttonSelect);
                this.Controls.Add(this.button1);
                this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
                this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
                this.Margin = new System.Windows.Forms.Padding(4);
                this.Name = "Merge";
                this.Text = "Document Merge";
                this.ResumeLayout(false);
		}
		#endregion
	}
}
