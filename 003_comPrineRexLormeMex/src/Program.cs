using System;
using System.Windows.Forms;

namespace com.PrineRex.LormeMex
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            // under Mono a WCF call made on the UI thread can wait forever on the WinForms synchronization context
            WindowsFormsSynchronizationContext.AutoInstall = false;
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new VELMELIXTransfer(args.Length > 0 ? args[0] : ""));
        }
    }
}
