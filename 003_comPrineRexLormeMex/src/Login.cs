/*
 * Modal dialog that checks a user's credentials with the web service for a chosen region and, on
 * OK, hands back the user name, password and keep-logged-in choice. The constructor fills the
 * region list from the region tables and preselects the region saved under the registry value
 * "Endpoint". A login click writes the chosen region code to that value before building the
 * service client, so GetWebService and IsWeb20 read the new region. Three rejected attempts
 * disable the Login button.
 */
using System;
using System.Windows.Forms;

using com.PrineRex.Utilities;
using com.PrineRex.LormeMex.PC_DeviceX_US;

namespace com.PrineRex.LormeMex
{
    public partial class Login : Form
    {
        /// <summary>
        /// Login attempts left; it starts at 3.
        /// </summary>
        private int _retry;
        /// <summary>
        /// Set only after a successful login; until then the getters return null or false.
        /// </summary>
        private string _user;
        private string _password;
        private bool _keeploggedin;

        /// <summary>
        /// Replaced on every login click with a client for the selected region.
        /// </summary>
        private Idevicexfer _webservice;
        public Idevicexfer WebService
        {
            get
            {
                return _webservice;
            }
            set
            {
                _webservice = value;
            }
        }

        /// <summary>
        /// Region index when the dialog opened, or -1 if the stored code matched none; used to
        /// detect a region change.
        /// </summary>
        private int _startreg = -1;

        public Login(string user, string password, bool keeploggedin)
        {
            InitializeComponent();
            txtUser.Text = user;
            txtPassword.Text = password;
            cbKeepLoggedIn.Checked = keeploggedin;

            WindowState = FormWindowState.Normal;
            // The designer sets a 300 ms interval; a single tick puts the window back into the
            // normal state.
            timerAdj.Enabled = true;

            _retry = 3;

            PrineRexPCRegistry _reg = new PrineRexPCRegistry("LormeMex");
            // A missing value is read as an empty string.
            string end = (string)_reg.GetRegistryItem("Endpoint", "");

            int area_sel = -1;

            string[] rcodes = PrineRexLiveRegions.RegionCodes();
            string[] longreg = PrineRexLiveRegions.LongRegions();
            
            // Both arrays must hold at least MAXREGIONS entries, in the same order as the combo
            // items. If codes repeat, the last match wins.
            for (int i = 0; i < PrineRexLiveRegions.MAXREGIONS; i++)
            {
                if (end.CompareTo(rcodes[i]) == 0)
                {
                    area_sel = i;
                }
                    
                comboBoxRegions.Items.Add(longreg[i]);
                
            }

            // An index of -1 leaves nothing selected, so the user must pick a region before
            // logging in.
            comboBoxRegions.SelectedIndex = area_sel;
            _startreg = area_sel;

        }

        /// <summary>
        /// The endpoint configuration name is the fixed prefix plus the stored code; a code "XY"
        /// gives "BasicHttpBinding_Idevicexfer_XY", which the application configuration must
        /// define.
        /// </summary>
        public static Idevicexfer GetWebService()
        {
            PrineRexPCRegistry _reg = new PrineRexPCRegistry("LormeMex");
            string end = (string)_reg.GetRegistryItem("Endpoint", "");
            return new IdevicexferClient("BasicHttpBinding_Idevicexfer_" + end);
        }

        public static bool IsWeb20()
        {
            PrineRexPCRegistry _reg = new PrineRexPCRegistry("LormeMex");
            string end = (string)_reg.GetRegistryItem("Endpoint", "");
            // Returns true unless the stored code contains "PM"; an empty code returns true.
            return end.IndexOf("PM") < 0;
        }


        private void btnLogin_Click(object sender, EventArgs e)
        {
            int sel = comboBoxRegions.SelectedIndex;
            if (sel < 0)
            {
                MessageBox.Show("You must select a region.");
                return;
            }

            string regioncode = PrineRexLiveRegions.RegionCodes()[sel];

            PrineRexPCRegistry _reg = new PrineRexPCRegistry("LormeMex");
            // Must be written before GetWebService, which reads the region back from the registry.
            _reg.WriteRegistryItem("Endpoint", regioncode);
            _webservice = GetWebService();
            string ftpinfo = _webservice.GetFTPOutboundInfo(txtUser.Text, txtPassword.Text);
            // A null or empty reply counts as rejected credentials; the reply's content is not
            // used here.
            if (ftpinfo == null || ftpinfo.Length == 0)
            {
                // Starting from 3, the first two failures show a message. The third failure brings
                // _retry to 0 and disables the button without a message.
                _retry--;
                if(_retry > 0)
                    MessageBox.Show("Your email and/or password are incorrect. Please try again or contact support for assistance. ");
                else
                {
                    btnLogin.Enabled = false;
                }
                
            }
            else
            {
                _user = txtUser.Text;
                _password = txtPassword.Text;
                _keeploggedin = cbKeepLoggedIn.Checked;

                if (sel != _startreg)
                {
                    MessageBox.Show("You must exit and restart VELMELIX Transfer when changing regions.", "Restart", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                // Setting DialogResult closes the modal dialog with OK.
                DialogResult = DialogResult.OK;
                
            }

        }

        private void Cancel_Click(object sender, EventArgs e)
        {
            // The designer also makes this button the form's CancelButton, so Esc ends the dialog
            // the same way.
            DialogResult = DialogResult.Cancel;
        }

        public string GetUser()
        {
            return _user;
        }

        public string GetPassword()
        {
            return _password;
        }

        public bool GetKeepLoggedIn()
        {
            return _keeploggedin;
        }

        private void linkLabelAdvert_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            System.Diagnostics.Process.Start("https://us.vendor.example/About.aspx");
        }

        private void linkLabelQ_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            Assistant _assist = new Assistant("help_gwlregions");
            _assist.ShowDialog();
        }

        private void timerAdj_Tick(object sender, EventArgs e)
        {
            // The timer is disabled first, so the adjustment runs only once.
            timerAdj.Enabled = false;

            WindowState = FormWindowState.Normal;
        }
        
    }

}
