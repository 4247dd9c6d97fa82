/*
 * Tests how the program starts and what its Help and program menus do. Some tests change registry
 * values, and `With` puts each value back, or removes it, when the job ends. The second-start test
 * sets the `Program` type's main-form field by reflection and feeds a command line to the handler
 * for a new instance. The last test builds a small executable, copies it under three program names
 * and launches them from the menus. It then reads the text file that each copy writes.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections.ObjectModel;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using com.PrineRex.RENTALIX;
using com.PrineRex.Utilities;
using Microsoft.VisualBasic.ApplicationServices;
using Xunit;

namespace Rentalix.Tests
{
    /// <summary>RENTALIX's start and its Help and program menus.</summary>
    public class ProgramMenuTests
    {
        [Fact]
        public void SecondStartOpensItsFileInTheFirstWindow()
        {
            using (TempDir d = new TempDir())
            {
                string loc = d.WriteLocation("Site A/north room.loc", 20);
                Ui.Run(() =>
                {
                    MainForm m = LocationTests.Main();
                    // `Program` and its members are reached by reflection, because the test does
                    // not call them directly.
                    Type program = typeof(MainForm).Assembly.GetType("com.PrineRex.RENTALIX.Program");
                    // The handler opens files in the window stored in this static field, so the
                    // field is set to the test's window first.
                    program.GetField("TheMainForm", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, m);
                    // The path reaches the first instance in pieces, split at its spaces.
                    program.GetMethod("NewInstanceHandler").Invoke(null, new object[] { null,
                        new StartupNextInstanceEventArgs(new ReadOnlyCollection<string>(("RENTALIX.exe " + loc).Split(' ')), false) });
                    // The location path contains spaces, so the handler must join the pieces back
                    // into one path before opening 20 rows.
                    Assert.True(Ui.PumpUntil(() => LocationTests.Locs(m).Length == 1));
                    Assert.Equal(20, LocationTests.Locs(m)[0].TheTable.Rows.Count);
                });
            }
        }

        /// <summary>Runs job with the registry value name set to value, then puts the old value back (or none).</summary>
        static void With(string name, string value, Action job)
        {
            // `old` is null when the value did not exist before, and then the `finally` block
            // deletes the entry instead of writing it back.
            object old = RegistryRelated.GetRENTALIXRegistryItem(name, null);
            RegistryRelated.WriteRENTALIXRegistryItem(name, value);
            try { job(); }
            finally
            {
                if (old == null) RegistryRelated.DeleteEntry(RegistryRelated.RENTALIXKEY, name);
                else RegistryRelated.WriteRENTALIXRegistryItem(name, old);
            }
        }

        [Fact]
        public void HelpShowsItsTopic()
        {
            string text = null;
            // Pointing the application path at the test's output folder makes Help look for its
            // files there.
            With("Directory:ApplicationPath", AppDomain.CurrentDomain.BaseDirectory, () => Ui.Run(() =>
            {
                MainForm m = LocationTests.Main();
                Ui.OnForm<Assistant>(a =>
                {
                    RichTextBox box = Ui.Field<RichTextBox>(a, "richTextBoxHelp");
                    // The box first shows a loading text, and the test waits until the real topic
                    // text has replaced it.
                    Ui.PumpUntil(() => !box.Text.StartsWith("Loading"));
                    text = box.Text;
                    a.Close();
                });
                Ui.Click(m, "menuItemHelpHelp_Click");
            }));
            Assert.Equal("RENTALIX Help", text.Trim());
        }

        [Fact]
        public void RegistrationReminderShowsOnceTheCountHasRunOut()
        {
            // These values mark the product as unregistered, leave one reminder in the count and
            // put the snooze date in the past.
            RegistryRelated.WriteRENTALIXRegistryItem("ProductRegistered", 0);
            RegistryRelated.WriteRENTALIXRegistryItem("RegisterRemindCount", 1);
            RegistryRelated.WriteRENTALIXRegistryItem("RegisterRemindSnooze", "1-Jan-2000");
            bool shown = false;
            Ui.Run(() =>
            {
                // The handler is registered before the main window is created, so it is in place
                // when the reminder appears during startup.
                Ui.OnForm<Register>(r => { shown = true; r.Close(); });
                LocationTests.Main();
                Assert.True(Ui.PumpUntil(() => shown));
            });
        }

        [Fact]
        public void OtherProgramsStartFromRentalixFolderWithTheirArguments()
        {
            using (TempDir d = new TempDir())
            {
                // Stand-ins for the suite's programs: each writes the folder it runs from and its arguments.
                string src = "class P { static void Main(string[] a) { System.IO.File.WriteAllText(System.Reflection.Assembly.GetEntryAssembly().Location + \".txt\"," +
                    " System.AppDomain.CurrentDomain.BaseDirectory + \"|\" + string.Join(\"|\", a)); } }";
                // The compiled program writes its base folder and its arguments, joined by "|",
                // into a file named after its own path plus `.txt`.
                Assert.False(new Microsoft.CSharp.CSharpCodeProvider().CompileAssemblyFromSource(
                    new CompilerParameters { GenerateExecutable = true, OutputAssembly = d.File("LormeMex.exe") }, src).Errors.HasErrors);
                File.Copy(d.File("LormeMex.exe"), d.File("VELLENO.exe"));
                File.Copy(d.File("LormeMex.exe"), d.File("AdvancedSenseTransferPC.exe"));
                string site = Directory.CreateDirectory(d.File("Site A")).FullName;
                // The application path decides which folder the menu items start the programs
                // from. `LastPath` is the folder expected as the first program's argument.
                With("Directory:ApplicationPath", d.Path, () => With("LastPath", site, () => Ui.Run(() =>
                {
                    MainForm m = LocationTests.Main();
                    Ui.Click(m, "menuItemOpenGWL_Click");
                    Ui.Click(m, "menuItemPC4000Cal_Click");
                    Ui.Click(m, "menuItemTransferPrineRexSerial_Click");
                })));
                // `BaseDirectory` ends with a separator, so the expected text is the folder plus a
                // separator, then "|" and the arguments.
                string dir = d.Path + Path.DirectorySeparatorChar + "|";
                Assert.Equal(dir + site, Read(d.File("LormeMex.exe.txt")));
                // The calibration item passes "CAL". The serial transfer item passes no arguments,
                // so only the folder and "|" remain.
                Assert.Equal(dir + "CAL", Read(d.File("VELLENO.exe.txt")));
                Assert.Equal(dir, Read(d.File("AdvancedSenseTransferPC.exe.txt")));
            }
        }

        static string Read(string path)
        {
            // Waits up to 300 × 100 ms, about 30 seconds, for the started program to create its
            // file.
            for (int i = 0; i < 300 && !File.Exists(path); i++) Thread.Sleep(100);
            // The extra pause gives the program time to finish writing once the file exists.
            Thread.Sleep(200);
            return File.ReadAllText(path);
        }
    }
}
