/*
 * Runs the program as a single-instance Windows Forms application on the Visual Basic application
 * base. The first launch builds MainForm from its arguments. Later launches raise
 * StartupNextInstance, and its handler rebuilds location-file paths from the forwarded command
 * line and opens them in the existing form.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using System.IO.Ports;
using C1.Win.C1FlexGrid;


namespace com.PrineRex.RENTALIX
{
    static class Program
    {
        internal static MainForm TheMainForm;  // for recieving messages from other instances that double-clicked a location file
        [STAThread]
        static void Main(string[] args)
        {
            // The main form is built by the first instance only (OnCreateMainForm), so a second
            // start hands its arguments over without cleaning up the first one's files.
            SingleInstanceApplication.Run(args, NewInstanceHandler);
        }
        public static void NewInstanceHandler(object sender, Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventArgs e)
        {
            string S = "";
            // Index 0 is skipped as the executable. Tokens are rejoined with spaces, so a path
            // split at a space is rebuilt, e.g. "C:\My" then "Maps\a.loc" gives "C:\My
            // Maps\a.loc".
            for (int I = 1; I < e.CommandLine.Count; I++) {
                if (S != "") S += " ";
                S += e.CommandLine[I];
                // A case-insensitive substring test, so the extension may sit anywhere in the
                // text.
                if (S.ToLower().Contains(".lcz") || S.ToLower().Contains(".loc") || S.ToLower().Contains(".lxx"))
                {
                    if (File.Exists(S))
                    {
                        if (!TheMainForm.SmartOpenFiles(S)) {
                            TheMainForm.AddLocationForm(S);
                        }                       
                        // Reset only after an existing file matches; otherwise the next token
                        // keeps extending S.
                        S = "";
                    }
                }
            }
            e.BringToForeground = true;
        }
    }
    public class SingleInstanceApplication :
            Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase
    {
        string[] _args;
        SingleInstanceApplication()
        {
            base.IsSingleInstance = true;
        }
        protected override void OnCreateMainForm()
        {
            Program.TheMainForm = new MainForm(_args);
            this.MainForm = Program.TheMainForm;
        }
        public static void Run ( string[] args, Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventHandler startupHandler)
        {
            SingleInstanceApplication R = new SingleInstanceApplication();
            R._args = args;
            R.StartupNextInstance += startupHandler;
            // The base receives the full command line, while MainForm got Main's args.
            R.Run(Environment.GetCommandLineArgs());
        }
    }
}
