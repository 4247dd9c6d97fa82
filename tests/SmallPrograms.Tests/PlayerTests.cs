/*
 * Drives PlayerForm on a live display. Each test writes a 64-byte zeroed file as the video, shows
 * a form for it and waits until the form's private timerStart timer has stopped. One test closes a
 * moved and resized form and reads the WOLFPLAYER registry values, then opens a new form to check
 * that it comes back in the same place. Two tests click the delete menu item while a timer answers
 * the message boxes it raises.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using com.PrineRex.Utilities;
using com.PrineRex.WolfPlayerPC;
using Xunit;

namespace SmallPrograms.Tests
{
    public class PlayerTests
    {
        public PlayerTests()
        {
            Ui.HoldDisplay();
        }

        static string Video()
        {
            string file = Path.Combine(Ui.TempFolder(), "clip.mp4");
            File.WriteAllBytes(file, new byte[64]);
            return file;
        }

        static PlayerForm Open(string file)
        {
            PlayerForm form = new PlayerForm(file);
            form.Show();
            // Pump gives up after its default of 20 seconds, and the test fails here. Tests act on
            // the form only after its start timer has finished.
            Assert.True(Ui.Pump(() => !Ui.Field<Timer>(form, "timerStart").Enabled));
            return form;
        }

        /// <summary>Answers every message box that opens while the action runs, and returns how many there were.</summary>
        static int Answer(string button, Action action)
        {
            int answered = 0;
            // The timer ticks on the UI thread, so it only fires while the modal message boxes
            // shown by the action run their own message loops. Each tick clicks at most one
            // button, which is why it returns after a click. Buttons match on text with the &
            // removed, so &Yes counts as Yes.
            Timer answerer = new Timer { Interval = 100 };
            answerer.Tick += (s, e) =>
            {
                foreach (Form f in Application.OpenForms)
                {
                    if (f.GetType().Name != "MessageBoxForm") continue;
                    foreach (Control c in f.Controls)
                    {
                        if (c is Button && c.Text.Replace("&", "") == button)
                        {
                            answered++;
                            ((Button)c).PerformClick();
                            return;
                        }
                    }
                }
            };
            answerer.Start();
            action();
            answerer.Stop();
            return answered;
        }

        [Fact]
        public void Player_KeepsItsWindowPlaceAndSizeForTheNextStart()
        {
            string file = Video();
            PlayerForm form = Open(file);
            form.Location = new Point(140, 90);
            form.Size = new Size(500, 400);
            form.Close();

            WolfRegistry registry = new WolfRegistry("WOLFPLAYER");
            Assert.Equal(140, (int)registry.GetRegistryItem("XPOS", 0));
            Assert.Equal(90, (int)registry.GetRegistryItem("YPOS", 0));

            form = Open(file);
            Assert.Equal(new Point(140, 90), form.Location);
            Assert.Equal(new Size(500, 400), form.Size);
            form.Close();
        }

        [Fact]
        public void Delete_AfterBothConfirmationsRemovesTheVideo()
        {
            string file = Video();
            PlayerForm form = Open(file);
            ToolStripMenuItem delete = Ui.Field<ToolStripMenuItem>(form, "deleteToolStripMenuItem");
            // Answering Yes takes exactly two boxes; answering No in the next test ends after one.
            Assert.Equal(2, Answer("Yes", () => delete.PerformClick()));
            Assert.False(File.Exists(file));
            Assert.True(form.IsDisposed);
        }

        [Fact]
        public void Delete_AnsweredNoKeepsTheVideoAndThePlayer()
        {
            string file = Video();
            PlayerForm form = Open(file);
            ToolStripMenuItem delete = Ui.Field<ToolStripMenuItem>(form, "deleteToolStripMenuItem");
            Assert.Equal(1, Answer("No", () => delete.PerformClick()));
            Assert.True(File.Exists(file));
            Assert.False(form.IsDisposed);
            form.Close();
        }
    }
}
