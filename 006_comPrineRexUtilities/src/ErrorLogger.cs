using System;
using System.IO;

namespace com.PrineRex.Utilities
{
	public class ErrorLogger
	{
		public void Close()
		{
			try
			{
				_log.Close();
			}
			catch {}
		}

        private string _errorlogfile = "C:\\rentalix_errorlog.txt";
		private System.IO.TextWriter _log;

        private bool _debuglog = false;  // for windows mobile

        public ErrorLogger(bool clean)
		{
            // for windows mobile
            // get the path that the error log is located at
            try
            {
               string path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
                if(path.Length > 0)
                {
                    if(!path.EndsWith("\\"))
                    {
                        path += "\\";
                    }
                    _errorlogfile = path + "rentalix_errorlog.txt";
                }
            }
            catch
            {
                // ignore the catch because if not windows then the 
                // errorlogfile is located at the root directory of the c:\ drive
            }

			// this is placed inside of a try/catch so that if called from a thread that doesn't allow I/O's then
			// things still won't crash
			try
			{
				if(clean)
                {
					System.IO.File.Delete(_errorlogfile);
                }
			}
			catch{}

			try
			{                
				_log = System.IO.File.CreateText(_errorlogfile);

               string s = "Log started: " + System.DateTime.Now.ToLongDateString() + " " + System.DateTime.Now.ToLongTimeString();
               _log.WriteLine( s );

               int debuglog = (int)RegistryRelated.GetRENTALIXRegistryItem("DebugLog",0);
               if (debuglog > 0)
               {
                  _debuglog = true;
                  s = "Debug log enabled";
                  _log.WriteLine(s);
               }

               s = "-----------------------------------------------------------";
               _log.WriteLine( s );

               _log.Close();
			}
			catch
			{
				_log = null;
			}
		}

		public enum ErrorType : int
		{
			Warn,
			Error,
			Fatal,
			Debug,
			Info,
			// The names callers use, each on the level it means.
			Warning = Warn, Minor = Warn, Low = Warn, LOW = Warn, MEDIUM = Warn,
			Exception = Error, Unexpected = Error, Unknown = Error, High = Error, Major = Error,
			Critical = Fatal, Information = Info, Message = Info
		}

		public void Add(string s, Exception e, ErrorType type, string source)
		{
			try
			{
				_log = System.IO.File.AppendText(_errorlogfile);
				if(_log != null)
				{
					_log.WriteLine(StringRelated.EnumName(type));
					_log.WriteLine(s);
					_log.WriteLine("Source: " + source);				
                   _log.WriteLine(System.DateTime.Now.ToLongTimeString());
					_log.WriteLine(e.ToString());
					string del = "-----------------------------------------------------------";
                    _log.WriteLine( del );
                    _log.Flush();  // since flushing before closing ... not needed
					_log.Close();
				}
			}
			catch{}
		}

		public void Add(string s, ErrorType type, string source)
		{
			try
			{
                // if debug logging is off then don't log debug messages which might fill up storage
                if (type == ErrorType.Debug && !_debuglog)
                    return;

                _log = System.IO.File.AppendText(_errorlogfile);
				if(_log != null)
				{
					_log.WriteLine(StringRelated.EnumName(type));
					_log.WriteLine(s);
					_log.WriteLine("Source: " + source);				
					_log.WriteLine(System.DateTime.Now.ToLongTimeString());
					string del = "-----------------------------------------------------------";
                    _log.WriteLine( del );
                    _log.Flush(); // since flushing before closing ... not needed
					_log.Close();
				}
			}
			catch{}
		}


	
	}	// end of class ErrorLogger
}
