/*
 * Opens each graph window on data the tests create and inspects the chart control behind it. Menus
 * are clicked by walking the menu tree. Modal dialogs are answered by Idle handlers registered
 * before the click that opens them. Drawing is checked by counting pixels of the first series'
 * colour in an exported or saved bitmap. Registry entries point the alarm standards and sensor
 * lists at each test's temp folder, so alarm sets and sensor codes are saved to and read from
 * there. Tests that change a graph call IgnoreChanges before Close.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;
using com.PrineRex.Graph;
using com.PrineRex.Utilities;
using com.PrineRex.FileLocation;
using com.PrineRex.Shared.Location;
using Shared.Tests;
using Core = ChartFX.WinForms;

// The windows share one UI thread: the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Graph.Tests
{
    /// <summary>The graph windows on tables and location files the tests write; run under Xvfb.</summary>
    public class GraphTests
    {
        /// <summary>
        /// One logger shared by every window and configuration these tests create.
        /// </summary>
        static readonly ErrorLogger Log = new ErrorLogger(false);

        static DataTable LocationTable(TempDir d, out string loc)
        {
            double[] co2 = new double[40], temp = new double[40];
            // There are 40 samples. CO2 swings 450 ± 300 along a sine (i = 9 gives 450 + 300·sin
            // 1.5 ≈ 749), and temperature rises 0.1 per step from 20 to 23.9. The location file is
            // written first and then read back, so the table is what the program's own reader
            // returns.
            for (int i = 0; i < 40; i++) { co2[i] = 450 + 300 * Math.Sin(i / 6.0); temp[i] = 20 + i * 0.1; }
            loc = d.WriteXmlLocation("Office.loc", co2, temp);
            return new Location().SafeReadSingleDataTable(loc);
        }

        /// <summary>Points the alarm standards and the sensor lists at the test's folder.</summary>
        static void UseFolder(TempDir d)
        {
            // The registry values are given as Windows-style paths with a trailing separator, so
            // the temp folder's forward slashes are turned into backslashes.
            string folder = d.Path.Replace('/', '\\') + "\\";
            RegistryRelated.WriteRENTALIXRegistryItem("Directory:Axes", folder);
            RegistryRelated.WriteRENTALIXRegistryItem("Directory:Sensors", folder);
        }

        static Core.Chart FindChart(Control c)
        {
            // A depth-first search of the control tree that returns the first chart found, or null
            // when the window holds none.
            if (c is Core.Chart) return (Core.Chart)c;
            foreach (Control child in c.Controls)
            {
                Core.Chart found = FindChart(child);
                if (found != null) return found;
            }
            return null;
        }

        /// <summary>Pixels of the first series' colour in a bitmap.</summary>
        static int SeriesPixels(Bitmap b, Color c)
        {
            int n = 0;
            // Pixels are compared as ARGB values, so only exact colour matches are counted;
            // antialiased edges in other shades are not.
            for (int x = 0; x < b.Width; x++)
                for (int y = 0; y < b.Height; y++)
                    if (b.GetPixel(x, y).ToArgb() == c.ToArgb()) n++;
            return n;
        }

        /// <summary>Shows the window and counts the first series' pixels in the chart it exports.</summary>
        static int ShownSeriesPixels(Form f)
        {
            f.Show();
            // DoEvents lets the newly shown window handle its pending layout and paint messages
            // before the chart is exported.
            Application.DoEvents();
            Core.Chart c = FindChart(f);
            using (MemoryStream m = new MemoryStream())
            {
                c.Export(Core.FileFormat.Bmp, m);
                // The stream is rewound after Export so that Bitmap reads the BMP from its start.
                m.Position = 0;
                using (Bitmap b = new Bitmap(m))
                    return SeriesPixels(b, c.Series[0].Color);
            }
        }

        static void ClickMenu(Form f, string text)
        {
            // Walks every menu level depth-first with an explicit stack and clicks the first item
            // whose text matches exactly, ampersand included.
            Stack<Menu> menus = new Stack<Menu>();
            menus.Push(f.Menu);
            while (menus.Count > 0)
                foreach (MenuItem m in menus.Pop().MenuItems)
                {
                    if (m.Text == text) { m.PerformClick(); return; }
                    menus.Push(m);
                }
            // Reached only when no item at any level matches; the message is the text that was
            // sought.
            throw new ArgumentException(text);
        }

        /// <summary>Runs act on the dialog of type T (the one which picks, if given) once it is open.</summary>
        static void OnDialog<T>(Action<T> act, Func<T, bool> which = null) where T : Form
        {
            EventHandler h = null;
            // Detaches itself on the first Idle at which a visible matching form exists, so act
            // runs once. It has to be registered before the call that shows a modal dialog,
            // because that call does not return until the dialog closes.
            h = delegate
            {
                T dlg = Application.OpenForms.OfType<T>().FirstOrDefault(x => x.Visible && (which == null || which(x)));
                if (dlg == null) return;
                Application.Idle -= h;
                act(dlg);
            };
            Application.Idle += h;
        }

        /// <summary>
        /// Find searches nested controls; the first match is cast to Button and clicked, and an
        /// absent name throws on the empty array.
        /// </summary>
        static void Click(Form f, string button) { ((Button)f.Controls.Find(button, true)[0]).PerformClick(); }

        [Fact]
        public void TrendGraphOfALocationSavesAGraphNoteShowingItsData()
        {
            using (TempDir d = new TempDir())
            {
                UseFolder(d);
                string loc;
                DataTable t = LocationTable(d, out loc);
                // The program names files with backslashes (MONO_IOMAP maps them).
                Notes notes = new Notes(loc.Replace('/', '\\'));
                // Notes must be given before the menu click, because saving to a graph file stores
                // the image as a graph note of that location.
                XYGraph g = new XYGraph(Log, t, new int[] { 0 }, new int[] { 1 }, "Office", notes, RenderModeType.Normal);
                g.Show();
                Application.DoEvents();
                ClickMenu(g, "&Save to Graph File");
                Assert.True(notes.HasType(Notes.NoteType.Graph));
                // The saved image must hold more than 50 pixels of the first series' colour, which
                // shows the data was drawn.
                using (FileStream fs = File.OpenRead(notes.FindGraphNotes().Single()))
                using (Bitmap b = new Bitmap(fs))
                    Assert.True(SeriesPixels(b, g.Chart.Series[0].Color) > 50);
                g.Close();
            }
        }

        [Fact]
        public void ManualAlarmLineIsAddedToTheTrendGraph()
        {
            using (TempDir d = new TempDir())
            {
                UseFolder(d);
                string loc;
                XYGraph g = new XYGraph(Log, LocationTable(d, out loc), new int[] { 0 }, new int[0], "Office", null, RenderModeType.Normal);
                g.Show();
                // The handler is queued before the menu opens AddAlarm. It enters 600 and presses
                // OK, which must add exactly one constant line, at 600.
                OnDialog<AddAlarm>(a => { a.Controls.Find("textBoxValue", true)[0].Text = "600"; Click(a, "buttonOK"); });
                ClickMenu(g, "&Add Alarms...");
                Assert.Equal(1, g.Chart.ConstantLines.Count);
                Assert.Equal(600, g.Chart.ConstantLines[0].Value);
                g.IgnoreChanges();
                g.Close();
            }
        }

        [Fact]
        public void ForceScaleSetsThePrimaryAxis()
        {
            using (TempDir d = new TempDir())
            {
                UseFolder(d);
                string loc;
                XYGraph g = new XYGraph(Log, LocationTable(d, out loc), new int[] { 0 }, new int[0], "Office", null, RenderModeType.Normal);
                g.Show();
                // The minimum of 100 and maximum of 2000 typed into the dialog must reach axis 0
                // unchanged.
                OnDialog<ForceScaleDlg>(f =>
                {
                    f.Controls.Find("textBoxMin", true)[0].Text = "100";
                    f.Controls.Find("textBoxMax", true)[0].Text = "2000";
                    Click(f, "buttonOK");
                });
                ClickMenu(g, "&Force Scale...");
                Assert.Equal(100, g.Chart.Axis[0].Min);
                Assert.Equal(2000, g.Chart.Axis[0].Max);
                g.IgnoreChanges();
                g.Close();
            }
        }

        static void SaveOfficeAlarmSet()
        {
            AutoAxisStandards set = new AutoAxisStandards();
            // One CO2 standard with no lower bound (double.MinValue) and a maximum of 1000, saved
            // under the name Office in the axes folder and made the default standard.
            set.Add("Carbon Dioxide ppm", "co2 ppm", "CO2 limit", "red", double.MinValue, 1000, "Measured");
            set.Save("Office", AutoAxisStandards.CreatePath("Office"));
            AutoAxisStandards.SetDefaultStandard("Office");
        }

        [Fact]
        public void AlarmSetIsEditedSavedAndReadBack()
        {
            using (TempDir d = new TempDir())
            {
                UseFolder(d);
                SaveOfficeAlarmSet();
                EditAlarm f = new EditAlarm(null);
                f.Show();
                C1.Win.C1FlexGrid.C1FlexGrid grid = (C1.Win.C1FlexGrid.C1FlexGrid)f.Controls.Find("c1FlexGridAlarms", true)[0];
                // Row 0 is the header, so row 1 holds the single saved standard. Its column 2 is
                // set to 1200, and the file read back after Save must show 1200 as the maximum.
                Assert.Equal("Carbon Dioxide ppm", grid.Rows[1][0]);
                grid.Rows[1][2] = 1200.0;
                Click(f, "buttonSave");
                f.Close();
                AutoAxisStandards read = new AutoAxisStandards(AutoAxisStandards.CreatePath("Office"));
                Assert.Equal(new[] { "Carbon Dioxide ppm" }, read.Names);
                Assert.Equal(1200, read.Maximums[0]);
            }
        }

        [Fact]
        public void DeletedAlarmLineIsSavedWhenTheEditorCloses()
        {
            using (TempDir d = new TempDir())
            {
                UseFolder(d);
                SaveOfficeAlarmSet();
                EditAlarm f = new EditAlarm(null);
                f.Show();
                C1.Win.C1FlexGrid.C1FlexGrid grid = (C1.Win.C1FlexGrid.C1FlexGrid)f.Controls.Find("c1FlexGridAlarms", true)[0];
                // Deleting row 1 leaves unsaved changes, so closing prompts.
                grid.Select(1, 0);
                Click(f, "buttonDelete");
                // Yes to "save changes to 'Office'?" on closing.
                OnDialog<Form>(m => m.Controls.OfType<Button>().First().PerformClick(), m => m.GetType().Name == "MessageBoxForm");
                f.Close();
                AutoAxisStandards read = new AutoAxisStandards(AutoAxisStandards.CreatePath("Office"));
                Assert.Empty(read.Names);
            }
        }

        [Fact]
        public void PresetAlarmSetIsAddedToTheTrendGraph()
        {
            using (TempDir d = new TempDir())
            {
                UseFolder(d);
                SaveOfficeAlarmSet();
                // A line 700 above the mean CO2 of the site's outdoor location (400, 410).
                AutoAxisStandards set = new AutoAxisStandards(AutoAxisStandards.CreatePath("Office"));
                set.Add("Carbon Dioxide ppm", "co2 ppm", "OA + 700", "red", double.MinValue, 700, "Above Outdoor Air");
                set.Save("Office", AutoAxisStandards.CreatePath("Office"));
                // The outdoor location's CO2 readings of 400 and 410 have a mean of 405. The Above
                // Outdoor Air line must therefore sit at 405 + 700 = 1105, while the Measured line
                // keeps its 1000.
                d.WriteXmlLocation("outdoor.loc", new double[] { 400, 410 }, new double[] { 5, 5 });
                string loc;
                DataTable table = LocationTable(d, out loc);
                table.ExtendedProperties["DataPath"] = d.Path; // as a site's graph names its folder
                XYGraph g = new XYGraph(Log, table, new int[] { 0 }, new int[0], "Office", null, RenderModeType.Normal);
                g.Show();
                // The saved set must be among the standards found in the axes folder before the
                // presets are applied.
                Assert.Contains(AutoAxisStandards.GetStandards(), f => f.EndsWith("alarms_Office.xml"));
                // Pressing the preset button alone adds both lines of the default set; no value is
                // typed.
                OnDialog<AddAlarm>(a => Click(a, "buttonAddPreset"));
                ClickMenu(g, "&Add Alarms...");
                Assert.Equal(1000, g.Chart.ConstantLines[0].Value);
                Assert.Equal(1105, g.Chart.ConstantLines[1].Value);
                g.IgnoreChanges();
                g.Close();
            }
        }

        [Fact]
        public void GraphOptionsAreSavedAndReadBack()
        {
            using (TempDir d = new TempDir())
            {
                UseFolder(d);
                // Sensor code 4 is named CO2. Setting the colour cell of grid row 1 to Tomato must
                // then be what the sensor list returns for sensor 4.
                File.WriteAllText(d.File("sensorcodes.xml"), "<sensors><s num=\"4\" name=\"CO2\"/></sensors>");
                // The current area-chart setting is read first so the test can flip it, check that
                // OK saved the change, and restore the original afterwards.
                bool area = new Configuration(Log).GRAPHOPTIONS.AreaChart;
                GraphOptionsForm f = new GraphOptionsForm(Log);
                f.Show();
                ((CheckBox)f.Controls.Find("checkBoxAreaGraph", true)[0]).Checked = !area;
                C1.Win.C1FlexGrid.C1FlexGrid grid = (C1.Win.C1FlexGrid.C1FlexGrid)f.Controls.Find("c1FlexGridParamColors", true)[0];
                grid.Rows[1][1] = "Tomato";
                Click(f, "buttonOK");
                Assert.Equal(!area, new Configuration(Log).GRAPHOPTIONS.AreaChart);
                new Configuration(Log).GRAPHOPTIONS.AreaChart = area;
                com.PrineRex.Shared.Sensors.Sensors sensors = new com.PrineRex.Shared.Sensors.Sensors();
                Assert.Equal(Color.Tomato.ToArgb(), sensors.GetSensorColor(4, false).ToArgb());
                f.Close();
            }
        }

        [Fact]
        public void StripGraphShowsEachColumn()
        {
            using (TempDir d = new TempDir())
            {
                string loc;
                StripGraph g = new StripGraph(Log, LocationTable(d, out loc), "Office", null, RenderModeType.Normal);
                Assert.True(ShownSeriesPixels(g) > 50);
                // Each data column gets its own pane, so the location's two data columns must give
                // two panes.
                Assert.Equal(2, g.Chart.ChartFX7Object.Panes.Count);
                g.Close();
            }
        }

        [Fact]
        public void BarChartShowsOneBarPerRow()
        {
            DataTable t = new DataTable();
            t.Columns.Add("Location", typeof(string));
            t.Columns.Add("CO2", typeof(double));
            // The extended property names the CO2 column's sensor code. With two rows drawn as
            // bars, the expected pixel count is higher than for the line graphs.
            t.ExtendedProperties["Sensor_CO2"] = "4";
            t.Rows.Add("Office", 800.0);
            t.Rows.Add("Lab", 450.0);
            BarChart g = new BarChart(Log, t, "CO2", "Averages", null, RenderModeType.Normal);
            Assert.True(ShownSeriesPixels(g) > 200);
            g.Close();
        }

        [Fact]
        public void ScatterGraphShowsOneColumnAgainstAnother()
        {
            using (TempDir d = new TempDir())
            {
                string loc;
                // Column 0 is plotted against column 1 with no time axis.
                NoTimeXYGraph g = new NoTimeXYGraph(Log, LocationTable(d, out loc), 0, 1, "Office", null, RenderModeType.Normal);
                Assert.True(ShownSeriesPixels(g) > 50);
                g.Close();
            }
        }

        [Fact]
        public void StatsGraphShowsDailyStatistics()
        {
            DataTable t = new DataTable("CO2");
            foreach (string c in new[] { "Min", "Max", "Avg", "Median" }) t.Columns.Add(c, typeof(double));
            t.Columns.Add("Date", typeof(DateTime));
            // Seven daily rows: Min rises from 400 to 460 by 10 a day, Max falls from 900 to 780
            // by 20 a day, Avg stays at 600 and Median at 610.
            for (int i = 0; i < 7; i++) t.Rows.Add(400 + i * 10, 900 - i * 20, 600, 610, new DateTime(2024, 1, 15).AddDays(i));
            StatsGraph g = new StatsGraph(Log, t, "line", "CO2", "Week", null, RenderModeType.Normal);
            Assert.True(ShownSeriesPixels(g) > 50);
            g.Close();
        }
    }
}
