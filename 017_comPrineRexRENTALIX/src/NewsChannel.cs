/*
 * Shows a news window built from an XML feed whose address comes from a stored setting, and
 * decides whether that feed is newer than the last one the user dismissed. The static ShowNewsFeed
 * compares the feed's root "date" attribute with the stored LastNewsUpdate value. The constructor
 * downloads the same feed, shows the root "webpage" attribute in an embedded browser, and fills up
 * to three link labels from the root's child nodes. On closing, the form saves its size and,
 * unless Snooze was pressed, records today as the last update. A one-shot timer then restores the
 * saved size.
 */
using System;
using System.Diagnostics;
using System.Windows.Forms;
using System.Xml;
using com.PrineRex.Utilities;
using System.Drawing;
using Process = System.Diagnostics.Process;

namespace com.PrineRex.RENTALIX
{
    /// <summary>
    /// Summary description for NewsChannel.
    /// </summary>
    public class NewsChannel : System.Windows.Forms.Form
    {
        /// <summary>
        /// Fills the area above panel1; the Resize handler sets its height to whatever panel1
        /// leaves free.
        /// </summary>
        private WebBrowser webBrowser1;
        private Panel panel1;
        private LinkLabel linkLabel2;
        private LinkLabel linkLabel1;

        // The feed address is a setting (NewsFeedURL), pointing at this machine unless set.
        static String _urlupdates { get { return RegistryRelated.GetRENTALIXRegistryItem("NewsFeedURL", "http://127.0.0.1/news/news.xml").ToString(); } }
        private Button buttonSnooze;
        private Button buttonClose;
        private Timer timer1;
        private LinkLabel linkLabel3;
        /// <summary>
        /// Link targets for linkLabel1..3, filled by the constructor from the feed and opened by
        /// the matching click handler.
        /// </summary>
        private String _target1 = "";
        private String _target2 = "";
        private String _target3 = "";

        /// <summary>
        /// Set only by the Snooze button; tells FormClosing not to record the close as having read
        /// the news.
        /// </summary>
        bool _snooze = false;

        private System.ComponentModel.Container components = null;

        public NewsChannel()
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();

            // Any failure here, including a missing "webpage", "text" or "target" attribute, lands
            // in the catch and closes the form.
            try
            {
                XmlDocument xmlDoc = DownLoadWebFile( _urlupdates);

                if (xmlDoc == null)
                {
                    this.Close();
                }

                String webpage = xmlDoc.DocumentElement.Attributes["webpage"].Value.ToString();

                linkLabel1.Visible = false;
                linkLabel2.Visible = false;
                linkLabel3.Visible = false;

                // Counts every child node, including skipped ones, so a child's position picks its
                // label: a second child with an empty text leaves linkLabel2 hidden and the third
                // child still goes to linkLabel3. Children after the third are ignored.
                int cnt = 0;

                foreach (XmlNode xmlNode in xmlDoc.DocumentElement.ChildNodes)
                {
                    String linktext = xmlNode.Attributes["text"].Value;
                    String target = xmlNode.Attributes["target"].Value;
                    if ((linktext.Length > 0) && (target.Length > 0))
                    {
                        if (cnt == 0)
                        {
                            this.linkLabel1.Visible = true;
                            this.linkLabel1.Text = linktext;
                            _target1 = target;
                        }
                        if (cnt == 1)
                        {
                            this.linkLabel2.Visible = true;
                            this.linkLabel2.Text = linktext;
                            _target2 = target;
                        }
                        if (cnt == 2)
                        {
                            this.linkLabel3.Visible = true;
                            this.linkLabel3.Text = linktext;
                            _target3 = target;
                        }

                    }
                    cnt++;

                }

                this.webBrowser1.Url = new System.Uri(webpage);
                this.webBrowser1.Refresh();
                // Set after the Url is assigned so the feed page still loads, while later
                // navigation inside the browser is blocked; the labels open links outside it.
                this.webBrowser1.AllowNavigation = false;
            }
            catch
            {
                this.Close();
            }
            
            //size bug fix , on some platforms we need to resize after load - yes it's a hack...
            this.timer1.Interval = 100;
            // The Tick handler applies the saved size 100 ms after construction and then disables
            // the timer.
            this.timer1.Enabled = true;

        }

        /// <summary>
        /// Saves the download as a fixed file name in the user's Internet cache folder and parses
        /// it from there. Returns null on any exception, whether from the network, the file or the
        /// XML parse.
        /// </summary>
        static System.Xml.XmlDocument DownLoadWebFile(String url)
        {
            try
            {
                System.Net.WebClient webClient = new System.Net.WebClient();
                String filename = Environment.GetFolderPath(Environment.SpecialFolder.InternetCache) + @"\wspctmp.xml";
                webClient.DownloadFile(new Uri(url), filename);

                System.Xml.XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.Load( filename );
                return xmlDoc;
            }
            catch (System.Net.WebException)
            {
            }
            catch
            {
            }
            
            return null;

        }

        /// <summary>
        /// Returns true only when the feed downloads, its "date" parses, and that date is later
        /// than the stored LastNewsUpdate, which falls back to a fixed default before the first
        /// close. Every failure returns false.
        /// </summary>
        static public bool ShowNewsFeed()
        {
            try
            {
                XmlDocument xmlDoc = DownLoadWebFile(_urlupdates);

                if (xmlDoc == null)
                {
                    return false;
                }

                DateTime dateInternet = DateTime.Parse( xmlDoc.DocumentElement.Attributes["date"].Value.ToString() );
                //default for 1st date
                DateTime dateLast = DateTime.Parse((String)RegistryRelated.GetRENTALIXRegistryItem("LastNewsUpdate", "1-1-2010"));

                if (dateInternet > dateLast)
                {
                    return true;
                }
            }
            catch
            {
            }
            return false;

        }

        private void buttonSnooze_Click(object sender, System.EventArgs e)
        {
            _snooze = true;
            this.Close();
        }

        private void buttonClose_Click(object sender, System.EventArgs e)
        {
            this.Close();
        }

        private void NewsChannel_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
        {
            // The width and height stored here are what timer1_Tick reads back as NewsX and NewsY
            // the next time the form opens.
            RegistryRelated.WriteRENTALIXRegistryItem("NewsX", this.Width);
            RegistryRelated.WriteRENTALIXRegistryItem("NewsY", this.Height);

            if (_snooze == false)
            {
                // Stores only the date part, so a feed dated later on the same day is still shown
                // by ShowNewsFeed.
                RegistryRelated.WriteRENTALIXRegistryItem("LastNewsUpdate", DateTime.Now.ToShortDateString());
            }

        }

        /// <summary>
        /// Starts only absolute http or https addresses; a relative path or any other scheme, such
        /// as "file:", is ignored without a message.
        /// </summary>
        private static void OpenTarget(String target)
        {
            Uri uri;
            if (Uri.TryCreate(target, UriKind.Absolute, out uri) &&
                (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps))
            {
                Process.Start(uri.AbsoluteUri);
            }
        }

        private void linkLabel1_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
        {
            OpenTarget(_target1);            
        }

        private void linkLabel2_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
        {
            OpenTarget(_target2);
        }

        private void linkLabel3_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
        {
            OpenTarget(_target3);
        }

        private void timer1_Tick(object sender, System.EventArgs e)
        {
            // Disabled first so the resize happens only once.
            this.timer1.Enabled = false;
            int xs = (int)RegistryRelated.GetRENTALIXRegistryItem("NewsX", 1024);
            int ys = (int)RegistryRelated.GetRENTALIXRegistryItem("NewsY", 500);

            this.Size = new Size(xs, ys);

            
        }

        private void NewsChannel_Resize_1(object sender, System.EventArgs e)
        {
            // Keeps both buttons right-aligned in panel1 with a 10 px right margin and 5 px
            // between them. With a 926 px panel and 100 px buttons, Close sits at x = 816 and
            // Snooze at x = 711.
            buttonSnooze.Location = new Point(panel1.Width - buttonClose.Width - buttonSnooze.Width - 10 - 5, buttonSnooze.Location.Y);
            buttonClose.Location = new Point(panel1.Width - buttonClose.Width- 10, buttonSnooze.Location.Y);

            // Gives the browser the client height minus panel1 and a 5 px gap; at the designer
            // size that is 566 - 69 - 5 = 492.
            int webheight = this.ClientSize.Height - panel1.Height - 5;
            this.webBrowser1.Size = new Size(webBrowser1.Width, webheight);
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
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NewsChannel));
			this.webBrowser1 = new System.Windows.Forms.WebBrowser();
			this.panel1 = new System.Windows.Forms.Panel();
            this.linkLabel3 = new System.Windows.Forms.LinkLabel();
            this.buttonSnooze = new System.Windows.Forms.Button();
            this.buttonClose = new System.Windows.Forms.Button();
            this.linkLabel2 = new System.Windows.Forms.LinkLabel();
            this.linkLabel1 = new System.Windows.Forms.LinkLabel();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.panel1.SuspendLayout();
            this.SuspendLayout();
			// 
			// webBrowser1
			// 
            this.webBrowser1.Dock = System.Windows.Forms.DockStyle.Top;
			this.webBrowser1.Location = new System.Drawing.Point(0, 0);
			this.webBrowser1.Margin = new System.Windows.Forms.Padding(4);
			this.webBrowser1.MinimumSize = new System.Drawing.Size(27, 25);
			this.webBrowser1.Name = "webBrowser1";
			this.webBrowser1.Size = new System.Drawing.Size(926, 487);
			this.webBrowser1.TabIndex = 0;
			// 
			// panel1
			// 
            this.panel1.Controls.Add(this.linkLabel3);
            this.panel1.Controls.Add(this.buttonSnooze);
            this.panel1.Controls.Add(this.buttonClose);
            this.panel1.Controls.Add(this.linkLabel2);
            this.panel1.Controls.Add(this.linkLabel1);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel1.Location = new System.Drawing.Point(0, 497);
            this.panel1.Margin = new System.Windows.Forms.Padding(4);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(926, 69);
            this.panel1.TabIndex = 1;
			// 
			// linkLabel3
            // 
            this.linkLabel3.AutoSize = true;
            this.linkLabel3.Location = new System.Drawing.Point(526, 25);
            this.linkLabel3.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.linkLabel3.Name = "linkLabel3";
            this.linkLabel3.Size = new System.Drawing.Size(72, 17);
            this.linkLabel3.TabIndex = 4;
            this.linkLabel3.TabStop = true;
            this.linkLabel3.Text = "linkLabel3";
            this.linkLabel3.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabel3_LinkClicked);
			// 
			// buttonSnooze
			// 
			this.buttonSnooze.Location = new System.Drawing.Point(696, 10);
			this.buttonSnooze.Margin = new System.Windows.Forms.Padding(4);
			this.buttonSnooze.Name = "buttonSnooze";
			this.buttonSnooze.Size = new System.Drawing.Size(100, 46);
			this.buttonSnooze.TabIndex = 3;
			this.buttonSnooze.Text = "Snooze";
			this.buttonSnooze.UseVisualStyleBackColor = true;
            this.buttonSnooze.Click += new System.EventHandler(this.buttonSnooze_Click);
			// 
			// buttonClose
			// 
			this.buttonClose.Location = new System.Drawing.Point(816, 10);
			this.buttonClose.Margin = new System.Windows.Forms.Padding(4);
			this.buttonClose.Name = "buttonClose";
			this.buttonClose.Size = new System.Drawing.Size(100, 46);
			this.buttonClose.TabIndex = 2;
			this.buttonClose.Text = "Close";
			this.buttonClose.UseVisualStyleBackColor = true;
            this.buttonClose.Click += new System.EventHandler(this.buttonClose_Click);
			// 
			// linkLabel2
			// 
            this.linkLabel2.AutoSize = true;
            this.linkLabel2.Location = new System.Drawing.Point(294, 25);
            this.linkLabel2.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.linkLabel2.Name = "linkLabel2";
			this.linkLabel2.Size = new System.Drawing.Size(72, 17);
			this.linkLabel2.TabIndex = 1;
			this.linkLabel2.TabStop = true;
			this.linkLabel2.Text = "linkLabel2";
            this.linkLabel2.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabel2_LinkClicked);
			// 
			// linkLabel1
			// 
            this.linkLabel1.AutoSize = true;
            this.linkLabel1.Location = new System.Drawing.Point(31, 25);
            this.linkLabel1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.linkLabel1.Name = "linkLabel1";
			this.linkLabel1.Size = new System.Drawing.Size(72, 17);
			this.linkLabel1.TabIndex = 0;
			this.linkLabel1.TabStop = true;
			this.linkLabel1.Text = "linkLabel1";
            this.linkLabel1.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabel1_LinkClicked);
			// 
			// timer1
			// 
            this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
			// 
			// NewsChannel
			// 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.ClientSize = new System.Drawing.Size(926, 566);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.webBrowser1);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Margin = new System.Windows.Forms.Padding(4);
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "NewsChannel";
			this.Text = "News Channel";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.NewsChannel_FormClosing);
            this.Resize += new System.EventHandler(this.NewsChannel_Resize_1);
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.ResumeLayout(false);

        }
        #endregion
    }
}
