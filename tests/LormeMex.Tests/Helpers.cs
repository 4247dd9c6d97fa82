/*
 * Scaffolding for the login tests. Cloud starts one devicexfer service process and one local FTP
 * server on its first construction, and registers a fresh user in the shared users file for each
 * instance. FtpServer runs an FTP server on a free loopback port. Ui pumps WinForms messages,
 * answers open forms from a timer, and sets the program's registry entries. Both server processes
 * are started through Cloud.Start, which returns only once their port accepts a TCP connection,
 * and are stopped when the application domain unloads.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using Process = System.Diagnostics.Process;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.Threading;
using System.Windows.Forms;
using com.PrineRex.Utilities;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace LormeMex.Tests
{
    /// <summary>
    /// One user (with a password, projects and a destination folder) of the devicexfer replacement, which one test
    /// run starts once at the App.config address, with a local FTP server for the legacy region.
    /// </summary>
    sealed class Cloud : IDisposable
    {
        public const string Password = "secret";
        /// <summary>
        /// Root is unique to each run; all service data, FTP files and destination folders live
        /// under it.
        /// </summary>
        private static readonly string Root = Path.Combine(Path.GetTempPath(), "lormemex-" + Guid.NewGuid().ToString("N"));
        private static readonly string Data = Path.Combine(Root, "data");
        /// <summary>
        /// Static, so the service and the FTP server are started once and shared by every Cloud in
        /// the run.
        /// </summary>
        private static Process _service;
        private static FtpServer _ftp;

        /// <summary>
        /// A random eight-hex-digit suffix gives each Cloud its own user, data folder and
        /// destination, so tests do not share projects.
        /// </summary>
        public readonly string User = "ann." + Guid.NewGuid().ToString("N").Substring(0, 8) + "@example.com";
        public string Folder { get { return Path.Combine(Data, User); } }
        public string Destination { get { return Path.Combine(Root, "dest-" + User); } }

        /// <summary>Starts a program (an exe under mono, else as named) and waits for it to listen on port.</summary>
        public static Process Start(string program, string args, int port)
        {
            // An .exe is launched through mono with its path quoted; anything else is run
            // directly. Output and error are redirected and drained asynchronously so the child
            // does not stall on a full pipe.
            ProcessStartInfo psi = program.EndsWith(".exe") ? new ProcessStartInfo("mono", "\"" + program + "\" " + args) : new ProcessStartInfo(program, args);
            psi.UseShellExecute = false;
            psi.RedirectStandardError = true;
            psi.RedirectStandardOutput = true;
            Process p = Process.Start(psi);
            p.BeginErrorReadLine();
            p.BeginOutputReadLine();
            // Polls up to 200 times, 100 ms apart (about 20 seconds), until a connection succeeds;
            // a refused connection throws SocketException and the loop retries. On timeout the
            // process is killed and an exception names the program and port.
            for (int i = 0; i < 200; i++)
            {
                try
                {
                    using (TcpClient c = new TcpClient("127.0.0.1", port))
                        return p;
                }
                catch (SocketException) { Thread.Sleep(100); }
            }
            Stop(p);
            throw new InvalidOperationException(program + " did not start listening on " + port);
        }

        public static void Stop(Process p)
        {
            // Errors from Kill, such as when the process has already exited, are ignored so that
            // Dispose still runs.
            try { p.Kill(); } catch { }
            p.Dispose();
        }

        public Cloud()
        {
            // Only the first Cloud starts the servers. The service is given the data folder, its
            // HTTP address on port 8733, the FTP address with its user and password separated by
            // semicolons, and the FTP root.
            if (_service == null)
            {
                Directory.CreateDirectory(Data);
                _ftp = new FtpServer(Path.Combine(Root, "ftp"), "ftpuser", "ftppass");
                _service = Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DevicexferService.exe"),
                    "\"" + Data + "\" http://127.0.0.1:8733/devicexfer.svc \"127.0.0.1:" + _ftp.Port + ";ftpuser;ftppass\" \"" + Path.Combine(Root, "ftp") + "\"", 8733);
                // The servers are shut down when the test domain unloads, not after each test.
                AppDomain.CurrentDomain.DomainUnload += delegate { _ftp.Dispose(); Stop(_service); };
            }
            Directory.CreateDirectory(Folder);
            Directory.CreateDirectory(Destination);
            // Each user is appended as user;password on its own line of the file all users of the
            // run share.
            File.AppendAllText(Path.Combine(Data, "users.txt"), User + ";" + Password + "\n");
        }

        /// <summary>Adds a project: PID.zip holding PID.loc and bulk data, optionally PID.lxx; returns its PID.</summary>
        public string AddProject(string name, string loc, bool lxx)
        {
            string pid = Guid.NewGuid().ToString();
            // The archive holds the .loc text and 80000 random bytes stored uncompressed, giving a
            // bulk entry of known size; the seed 1 makes the bytes the same on every run.
            using (ZipArchive z = ZipFile.Open(Path.Combine(Folder, pid + ".zip"), ZipArchiveMode.Create))
            {
                using (StreamWriter w = new StreamWriter(z.CreateEntry(pid + ".loc").Open()))
                    w.Write(loc);
                using (Stream s = z.CreateEntry(pid + "_data.csv", CompressionLevel.NoCompression).Open())
                {
                    byte[] bulk = new byte[80000];
                    new Random(1).NextBytes(bulk);
                    s.Write(bulk, 0, bulk.Length);
                }
            }
            // The optional .lxx sits beside the zip rather than inside it. The project is then
            // listed as pid;name in projects.txt.
            if (lxx)
                File.WriteAllText(Path.Combine(Folder, pid + ".lxx"), "location " + name);
            File.AppendAllText(Path.Combine(Folder, "projects.txt"), pid + ";" + name + "\n");
            return pid;
        }

        public string Receipts()
        {
            string f = Path.Combine(Data, "receipts.txt");
            // An empty string while the service has written no receipts.
            return File.Exists(f) ? File.ReadAllText(f) : "";
        }

        public void Dispose()
        {
            // Only this user's folders are deleted, and failures are ignored; the shared data and
            // users file remain for the rest of the run.
            try { Directory.Delete(Folder, true); } catch { }
            try { Directory.Delete(Destination, true); } catch { }
        }
    }

    /// <summary>
    /// A local FTP server (Debian's python3-pyftpdlib) on a free port, serving a folder.
    /// </summary>
    sealed class FtpServer : IDisposable
    {
        public readonly int Port;
        private readonly Process _process;

        public FtpServer(string folder, string user, string password)
        {
            Directory.CreateDirectory(folder);
            // Binding port 0 lets the system pick a free loopback port; the listener is then
            // stopped so the FTP server can bind that port.
            TcpListener l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            Port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            // Uses the absolute interpreter path when it exists; otherwise it relies on a PATH
            // lookup.
            string python = File.Exists("/usr/bin/python3") ? "/usr/bin/python3" : "python3";
            _process = Cloud.Start(python, "-m pyftpdlib -i 127.0.0.1 -p " + Port + " -d \"" + folder + "\" -u " + user + " -P " + password, Port);
        }

        public void Dispose()
        {
            Cloud.Stop(_process);
        }
    }

    static class Ui
    {
        static Ui()
        {
            // as Program.Main does: no WinForms synchronization context for the WCF calls to wait on
            WindowsFormsSynchronizationContext.AutoInstall = false;
        }

        /// <summary>
        /// Until disposed, calls handler on every open form (modal dialogs and message boxes too) while messages are pumped.
        /// </summary>
        public static IDisposable Answer(Action<Form> handler)
        {
            // A WinForms timer ticks on the UI thread only while messages are pumped (by Pump,
            // DoEvents or a modal loop). The handler therefore runs there every 50 ms, and
            // disposing the returned timer stops it.
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer();
            timer.Interval = 50;
            timer.Tick += delegate
            {
                // ToArray takes a copy of the open forms so the handler can close forms during the
                // loop.
                foreach (Form f in Application.OpenForms.Cast<Form>().ToArray())
                    handler(f);
            };
            timer.Start();
            return timer;
        }

        public static bool Pump(Func<bool> done, int timeoutMs = 30000)
        {
            Stopwatch sw = Stopwatch.StartNew();
            // Pumps messages every 10 ms until done is true or the timeout passes. done is checked
            // once more at the end so that a late success still counts.
            while (!done() && sw.ElapsedMilliseconds < timeoutMs)
            {
                Application.DoEvents();
                Thread.Sleep(10);
            }
            return done();
        }

        public static T Get<T>(Control parent, string name) where T : Control
        {
            // Returns the first nested control with that name; an absent name throws on the empty
            // array, and a wrong type throws on the cast.
            return (T)parent.Controls.Find(name, true)[0];
        }

        public static bool IsMessageBox(Form f)
        {
            // Message boxes are recognised by a type name that contains MessageBox, in any letter
            // case.
            return f.GetType().Name.IndexOf("MessageBox", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>Sets the region the program last used (LormeMex\Endpoint) and the saved login.</summary>
        public static void SetRegistry(string region, Cloud cloud)
        {
            // Writes the region code, the user and KeepLoggedIn as false under the LormeMex key,
            // and deletes any stored password.
            PrineRexPCRegistry reg = new PrineRexPCRegistry("LormeMex");
            reg.WriteRegistryItem("Endpoint", region);
            reg.WriteRegistryItem("User", cloud.User);
            reg.WriteRegistryItem("KeepLoggedIn", false);
            reg.DeleteEntry("Password");
        }

        public static string Endpoint()
        {
            // Returns an empty string when no Endpoint value is stored.
            return (string)new PrineRexPCRegistry("LormeMex").GetRegistryItem("Endpoint", "");
        }
    }
}
