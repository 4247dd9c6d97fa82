/*
 * Runs jobs reached from a location window, and two comparisons started from the main window, the
 * way a user would start them. Each test writes its input files into a temporary folder and then
 * works inside `Ui.Run`. Before each click that brings up a dialog, it registers what to do in
 * that dialog. It then waits until the expected window appears, or checks the result directly. The
 * main window is opened and closed in each test through the helpers in `LocationTests`.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using com.PrineRex.FileLocation;
using com.PrineRex.RENTALIX;
using Xunit;

namespace Rentalix.Tests
{
    /// <summary>Photo review, the calibration note, Delete Experiment and the two comparisons, as a user starts them.</summary>
    public class LocationJobsTests
    {
        [Fact]
        public void ReviewedPhotoOpensInTheProgramsPhotoWindow()
        {
            using (TempDir d = new TempDir())
            {
                string loc = d.WriteLocation("north.loc", 5);
                // The photo is named after the location file plus a suffix, so the review window
                // finds it as that location's photo.
                using (Bitmap b = new Bitmap(8, 8)) b.Save(d.File("north_photo1.jpg"), ImageFormat.Jpeg);
                Ui.Run(() =>
                {
                    MainForm m = LocationTests.Main();
                    LocationForm lf = LocationTests.Open(m, loc);
                    // Pressing view on the first photo entry should open the program's own drawing
                    // and photo window.
                    Ui.OnForm<PhotoReviewForm>(f => Ui.Click(Ui.All(f).OfType<PhotoReview>().First(), "pictureButtonVIEW_Click"));
                    Ui.Click(lf, "menuItemReviewPhotos_Click");
                    // Success is a new `DrawingAndPhotoForm` among the main window's MDI children.
                    Assert.True(Ui.PumpUntil(() => m.MdiChildren.OfType<DrawingAndPhotoForm>().Any()));
                    m.Close();
                });
            }
        }

        [Fact]
        public void CalibrationNoteOpensTheExplorerWithItsProbes()
        {
            using (TempDir d = new TempDir())
            {
                string loc = d.WriteLocation("north.loc", 5);
                // A `.clx` file with the same base name as the location holds one probe. It should
                // surface as a calibration note.
                File.WriteAllText(d.File("north.clx"), "<probes><probe probeid=\"1\" probename=\"CO2 Probe\" serialnum=\"12-345\"><parameters/></probe></probes>");
                Ui.Run(() =>
                {
                    MainForm m = LocationTests.Main();
                    LocationForm lf = LocationTests.Open(m, loc);
                    // The calibration note's button is picked by the note type stored in its
                    // `_ntd` field, not by its position.
                    NoteButton nb = Ui.All(lf).OfType<NoteButton>().First(b => Ui.Field<NoteTagData>(b, "_ntd").Type == Notes.NoteType.Calibration);
                    Ui.Call(nb, "user_Click", nb, EventArgs.Empty);
                    Assert.True(Ui.PumpUntil(() => m.MdiChildren.OfType<CalibrationExplorer>().Any()));
                    ComboBox probes = Ui.Field<ComboBox>(m.MdiChildren.OfType<CalibrationExplorer>().First(), "comboBoxProbes");
                    // The explorer lists the probe as its name followed by its serial number in
                    // parentheses.
                    Assert.Equal("CO2 Probe (12-345)", probes.Items[0]);
                    m.Close();
                });
            }
        }

        [Fact]
        public void DeleteExperimentRemovesItFromTheDevice()
        {
            using (TempDir d = new TempDir())
            {
                // The experiment file is placed under a nested folder path inside a folder named
                // "device".
                string exp = d.File(Path.Combine("device", "SD Card", "GarreLio", "VentCal Tests", "room1.exp"));
                Directory.CreateDirectory(Path.GetDirectoryName(exp));
                File.WriteAllText(exp, "<experiment/>");
                // The environment variable points the experiment window at the temporary "device"
                // folder. The `finally` block clears it so other tests are not affected.
                Environment.SetEnvironmentVariable("RAPI2_DEVICE_FOLDER", d.File("device"));
                try
                {
                    Ui.Run(() =>
                    {
                        OpenExperiment oe = new OpenExperiment();
                        oe.Show();
                        ListView list = Ui.Field<ListView>(oe, "listViewExps");
                        // The window must first list exactly the one experiment file.
                        Assert.True(Ui.PumpUntil(() => list.Items.Count == 1));
                        list.Items[0].Selected = true;
                        // The queued Yes answers the delete confirmation that the next call brings
                        // up.
                        Ui.MessageAnswers.Enqueue(DialogResult.Yes);
                        Ui.Call(oe, "linkLabelDelete_LinkClicked", null, null);
                        // The status reports how many files were deleted, and the file must be
                        // gone from disk.
                        Assert.Equal("1 file(s) Deleted.", Ui.Field<Label>(oe, "labelStatus").Text);
                        Assert.False(File.Exists(exp));
                        oe.Close();
                    });
                }
                finally { Environment.SetEnvironmentVariable("RAPI2_DEVICE_FOLDER", null); }
            }
        }

        [Fact]
        public void CompareDaysAndCompareLocationFilesShowTheirTables()
        {
            using (TempDir d = new TempDir())
            {
                // The day file holds 72 rows an hour apart. The north and south files hold 30 rows
                // each. The south file uses a different site and a higher starting value.
                string days = d.WriteLocation("days.loc", 72, 3600);
                string north = d.WriteLocation("north.loc", 30);
                string south = d.WriteLocation("south.loc", 30, 60, "Site", 700);
                Ui.Run(() =>
                {
                    MainForm m = LocationTests.Main();
                    // An OK result in the selection dialog picks the multi-day comparison. Yes
                    // picks the file comparison further down.
                    Ui.OnForm<SelectCompare>(s => s.DialogResult = DialogResult.OK);
                    Ui.OnForm<MultiDayCompare>(f =>
                    {
                        Ui.OnFileDialog(days);
                        Ui.Click(f, "buttonSelect1_Click");
                        Ui.Field<ComboBox>(f, "comboBoxParameter").SelectedIndex = 0;
                        // By these labels, index 12 is 10:00 AM and index 24 is 01:00 PM, so the
                        // time entries are 15 minutes apart.
                        Ui.Field<ComboBox>(f, "comboBoxTimeStart").SelectedIndex = 12; // 10:00 AM
                        Ui.Field<ComboBox>(f, "comboBoxTimeEnd").SelectedIndex = 24;   // 01:00 PM
                        Ui.Click(f, "buttonOK_Click");
                    });
                    LocationForm t1 = LocationTests.NewWindow(m, () => Ui.Click(m, "menuItemFileComposite_Click"));
                    // The day comparison only has to produce a new window with at least one row.
                    Assert.True(t1.TheTable.Rows.Count > 0);

                    Ui.OnForm<SelectCompare>(s => s.DialogResult = DialogResult.Yes);
                    Ui.OnForm<CompositeFiles>(f =>
                    {
                        Ui.OnFileDialog(north);
                        Ui.Click(f, "buttonSelect1_Click");
                        Ui.OnFileDialog(south);
                        Ui.Click(f, "buttonSelect1_Click");
                        Ui.Field<ComboBox>(f, "comboBoxParameter").SelectedIndex = 0;
                        Ui.Click(f, "buttonOK_Click");
                        // The Display button becomes visible only after the comparison has run, so
                        // the test waits for it before clicking.
                        Ui.PumpUntil(() => Ui.Field<Button>(f, "buttonDisplay").Visible);
                        Ui.Field<Button>(f, "buttonDisplay").PerformClick();
                    });
                    LocationForm t2 = LocationTests.NewWindow(m, () => Ui.Click(m, "menuItemFileComposite_Click"));
                    // Three columns is one more than the two compared files.
                    Assert.Equal(3, t2.TheTable.Columns.Count);
                    m.Close();
                });
            }
        }

        [Fact]
        public void CompareDaysTakesARangeOverMidnight()
        {
            using (TempDir d = new TempDir())
            {
                // Hourly rows from 10:00 AM on the 15th to 09:00 AM on the 18th: three whole nights.
                string days = d.WriteLocation("days.loc", 72, 3600);
                Ui.Run(() =>
                {
                    MainForm m = LocationTests.Main();
                    Ui.OnForm<SelectCompare>(s => s.DialogResult = DialogResult.OK);
                    Ui.OnForm<MultiDayCompare>(f =>
                    {
                        Ui.OnFileDialog(days);
                        Ui.Click(f, "buttonSelect1_Click");
                        Ui.Field<ComboBox>(f, "comboBoxParameter").SelectedIndex = 0;
                        Ui.Field<ComboBox>(f, "comboBoxTimeStart").SelectedIndex = 60; // 10:00 PM
                        // A start of 10:00 PM and an end of 01:00 AM make the range cross
                        // midnight.
                        Ui.Field<ComboBox>(f, "comboBoxTimeEnd").SelectedIndex = 72;   // 01:00 AM
                        Ui.Click(f, "buttonOK_Click");
                        // The dialog must close with OK within the given wait. If it does not, the
                        // collected messages are shown in the failure text.
                        Assert.True(Ui.PumpUntil(() => f.DialogResult == DialogResult.OK, 5), string.Join(" | ", Ui.Messages));
                    });
                    LocationForm t = LocationTests.NewWindow(m, () => Ui.Click(m, "menuItemFileComposite_Click"));
                    // Hourly rows at 10 PM, 11 PM, midnight and 1 AM give 4 rows. 4 columns is one
                    // more than the three nights.
                    Assert.Equal(4, t.TheTable.Rows.Count);
                    Assert.Equal(4, t.TheTable.Columns.Count);
                    m.Close();
                });
            }
        }
    }
}
