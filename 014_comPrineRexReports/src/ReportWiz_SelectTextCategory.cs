/*
 * Lets the user pick stored text blocks for one report text category, write a new block, or skip
 * the category; SelectedText and Headline expose the result. The constructor takes the category
 * name from the last segment of the given path and finds its folder under a text root read from
 * the registry. It then lists the blocks found there. Each closing path runs DoHeadline, so
 * Headline follows the checkbox whether the dialog ends with Yes or, on Skip, with Cancel.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using com.PrineRex.Utilities;
using System.Collections.Generic;


using System.IO;

namespace com.PrineRex.Reports {
	/// <summary>
	/// Summary description for ReportWiz_SelectTextCategory.
	/// </summary>
	public class ReportWiz_SelectTextCategory : System.Windows.Forms.Form {
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.Button buttonNext;
		private System.Windows.Forms.Button buttonSkip;

		/// <summary>
		/// Category text folder, ending in a backslash; used to list, read and create blocks.
		/// </summary>
		private string _rootpath = "";
		private string _category = "";
		private string _selectedtext = "";
		private string _headline = "";
		private System.Windows.Forms.Label labelInstructions;
		private System.Windows.Forms.Button buttonAddNew;
		private System.Windows.Forms.CheckBox checkHeadlin;
		private System.Windows.Forms.Label labelInstructionsAdditional;
		private System.Windows.Forms.CheckedListBox listBoxTextItems;

		public ReportWiz_SelectTextCategory(string file) {
			InitializeComponent();

			com.PrineRex.Utilities.FormsRelated.StandardFormSettings(this);

			string rootpath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
			// Default root under the user's documents folder; a stored registry value replaces it.
			rootpath += "\\PrineRex\\Advanced Report Generator\\Text\\";

			rootpath = (string)RegistryRelated.GetRENTALIXRegistryItem("Directory:Text", rootpath);
			bool show = ((int)RegistryRelated.GetRENTALIXRegistryItem("TextCategoryHeadline", 1)) > 0;

			// When the stored value is on, this assignment raises checkHeadlin_CheckedChanged,
			// which writes the same 1 back.
			checkHeadlin.Checked = show;

			try {
				string category = file;
				// strip trailing slashes
				while(category.EndsWith("\\")) {
					category = category.Remove(category.Length - 1, 1);
				}
				// strip beginning directory
				int np = category.LastIndexOf("\\");
				if(np > 0) {
					category = category.Substring(np+1);
				}
				_category = category;
				_rootpath = rootpath + _category +"\\";

				string intrs = "Your report includes the Text Category \"" + category + "\". ";
				intrs += "Please select one or more text blocks to insert for this category in your report. ";
				intrs +=  "To select more than one item, hold the CTRL key down while clicking on an item.";

				string intrsAdditional = "If you prefer to create new text from scratch, click the NEW TEXT button below. Check the Include Category Headline checkbox to include a category heading. You may also select SKIP to omit the category (if you have Include Headline checked, a place holder will be inserted in your Report).";

				labelInstructions.Text = intrs;
				labelInstructionsAdditional.Text = intrsAdditional;

				foreach(string newfile in TextManager.GetTextFiles(_rootpath)) {

					string filedesc = DirectoryRelated.GetLocationName(newfile);
					listBoxTextItems.Items.Add(filedesc);
				}
			} catch(System.Exception ) {
			}
		}

		private bool GetSelections() {
			_selectedtext = "";
			// Returns false only when nothing is checked. Blocks are read in list order, and each
			// is followed by a blank line, so checking A and B gives "A\r\n\r\nB\r\n\r\n". A block
			// that fails to read is left out, so the result can be empty while still returning
			// true.
			if(listBoxTextItems.CheckedItems.Count == 0) {
				return false;
			}
			foreach(int idx in listBoxTextItems.CheckedIndices) {
				try {
					string ontext = TextManager.GetTextData( _rootpath, listBoxTextItems.Items[idx].ToString());
					ontext += "\r\n\r\n";
					_selectedtext += ontext;
				} catch {
				}
			}

			return true;
		}

		private void buttonNext_Click(object sender, System.EventArgs e) {
			if(GetSelections()) {
				DoHeadline();
				DialogResult = DialogResult.Yes;
				return ;
			}
			MessageBox.Show("Please select a text block from the list or select the SKIP button if you do not want to include text for this category.", "Error", MessageBoxButtons.OK,MessageBoxIcon.Exclamation);
		}

		public string SelectedText {
			get { return _selectedtext; }
		}
		public string Headline {
			get { return _headline; }
		}

		private void buttonAddNew_Click(object sender, System.EventArgs e) {
			EditText editit = new EditText("Enter text below:", "", "Name:", true);
			// The new text becomes the selection, and the dialog closes with Yes even if writing
			// it to the category folder fails.
			if(editit.ShowDialog() == DialogResult.OK) {
				string edited = editit.EditedText;
				_selectedtext = edited;
				try {
					TextManager.CreateTextFile(_rootpath, editit.EditedName, edited);
				} catch {
					System.Windows.Forms.MessageBox.Show("An error occured writing the file!", "Error", System.Windows.Forms.MessageBoxButtons.OK,System.Windows.Forms.MessageBoxIcon.Exclamation);
				}
				DoHeadline();
				DialogResult = DialogResult.Yes;
			}
		}

		private void DoHeadline() {
			_headline = "";
			if(checkHeadlin.Checked) {
				_headline = _category;
			}
		}

		private void buttonSkip_Click(object sender, System.EventArgs e) {
			_selectedtext = "";
			DoHeadline();
			// Skip clears the text but still sets Headline from the checkbox before closing with
			// Cancel.
			DialogResult = DialogResult.Cancel;
		}

		private void checkHeadlin_CheckedChanged(object sender, System.EventArgs e) {
			int wch = 0;
			if(checkHeadlin.Checked) wch = 1;

			// Stores the checkbox as 1 or 0 so the next dialog opens with the same setting.
			RegistryRelated.WriteRENTALIXRegistryItem("TextCategoryHeadline", wch);
		}
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing) {
			if( disposing ) {
				if (components != null) {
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
		private void InitializeComponent() {
			this.buttonNext = new System.Windows.Forms.Button();
			this.buttonSkip = new System.Windows.Forms.Button();
			this.labelInstructions = new System.Windows.Forms.Label();
			this.buttonAddNew = new System.Windows.Forms.Button();
			this.checkHeadlin = new System.Windows.Forms.CheckBox();
			this.labelInstructionsAdditional = new System.Windows.Forms.Label();
			this.listBoxTextItems = new System.Windows.Forms.CheckedListBox();
			this.SuspendLayout();
			// 
			// buttonNext
			// 
			this.buttonNext.Location = new System.Drawing.Point(568, 366);
			this.buttonNext.Margin = new System.Windows.Forms.Padding(4);
			this.buttonNext.Name = "buttonNext";
			this.buttonNext.Size = new System.Drawing.Size(116, 55);
			this.buttonNext.TabIndex = 0;
			this.buttonNext.Text = "Next >>";
			this.buttonNext.UseVisualStyleBackColor = true;
			this.buttonNext.Click += new System.EventHandler(this.buttonNext_Click);
			// 
			// buttonSkip
			// 
			this.buttonSkip.Location = new System.Drawing.Point(460, 366);
			this.buttonSkip.Margin = new System.Windows.Forms.Padding(4);
			this.buttonSkip.Name = "buttonSkip";
			this.buttonSkip.Size = new System.Drawing.Size(100, 55);
			this.buttonSkip.TabIndex = 2;
			this.buttonSkip.Text = "Skip";
			this.buttonSkip.UseVisualStyleBackColor = true;
			this.buttonSkip.Click += new System.EventHandler(this.buttonSkip_Click);
			// 
			// labelInstructions
			// 
			this.labelInstructions.Location = new System.Drawing.Point(16, 11);
			this.labelInstructions.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.labelInstructions.Name = "labelInstructions";
			this.labelInstructions.Size = new System.Drawing.Size(667, 57);
			this.labelInstructions.TabIndex = 3;
			this.labelInstructions.Text = "Select Text to subsitute for category: ";
			// 
			// buttonAddNew
			// 
			this.buttonAddNew.Location = new System.Drawing.Point(20, 366);
			this.buttonAddNew.Margin = new System.Windows.Forms.Padding(4);
			this.buttonAddNew.Name = "buttonAddNew";
			this.buttonAddNew.Size = new System.Drawing.Size(115, 55);
			this.buttonAddNew.TabIndex = 5;
			this.buttonAddNew.Text = "New Text";
			this.buttonAddNew.UseVisualStyleBackColor = true;
			this.buttonAddNew.Click += new System.EventHandler(this.buttonAddNew_Click);
			// 
			// checkHeadlin
			// 
			this.checkHeadlin.AutoSize = true;
			this.checkHeadlin.Location = new System.Drawing.Point(213, 370);
			this.checkHeadlin.Margin = new System.Windows.Forms.Padding(4);
			this.checkHeadlin.Name = "checkHeadlin";
			this.checkHeadlin.Size = new System.Drawing.Size(196, 21);
			this.checkHeadlin.TabIndex = 6;
			this.checkHeadlin.Text = "Include Category Headline";
			this.checkHeadlin.UseVisualStyleBackColor = true;
			this.checkHeadlin.CheckedChanged += new System.EventHandler(this.checkHeadlin_CheckedChanged);
			// 
			// labelInstructionsAdditional
			// 
			this.labelInstructionsAdditional.Location = new System.Drawing.Point(17, 272);
			this.labelInstructionsAdditional.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.labelInstructionsAdditional.Name = "labelInstructionsAdditional";
			this.labelInstructionsAdditional.Size = new System.Drawing.Size(667, 79);
			this.labelInstructionsAdditional.TabIndex = 7;
			// 
			// listBoxTextItems
			// 
			this.listBoxTextItems.FormattingEnabled = true;
			this.listBoxTextItems.Location = new System.Drawing.Point(20, 71);
			this.listBoxTextItems.Margin = new System.Windows.Forms.Padding(4);
			this.listBoxTextItems.Name = "listBoxTextItems";
			this.listBoxTextItems.Size = new System.Drawing.Size(661, 157);
			this.listBoxTextItems.TabIndex = 8;
			// 
			// ReportWiz_SelectTextCategory
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(699, 448);
			this.ControlBox = false;
			this.Controls.Add(this.listBoxTextItems);
			this.Controls.Add(this.labelInstructionsAdditional);
			this.Controls.Add(this.checkHeadlin);
			this.Controls.Add(this.buttonAddNew);
			this.Controls.Add(this.labelInstructions);
			this.Controls.Add(this.buttonSkip);
			this.Controls.Add(this.buttonNext);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Margin = new System.Windows.Forms.Padding(4);
			this.Name = "ReportWiz_SelectTextCategory";
			this.Text = "Select Text Category";
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
	}
}
