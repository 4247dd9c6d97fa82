/*
 * Helpers and tests for the main window and the jobs of a location window. `Main` builds and shows
 * the main window and waits out its registration timer. `Open` and `NewWindow` return the location
 * window that a step adds, by comparing MDI children before and after that step. The other test
 * files use these helpers too. The tests check their expectations against row counts and cell
 * values of `TheTable`. The assertions expect column 1 of a written location file to read 600 plus
 * the row index.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using com.PrineRex.RENTALIX;
using Xunit;

namespace Rentalix.Tests
{
    /// <summary>RENTALIX's main window and the jobs of a location window, driven as a user would.</summary>
    public class LocationTests
    {
        /// <summary>
        /// Returns the main window's current location windows in MDI child order.
        /// </summary>
        internal static LocationForm[] Locs(MainForm m)
        {
            return m.MdiChildren.OfType<LocationForm>().ToArray();
        }

        /// <summary>Opens path in a shown main window and returns its location window.</summary>
        internal static LocationForm Open(MainForm m, string path)
        {
            // The count taken before the call lets the wait recognize when a new window has been
            // added.
            int before = Locs(m).Length;
            m.AddLocationForm(path);
            Assert.True(Ui.PumpUntil(() => Locs(m).Length > before), "no location window");
            // The most recent window is taken to be the one just opened.
            return Locs(m).Last();
        }

        /// <summary>Runs a job of lf that opens a new location window and returns it.</summary>
        internal static LocationForm NewWindow(MainForm m, Action job)
        {
            // A snapshot of the existing windows lets the new one be found by set difference.
            LocationForm[] before = Locs(m);
            job();
            Assert.True(Ui.PumpUntil(() => Locs(m).Except(before).Any()), "no new location window: " + string.Join(" | ", Ui.Messages));
            // `Single` fails if the job opened more than one location window.
            return Locs(m).Except(before).Single();
        }

        internal static MainForm Main(params string[] args)
        {
            MainForm m = new MainForm(args);
            m.Show();
            // The fixed pause gives startup work time to run before the timer check below.
            Ui.Pump(200);
            // A registration reminder that is due shows and is closed here, not over a later dialog.
            Ui.PumpUntil(() => !Ui.Field<Timer>(m, "timerRegister").Enabled);
            return m;
        }

        [Fact]
        public void CommandLineFileOpensInALocationWindowWithItsRows()
        {
            using (TempDir d = new TempDir())
            {
                string loc = d.WriteLocation("north.loc", 40);
                Ui.Run(() =>
                {
                    MainForm m = Main(loc);
                    Assert.True(Ui.PumpUntil(() => Locs(m).Length == 1));
                    LocationForm lf = Locs(m)[0];
                    // The point at the centre of the MDI area must hit the MDI area itself, which
                    // shows that no other control covers it.
                    Assert.Same(lf.Parent, m.GetChildAtPoint(new System.Drawing.Point(lf.Parent.Left + lf.Parent.Width / 2, lf.Parent.Top + lf.Parent.Height / 2))); // nothing covers the window's MDI area
                    Assert.Equal(40, lf.TheTable.Rows.Count);
                    // With 600 plus the row index in column 1, row 1 holds 601.
                    Assert.Equal(601.0, (double)lf.TheTable.Rows[1][1]);
                    m.Close();
                });
            }
        }

        [Fact]
        public void ExportWritesCsvAndExcelFiles()
        {
            using (TempDir d = new TempDir())
            {
                string loc = d.WriteLocation("north.loc", 12);
                Ui.Run(() =>
                {
                    MainForm m = Main();
                    LocationForm lf = Open(m, loc);
                    Ui.OnFileDialog(d.File("out.csv"));
                    // The file name given in the save dialog picks the output format, first CSV
                    // and then `.xls`.
                    lf.DoExport();
                    string[] csv = File.ReadAllLines(d.File("out.csv"));
                    // 13 lines are one header line plus the 12 rows.
                    Assert.Equal(13, csv.Length);
                    Assert.Contains("CO2", csv[0]);
                    Ui.OnFileDialog(d.File("out.xls"));
                    lf.DoExport();
                    string[] xls = File.ReadAllLines(d.File("out.xls"));
                    Assert.Equal(13, xls.Length);
                    Assert.Contains("611", xls[12]);
                    m.Close();
                });
            }
        }

        [Fact]
        public void CopyPutsTheWholeGridOnTheClipboard()
        {
            using (TempDir d = new TempDir())
            {
                string loc = d.WriteLocation("north.loc", 5);
                Ui.Run(() =>
                {
                    MainForm m = Main();
                    LocationForm lf = Open(m, loc);
                    Ui.Click(lf, "menuItemCopyGrid_Click");
                    string text = Clipboard.GetText();
                    string[] lines = text.Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                    // 6 lines are a header line plus 5 rows. The last row, row 4, has 604 in its
                    // second tab-separated field.
                    Assert.Equal(6, lines.Length);
                    Assert.StartsWith("604", lines[5].Split('\t')[1]);
                    m.Close();
                });
            }
        }

        [Fact]
        public void DataPointReductionKeepsEveryNthRow()
        {
            using (TempDir d = new TempDir())
            {
                string loc = d.WriteLocation("north.loc", 40);
                Ui.Run(() =>
                {
                    MainForm m = Main();
                    LocationForm lf = Open(m, loc);
                    Ui.OnForm<DownSampleForm>(f =>
                    {
                        // A sample interval of 10 over 40 rows keeps 4 of them.
                        Ui.Field<TextBox>(f, "textBoxSample").Text = "10";
                        Ui.Field<CheckBox>(f, "checkBox1").Checked = false;
                        Ui.Click(f, "buttonOK_Click");
                    });
                    LocationForm reduced = NewWindow(m, () => Ui.Click(lf, "menuItemEditDownsample_Click"));
                    Assert.Equal(4, reduced.TheTable.Rows.Count);
                    m.Close();
                });
            }
        }

        [Fact]
        public void KFactorMultipliesTheChosenColumn()
        {
            using (TempDir d = new TempDir())
            {
                string loc = d.WriteLocation("north.loc", 5);
                Ui.Run(() =>
                {
                    MainForm m = Main();
                    LocationForm lf = Open(m, loc);
                    Ui.OnForm<KFactor>(f =>
                    {
                        // Index 0 in the column list is the first data column, which is table
                        // column 1, since table column 0 holds the time.
                        Ui.Field<ComboBox>(f, "comboColumn").SelectedIndex = 0;
                        Ui.Field<TextBox>(f, "textFactor").Text = "2";
                        Ui.Field<TextBox>(f, "textName").Text = "CO2 x2";
                        Ui.Click(f, "buttonOK_Click");
                    });
                    LocationForm k = NewWindow(m, () => Ui.Click(lf, "menuItemKFactor_Click"));
                    // The multiplied column takes the name typed into the dialog.
                    Assert.Equal("CO2 x2", k.TheTable.Columns[1].ColumnName);
                    // Row 2 holds 602, and a factor of 2 gives 1204.
                    Assert.Equal(1204.0, (double)k.TheTable.Rows[2][1]);
                    // Columns that were not chosen must keep their values unchanged.
                    Assert.Equal((double)lf.TheTable.Rows[2][2], (double)k.TheTable.Rows[2][2]);
                    m.Close();
                });
            }
        }

        [Fact]
        public void TimeCorrectionShiftsEveryRow()
        {
            using (TempDir d = new TempDir())
            {
                string loc = d.WriteLocation("north.loc", 5);
                Ui.Run(() =>
                {
                    MainForm m = Main();
                    LocationForm lf = Open(m, loc);
                    DateTime first = (DateTime)lf.TheTable.Rows[0][0];
                    Ui.OnForm<FixTime>(f =>
                    {
                        // Setting the corrected time to 90 minutes after the first row asks for a
                        // shift of +90 minutes.
                        Ui.Field<DateTimePicker>(f, "pickerCorrect").Value = first.AddMinutes(90);
                        f.DialogResult = DialogResult.OK;
                    });
                    LocationForm c = NewWindow(m, () => Ui.Click(lf, "menuItemEditCorrectTime_Click"));
                    Assert.Equal(first.AddMinutes(90), (DateTime)c.TheTable.Rows[0][0]);
                    // The last row moves by the same 90 minutes, so the whole table is shifted
                    // rather than only the first row.
                    Assert.Equal(((DateTime)lf.TheTable.Rows[4][0]).AddMinutes(90), (DateTime)c.TheTable.Rows[4][0]);
                    m.Close();
                });
            }
        }

        [Fact]
        public void TruncateKeepsTheLastFourHours()
        {
            using (TempDir d = new TempDir())
            {
                // 8 hours at 10-minute steps: 49 rows, the last 4 hours hold 25 of them.
                string loc = d.WriteLocation("north.loc", 49, 600);
                Ui.Run(() =>
                {
                    MainForm m = Main();
                    LocationForm lf = Open(m, loc);
                    LocationForm t = NewWindow(m, () => Ui.Click(lf, "menuItemLast4_Click"));
                    // The last row sits 48 × 10 minutes after the first, that is 8 hours. The last
                    // 4 hours run from row 24 to row 48 inclusive, which is 25 rows.
                    Assert.Equal(25, t.TheTable.Rows.Count);
                    // The cut keeps the end of the data, so its last row is the source's row 48.
                    Assert.Equal(lf.TheTable.Rows[48][0], t.TheTable.Rows[24][0]);
                    m.Close();
                });
            }
        }
    }
}
