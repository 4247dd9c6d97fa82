/*
 * Copies a file on a below-normal-priority background thread that the constructor starts at once,
 * optionally deleting the source afterwards. Callers get no completion or error signal.
 */
using System.IO;
using System.Threading;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Allows file copy in the background
	/// </summary>
	public class BackgroundFileCopy
	{
	  Thread _bkthread;
	  string _src;
	  string _dest;
      private bool _delsrc;

      private void CopyThread()
      {
          try
          {
              // Overwrites any existing destination. The delete runs only after the copy returns,
              // and any exception just ends the thread.
              File.Copy(_src, _dest, true);
              if (_delsrc)
                  File.Delete(_src);
          }
          catch
          {}
      }
      
        
        public BackgroundFileCopy(string src,string dest, bool deletesrc)
        {
          
            _src = src;
            _dest = dest;
            _delsrc = deletesrc;

            _bkthread = new Thread(CopyThread);
            _bkthread.Priority = ThreadPriority.BelowNormal;
            _bkthread.IsBackground = true;
            _bkthread.Start();
          

        }	
	}
}
