/*
 * Shows one help topic in a read-only rich text window. All three constructors pass their
 * arguments to Init, which stores the topic, the optional next link and the one-time code, builds
 * the controls and shows a green loading message. About 200 ms later timerLoadHelp fetches the
 * real text through HelpManager, trying RTF first and then plain text. A positive one-time code
 * shows a "don't show again" box, and OK records a checked box in the registry under
 * "ASSIST:OneTime" plus the code. If that value is already above 0 when the form opens,
 * timerAutoKill cancels the dialog instead.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using com.PrineRex.Shared;
using System.Threading;

namespace com.PrineRex.Utilities {
  public class Assistant : System.Windows.Forms.Form
  {
    private System.Windows.Forms.Button buttonOK;
    private System.Windows.Forms.LinkLabel linkLabelNextTopic;
    private System.Windows.Forms.RichTextBox richTextBoxHelp;
    private System.Windows.Forms.Timer timerLoadHelp;
    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.CheckBox checkBoxDontShow;
    private System.Windows.Forms.Timer timerAutoKill;

    /// <summary>One-time codes of help topics shown with "don't show again".</summary>
    public enum MyPics { pages_prinerex_33 = 33 }

    public Assistant(string helptext)
    {
      Init(helptext, null, null, 0); // file 'helptext'
    }

    public Assistant(string helptext, int onetimecode)
    {
      Init(helptext, null, null, onetimecode); // file 'helptext'
    }

    public Assistant(string helptext, string nextlink, string nextfile)
    {
      Init(helptext, nextlink, nextfile, 0); // file 'helptext'
    }

    private void Init(string helptext, string nextlink, string nextfile, int onetimecode)
    {
      _helptext = helptext;
      _nextfile = nextfile;
      _nextlink = nextlink;
      _onetimecode = onetimecode;

      InitializeComponent();

      FormsRelated.StandardFormSettings(this);

      // In one-time mode the next-topic link is dropped, so the check box can use the spot beside
      // it.
      if (_onetimecode > 0)
      {
        _nextlink = null; // do not show the next topic when using this assistant mode
        checkBoxDontShow.Visible = true;
        int initiallyUnchecked = 0;
        // The key is built from the code: for example, code 33 reads "ASSIST:OneTime33", and a
        // stored value above 0 means the user opted out earlier.
        if ((int)RegistryRelated.GetRENTALIXRegistryItem("ASSIST:OneTime" + _onetimecode.ToString(), initiallyUnchecked) > 0)
        {
          // The cancel happens on the timer's first tick, once the form is running, not inside the
          // constructor.
          timerAutoKill.Enabled = true; // kill this assistant instance!
        }
      }
      else
      {
        checkBoxDontShow.Visible = false;
      }

      if (_nextlink == null)
      {
        linkLabelNextTopic.Visible = false;
      }
      else
      {
        linkLabelNextTopic.Text = _nextlink;
      }

      ForceHelp("Loading help... Please wait....", Color.Green);
      timerLoadHelp.Enabled = true; // load the help file - after the form is loaded.
    }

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
      this.components = new System.ComponentModel.Container();
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Assistant));
      this.buttonOK = new System.Windows.Forms.Button();
      this.linkLabelNextTopic = new System.Windows.Forms.LinkLabel();
      this.richTextBoxHelp = new System.Windows.Forms.RichTextBox();
      this.timerLoadHelp = new System.Windows.Forms.Timer(this.components);
      this.checkBoxDontShow = new System.Windows.Forms.CheckBox();
      this.timerAutoKill = new System.Windows.Forms.Timer(this.components);
      this.SuspendLayout();
      // 
      // buttonOK
      // 
      this.buttonOK.Location = new System.Drawing.Point(714, 374);
      this.buttonOK.Name = "buttonOK";
      this.buttonOK.Size = new System.Drawing.Size(90, 63);
      this.buttonOK.TabIndex = 2;
      this.buttonOK.Text = "OK";
      this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
      // 
      // linkLabelNextTopic
      // 
      this.linkLabelNextTopic.Location = new System.Drawing.Point(14, 374);
      this.linkLabelNextTopic.Name = "linkLabelNextTopic";
      this.linkLabelNextTopic.Size = new System.Drawing.Size(581, 26);
      this.linkLabelNextTopic.TabIndex = 4;
      this.linkLabelNextTopic.TabStop = true;
      this.linkLabelNextTopic.Text = "Next Topic....";
      this.linkLabelNextTopic.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelNextTopic_LinkClicked);
      // 
      // richTextBoxHelp
      // 
      this.richTextBoxHelp.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.richTextBoxHelp.Location = new System.Drawing.Point(14, 14);
      this.richTextBoxHelp.Name = "richTextBoxHelp";
      this.richTextBoxHelp.ReadOnly = true;
      this.richTextBoxHelp.Size = new System.Drawing.Size(790, 351);
      this.richTextBoxHelp.TabIndex = 5;
      this.richTextBoxHelp.Text = "";
      // 
      // timerLoadHelp
      // 
      this.timerLoadHelp.Interval = 200;
      this.timerLoadHelp.Tick += new System.EventHandler(this.timerLoadHelp_Tick);
      // 
      // checkBoxDontShow
      // 
      this.checkBoxDontShow.AutoSize = true;
      this.checkBoxDontShow.Location = new System.Drawing.Point(18, 373);
      this.checkBoxDontShow.Name = "checkBoxDontShow";
      this.checkBoxDontShow.Size = new System.Drawing.Size(261, 21);
      this.checkBoxDontShow.TabIndex = 6;
      this.checkBoxDontShow.Text = "Don\'t show me this information again";
      this.checkBoxDontShow.UseVisualStyleBackColor = true;
      // 
      // timerAutoKill
      // 
      this.timerAutoKill.Tick += new System.EventHandler(this.timerAutoKill_Tick);
      // 
      // Assistant
      // 
      this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
      this.ClientSize = new System.Drawing.Size(823, 449);
      this.Controls.Add(this.checkBoxDontShow);
      this.Controls.Add(this.richTextBoxHelp);
      this.Controls.Add(this.linkLabelNextTopic);
      this.Controls.Add(this.buttonOK);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
      this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.Name = "Assistant";
      this.Text = "Assistant";
      this.ResumeLayout(false);
      this.PerformLayout();

    }

    /// <summary>
    /// Only a positive code with the box checked writes 1; this method never writes 0, so an
    /// earlier opt-out is never undone from here.
    /// </summary>
    private void buttonOK_Click(object sender, EventArgs e)
    {
      if (_onetimecode > 0 && checkBoxDontShow.Checked)
      {
        int initiallyChecked = 1;
        // Open the registry and write the value.
        RegistryRelated.WriteRENTALIXRegistryItem("ASSIST:OneTime" + _onetimecode.ToString(), initiallyChecked);
      }
      this.Close();
    }

    private void linkLabelNextTopic_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
      this.Close();
      // The one-argument constructor is used, so the follow-up topic shows with no next link and
      // no one-time check box.
      Assistant assist = new Assistant(_nextfile);
      assist.Show();
    }

    private int _onetimecode;
    private string _nextfile;
    private string _nextlink;
    private string _helptext;

    /// <summary>
    /// Text containing "{\rtf1\" in any letter case is loaded as RTF with its own formatting. Any
    /// other text is selected whole, given the font and the colour c, and the selection is then
    /// collapsed to the start so nothing stays highlighted.
    /// </summary>
    private void ForceHelp(string text, Color c)
    {
      if (text.ToLower().Contains(@"{\rtf1\"))
      { // is RTF
        richTextBoxHelp.Rtf = text;
      }
      else
      { // is not RTF
        richTextBoxHelp.Text = text;
        richTextBoxHelp.Select(0, text.Length);
        richTextBoxHelp.SelectionFont = new Font("Microsoft Sans Serif", 10, FontStyle.Regular);
        richTextBoxHelp.SelectionColor = c;
        richTextBoxHelp.Select(0, 0);
      }
      richTextBoxHelp.ReadOnly = true;
    }

    private void timerLoadHelp_Tick(object sender, EventArgs e)
    {
      // The timer is switched off first so the load runs once, not every 200 ms.
      timerLoadHelp.Enabled = false;
      string root = HelpManager.RootPath;
      string rtftext = HelpManager.GetHelpRTF(_helptext);
      if (rtftext == null)
      {
        rtftext = HelpManager.GetHelpTXT(_helptext);
      }
      if (rtftext == null)
      {
        rtftext = "Help text was not found. You may need to re-install your software.";

        // When the DebugLog registry value is above 0, the help root and the topic name are
        // appended to show which path failed.
        if ((int)RegistryRelated.GetRENTALIXRegistryItem("DebugLog", 0) > 0)
        {
          rtftext += ": ";
          rtftext += root;
          rtftext += _helptext;
        }
        ForceHelp(rtftext, Color.Red);
        return;
      }
      if (rtftext != null)
      {
        ForceHelp(rtftext, Color.Black);
      }
    }

    /// <summary>
    /// Setting DialogResult closes a form that was opened with ShowDialog and reports Cancel to the
    /// caller.
    /// </summary>
    private void timerAutoKill_Tick(object sender, EventArgs e)
    {
      timerAutoKill.Enabled = false;
      this.DialogResult = DialogResult.Cancel;
    }

  }
}
