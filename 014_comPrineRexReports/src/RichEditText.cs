/*
 * A modal Windows Forms dialog for editing rich text, with an optional name, whose results the
 * caller reads through EditedName and EditedRTF. The constructor builds the controls, turns input
 * that is not RTF into RTF and loads it into the editor. The formatting links change the font of
 * the current selection, and the Add Variable link inserts a variable name from the TextVariables
 * dialog wrapped in double angle brackets. OK checks the name before setting DialogResult.OK,
 * while Cancel closes the dialog through its own DialogResult. Setting ReadOnly turns the form
 * into a preview.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using com.PrineRex.Utilities;


namespace com.PrineRex.Reports{
	public class RichEditText : System.Windows.Forms.Form{
		private System.Windows.Forms.Button buttonOK;
		private System.Windows.Forms.Button buttonCancel;
		private System.Windows.Forms.Label labelName;
		private System.Windows.Forms.TextBox textBoxName;
		private System.Windows.Forms.Label labelInstructsAdditional;
		private System.Windows.Forms.Label labelTagInstructions;
		private System.Windows.Forms.Label labelInstructions;
        private RichTextBox richTextEdit;
		private System.Windows.Forms.LinkLabel linkLabelBold;
		private System.Windows.Forms.LinkLabel linkLabelItalics;
		private System.Windows.Forms.LinkLabel linkLabelFontBig;
		private System.Windows.Forms.LinkLabel linkLabelFontSmall;
		private System.Windows.Forms.LinkLabel linkLabelStndFont;
		private System.Windows.Forms.Label labelFormatInstructs;
        private System.Windows.Forms.LinkLabel linkLabelAddTAG;
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components = null;
        public RichEditText(String instructions, String rtfdata, String nametext, bool givetaginstructs) {
            Init(instructions, rtfdata, nametext, givetaginstructs);
        }
        /// <summary>
        /// InitializeComponent must run first because every later line writes to controls that it
        /// creates. A null nametext hides the name row, and because buttonOK_Click tests
        /// labelName.Visible, an empty name is then accepted.
        /// </summary>
        void Init(String instructions, String rtfdata, String nametext, bool givetaginstructs) {
            InitializeComponent();

			FormsRelated.StandardFormSettings(this);

			string rtf = rtfdata;
			// Input that RTFConverter reports as RTF is loaded unchanged; anything else goes
			// through StringToRTF so the Rtf setter always receives RTF.
			if (!RTFConverter.IsRTF(rtfdata)) {
				rtf = RTFConverter.StringToRTF(rtfdata);
			}

			labelInstructions.Text = instructions;
            richTextEdit.Rtf = rtf;
			labelTagInstructions.Text = "Note: You can add variables into the text and enter values when generating the report. For example, if you embed a variable FACILITYMANAGER in the text, you will be prompted to enter the name of the site's FACILITY MANAGER when you run the report. Use the ADD TAG link above to add variables.";
            labelInstructsAdditional.Text = "When entering text, do not use the ENTER key to end a line, allow the word-wrap feature of the editor to handle line breaks and only use the ENTER key to define paragraphs or blank lines.";
			if (nametext == null) {
				labelName.Visible = false;
				textBoxName.Visible = false;
			}
			else {
				labelName.Text = nametext;
			}
			if (!givetaginstructs) {
				labelTagInstructions.Visible = false;
			}
		}

		/// <summary>
		/// Write-only property. Any assignment, true or false, hides the editing links and
		/// instructions, retitles the form and makes the editor 100 pixels taller, so the designer
		/// height of 271 becomes 371. Only richTextEdit.ReadOnly follows the assigned value.
		/// </summary>
		public bool ReadOnly{
			set{
                richTextEdit.ReadOnly = value;
				labelInstructsAdditional.Visible = false;
                linkLabelBold.Visible = false;
				linkLabelAddTAG.Visible = false;
                linkLabelFontBig.Visible = false;
				linkLabelFontSmall.Visible = false;
				linkLabelItalics.Visible = false;
				linkLabelStndFont.Visible = false;
				labelFormatInstructs.Visible = false;
				labelInstructions.Visible = false;
				this.Text = "Preview Text";
                richTextEdit.Size = new Size(richTextEdit.Size.Width, richTextEdit.Size.Height + 100);
			}
		}

		public String EditedName{
			get{
				return textBoxName.Text;
			}
		}

		/// <summary>
		/// Returns the editor's current RTF, including any formatting and &lt;&lt;variable&gt;&gt;
		/// tags the user added.
		/// </summary>
		public String EditedRTF{
			get{
                return richTextEdit.Rtf;
			}
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing ) {
			if( disposing && components != null ) {
				components.Dispose();
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {
			this.buttonOK = new System.Windows.Forms.Button();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.labelName = new System.Windows.Forms.Label();
			this.textBoxName = new System.Windows.Forms.TextBox();
			this.labelInstructsAdditional = new System.Windows.Forms.Label();
			this.labelTagInstructions = new System.Windows.Forms.Label();
			this.labelInstructions = new System.Windows.Forms.Label();
            this.richTextEdit = new System.Windows.Forms.RichTextBox();
			this.linkLabelBold = new System.Windows.Forms.LinkLabel();
			this.linkLabelItalics = new System.Windows.Forms.LinkLabel();
			this.linkLabelFontBig = new System.Windows.Forms.LinkLabel();
			this.linkLabelFontSmall = new System.Windows.Forms.LinkLabel();
			this.linkLabelStndFont = new System.Windows.Forms.LinkLabel();
			this.labelFormatInstructs = new System.Windows.Forms.Label();
            this.linkLabelAddTAG = new System.Windows.Forms.LinkLabel();
            this.SuspendLayout();
            // 
            // buttonOK
            // 
            this.buttonOK.Location = new System.Drawing.Point(832, 496);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new System.Drawing.Size(99, 71);
            this.buttonOK.TabIndex = 0;
            this.buttonOK.Text = "OK";
            this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
            // 
            // buttonCancel
            // 
            this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.buttonCancel.Location = new System.Drawing.Point(714, 496);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(112, 71);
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
            this.textBoxName.Size = new System.Drawing.Size(702, 22);
            this.textBoxName.TabIndex = 5;
            // 
            // labelInstructsAdditional
            // 
            this.labelInstructsAdditional.Location = new System.Drawing.Point(13, 389);
            this.labelInstructsAdditional.Name = "labelInstructsAdditional";
            this.labelInstructsAdditional.Size = new System.Drawing.Size(918, 45);
            this.labelInstructsAdditional.TabIndex = 6;
            this.labelInstructsAdditional.Text = "Note:  ";
            // 
            // labelTagInstructions
            // 
            this.labelTagInstructions.Location = new System.Drawing.Point(13, 444);
            this.labelTagInstructions.Name = "labelTagInstructions";
            this.labelTagInstructions.Size = new System.Drawing.Size(918, 43);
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
            // richTextEdit
            // 
            this.richTextEdit.Location = new System.Drawing.Point(14, 72);
            this.richTextEdit.Name = "richTextEdit";
            this.richTextEdit.Size = new System.Drawing.Size(917, 271);
            this.richTextEdit.TabIndex = 10;
            this.richTextEdit.Text = "";
            // 
            // linkLabelBold
            // 
            this.linkLabelBold.AutoSize = true;
            this.linkLabelBold.Location = new System.Drawing.Point(446, 357);
            this.linkLabelBold.Name = "linkLabelBold";
            this.linkLabelBold.Size = new System.Drawing.Size(36, 17);
            this.linkLabelBold.TabIndex = 13;
            this.linkLabelBold.TabStop = true;
            this.linkLabelBold.Text = "Bold";
            this.linkLabelBold.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelBold_LinkClicked);
            // 
            // linkLabelItalics
            // 
            this.linkLabelItalics.AutoSize = true;
            this.linkLabelItalics.Location = new System.Drawing.Point(496, 357);
            this.linkLabelItalics.Name = "linkLabelItalics";
            this.linkLabelItalics.Size = new System.Drawing.Size(43, 17);
            this.linkLabelItalics.TabIndex = 14;
            this.linkLabelItalics.TabStop = true;
            this.linkLabelItalics.Text = "Italics";
            this.linkLabelItalics.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelItalics_LinkClicked);
            // 
            // linkLabelFontBig
            // 
            this.linkLabelFontBig.AutoSize = true;
            this.linkLabelFontBig.Location = new System.Drawing.Point(552, 357);
            this.linkLabelFontBig.Name = "linkLabelFontBig";
            this.linkLabelFontBig.Size = new System.Drawing.Size(81, 17);
            this.linkLabelFontBig.TabIndex = 15;
            this.linkLabelFontBig.TabStop = true;
            this.linkLabelFontBig.Text = "Bigger Font";
            this.linkLabelFontBig.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelFontBig_LinkClicked);
            // 
            // linkLabelFontSmall
            // 
            this.linkLabelFontSmall.AutoSize = true;
            this.linkLabelFontSmall.Location = new System.Drawing.Point(641, 357);
            this.linkLabelFontSmall.Name = "linkLabelFontSmall";
            this.linkLabelFontSmall.Size = new System.Drawing.Size(87, 17);
            this.linkLabelFontSmall.TabIndex = 16;
            this.linkLabelFontSmall.TabStop = true;
            this.linkLabelFontSmall.Text = "Smaller Font";
            this.linkLabelFontSmall.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelFontSmall_LinkClicked);
            // 
            // linkLabelStndFont
            // 
            this.linkLabelStndFont.AutoSize = true;
            this.linkLabelStndFont.Location = new System.Drawing.Point(728, 357);
            this.linkLabelStndFont.Name = "linkLabelStndFont";
            this.linkLabelStndFont.Size = new System.Drawing.Size(98, 17);
            this.linkLabelStndFont.TabIndex = 17;
            this.linkLabelStndFont.TabStop = true;
            this.linkLabelStndFont.Text = "Standard Font";
            this.linkLabelStndFont.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelStndFont_LinkClicked);
            // 
            // labelFormatInstructs
            // 
            this.labelFormatInstructs.AutoSize = true;
            this.labelFormatInstructs.Location = new System.Drawing.Point(14, 357);
            this.labelFormatInstructs.Name = "labelFormatInstructs";
            this.labelFormatInstructs.Size = new System.Drawing.Size(457, 17);
            this.labelFormatInstructs.TabIndex = 18;
            this.labelFormatInstructs.Text = "To format text, use mouse to highlight text and click the formatting links:";
            // 
            // linkLabelAddTAG
            // 
            this.linkLabelAddTAG.AutoSize = true;
            this.linkLabelAddTAG.Location = new System.Drawing.Point(827, 357);
            this.linkLabelAddTAG.Name = "linkLabelAddTAG";
            this.linkLabelAddTAG.Size = new System.Drawing.Size(89, 17);
            this.linkLabelAddTAG.TabIndex = 19;
            this.linkLabelAddTAG.TabStop = true;
            this.linkLabelAddTAG.Text = "Add Variable";
            this.linkLabelAddTAG.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelAddTAG_LinkClicked);
            // 
            // RichEditText
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
            this.ClientSize = new System.Drawing.Size(966, 586);
            this.ControlBox = false;
            this.Controls.Add(this.linkLabelAddTAG);
            this.Controls.Add(this.labelFormatInstructs);
            this.Controls.Add(this.linkLabelStndFont);
            this.Controls.Add(this.linkLabelFontSmall);
            this.Controls.Add(this.linkLabelFontBig);
            this.Controls.Add(this.linkLabelItalics);
            this.Controls.Add(this.linkLabelBold);
            this.Controls.Add(this.richTextEdit);
            this.Controls.Add(this.labelInstructions);
            this.Controls.Add(this.labelTagInstructions);
            this.Controls.Add(this.labelInstructsAdditional);
            this.Controls.Add(this.textBoxName);
            this.Controls.Add(this.labelName);
            this.Controls.Add(this.buttonCancel);
            this.Controls.Add(this.buttonOK);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Name = "RichEditText";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Text = "EditText";
            this.ResumeLayout(false);
            this.PerformLayout();

		}
		#endregion

		/// <summary>
		/// The character check runs before the empty check, and returning without setting
		/// DialogResult keeps the dialog open so the user can correct the name.
		/// </summary>
		void buttonOK_Click(object sender, System.EventArgs e) {
			char[] inval = new char[] { '*', '.', '?', '<', '>', '/', '\\', ':', '"' };
			if (textBoxName.Text.LastIndexOfAny(inval) >= 0) {
				MessageBox.Show("Name cannot contain *?.<>/\\ characters.","Error", MessageBoxButtons.OK,MessageBoxIcon.Warning);
				return;
			}
			if (labelName.Visible && textBoxName.Text.Length == 0) {
				MessageBox.Show("Please enter a name.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
				return;
			}
			DialogResult = DialogResult.OK;
		}

		/// <summary>
		/// SelectionFont is null when the selection mixes fonts, and then the click does nothing.
		/// The toggle replaces the whole style, so bold italic text becomes Regular, and italic
		/// text becomes Bold only.
		/// </summary>
		void linkLabelBold_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e) {
            if (richTextEdit.SelectionFont != null) {
                System.Drawing.Font currentFont = richTextEdit.SelectionFont;
				FontStyle newFontStyle;

                if (richTextEdit.SelectionFont.Bold) {
					newFontStyle = FontStyle.Regular;
				}
				else {
					newFontStyle = FontStyle.Bold;
				}

                richTextEdit.SelectionFont = new Font(currentFont.FontFamily, currentFont.Size, newFontStyle);
			}
		}

		/// <summary>
		/// Mirrors the bold toggle, so the new style is only Italic or Regular and any bold on the
		/// selection is dropped.
		/// </summary>
		void linkLabelItalics_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e) {
            if (richTextEdit.SelectionFont != null) {
                Font currentFont = richTextEdit.SelectionFont;
				FontStyle newFontStyle;
                
                if (richTextEdit.SelectionFont.Italic) {
					newFontStyle = FontStyle.Regular;
				}
				else {
					newFontStyle = FontStyle.Italic;
				}

                richTextEdit.SelectionFont = new Font(currentFont.FontFamily, currentFont.Size, newFontStyle);
			}
		}

		/// <summary>
		/// Sets an absolute size of 16 points rather than stepping up, keeping the family and
		/// style; clicking twice gives the same result as clicking once.
		/// </summary>
		void linkLabelFontBig_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e) {
            if (richTextEdit.SelectionFont != null) {
				Single newSize = 16.0F;
				Font currentFont = richTextEdit.SelectionFont;
                richTextEdit.SelectionFont = new Font(currentFont.FontFamily, newSize, currentFont.Style);
			}
		}

		/// <summary>
		/// Sets an absolute size of 8 points, keeping the family and style of the selection.
		/// </summary>
		void linkLabelFontSmall_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e) {
            if (richTextEdit.SelectionFont != null) {
				Single newSize = 8.0F;
				Font currentFont = richTextEdit.SelectionFont;
                richTextEdit.SelectionFont = new Font(currentFont.FontFamily, newSize, currentFont.Style);
			}
		}

		/// <summary>
		/// Sets 11 points, the size the form treats as standard, keeping the family and style.
		/// </summary>
		void linkLabelStndFont_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e) {
            if (richTextEdit.SelectionFont != null) {
				Single newSize = 11.0F;
				Font currentFont = richTextEdit.SelectionFont;
                richTextEdit.SelectionFont = new Font(currentFont.FontFamily, newSize, currentFont.Style);
			}
		}

		/// <summary>
		/// Replaces the selection, or inserts at the caret, with the chosen value in double angle
		/// brackets; for example, FACILITYMANAGER becomes &lt;&lt;FACILITYMANAGER&gt;&gt;. Any
		/// result other than OK leaves the text unchanged.
		/// </summary>
		void linkLabelAddTAG_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e) {
			TextVariables textVariabForm = new TextVariables();

			if (textVariabForm.ShowDialog() == DialogResult.OK) {
                richTextEdit.SelectedText = "<<" + textVariabForm.Value + ">>";
			}
		}

	}
}
