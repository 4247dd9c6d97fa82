/*
 * Shows a prompt when a transferred file already exists, letting the user skip it, overwrite it,
 * or append a short identifier to its name. The caller passes instruction text to the constructor
 * and reads Skip and Value once OK has set DialogResult. Typing in the identifier box selects
 * Append, and choosing Skip or Overwrite empties the box. In Append mode, OK accepts only an
 * identifier that is not empty and contains none of the path or wildcard characters listed in the
 * handler.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using System.Data.SqlClient;

namespace com.PrineRex.RENTALIX

{
    /// <summary>
    /// Dialog asking whether to skip, overwrite or rename a transferred file that already exists.
    /// </summary>
    public class TransferOverwritePrompt : System.Windows.Forms.Form

    {
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.RadioButton radioButtonSkip;
        private System.Windows.Forms.RadioButton radioButtonOverwrite;
        private System.Windows.Forms.RadioButton radioButtonAppend;
        private System.Windows.Forms.Button buttonOK;
        private System.Windows.Forms.TextBox textBoxAppend;

        /// <summary>
        /// Puts the caller's instruction text into the label after the standard form settings are
        /// applied.
        /// </summary>
        public TransferOverwritePrompt(string instruct)
        {
            InitializeComponent();
            Utilities.FormsRelated.StandardFormSettings(this);
            label1.Text = instruct;
        }

        /// <summary>
        /// True when neither Overwrite nor Append is checked, which includes the starting state
        /// where no radio button is selected, so an unanswered prompt counts as skip.
        /// </summary>
        public Boolean Skip
        {
            get
            {
                if (radioButtonAppend.Checked)
                {
                    return false;
                }
                if (radioButtonOverwrite.Checked)
                {
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// The identifier to append, meaningful only in Append mode, and at most five characters
        /// because of the text box's MaxLength.
        /// </summary>
        public string Value
        {
            get
            {
                return textBoxAppend.Text;
            }
        }

        /// <summary>
        /// If a check fails, DialogResult is left unset, so the dialog stays open and the user can
        /// correct the entry.
        /// </summary>
        private void buttonOK_Click(object sender, EventArgs e)
        {
            char[] badSubChars = {'*', '.', '?', '<', '>', '/', '\\', ':', '\"' };
            if (radioButtonAppend.Checked)
            {
                if (textBoxAppend.Text.Length == 0)
                {
                    MessageBox.Show("Please enter an identifier to append to the file.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
                // Disallow "seedy" characters in the append fields
                // This will be used as a filename and need to be restricted
                if (textBoxAppend.Text.LastIndexOfAny(badSubChars) >= 0)
                {
                    MessageBox.Show("Name cannot contain *?.<>/\\ characters.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
            }
            this.DialogResult = DialogResult.OK;
        }

        private void textBoxAppend_TextChanged(object sender, EventArgs e)
        {
            // The empty check stops the clearing done by the Skip and Overwrite handlers from
            // selecting Append again.
            if (textBoxAppend.Text.Length == 0)
            {
                return;
            }
            radioButtonAppend.Checked = false;
            radioButtonOverwrite.Checked = false;
            radioButtonAppend.Checked = true;
        }

        /// <summary>
        /// Fires on both checking and unchecking, so the identifier is emptied whenever Skip
        /// changes state.
        /// </summary>
        private void radioButtonSkip_CheckedChanged(object sender, EventArgs e)
        {
            textBoxAppend.Text = "";
        }

        private void radioButtonOverwrite_CheckedChanged(object sender, EventArgs e)
        {
            textBoxAppend.Text = "";
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.label1 = new System.Windows.Forms.Label();
            this.radioButtonSkip = new System.Windows.Forms.RadioButton();
            this.radioButtonOverwrite = new System.Windows.Forms.RadioButton();
            this.radioButtonAppend = new System.Windows.Forms.RadioButton();
            this.buttonOK = new System.Windows.Forms.Button();
            this.textBoxAppend = new System.Windows.Forms.TextBox();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(16, 11);
            this.label1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(595, 43);
            this.label1.TabIndex = 0;
            this.label1.Text = "labelInstruct";
            // 
            // radioButtonSkip
            // 
            this.radioButtonSkip.AutoSize = true;
            this.radioButtonSkip.Location = new System.Drawing.Point(37, 60);
            this.radioButtonSkip.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.radioButtonSkip.Name = "radioButtonSkip";
            this.radioButtonSkip.Size = new System.Drawing.Size(525, 21);
            this.radioButtonSkip.TabIndex = 1;
            this.radioButtonSkip.TabStop = true;
            this.radioButtonSkip.Text = "Skip - Do not transfer the files from the PrineRex Datalogger to your computer.";
            this.radioButtonSkip.UseVisualStyleBackColor = true;
            this.radioButtonSkip.CheckedChanged += new System.EventHandler(this.radioButtonSkip_CheckedChanged);
            // 
            // radioButtonOverwrite
            // 
            this.radioButtonOverwrite.AutoSize = true;
            this.radioButtonOverwrite.Location = new System.Drawing.Point(37, 98);
            this.radioButtonOverwrite.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.radioButtonOverwrite.Name = "radioButtonOverwrite";
            this.radioButtonOverwrite.Size = new System.Drawing.Size(533, 21);
            this.radioButtonOverwrite.TabIndex = 2;
            this.radioButtonOverwrite.TabStop = true;
            this.radioButtonOverwrite.Text = "Overwrite the file on your computer with the copy from the PrineRex Datalogger.";
            this.radioButtonOverwrite.UseVisualStyleBackColor = true;
            this.radioButtonOverwrite.CheckedChanged += new System.EventHandler(this.radioButtonOverwrite_CheckedChanged);
            // 
            // radioButtonAppend
            // 
            this.radioButtonAppend.AutoSize = true;
            this.radioButtonAppend.Location = new System.Drawing.Point(37, 137);
            this.radioButtonAppend.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.radioButtonAppend.Name = "radioButtonAppend";
            this.radioButtonAppend.Size = new System.Drawing.Size(331, 21);
            this.radioButtonAppend.TabIndex = 3;
            this.radioButtonAppend.TabStop = true;
            this.radioButtonAppend.Text = "Append the filename with the following identifier:";
            this.radioButtonAppend.UseVisualStyleBackColor = true;
            // 
            // buttonOK
            // 
            this.buttonOK.Location = new System.Drawing.Point(585, 180);
            this.buttonOK.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new System.Drawing.Size(109, 43);
            this.buttonOK.TabIndex = 4;
            this.buttonOK.Text = "OK";
            this.buttonOK.UseVisualStyleBackColor = true;
            this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
            // 
            // textBoxAppend
            // 
            this.textBoxAppend.Location = new System.Drawing.Point(380, 135);
            this.textBoxAppend.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.textBoxAppend.MaxLength = 5;
            this.textBoxAppend.Name = "textBoxAppend";
            this.textBoxAppend.Size = new System.Drawing.Size(117, 22);
            this.textBoxAppend.TabIndex = 5;
            this.textBoxAppend.TextChanged += new System.EventHandler(this.textBoxAppend_TextChanged);
            // 
            // TransferOverwritePrompt
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(718, 250);
            this.ControlBox = false;
            this.Controls.Add(this.textBoxAppend);
            this.Controls.Add(this.buttonOK);
            this.Controls.Add(this.radioButtonAppend);
            this.Controls.Add(this.radioButtonOverwrite);
            this.Controls.Add(this.radioButtonSkip);
            this.Controls.Add(this.label1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.Name = "TransferOverwritePrompt";
            this.Text = "File Exists";
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

    }
}
