/*
 * Modal text editor showing an instruction line, an optional name field and a rich text box
 * preloaded with start text. After the dialog closes, the caller reads EditedName and EditedText.
 * The constructor hands off to Init, which builds the controls, then sets the captions and hides
 * the name field or the tag hint as the arguments ask. OK checks the name and sets DialogResult
 * only when the name passes. Cancel closes the dialog through the DialogResult set in the
 * designer.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace com.PrineRex.Reports
{
	public class EditText : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Button buttonOK;
		private System.Windows.Forms.Button buttonCancel;
		private System.Windows.Forms.Label labelName;
		private System.Windows.Forms.TextBox textBoxName;
		private System.Windows.Forms.Label labelInstructsAdditional;
		private System.Windows.Forms.RichTextBox richTextBox;
		private System.Windows.Forms.Label labelTagInstructions;
		private System.Windows.Forms.Label labelInstructions;
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components;

		public EditText(string instructions, string startdata, string nametext, bool givetaginstructs)
		{
			Init(instructions, startdata, nametext, givetaginstructs);
		}

		private void Init(string instructions, string startdata, string nametext, bool givetaginstructs)
		{

			// Must come first: the lines after it set properties on controls that
			// InitializeComponent creates.
			InitializeComponent();
			Utilities.FormsRelated.StandardFormSettings( this );

			labelInstructions.Text = instructions;
			this.richTextBox.Text = startdata;
			this.labelTagInstructions.Text = "Note: if you enclose any text in double brackets <<text>> you will be prompted for info when generating the report. For example, embedding <<Facility Mgr>> in your text will lead to being prompted to adding the name of the site Facility Manager when you run the report.";
			this.labelInstructsAdditional.Text = "When entering text, do not use the ENTER key to end a line, allow the word-wrap feature of the editor to handle line breaks and only use the ENTER key to define paragraphs or blank lines.";
			// A null nametext hides the name row, and EditedName then returns the hidden box's
			// empty text.
			if (nametext == null)
			{
				labelName.Visible = false;
				this.textBoxName.Visible = false;
			}
			else
			{
				labelName.Text = nametext;
				
			}

			if (!givetaginstructs)
			{
				labelTagInstructions.Visible = false;
			}
		}

		/// <summary>
		/// Write-only property. Assigning it hides the extra typing hint even when the value is
		/// false.
		/// </summary>
		public bool ReadOnly
		{
			set
			{
				this.richTextBox.ReadOnly = value;
				labelInstructsAdditional.Visible = false;
			}
		}

		public string EditedName
		{
			get
			{
				return this.textBoxName.Text;
			}
		}

		/// <summary>
		/// Returns plain text, so any formatting entered in the box is lost.
		/// </summary>
		public string EditedText
		{
			get
			{
				return this.richTextBox.Text;
			}
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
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
			this.buttonOK = new System.Windows.Forms.Button();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.labelName = new System.Windows.Forms.Label();
			this.textBoxName = new System.Windows.Forms.TextBox();
			this.labelInstructsAdditional = new System.Windows.Forms.Label();
			this.richTextBox = new System.Windows.Forms.RichTextBox();
			this.labelTagInstructions = new System.Windows.Forms.Label();
			this.labelInstructions = new System.Windows.Forms.Label();
			this.SuspendLayout();
			// 
			// buttonOK
			// 
			this.buttonOK.Location = new System.Drawing.Point(734, 450);
			this.buttonOK.Name = "buttonOK";
			this.buttonOK.Size = new System.Drawing.Size(116, 36);
			this.buttonOK.TabIndex = 0;
			this.buttonOK.Text = "OK";
			this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
			// 
			// buttonCancel
			// 
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.buttonCancel.Location = new System.Drawing.Point(602, 450);
			this.buttonCancel.Name = "buttonCancel";
			this.buttonCancel.Size = new System.Drawing.Size(116, 36);
			this.buttonCancel.TabIndex = 1;
			this.buttonCancel.Text = "Cancel";
			// 
			// labelName
			// 
			this.labelName.Location = new System.Drawing.Point(13, 10);
			this.labelName.Name = "labelName";
			this.labelName.Size = new System.Drawing.Size(211, 19);
			this.labelName.TabIndex = 4;
			this.labelName.Text = "Name:";
			this.labelName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// textBoxName
			// 
			this.textBoxName.Location = new System.Drawing.Point(229, 8);
			this.textBoxName.Name = "textBoxName";
			this.textBoxName.Size = new System.Drawing.Size(621, 22);
			this.textBoxName.TabIndex = 5;
			// 
			// labelInstructsAdditional
			// 
			this.labelInstructsAdditional.Location = new System.Drawing.Point(13, 345);
			this.labelInstructsAdditional.Name = "labelInstructsAdditional";
			this.labelInstructsAdditional.Size = new System.Drawing.Size(837, 45);
			this.labelInstructsAdditional.TabIndex = 6;
			this.labelInstructsAdditional.Text = "Note:  ";
			// 
			// richTextBox
			// 
			this.richTextBox.AcceptsTab = true;
			this.richTextBox.Location = new System.Drawing.Point(13, 72);
			this.richTextBox.Name = "richTextBox";
			this.richTextBox.Size = new System.Drawing.Size(837, 264);
			this.richTextBox.TabIndex = 7;
			this.richTextBox.Text = "";
			// 
			// labelTagInstructions
			// 
			this.labelTagInstructions.Location = new System.Drawing.Point(13, 400);
			this.labelTagInstructions.Name = "labelTagInstructions";
			this.labelTagInstructions.Size = new System.Drawing.Size(837, 43);
			this.labelTagInstructions.TabIndex = 8;
			this.labelTagInstructions.Text = "Note:";
			// 
			// labelInstructions
			// 
			this.labelInstructions.Location = new System.Drawing.Point(13, 44);
			this.labelInstructions.Name = "labelInstructions";
			this.labelInstructions.Size = new System.Drawing.Size(837, 18);
			this.labelInstructions.TabIndex = 9;
			this.labelInstructions.Text = "Enter text Below:";
			this.labelInstructions.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// EditText
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
			this.ClientSize = new System.Drawing.Size(877, 504);
			this.ControlBox = false;
			this.Controls.Add(this.labelInstructions);
			this.Controls.Add(this.labelTagInstructions);
			this.Controls.Add(this.richTextBox);
			this.Controls.Add(this.labelInstructsAdditional);
			this.Controls.Add(this.textBoxName);
			this.Controls.Add(this.labelName);
			this.Controls.Add(this.buttonCancel);
			this.Controls.Add(this.buttonOK);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Name = "EditText";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.Text = "EditText";
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion

		private void buttonOK_Click(object sender, System.EventArgs e)
		{
			char[] illegal = {'*','.','?','<','>','/','\\',':','\"'};
			// This check runs even when the name row is hidden; the hidden box is empty, so it
			// passes.
			if (this.textBoxName.Text.LastIndexOfAny(illegal) >= 0)
			{
				MessageBox.Show("Name cannot contain *?.<>/\\ characters.","Error",MessageBoxButtons.OK,MessageBoxIcon.Exclamation);
				return;
			}

			// The label's visibility stands for whether a name was requested in Init.
			if ((this.labelName.Visible) && (this.textBoxName.Text.Length == 0))
			{
				MessageBox.Show("Please enter a name.","Error",MessageBoxButtons.OK,MessageBoxIcon.Exclamation);
			}
			else
			{
				// buttonOK has no designer DialogResult, so this assignment is what closes the
				// modal dialog; on an error above, the dialog stays open.
				this.DialogResult = DialogResult.OK;
			}
		}
	}
}
