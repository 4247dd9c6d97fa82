using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace SmallPrograms.Tests
{
    static class Ui
    {
        [DllImport("libX11")]
        static extern int XInitThreads();

        [DllImport("libX11")]
        static extern IntPtr XOpenDisplay(IntPtr name);

        static IntPtr _display;

        /// <summary>
        /// Keeps one connection to the X server open for the rest of the run. Xvfb as xvfb-run starts it (without -noreset)
        /// resets when its last client leaves, and Mono's Windows Forms opens and closes a first connection before it makes
        /// its own; made while the server resets, that one is dropped and every form of the run fails with "Could not open display".
        /// </summary>
        public static void HoldDisplay()
        {
            if (_display != IntPtr.Zero) return;
            XInitThreads();
            _display = XOpenDisplay(IntPtr.Zero);
        }

        public static T Field<T>(object o, string name)
        {
            return (T)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).GetValue(o);
        }

        /// <summary>Runs the message loop until the condition holds or the time is up.</summary>
        public static bool Pump(Func<bool> until, int ms = 20000)
        {
            Stopwatch sw = Stopwatch.StartNew();
            while (!until())
            {
                if (sw.ElapsedMilliseconds > ms) return false;
                Application.DoEvents();
                Thread.Sleep(10);
            }
            return true;
        }

        public static string TempFolder()
        {
            string folder = Path.Combine(Path.GetTempPath(), "smallprograms-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }
    }

    /// <summary>
    /// A pseudo-terminal pair made with socat, with the meter stand-in on one end serving a folder; AppPort is the other end.
    /// </summary>
    sealed class Meter : IDisposable
    {
        public readonly string Folder;
        public readonly string AppPort;
        readonly string _meterport;
        Process _socat, _standin;

        public Meter()
        {
            string root = Ui.TempFolder();
            Folder = Path.Combine(root, "meter");
            Directory.CreateDirectory(Folder);
            AppPort = Path.Combine(root, "ttyAPP");
            _meterport = Path.Combine(root, "ttyMETER");
        }

        public string Add(string relpath, int size, DateTime time)
        {
            string file = Path.Combine(Folder, relpath.Replace('\\', '/'));
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            byte[] data = new byte[size];
            new Random(size).NextBytes(data);
            File.WriteAllBytes(file, data);
            File.SetLastWriteTime(file, time);
            return file;
        }

        public void Start()
        {
            _socat = Process.Start(new ProcessStartInfo("socat",
                "pty,raw,echo=0,link=" + AppPort + " pty,raw,echo=0,link=" + _meterport) { UseShellExecute = false });
            Ui.Pump(() => File.Exists(AppPort) && File.Exists(_meterport), 5000);
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MeterStandIn.exe");
            _standin = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" \"" + Folder + "\" \"" + _meterport + "\"")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true
            });
            _standin.StandardOutput.ReadLineAsync().Wait(10000);
        }

        public void StopStandIn()
        {
            _standin.Kill();
            _standin.WaitForExit();
        }

        public void Dispose()
        {
            foreach (Process p in new[] { _standin, _socat })
            {
                try
                {
                    if (p != null && !p.HasExited) p.Kill();
                }
                catch
                {
                }
            }
        }
    }
}
