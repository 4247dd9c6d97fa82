/*
 * Covers notes, graphs, the outdoor-air analysis, site-wide jobs and settings that persist in the
 * registry. Each test opens the main window through `LocationTests`, and usually a location window
 * too. It queues answers for the dialogs that a menu click or a `Do...` call will bring up, then
 * waits for the resulting MDI window or reads back a stored value. Some dialog handlers copy
 * values into local variables that the test checks after the dialog has closed.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using com.PrineRex.FileLocation;
using com.PrineRex.RENTALIX;
using com.PrineRex.Utilities;
using Xunit;

namespace Rentalix.Tests
{
    /// <summary>Notes, graphs, outdoor-air analysis, site jobs and the stored options of RENTALIX.</summary>
    public class NotesGraphSiteTests
    {
        [Fact]
        public void TextNoteAndPhotoAreAttachedAndListedByTheNoteManager()
        {
            using (TempDir d = new TempDir())
            {
                string loc = d.WriteLocation("north.loc", 5);
                // A small JPEG is written so there is a real image file to attach as a photo note.
                string jpg = d.File("pic.jpg");
                using (Bitmap b = new Bitmap(8, 8)) b.Save(jpg, ImageFormat.Jpeg);
                Ui.Run(() =>
                {
                    MainForm m = LocationTests.Main();
                    LocationForm lf = LocationTests.Open(m, loc);
                    // Creating a text note must open a text editing window.
                    Ui.Click(lf, "menuItemFileNotesEditText_Click");
                    Assert.True(Ui.PumpUntil(() => m.MdiChildren.OfType<TextFileForm>().Any()));
                    // The file dialog is answered with the JPEG before the click that asks for a
                    // photo.
                    Ui.OnFileDialog(jpg);
                    Ui.Click(lf, "menuItemNotesAttachPhoto_Click");
                    ArrayList listed = null;
                    // The manager's note list is captured inside the handler so it can be checked
                    // after the manager has closed.
                    Ui.OnForm<NoteManager>(nm =>
                    {
                        // The lists are built on the manager's first timer tick.
                        listed = Ui.Field<ArrayList>(Ui.Field<NoteDisplay>(nm, "_locnotedisplay"), "_notes");
                        // The wait needs at least two notes, the text note and the photo.
                        Ui.PumpUntil(() => listed.Count > 1);
                        nm.Close();
                    });
                    Ui.Click(lf, "menuItemFileNotesNoteManager_Click");
                    // Only the note types are compared, so the order of the listed notes does not
                    // matter.
                    Notes.NoteType[] types = listed.Cast<NoteTagData>().Select(n => n.Type).ToArray();
                    Assert.Contains(Notes.NoteType.Text, types);
                    Assert.Contains(Notes.NoteType.Photos, types);
                    m.Close();
                });
            }
        }

        [Fact]
        public void CreateGraphAndXYScatterOpenGraphsOfTheTable()
        {
            using (TempDir d = new TempDir())
            {
                string loc = d.WriteLocation("north.loc", 20);
                Ui.Run(() =>
                {
                    MainForm m = LocationTests.Main();
                    LocationForm lf = LocationTests.Open(m, loc);
                    Ui.OnForm<MakeGraph>(g =>
                    {
                        CheckedListBox list = Ui.Field<CheckedListBox>(g, "checkedListPrimary");
                        // Ticking and selecting the first item makes it the graphed column.
                        list.SetItemChecked(0, true);
                        list.SelectedIndex = 0;
                        Ui.Click(g, "buttonCreate_Click");
                    });
                    // The graph dialog's handler is registered before this call, which brings the
                    // dialog up.
                    lf.DoMakeGraph();
                    Assert.True(Ui.PumpUntil(() => m.MdiChildren.OfType<com.PrineRex.Graph.XYGraph>().Any()), string.Join(" | ", Ui.Messages));
                    // The axes dialog is accepted with its default choices.
                    Ui.OnForm<SelectAxes>(s => Ui.Click(s, "buttonOK_Click"));
                    lf.DoMakeNoTimeXYGraph();
                    Assert.True(Ui.PumpUntil(() => m.MdiChildren.OfType<com.PrineRex.Graph.NoTimeXYGraph>().Any()), string.Join(" | ", Ui.Messages));
                    m.Close();
                });
            }
        }

        [Fact]
        public void BarGraphOfASiteOpensAfterATrendPrimaryWasPicked()
        {
            using (TempDir d = new TempDir())
            {
                string loc = d.WriteLocation("north.loc", 20);
                // Two room files in one folder make up a site that the bar chart reads.
                d.WriteLocation(Path.Combine("SiteA", "room1.loc"), 10);
                d.WriteLocation(Path.Combine("SiteA", "room2.loc"), 6);
                Ui.Run(() =>
                {
                    MainForm m = LocationTests.Main();
                    LocationForm lf = LocationTests.Open(m, loc);
                    Ui.OnForm<MakeGraph>(g =>
                    {
                        CheckedListBox list = Ui.Field<CheckedListBox>(g, "checkedListPrimary");
                        // Highlighting an item in the trend view makes it the primary.
                        list.SelectedIndex = 0;
                        // The bar chart option is chosen after the primary was set by selecting
                        // the item.
                        Ui.Field<RadioButton>(g, "radioButtonBar").Checked = true;
                        // The folder dialog is answered with the site folder before Select Data
                        // asks for one.
                        Ui.OnFolderDialog(d.File("SiteA"));
                        Ui.Click(g, "buttonSelectData_Click");
                        list.SetItemChecked(0, true);
                        Ui.Click(g, "buttonCreate_Click");
                        // The dialog must end with OK. Otherwise `DoMakeGraph` produces no chart.
                        Assert.Equal(DialogResult.OK, g.DialogResult);
                    });
                    lf.DoMakeGraph();
                    Assert.True(Ui.PumpUntil(() => m.MdiChildren.OfType<com.PrineRex.Graph.BarChart>().Any()), string.Join(" | ", Ui.Messages));
                    m.Close();
                });
            }
        }

        [Fact]
        public void EnergyIaqTakesTheOutdoorAirFromAFile()
        {
            using (TempDir d = new TempDir())
            {
                string loc = d.WriteLocation("office.loc", 20);
                // Outdoor CO2 400..409: the mean is 404.5, shown rounded.
                string outdoor = d.WriteLocation("outdoor.loc", 10, 60, "Site", 400);
                Ui.Run(() =>
                {
                    MainForm m = LocationTests.Main();
                    LocationForm lf = LocationTests.Open(m, loc);
                    // A one-time notice, if it appears, is closed so it does not block the
                    // analysis.
                    Ui.OnForm<OneTimeBox>(f => f.Close());
                    double co2 = 0;
                    Ui.OnForm<com.PrineRex.Analysis.OutdoorAir>(f =>
                    {
                        Ui.OnFileDialog(outdoor);
                        // The outdoor-air window's buttons are found by their text.
                        Ui.All(f).OfType<Button>().First(b => b.Text == "From File...").PerformClick();
                        // The outdoor CO2 value is read after the file has been loaded and before
                        // OK closes the window.
                        co2 = f.OutdoorAirCO2;
                        Ui.All(f).OfType<Button>().First(b => b.Text == "OK").PerformClick();
                    });
                    lf.DoEngEff();
                    // With 0 decimal places, the values are rounded before they are compared.
                    // `Math.Round` rounds halves to even by default, so 404.5 becomes 404.
                    Assert.Equal(404, co2, 0);
                    Assert.True(Ui.PumpUntil(() => m.MdiChildren.OfType<com.PrineRex.Graph.XYGraph>().Any()), string.Join(" | ", Ui.Messages));
                    m.Close();
                });
            }
        }

        [Fact]
        public void SiteTableAndSiteExportGiveTheSiteRows()
        {
            using (TempDir d = new TempDir())
            {
                // Two room files, with 10 and 6 rows, form the site folder.
                d.WriteLocation(Path.Combine("SiteA", "room1.loc"), 10);
                d.WriteLocation(Path.Combine("SiteA", "room2.loc"), 6);
                // The export folder must exist before it is picked in the folder dialog.
                string out_ = d.File("export");
                Directory.CreateDirectory(out_);
                Ui.Run(() =>
                {
                    MainForm m = LocationTests.Main();
                    Ui.OnFolderDialog(d.File("SiteA"));
                    LocationForm table = LocationTests.NewWindow(m, () => Ui.Click(m, "menuItemFileCreateTableFromSite_Click"));
                    // The site table is expected to have 2 rows for the site's 2 location files.
                    Assert.Equal(2, table.TheTable.Rows.Count);

                    Ui.OnFolderDialog(d.File("SiteA"));
                    // Two folder answers are queued in the order the export asks for them: the
                    // site first, then the output folder.
                    Ui.OnFolderDialog(out_);
                    // The queued No answers a question that the export asks. The test does not
                    // check what it asks.
                    Ui.MessageAnswers.Enqueue(DialogResult.No);
                    Ui.Click(m, "menuItem7_Click");
                    // The files are sorted by name so room1's file comes first.
                    string[] csv = Directory.GetFiles(out_, "*.csv").OrderBy(f => f).ToArray();
                    Assert.Equal(2, csv.Length);
                    // Each CSV holds a header line plus its rows: 10 + 1 = 11 and 6 + 1 = 7.
                    Assert.Equal(11, File.ReadAllLines(csv[0]).Length);
                    Assert.Equal(7, File.ReadAllLines(csv[1]).Length);
                    m.Close();
                });
            }
        }

        [Fact]
        public void RecentFilesAreKeptAndReloaded()
        {
            using (TempDir d = new TempDir())
            {
                string loc = d.WriteLocation("north.loc", 5);
                Ui.Run(() =>
                {
                    MainForm m = LocationTests.Main();
                    Ui.OnFileDialog(loc);
                    // Opening through the File menu, rather than `AddLocationForm`, is what
                    // records the file in the recent list.
                    Ui.Click(m, "menuItemFileOpen_Click");
                    Assert.True(Ui.PumpUntil(() => LocationTests.Locs(m).Length == 1));
                    m.Close();
                    // A new main window must read the recent list back from storage, with this
                    // file as its first entry.
                    MainForm again = LocationTests.Main();
                    MruMenu mru = Ui.Field<MruMenu>(again, "mruMenu");
                    Assert.Equal(loc, mru.GetFiles()[0]);
                    again.Close();
                });
            }
        }

        [Fact]
        public void TimeFormatAndLocationFilePasswordAreStored()
        {
            Ui.Run(() =>
            {
                MainForm m = LocationTests.Main();
                // The 24-hour menu item sets the current format directly.
                Ui.Click(m, "menuItem24HourFormat_Click");
                Assert.Equal(TimeFormat.TimeFormatType.a24Hour, TimeFormat.CurrentFormat());
                Ui.OnForm<SelectTimeFormat>(f =>
                {
                    Ui.Field<RadioButton>(f, "radio12").Checked = true;
                    Ui.Click(f, "buttonOK_Click");
                });
                // Calling `SelectTimeFormat` brings up the dialog whose handler picks the 12-hour
                // option.
                Ui.Call(m, "SelectTimeFormat");
                Assert.Equal(TimeFormat.TimeFormatType.a12Hour, TimeFormat.CurrentFormat());
                // The default menu item is clicked last, so the time format is not left changed
                // for later tests.
                Ui.Click(m, "menuItemTimeFormatDefault_Click");

                // A one-time notice that may appear before the password prompt is closed.
                Ui.OnForm<OneTimeBox>(f => f.Close());
                Ui.OnForm<TextInput>(f =>
                {
                    Ui.All(f).OfType<TextBox>().First().Text = "s3cret";
                    f.DialogResult = DialogResult.OK;
                });
                // The password typed into the input dialog must become the crypto password used
                // for location files.
                Ui.Click(m, "menuItemLocFilePwd_Click");
                Assert.Equal("s3cret", com.PrineRex.Shared.Location.ZipLocManager.CryptoPassword);
                // The stored value is overwritten after the check, so the test's password is not
                // left behind.
                com.PrineRex.Shared.Location.ZipLocManager.SetCryptoPasswordinRegistry("");
                m.Close();
            });
        }
    }
}
