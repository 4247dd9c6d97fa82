/*
 * Unit tests for the shared base layer. Each test builds its input in memory or in a disposable
 * TempDir, then asserts on the result of one library call or a short chain of them. Round-trip
 * tests write through one API and read back through another, such as Events save and reload, CD
 * then DC, or AddCategory then GetCategories. Some tests change registry settings rather than
 * files, and only the service-password test restores its setting afterwards.
 */
using System;
using System.Collections.Specialized;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml;
using com.PrineRex.FileLocation;
using com.PrineRex.SerialComs;
using com.PrineRex.Shared.BLECore;
using com.PrineRex.Shared.SensorTips;
using com.PrineRex.Utilities;
using Xunit;

namespace Shared.Tests
{
    public class BaseLayerTests
    {
        [Fact]
        public void LicenceCheckerRefusesMadeUpKey()
        {
            // The test only requires Send to return false for these arbitrary values rather than
            // throw.
            Assert.False(new SerialPort().Send("12345678", "ABCDEFGHIJKLMNOP"));
        }

        [Fact]
        public void TrialCheckRefusesWithoutKey()
        {
            // Writing an empty LIC:Key puts the registry in the no-key state before Go runs. The
            // empty value is left in place afterwards.
            RegistryRelated.WriteRENTALIXRegistryItem("LIC:Key", "");
            Assert.False(new com.PrineRex.Utilities.Process().Go());
        }

        [Fact]
        public void TrialDateCodeRoundTrips()
        {
            // Process.Go stores the trial start with CD and reads it back with DC.
            long code = StringRelated.CD();
            // The one-minute window covers the time between the two calls and any coarseness in
            // the long code, so this checks the round trip rather than exact equality.
            Assert.True(Math.Abs((DateTime.Now - StringRelated.DC(code)).TotalMinutes) < 1);
        }

        [Fact]
        public void SiteListsItsLocations()
        {
            using (TempDir d = new TempDir())
            {
                d.WriteXmlLocation("Office.loc", new double[] { 400 }, new double[] { 21 });
                d.WriteXmlLocation("Sub" + Path.DirectorySeparatorChar + "Lab.loc", new double[] { 500 }, new double[] { 22 });
                File.WriteAllText(d.File("readme.txt"), "x");
                StringCollection locs = Site.LocationList(d.Path + Path.DirectorySeparatorChar);
                // One location sits in a subfolder and the text file has another extension, so a
                // count of two shows LocationList descends into subfolders and keeps only .loc
                // files, returned as full paths.
                Assert.Equal(2, locs.Count);
                Assert.True(locs.Contains(d.File("Office.loc")));
            }
        }

        [Fact]
        public void EventsRoundTrip()
        {
            using (TempDir d = new TempDir())
            {
                string f = d.File("Office.evt");
                Events ev = new Events(f);
                DateTime t = new DateTime(2024, 1, 15, 10, 30, 0);
                // Column 0 takes the time and column 1 the text, the same order the reloaded table
                // is indexed by below.
                ev.Table.Rows.Add(t, "Door opened");
                Assert.True(ev.Save());
                Events back = new Events(f);
                Assert.Single(back.Table.Rows);
                Assert.Equal("Door opened", back.Table.Rows[0][1]);
                // The time is compared after ToString and Parse, so the check holds whether the
                // reloaded column is typed DateTime or string.
                Assert.Equal(t, DateTime.Parse(back.Table.Rows[0][0].ToString()));
            }
        }

        [Fact]
        public void StatisticsDecodeBuildsTable()
        {
            XmlDocument doc = new XmlDocument();
            // One channel whose AVERAGE, MAX and MAX timedate map to the Avg, Max and Max Time
            // columns asserted below; ready is true, so a table is built.
            doc.LoadXml("<reply><stats count=\"3\" ready=\"true\">" +
                "<channel parameter=\"CO2\" unit=\"ppm\" probeid=\"1\"><READING>410</READING><AVERAGE>405.5</AVERAGE>" +
                "<MIN timedate=\"2024-01-15 10:00:00\">400</MIN><MAX timedate=\"2024-01-15 10:02:00\">420</MAX></channel>" +
                "</stats></reply>");
            StatisticsDecode sd = new StatisticsDecode(doc.DocumentElement);
            Assert.Equal("", sd.ErrorMessage);
            DataRow r = sd.Table.Rows[0];
            Assert.Equal("CO2", r["Parameter"]);
            Assert.Equal(405.5, (double)r["Avg"]);
            Assert.Equal(420.0, (double)r["Max"]);
            Assert.Equal(new DateTime(2024, 1, 15, 10, 2, 0), (DateTime)r["Max Time"]);
        }

        [Fact]
        public void StatisticsDecodeWaitsForProbe()
        {
            XmlDocument doc = new XmlDocument();
            // With ready false, the decoder returns no table and sets a waiting message instead.
            doc.LoadXml("<reply><stats count=\"0\" ready=\"false\"/></reply>");
            StatisticsDecode sd = new StatisticsDecode(doc.DocumentElement);
            Assert.Null(sd.Table);
            Assert.Equal("Waiting for probe.", sd.ErrorMessage);
        }

        [Fact]
        public void CalibrationDecodeReadsProbes()
        {
            CalibrationDecode cd = new CalibrationDecode("<calibration><probe probeid=\"3\" probename=\"IAQ\" serialnum=\"0001\" factorycaldate=\"2023-05-01\">" +
                "<parameters><p sensornum=\"4\" lastcaldate=\"2023-05-01\" unitcode=\"4\" stabtime=\"60\" low=\"0\" high=\"5000\" gwserialnum=\"77\"/></parameters>" +
                "</probe></calibration>");
            // GetProbeByID matches the probeid attribute, 3 here. The parameter's high and
            // gwserialnum attributes come back as a double and a long.
            CalibrationProbeDecode p = cd.GetProbeByID(3);
            Assert.Equal("IAQ", p.probename);
            Assert.Equal(5000.0, p.Parameters[0].high);
            Assert.Equal(77L, p.Parameters[0].gwserial);
            // A probeid that is not a number leaves that probe out of Probes rather than failing
            // the decode.
            Assert.Empty(new CalibrationDecode("<calibration><probe probeid=\"x\"/></calibration>").Probes);
        }

        [Fact]
        public void SensorTipsUserCategoryKeepsItsName()
        {
            using (TempDir d = new TempDir())
            {
                File.WriteAllText(d.File("sensortips.xml"), "<Categories><Category>Health</Category></Categories>");
                SensorTipsV2 tips = new SensorTipsV2(d.Path + Path.DirectorySeparatorChar);
                // The ampersand must survive being written to and read back from sensortips.xml,
                // and the new category is appended after Health.
                Assert.True(tips.AddCategory("Heating & Cooling"));
                Assert.Equal(new[] { "Health", "Heating & Cooling" }, tips.GetCategories());
                Assert.True(tips.DeleteCategory("Heating & Cooling"));
                Assert.Equal(new[] { "Health" }, tips.GetCategories());
            }
        }

        [Fact]
        public void NotesAttachesAndListsNotes()
        {
            using (TempDir d = new TempDir())
            {
                string loc = d.WriteXmlLocation("Office.loc", new double[] { 400, 410, 420 }, new double[] { 21, 21.5, 22 });
                // The note holds a CRLF break, which GetNoteAsString with true turns into a single
                // space below.
                File.WriteAllText(d.File("memo.txt"), "Window open\r\nall day");
                File.WriteAllText(d.File("door.jpg"), "jpeg");
                Notes n = new Notes(loc);
                Assert.False(n.HasType(Notes.NoteType.Text));
                // The note is attached as NoteType.TEXT but looked up as NoteType.Text, and the
                // Contains check on notes expects it under Text.
                Assert.True(n.AttachNote(Notes.NoteType.TEXT, d.File("memo.txt")));
                Assert.True(n.AttachPhoto(d.File("door.jpg")));
                NoteTagData[] notes = n.GetAllNotesAndFileNames();
                Assert.Contains(notes, o => o.Type == Notes.NoteType.Text);
                // Attached photos are renamed after the location, so door.jpg becomes
                // Office_photo1.jpg as the first photo of Office.loc.
                Assert.Contains(notes, o => o.Type == Notes.NoteType.Photos && o.NotePath.EndsWith("Office_photo1.jpg"));
                Assert.Equal("Window open all day", n.GetNoteAsString(Notes.NoteType.Text, true));
                Assert.True(n.IsFromLocation(n.Path(Notes.NoteType.Text)));
            }
        }

        [Fact]
        public void SecureXmlKeepsPlaintextWhenEncryptedCopyCannotBeWritten()
        {
            using (TempDir d = new TempDir())
            {
                File.WriteAllText(d.File("settings.xml"), "<settings><port>COM3</port></settings>");
                // A directory named settings.sxm blocks writing the encrypted copy. Decrypt must
                // still return the document and leave settings.xml in place.
                Directory.CreateDirectory(d.File("settings.sxm"));
                Assert.NotNull(SecureXML.Decrypt(d.File("settings.xml")));
                Assert.True(File.Exists(d.File("settings.xml")));
            }
        }

        [Fact]
        public void ServicePasswordIsTakenFromItsSetting()
        {
            WolfRegistry ui = new WolfRegistry("UI");
            // Before the setting exists, the built-in default is accepted.
            Assert.True(WolfPassword.CheckServicePassword("0465"));
            ui.WriteEncryptedRegistryItem("ServicePassword", "8642");
            try
            {
                Assert.True(WolfPassword.CheckServicePassword("8642"));
                Assert.False(WolfPassword.CheckServicePassword("0465"));
            }
            finally
            {
                // The entry is deleted in finally, so later tests see the default again even if an
                // assertion fails.
                ui.DeleteEntry("ServicePassword");
            }
        }

        [Fact]
        public void NotesOfLocationInMissingFolderAreNone()
        {
            using (TempDir d = new TempDir())
            {
                // The path points into a folder that was never created, and GetAllNotes must
                // return nothing rather than throw.
                Notes n = new Notes(Path.Combine(d.File("gone"), "Office.loc"));
                Assert.Empty(n.GetAllNotes());
            }
        }

        /// <summary>
        /// Builds four CO2 readings one minute apart from 10:00, with an N0 format under Format_CO2
        /// in ExtendedProperties. The last value is negative and far from the others.
        /// </summary>
        static DataTable Readings()
        {
            DataTable t = new DataTable("Office");
            t.Columns.Add("Date Time", typeof(DateTime));
            t.Columns.Add("CO2", typeof(double));
            t.ExtendedProperties.Add("Format_CO2", "N0");
            DateTime s = new DateTime(2024, 1, 15, 10, 0, 0);
            double[] v = { 400, 430, 420, -666666.66 };
            for (int i = 0; i < v.Length; i++) t.Rows.Add(s.AddMinutes(i), v[i]);
            return t;
        }

        [Fact]
        public void TableStatisticsSkipsMissingReadings()
        {
            DataTable st = DataRelated.TableStatistics(Readings());
            Assert.NotNull(st);
            double min, max, avg;
            // Column 1 is CO2, and the fourth value is left out: min stays 400, and avg is (400 +
            // 430 + 420) / 3 = 416.67, checked to two decimal places.
            Assert.True(DataRelated.TableMinMax(Readings(), 1, out min, out max, out avg));
            Assert.Equal(400, min);
            Assert.Equal(430, max);
            Assert.Equal(416.67, avg, 2);
        }

        [Fact]
        public void ExportsTableToCsv()
        {
            using (TempDir d = new TempDir())
            {
                string f = d.File("office.csv");
                DataRelated.ExportToCSV(Readings(), f);
                string[] lines = File.ReadAllLines(f);
                Assert.Contains("CO2", lines[0]);
                Assert.Contains("430", lines[2]);
            }
        }

        [Fact]
        public void BleSimulationYieldsProbeJson()
        {
            DSII_BLEManager m = new DSII_BLEManager();
            // The JSON is read straight after StartSimulation with no wait, so simulated probe
            // data must be available once the call returns.
            m.StartSimulation();
            string json = m.GetThreadSafeJSON();
            Assert.Contains("\"serialNumber\":\"09-1901\"", json);
            Assert.Contains("TEMP", json);
        }
    }
}
