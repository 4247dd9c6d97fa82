/*
 * Shows a one-off instruction dialog tied to a string key chosen by the caller. ShowBox reads
 * "ONESHOT:" plus the key and returns true unless the stored value is 0; it passes 1 in that read.
 * The constructor sets the caption and the text, and OK writes 0 under the same key when the box
 * is checked, so later ShowBox calls return false.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using com.PrineRex.Shared;

namespace com.PrineRex.Utilities
{
  public class OneTimeBox : Form
  {
    private System.ComponentModel.IContainer components = null;
    private System.Windows.Forms.Button buttonOK;
    private System.Windows.Forms.CheckBox checkBoxNoHelp;
    private System.Windows.Forms.Label labelInstructs;

    public static bool ShowBox(String key)
    {
      int showstuff = 1;
      return (int)RegistryRelated.GetRENTALIXRegistryItem("ONESHOT:"+key, showstuff) != 0;
    }

    public OneTimeBox(string caption, string text, string key)
    {
      InitializeComponent();
      FormsRelated.StandardFormSettings(this);
      _key = key;
      this.Text = caption;
      labelInstructs.Text = text;
    }

    private void buttonOK_Click(object sender, EventArgs e)
    {
      if (checkBoxNoHelp.Checked)
      {
        int showstuff = 0;
        RegistryRelated.WriteRENTALIXRegistryItem("ONESHOT:"+_key, showstuff);
      }
      // Setting DialogResult closes a modal box; the key is written only when the box is checked.
      DialogResult = DialogResult.OK;
    }

    private string _key;

    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
      this.buttonOK = new System.Windows.Forms.Button();
      this.checkBoxNoHelp = new System.Windows.Forms.CheckBox();
      this.labelInstructs = new System.Windows.Forms.Label();
      this.SuspendLayout();
      // 
      // buttonOK
      // 
      this.buttonOK.Location = new System.Drawing.Point(738, 184);
      this.buttonOK.Margin = new System.Windows.Forms.Padding(4);
      this.buttonOK.Name = "buttonOK";
      this.buttonOK.Size = new System.Drawing.Size(111, 53);
      this.buttonOK.TabIndex = 0;
      this.buttonOK.Text = "OK";
      this.buttonOK.UseVisualStyleBackColor = true;
      this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
      // 
      // checkBoxNoHelp
      // 
      this.checkBoxNoHelp.AutoSize = true;
      this.checkBoxNoHelp.Location = new System.Drawing.Point(39, 158);
      this.checkBoxNoHelp.Margin = new System.Windows.Forms.Padding(4);
      this.checkBoxNoHelp.Name = "checkBoxNoHelp";
      this.checkBoxNoHelp.Size = new System.Drawing.Size(269, 21);
      this.checkBoxNoHelp.TabIndex = 1;
      this.checkBoxNoHelp.Text = "Don\'t show me these directions again.";
      this.checkBoxNoHelp.UseVisualStyleBackColor = true;
      // 
      // labelInstructs
      // 
      this.labelInstructs.Location = new System.Drawing.Point(16, 14);
      this.labelInstructs.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
      this.labelInstructs.Name = "labelInstructs";
      this.labelInstructs.Size = new System.Drawing.Size(833, 123);
      this.labelInstructs.TabIndex = 2;
      this.labelInstructs.Text = "labelInstructs";
      // 
      // OneTimeBox
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.ClientSize = new System.Drawing.Size(866, 261);
      this.ControlBox = false;
      this.Controls.Add(this.labelInstructs);
      this.Controls.Add(this.checkBoxNoHelp);
      this.Controls.Add(this.buttonOK);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
      this.Margin = new System.Windows.Forms.Padding(4);
      this.Name = "OneTimeBox";
      this.Text = "OneTimeBox";
      this.ResumeLayout(false);
      this.PerformLayout();

    }
  }
}
