/*
 * Works through the checked projects one at a time. btnDownload_Click fills a queue, and
 * NextProject hands each item to StartProject. StartProject fetches the project into its own temp
 * folder, either by joining numbered packages or by FTP, then starts ZIPTransfer. ZIPTransfer's
 * Completed event comes back through BeginInvoke to ZipCompleted, which acknowledges receipt and
 * calls NextProject again. Login state lives in fields and in LormeMex registry values. A login
 * must be accepted, and ListProjects must run, before Refresh or Download are enabled and
 * _webservice is used.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

using com.PrineRex.Utilities;
using com.PrineRex.LormeMex.FTP;
using com.PrineRex.LormeMex.ZIP;
using com.PrineRex.LormeMex.PC_DeviceX_US;

namespace com.PrineRex.LormeMex
{
    /// <summary>
    /// The main window: logs in through Login, lists the user's PrineRexLive projects, fetches the checked ones
    /// (packages on the cloud regions, FTP on the legacy one: Login.IsWeb20), unpacks and renames them into the
    /// destination through ZIPTransfer and acknowledges each receipt.
    ///
    /// Reply formats read here (the service replacement stubs/DevicexferService answers in them):
    ///   GetFTPOutboundInfo(email, password)   "" when refused, else the FTP details "host[:port];user;password"
    ///   GetProjectListing(email)              one project a line, "PID;name" (name: the local name its files get)
    ///   PreparePackageFile(email, pwd, PID)   the number of packages of the project's zip (0 or less: none)
    ///   GetPackage(PID, n)                    package n of 1..count; the packages in order make &lt;PID&gt;.zip
    ///   RequestFile(PID)                      legacy region: puts &lt;PID&gt;.lxx and &lt;PID&gt;.zip on the FTP server
    ///   AckFileReceipt(PID)                   sent once the project's files are in the destination
    /// </summary>
    public partial class VELMELIXTransfer : Form
    {
        private ErrorLogger _errorlog;
        /// <summary>
        /// Null until a login is accepted; every service call in the form goes through it.
        /// </summary>
        private Idevicexfer _webservice;
        private string _user = "";
        /// <summary>
        /// Loaded from the registry only when keep-logged-in was saved.
        /// </summary>
        private string _password = "";
        private bool _keeploggedin;
        /// <summary>
        /// The GetFTPOutboundInfo reply, parsed by GetFTPLoginInfo only when a project is fetched
        /// by FTP.
        /// </summary>
        private string _ftpinfo = "";
        /// <summary>
        /// Filled by btnDownload_Click and drained by NextProject, one project at a time.
        /// </summary>
        private Queue<ListViewItem> _queue = new Queue<ListViewItem>();
        /// <summary>
        /// Counts only acknowledged projects, for the final status line.
        /// </summary>
        private int _downloaded;

        public VELMELIXTransfer(string destination)
        {
            InitializeComponent();
            _errorlog = new ErrorLogger(false);

            PrineRexPCRegistry _reg = new PrineRexPCRegistry("LormeMex");
            // An empty argument falls back to the saved destination, and then to a GarreLio folder
            // under the user's documents.
            if (destination.Length == 0)
                destination = (string)_reg.GetRegistryItem("Destination", Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "GarreLio"));
            txtDestination.Text = destination;

            _user = (string)_reg.GetRegistryItem("User", "");
            _keeploggedin = _reg.GetRegistryBool("KeepLoggedIn", false);
            // The password is read only with keep-logged-in, so a saved password is otherwise
            // ignored.
            if (_keeploggedin)
                _password = _reg.GetEncryptedRegistryItem("Password", "");
        }

        private void VELMELIXTransfer_Shown(object sender, EventArgs e)
        {
            // At first display, the saved login is tried silently if keep-logged-in is set;
            // otherwise the dialog opens.
            DoLogin(_keeploggedin);
        }

        private void btnLogin_Click(object sender, EventArgs e)
        {
            // The button always opens the dialog, even when a saved password would work.
            DoLogin(false);
        }

        /// <summary>
        /// With "keep me logged in" the saved user goes straight in; otherwise (or when refused) Login asks.
        /// </summary>
        private void DoLogin(bool saved)
        {
            // The silent path needs both the flag and a non-empty password.
            if (saved && _password.Length > 0)
            {
                try
                {
                    Idevicexfer service = Login.GetWebService();
                    _ftpinfo = service.GetFTPOutboundInfo(_user, _password);
                    // A non-empty reply counts as acceptance; a null or empty reply falls through
                    // to the dialog.
                    if (_ftpinfo != null && _ftpinfo.Length > 0)
                    {
                        _webservice = service;
                        ListProjects();
                        return;
                    }
                }
                catch (Exception ex)
                {
                    // The failure is only logged, and the dialog below then asks the user.
                    _errorlog.Add("Saved login failed", ex, ErrorLogger.ErrorType.Error, "GWLTRANS");
                }
            }

            Login login = new Login(_user, _password, _keeploggedin);
            // Cancelling leaves the previous service, user and project list untouched.
            if (login.ShowDialog(this) != DialogResult.OK)
                return;

            _webservice = login.WebService;
            _user = login.GetUser();
            _password = login.GetPassword();
            _keeploggedin = login.GetKeepLoggedIn();

            PrineRexPCRegistry _reg = new PrineRexPCRegistry("LormeMex");
            _reg.WriteRegistryItem("User", _user);
            _reg.WriteRegistryItem("KeepLoggedIn", _keeploggedin);
            // Without keep-logged-in, any stored password is deleted, so the next start asks
            // again.
            if (_keeploggedin)
                _reg.WriteEncryptedRegistryItem("Password", _password);
            else
                _reg.DeleteEntry("Password");

            // Login keeps the reply to itself: ask again for the FTP details
            _ftpinfo = _webservice.GetFTPOutboundInfo(_user, _password);
            ListProjects();
        }

        private void ListProjects()
        {
            listViewProjects.Items.Clear();
            string listing = _webservice.GetProjectListing(_user);
            if (listing != null)
            {
                // Splitting on both CR and LF, with empty entries dropped, handles either line
                // ending.
                foreach (string line in listing.Split(new char[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    // The limit of 2 keeps a ';' inside the name, so "42;A;B" gives PID "42" and
                    // name "A;B".
                    string[] fields = line.Split(new char[] { ';' }, 2);
                    // A line without ';' is skipped.
                    if (fields.Length < 2)
                        continue;
                    ListViewItem item = new ListViewItem(fields[1].Trim());
                    // This empty sub-item is the Status column that SetStatus writes to.
                    item.SubItems.Add("");
                    // The PID stays in Tag, where StartProject and ZipCompleted read it.
                    item.Tag = fields[0].Trim();
                    listViewProjects.Items.Add(item);
                }
            }
            lblStatus.Text = listViewProjects.Items.Count + " project(s) for " + _user;
            btnRefresh.Enabled = true;
            btnDownload.Enabled = true;
        }

        private void btnRefresh_Click(object sender, EventArgs e)
        {
            ListProjects();
        }

        private void btnBrowse_Click(object sender, EventArgs e)
        {
            FolderBrowserDialog d = new FolderBrowserDialog();
            // The dialog starts at the current destination, and the choice is saved for the next
            // start.
            d.SelectedPath = txtDestination.Text;
            if (d.ShowDialog(this) == DialogResult.OK)
            {
                txtDestination.Text = d.SelectedPath;
                PrineRexPCRegistry _reg = new PrineRexPCRegistry("LormeMex");
                _reg.WriteRegistryItem("Destination", d.SelectedPath);
            }
        }

        private void btnDownload_Click(object sender, EventArgs e)
        {
            if (listViewProjects.CheckedItems.Count == 0)
            {
                MessageBox.Show("Select the projects to download.", "Download", MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }

            foreach (ListViewItem item in listViewProjects.CheckedItems)
                _queue.Enqueue(item);

            _downloaded = 0;
            progressBar.Value = 0;
            // Maximum is the number queued, and each project adds one to Value whether it
            // succeeded or not.
            progressBar.Maximum = _queue.Count;
            // Disabling the buttons keeps a second run or a new login from starting while the
            // queue is active.
            SetBusy(true);
            NextProject();
        }

        /// <summary>
        /// Starts the next project in the queue; an unpacking project carries on from ZipCompleted.
        /// </summary>
        private void NextProject()
        {
            while (_queue.Count > 0)
            {
                // True means unpacking has started, so the loop stops and ZipCompleted resumes it;
                // a project that fails earlier is counted here and the loop goes on.
                if (StartProject(_queue.Dequeue()))
                    return;
                progressBar.Value++;
            }

            SetBusy(false);
            lblStatus.Text = _downloaded + " of " + progressBar.Maximum + " project(s) downloaded to " + txtDestination.Text;
        }

        private bool StartProject(ListViewItem item)
        {
            string pid = (string)item.Tag;
            string dest = txtDestination.Text;
            // This adds a trailing separator, so "C:\x" becomes "C:\x\".
            if (!dest.EndsWith(Path.DirectorySeparatorChar.ToString()) && !dest.EndsWith("\\"))
                dest += Path.DirectorySeparatorChar;
            // The result is <temp>\LormeMex\<pid>\, with a trailing separator, so that GetPackages
            // can append file names directly.
            string temp = Path.Combine(Path.Combine(Path.GetTempPath(), "LormeMex"), pid) + Path.DirectorySeparatorChar;

            try
            {
                // Removing leftovers means only files from this attempt reach the unpacking.
                if (Directory.Exists(temp))
                    Directory.Delete(temp, true);
                Directory.CreateDirectory(temp);

                SetStatus(item, "Downloading");
                bool got = Login.IsWeb20() ? GetPackages(item, pid, temp) : GetByFTP(pid, temp);
                if (!got)
                {
                    SetStatus(item, "Download failed");
                    return false;
                }

                SetStatus(item, "Unpacking");
                ZIPTransfer zip = new ZIPTransfer(_errorlog, pid, dest, temp, item.Text);
                // BeginInvoke runs ZipCompleted on the form's thread after the current handler
                // returns, whatever thread raises Completed.
                zip.Completed += delegate { BeginInvoke((MethodInvoker)delegate { ZipCompleted(zip, item); }); };
                // False means unpacking did not start, so the project counts as finished with a
                // failure.
                if (zip.ExtractZip(pid))
                    return true;
                SetStatus(item, "Unpacking failed");
            }
            catch (Exception ex)
            {
                _errorlog.Add("Download of " + pid + " failed", ex, ErrorLogger.ErrorType.Error, "GWLTRANS");
                SetStatus(item, "Failed: " + ex.Message);
            }
            return false;
        }

        private bool GetPackages(ListViewItem item, string pid, string temp)
        {
            int count = _webservice.PreparePackageFile(_user, _password, pid);
            // A count of zero or less means the server has nothing to send.
            if (count <= 0)
            {
                _errorlog.Add("No package for " + pid, ErrorLogger.ErrorType.Error, "GWLTRANS");
                return false;
            }

            // Packages 1..count are written back to back in order; with count 3, <PID>.zip is
            // packages 1, 2 and 3 joined.
            using (FileStream fs = File.Create(temp + pid + ".zip"))
            {
                for (int i = 1; i <= count; i++)
                {
                    SetStatus(item, "Downloading " + i + " of " + count);
                    byte[] package = _webservice.GetPackage(pid, i);
                    // A missing package stops the download, and StartProject reports it as failed.
                    if (package == null)
                        return false;
                    fs.Write(package, 0, package.Length);
                }
            }
            return true;
        }

        private bool GetByFTP(string pid, string temp)
        {
            // The server must first be asked to place the project's files on the FTP server.
            if (!_webservice.RequestFile(pid))
            {
                _errorlog.Add("File request refused for " + pid, ErrorLogger.ErrorType.Error, "GWLTRANS");
                return false;
            }

            FTPTransfer ftp = new FTPTransfer(_errorlog, pid, temp);
            // This is null when the stored FTP details have fewer than three fields.
            ftp.LoginInfo = GetFTPLoginInfo();
            // && stops at the first failing step; Disconnect runs in every case.
            bool got = ftp.Connect() && ftp.Login() && ftp.GetLocationFile() && ftp.GetZipFile();
            ftp.Disconnect();
            return got;
        }

        private FTPLoginInfo GetFTPLoginInfo()
        {
            // "h;u;p" gives host h, user u and password p; fields after the third are ignored, and
            // a ":port" stays in the host.
            string[] fields = (_ftpinfo ?? "").Split(';');
            if (fields.Length < 3)
                return null;

            FTPLoginInfo info = new FTPLoginInfo();
            info.host = fields[0];
            info.user = fields[1];
            info.pwd = fields[2];
            return info;
        }

        private void ZipCompleted(ZIPTransfer zip, ListViewItem item)
        {
            // Only a successful unpack is acknowledged and unchecked, so a later Download skips
            // it.
            if (zip.Succeeded)
            {
                try
                {
                    _webservice.AckFileReceipt((string)item.Tag);
                    SetStatus(item, "Downloaded");
                    item.Checked = false;
                    _downloaded++;
                }
                catch (Exception ex)
                {
                    // A failed acknowledgement leaves the item checked, so the next Download
                    // fetches it again.
                    _errorlog.Add("Receipt of " + item.Tag + " not acknowledged", ex, ErrorLogger.ErrorType.Error, "GWLTRANS");
                    SetStatus(item, "Receipt not acknowledged");
                }
            }
            else
            {
                SetStatus(item, "Unpacking failed");
            }

            // The progress bar advances whether the project succeeded or not, and then the next
            // project starts.
            progressBar.Value++;
            NextProject();
        }

        private void SetStatus(ListViewItem item, string status)
        {
            // SubItems[1] is the Status column added in ListProjects.
            item.SubItems[1].Text = status;
            lblStatus.Text = item.Text + ": " + status;
            // All work runs on the form's thread, so the label is repainted at once rather than
            // after the run.
            lblStatus.Refresh();
        }

        private void SetBusy(bool busy)
        {
            // Close stays enabled while the run is busy.
            btnDownload.Enabled = !busy;
            btnRefresh.Enabled = !busy;
            btnLogin.Enabled = !busy;
            UseWaitCursor = busy;
        }

        private void btnClose_Click(object sender, EventArgs e)
        {
            Close();
        }
    }
}
