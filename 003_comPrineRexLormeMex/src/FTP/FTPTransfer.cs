/*
 * Downloads a project's location file and zip archive from an FTP server into a local temp folder,
 * reporting every failure to the shared error log instead of throwing. A caller sets LoginInfo,
 * then calls Connect, Login, GetLocationFile and GetZipFile, and finally Disconnect. The session
 * opened by Connect is shared through _FTPSession by all later calls. Each public method catches
 * its own exceptions, logs them under a GWLTRANS tag and returns false.
 */
using System;

using Rebex.Net;
using Rebex.IO;

using com.PrineRex.Utilities;

namespace com.PrineRex.LormeMex.FTP
{
    /// <summary>
    /// Host and account for FTPTransfer: Connect reads host, and Login reads user and pwd.
    /// </summary>
    public class FTPLoginInfo
    {
        public string host = "www.vendor.example";
        public string user = "<FTP_USER>";
        public string pwd =  "<FTP_PASSWORD>";
    }

    public class FTPTransfer
    {
        protected ErrorLogger _errorlog;
        /// <summary>
        /// Created by Connect, used by Login and both downloads, and disconnected and disposed by
        /// Disconnect.
        /// </summary>
        protected Ftp _FTPSession;
        protected string _projectGUID;
        protected string _tempPath;
        /// <summary>
        /// Stays null until LoginInfo is set; Connect and Login log a warning and return false
        /// while it is null.
        /// </summary>
        private FTPLoginInfo _login;

        public FTPTransfer(ErrorLogger errlog, string projectGUID, string tempPath)
        {
            _errorlog = errlog;
            _projectGUID = projectGUID;
            _tempPath = tempPath;
        }
        

        public bool Connect()
        {
            try
            {
                // An empty GUID or temp path leaves no file name to build, so it stops before any
                // connection is made. This is logged as an Error, while the other failures are
                // Warnings. A null value throws here and is logged by the catch below.
                if (_projectGUID.Length == 0 || _tempPath.Length == 0)
                {
                    _errorlog.Add("Nothing to get.", ErrorLogger.ErrorType.Error, "GWLTRANS:FTP");
                    return false;
                }

                if (_login == null)
                {
                    _errorlog.Add("No FTP Credentials.", ErrorLogger.ErrorType.Warning, "GWLTRANS:FTP");
                    return false;
                }

                // Only the host is passed here; authentication is a separate step in Login.
                _FTPSession = new Ftp();
                _FTPSession.Connect(_login.host);

                return true;
            }
            catch (Exception ex)
            {
                _errorlog.Add("Exception login ", ex, ErrorLogger.ErrorType.Warning, "GWLTRANS:FTP");
                return false;
            }
        }

        public bool Login()
        {
            try
            {
                if (_login == null)
                {
                    _errorlog.Add("No FTP Credentials.", ErrorLogger.ErrorType.Warning, "GWLTRANS:FTP");
                    return false;
                }

                // Needs a session from Connect; without one the resulting exception is caught and
                // logged.
                _FTPSession.Login(_login.user, _login.pwd);
                return true;
            }
            catch (Exception ex)
            {
                _errorlog.Add("Exception login ", ex, ErrorLogger.ErrorType.Warning, "GWLTRANS:FTP");
                return false;
            }
        }


        public bool GetLocationFile()
        {
            try
            {
                // The remote name is relative to the server's current directory. With GUID "abc"
                // and tempPath "C:\tmp\", "abc.lxx" is saved as "C:\tmp\abc.lxx". tempPath is
                // joined without a separator, so it must end with one.
                string source = _projectGUID + ".lxx";
                string dest = _tempPath + _projectGUID + ".lxx";

                _FTPSession.GetFile(source, dest);

                return true;
            }
            catch (Exception ex)
            {
                _errorlog.Add("Exception getting files", ex, ErrorLogger.ErrorType.Warning, "GWLTRANS:FTP");
                return false;
            }
        }

        public bool GetZipFile()
        {
            try
            {
                // ZIPTransfer.ExtractZip looks for tempPath + GUID + ".zip", which is exactly the
                // file saved here.
                string source = _projectGUID + ".zip";
                string dest = _tempPath + _projectGUID + ".zip";

                _FTPSession.GetFile(source, dest);

                return true;
            }
            catch (Exception ex)
            {
                _errorlog.Add("Exception getting files", ex, ErrorLogger.ErrorType.Warning, "GWLTRANS:FTP");
                return false;
            }



        }

        public bool Disconnect()
        {
            try
            {
                // A session that was never created is not an error, so Disconnect still returns
                // true.
                if (_FTPSession != null)
                {
                    _FTPSession.Disconnect();
                    _FTPSession.Dispose();
                }

                return true;
            }
            catch (Exception ex)
            {
                _errorlog.Add("Exception getting files", ex, ErrorLogger.ErrorType.Warning, "GWLTRANS:FTP");
                return false;
            }
        }

        public FTPLoginInfo LoginInfo
        {
            get
            {
                return _login;
            }

            set
            {
                _login = value;
            }
        }

    }


}
