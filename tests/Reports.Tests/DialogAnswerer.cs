/*
 * Polls the open forms every 200 ms on a Windows Forms timer, which only ticks while the creating
 * thread pumps messages, for example inside a modal dialog's own loop. Message boxes get their
 * first button clicked. File dialogs get the stored name typed into an editable combo box, then
 * Save or Open clicked.
 */
using System;
using System.Linq;
using System.Windows.Forms;

namespace Reports.Tests
{
    /// <summary>
    /// Answers the program's modal dialogs while a call runs: message boxes with their first button
    /// (OK/Yes), file dialogs with the given file name.
    /// </summary>
    public sealed class DialogAnswerer : IDisposable
    {
        private readonly Timer _timer = new Timer();
        private readonly string _filename;

        public DialogAnswerer(string filename)
        {
            _filename = filename;
            // Five checks a second; a dialog waits up to about 200 ms before it is answered.
            _timer.Interval = 200;
            _timer.Tick += delegate { Answer(); };
            _timer.Start();
        }

        private void Answer()
        {
            foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
            {
                string type = f.GetType().FullName;
                if (type.Contains("MessageBoxForm"))
                {
                    f.Controls.OfType<Button>().First().PerformClick();
                }
                else if (type.Contains("CommonDialog"))
                {
                    // A DropDownList combo can't take typed text, so the first editable one gets
                    // the name.
                    f.Controls.OfType<ComboBox>().First(c => c.DropDownStyle != ComboBoxStyle.DropDownList).Text = _filename;
                    f.Controls.OfType<Button>().First(b => b.Text == "Save" || b.Text == "Open").PerformClick();
                }
            }
        }

        public void Dispose()
        {
            // Stopping the timer ends the answering; dialogs opened afterwards are left for the
            // caller.
            _timer.Stop();
            _timer.Dispose();
        }
    }
}
