/*
 * Tests Form1 against a meter that a Meter object serves over a socat pseudo-terminal pair.
 * Connect stores the port and destination in the registry, builds and shows the form, clicks
 * Connect and waits for a listing or an "Unable" line in the results. Private controls and the
 * fields of the list items' Tag objects are read by reflection. The tests cover listing order and
 * companion files, a download with its read-only rules and viewer launch, the default destination,
 * and a failed download after the meter process is killed.
 */
using System;
using Process = System.Diagnostics.Process;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using AdvancedSenseTransferPC;
using com.PrineRex.Utilities;
using Xunit;

namespace SmallPrograms.Tests
{
    public class TransferTests
    {
        public TransferTests()
        {
            Ui.HoldDisplay();
        }

        static Form1 Connect(Meter meter, string destination)
        {
            // WriteRegistryItem only opens the key; in a fresh HOME nothing has made it yet (Form1's constructor does).
            RegistryRelated.CreateKey(Form1._KEY);
            // Both values are written before new Form1(), since the destination test shows the
            // constructor is where the form reads and saves the folder.
            RegistryRelated.WriteRegistryItem(Form1._KEY, Form1._SELPORT, meter.AppPort);
            RegistryRelated.WriteRegistryItem(Form1._KEY, Form1._SELECTEDFOLDER, destination);
            Form1 form = new Form1();
            form.Show();
            Ui.Field<Button>(form, "btnConnect").PerformClick();
            ListView list = Ui.Field<ListView>(form, "listView1");
            // An "Unable" line also ends the wait, so a failed connection reaches the callers'
            // asserts instead of running out the 20 seconds.
            Assert.True(Ui.Pump(() => list.Items.Count > 0 || Results(form).Contains("Unable")));
            return form;
        }

        static string Results(Form1 form)
        {
            // Joins every results line with newlines, so callers can search for a phrase anywhere
            // in the log.
            return string.Join("\n", Ui.Field<ListBox>(form, "lstResults").Items.Cast<object>());
        }

        static string PathOf(ListViewItem item)
        {
            return (string)item.Tag.GetType().GetField("path").GetValue(item.Tag);
        }

        /// <summary>
        /// Scans /proc for a process whose cmdline holds both the executable name and the file
        /// path, and returns that process. Arguments there are NUL-separated, and Contains still
        /// matches inside each one. It returns null while none is running, so the caller keeps
        /// pumping.
        /// </summary>
        static Process Started(string exe, string file)
        {
            foreach (string proc in Directory.GetDirectories("/proc"))
            {
                try
                {
                    string cmdline = File.ReadAllText(proc + "/cmdline");
                    if (cmdline.Contains(exe) && cmdline.Contains(file)) return Process.GetProcessById(int.Parse(Path.GetFileName(proc)));
                }
                catch
                {   // a process that ended meanwhile, or a folder that is no process
                }
            }
            return null;
        }

        [Fact]
        public void Connect_ListsTheMeterLocationsNewestFirstWithTheirCompanionFiles()
        {
            using (Meter meter = new Meter())
            {
                meter.Add(@"Site1\old.loc", 600, new DateTime(2019, 9, 1, 8, 0, 0));
                meter.Add(@"Site1\old.clx", 100, new DateTime(2019, 9, 1, 8, 0, 0));
                meter.Add(@"Site2\new.loc", 300, new DateTime(2021, 10, 5, 9, 0, 0));
                meter.Add(@"Site2\mid.loc", 2000, new DateTime(2020, 3, 4, 9, 0, 0));
                meter.Start();
                Form1 form = Connect(meter, Ui.TempFolder());
                try
                {
                    ListView list = Ui.Field<ListView>(form, "listView1");
                    // The three .loc files are ordered by write time (2021, 2020, 2019), not by
                    // size or folder. The .clx file gets no row of its own.
                    Assert.Equal(new[] { @"\GarreLio\Site2\new.loc", @"\GarreLio\Site2\mid.loc", @"\GarreLio\Site1\old.loc" },
                        list.Items.Cast<ListViewItem>().Select(PathOf).ToArray());
                    object old = list.Items[2].Tag;
                    // old.loc, last at index 2, carries exactly one subfile: the old.clx beside it
                    // in Site1.
                    Array subfiles = (Array)old.GetType().GetField("subfiles").GetValue(old);
                    Assert.Equal(1, subfiles.Length);
                }
                finally
                {
                    form.Close();
                }
            }
        }

        [Fact]
        public void GetFiles_RebuildsTheFilesUnderTheDestinationLeavesCalibrationCopiesReadOnlyAndOpenLastFileStartsRENTALIX()
        {
            using (Meter meter = new Meter())
            {
                string loc = meter.Add(@"Site1\old.loc", 600, new DateTime(2019, 9, 1, 8, 0, 0));
                string clx = meter.Add(@"Site1\old.clx", 300, new DateTime(2019, 9, 1, 8, 0, 0));
                meter.Start();
                string destination = Ui.TempFolder();
                Form1 form = Connect(meter, destination);
                try
                {
                    ListView list = Ui.Field<ListView>(form, "listView1");
                    list.Items[0].Selected = true;
                    Application.DoEvents();
                    Ui.Field<Button>(form, "btnGetFiles").PerformClick();
                    // Waiting for either outcome lets the next assert report the actual log text
                    // instead of a bare timeout.
                    Assert.True(Ui.Pump(() => Results(form).Contains("successfully") || Results(form).Contains("Unable")));
                    Assert.Contains("File(s) successfully downloaded.", Results(form));

                    string gotloc = Path.Combine(destination, "Site1", "old.loc");
                    string gotclx = Path.Combine(destination, "Site1", "old.clx");
                    // Files are rebuilt under destination by site folder with identical bytes.
                    // Only the .clx copy there is read-only.
                    Assert.Equal(File.ReadAllBytes(loc), File.ReadAllBytes(gotloc));
                    Assert.Equal(File.ReadAllBytes(clx), File.ReadAllBytes(gotclx));
                    Assert.False(new FileInfo(gotloc).IsReadOnly);
                    Assert.True(new FileInfo(gotclx).IsReadOnly);
                    // the transfer copy stays writable, so the same file downloads again (Windows deletes no read-only file)
                    Assert.False(new FileInfo(Form1._APPFOLDER + "old.clx").IsReadOnly);

                    // Open Last File: with no program for .loc files here, RENTALIX opens it (its single-instance pipe kept apart).
                    string tmp = Environment.GetEnvironmentVariable("TMPDIR"), viewertmp = Ui.TempFolder();
                    // TMPDIR is changed only around the click and then restored, so only the
                    // launched viewer sees viewertmp. That folder is removed once the viewer has
                    // been killed.
                    Environment.SetEnvironmentVariable("TMPDIR", viewertmp);
                    Ui.Field<Button>(form, "btnOpenLast").PerformClick();
                    Environment.SetEnvironmentVariable("TMPDIR", tmp);
                    Process viewer = null;
                    // Assigning inside the lambda hands the found process out of Pump, so it can
                    // be killed and awaited before the test ends.
                    Assert.True(Ui.Pump(() => (viewer = Started("RENTALIX.exe", gotloc)) != null));
                    viewer.Kill();
                    viewer.WaitForExit();
                    Directory.Delete(viewertmp, true);
                }
                finally
                {
                    form.Close();
                }
            }
        }

        [Fact]
        public void Destination_DefaultsUnderDocumentsOnceThenTheChosenFolderIsKept()
        {
            // An empty saved folder makes a new Form1 store a default path ending in GarreLio. A
            // nonempty one is kept in both the static _destinationfolder and the registry.
            RegistryRelated.WriteRegistryItem(Form1._KEY, Form1._SELECTEDFOLDER, "");
            new Form1().Dispose();
            string saved = (string)RegistryRelated.GetRegistryItem(Form1._KEY, Form1._SELECTEDFOLDER, "");
            Assert.EndsWith("GarreLio", saved);

            string chosen = Ui.TempFolder();
            RegistryRelated.WriteRegistryItem(Form1._KEY, Form1._SELECTEDFOLDER, chosen);
            new Form1().Dispose();
            Assert.Equal(chosen, Form1._destinationfolder);
            Assert.Equal(chosen, (string)RegistryRelated.GetRegistryItem(Form1._KEY, Form1._SELECTEDFOLDER, ""));
        }

        [Fact]
        public void GetFiles_ReportsAFailureWhenTheMeterStopsAnswering()
        {
            using (Meter meter = new Meter())
            {
                meter.Add(@"Site1\old.loc", 600, new DateTime(2019, 9, 1, 8, 0, 0));
                meter.Start();
                string destination = Ui.TempFolder();
                Form1 form = Connect(meter, destination);
                try
                {
                    // Killing the meter process after the listing leaves the download unanswered.
                    // The test expects "Unable to retrive files." and no file at the destination.
                    meter.StopStandIn();
                    ListView list = Ui.Field<ListView>(form, "listView1");
                    list.Items[0].Selected = true;
                    Application.DoEvents();
                    Ui.Field<Button>(form, "btnGetFiles").PerformClick();
                    Assert.True(Ui.Pump(() => Results(form).Contains("successfully") || Results(form).Contains("Unable")));
                    Assert.Contains("Unable to retrive files.", Results(form));
                    Assert.False(File.Exists(Path.Combine(destination, "Site1", "old.loc")));
                }
                finally
                {
                    form.Close();
                }
            }
        }
    }
}
