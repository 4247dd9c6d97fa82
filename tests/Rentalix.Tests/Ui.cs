using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace Rentalix.Tests
{
    /// <summary>
    /// Runs test code on one long-lived UI thread and answers the modal dialogs the program opens:
    /// a handler waits for the next form of a type, file dialogs get a path, message boxes are closed
    /// and their text kept.
    /// </summary>
    public static class Ui
    {
        static readonly BlockingCollection<Action> Work = new BlockingCollection<Action>();
        static readonly List<KeyValuePair<Func<Form, bool>, Action<Form>>> Pending = new List<KeyValuePair<Func<Form, bool>, Action<Form>>>();
        public static readonly List<string> Messages = new List<string>();
        static readonly List<Exception> HandlerErrors = new List<Exception>();
        /// <summary>The answers given to the next message boxes, in turn; OK once they run out.</summary>
        public static readonly Queue<DialogResult> MessageAnswers = new Queue<DialogResult>();
        const BindingFlags BF = BindingFlags.NonPublic | BindingFlags.Instance;

        static Ui()
        {
            // Mono's file dialogs start from the desktop folder and complain when it is missing.
            System.IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory));
            Thread t = new Thread(delegate ()
            {
                System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 50 };
                timer.Tick += delegate { Answer(); };
                timer.Start();
                foreach (Action a in Work.GetConsumingEnumerable()) a();
            });
            t.IsBackground = true;
            t.SetApartmentState(ApartmentState.STA);
            t.Start();
        }

        /// <summary>Runs the action on the UI thread and waits for it; its exception is thrown here.</summary>
        public static void Run(Action action)
        {
            Exception error = null;
            using (ManualResetEventSlim done = new ManualResetEventSlim())
            {
                Work.Add(delegate
                {
                    try { action(); }
                    catch (Exception ex) { error = ex; }
                    finally
                    {
                        if (error == null && HandlerErrors.Count > 0) error = HandlerErrors[0];
                        HandlerErrors.Clear();
                        Pending.Clear();
                        MessageAnswers.Clear();
                        // Each test starts with no window of the one before left open.
                        foreach (Form f in Application.OpenForms.Cast<Form>().Reverse().ToArray())
                        {
                            try { f.Dispose(); } catch { }
                        }
                        done.Set();
                    }
                });
                if (!done.Wait(90000))
                    throw new TimeoutException("UI thread still busy; open forms: " + string.Join(", ", Application.OpenForms.Cast<Form>().Select(f => f.GetType().Name + " '" + f.Text + "'")) + "; messages: " + string.Join(" | ", Messages));
            }
            if (error != null) throw new Exception("UI thread: " + error.Message, error);
        }

        /// <summary>The next form of type T that opens is handed to act.</summary>
        public static void OnForm<T>(Action<T> act) where T : Form
        {
            Pending.Add(new KeyValuePair<Func<Form, bool>, Action<Form>>(f => f is T, f => act((T)f)));
        }

        /// <summary>The next open or save file dialog is answered with path.</summary>
        public static void OnFileDialog(string path)
        {
            Pending.Add(new KeyValuePair<Func<Form, bool>, Action<Form>>(
                f => f.GetType().Name == "DialogForm" && f.GetType().GetField("owner", BF).GetValue(f) is FileDialog,
                f =>
                {
                    FileDialog d = (FileDialog)f.GetType().GetField("owner", BF).GetValue(f);
                    ((ComboBox)typeof(FileDialog).GetField("fileNameComboBox", BF).GetValue(d)).Text = path;
                    typeof(FileDialog).GetMethod("OnClickOpenSaveButton", BF).Invoke(d, new object[] { null, EventArgs.Empty });
                }));
        }

        /// <summary>The next folder browser is answered with path.</summary>
        public static void OnFolderDialog(string path)
        {
            Pending.Add(new KeyValuePair<Func<Form, bool>, Action<Form>>(
                f => f.GetType().Name == "DialogForm" && f.GetType().GetField("owner", BF).GetValue(f) is FolderBrowserDialog,
                f =>
                {
                    FolderBrowserDialog d = (FolderBrowserDialog)f.GetType().GetField("owner", BF).GetValue(f);
                    d.SelectedPath = path;
                    typeof(FolderBrowserDialog).GetMethod("OnClickOKButton", BF).Invoke(d, new object[] { null, EventArgs.Empty });
                }));
        }

        /// <summary>The controls of c and of its children, depth first.</summary>
        public static IEnumerable<Control> All(Control c)
        {
            foreach (Control child in c.Controls)
            {
                yield return child;
                foreach (Control g in All(child)) yield return g;
            }
        }

        static readonly HashSet<Form> Seen = new HashSet<Form>();

        static void Answer()
        {
            Seen.RemoveWhere(f => !f.Visible || f.IsDisposed);
            foreach (Form f in Application.OpenForms.Cast<Form>().ToArray())
            {
                if (!f.Visible || Seen.Contains(f)) continue;
                if (f.GetType().Name == "MessageBoxForm")
                {
                    Seen.Add(f);
                    Messages.Add(string.Join(" ", f.Controls.Cast<Control>().Select(c => c.Text)) + " " + f.GetType().GetField("msgbox_text", BF)?.GetValue(f));
                    f.DialogResult = MessageAnswers.Count > 0 ? MessageAnswers.Dequeue() : DialogResult.OK;
                    continue;
                }
                int i = Pending.FindIndex(p => p.Key(f));
                if (i < 0 && f.Modal && (f.GetType().Name == "OneTimeBox" || f is com.PrineRex.RENTALIX.Register))
                {
                    // Instruction boxes and registration reminders nobody waits for are read and closed.
                    Seen.Add(f);
                    f.DialogResult = DialogResult.OK;
                    continue;
                }
                if (i < 0) continue;
                Seen.Add(f);
                Action<Form> act = Pending[i].Value;
                Pending.RemoveAt(i);
                // Run outside the timer tick, so a dialog the handler opens is answered in turn.
                f.BeginInvoke((Action)(() =>
                {
                    try { act(f); }
                    catch (Exception ex) { HandlerErrors.Add(ex); f.Close(); }
                }));
            }
        }

        /// <summary>Lets the message loop run for about ms milliseconds.</summary>
        public static void Pump(int ms)
        {
            DateTime end = DateTime.Now.AddMilliseconds(ms);
            while (DateTime.Now < end)
            {
                Application.DoEvents();
                Thread.Sleep(10);
            }
        }

        /// <summary>Pumps until cond holds or seconds pass; returns cond.</summary>
        public static bool PumpUntil(Func<bool> cond, int seconds = 15)
        {
            DateTime end = DateTime.Now.AddSeconds(seconds);
            while (!cond() && DateTime.Now < end)
            {
                Application.DoEvents();
                Thread.Sleep(10);
            }
            return cond();
        }

        public static object Call(object target, string method, params object[] args)
        {
            MethodInfo m = target.GetType().GetMethod(method, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance);
            return m.Invoke(target, args);
        }

        public static void Click(object target, string handler)
        {
            Call(target, handler, null, EventArgs.Empty);
        }

        public static T Field<T>(object target, string name)
        {
            return (T)target.GetType().GetField(name, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance).GetValue(target);
        }
    }
}
