/*
 * Tests for reading location logs in XML .loc, JSON header plus CSV, .lxx and password-protected
 * .lcz form, and for the site, composite and export tools built on them. Most tests write a log
 * with TempDir.WriteXmlLocation, whose readings fall one minute apart from 2024-01-15 10:00 unless
 * another start is passed. They then read the log back through Location or hand its path to a
 * higher-level class. The zip test keeps a crypto password in the registry and resets it in
 * finally, because the setting outlives the test.
 */
using System;
using System.Data;
using System.IO;
using com.PrineRex.FileLocation;
using com.PrineRex.Shared.Location;
using com.PrineRex.Utilities;
using Xunit;

namespace Shared.Tests
{
    public class LocationTests
    {
        static readonly double[] Co2 = { 400, 410, 420 };
        static readonly double[] Temp = { 21, 21.5, 22 };

        [Fact]
        public void ReadsXmlLog()
        {
            using (TempDir d = new TempDir())
            {
                string loc = d.WriteXmlLocation("Office.loc", Co2, Temp);
                Location l = new Location();
                // PeekNumRows is called on a fresh Location before Read and already reports all
                // three rows.
                Assert.Equal(3, l.PeekNumRows(loc));
                Assert.True(l.Read(loc));
                // Each column carries a bracketed suffix, and NormalizedSensor holds one code per
                // column in the same order: 4 for CO2 and 0 for temperature.
                Assert.Equal(new[] { "CO2 (1)", "Temp (1)" }, l.ColumnNames);
                Assert.Equal(new[] { 4, 0 }, l.NormalizedSensor);
                DataTable t = l.SafeReadSingleDataTable(loc);
                Assert.Equal(410.0, (double)t.Rows[1]["CO2 (1)"]);
                // Rows are one minute apart from 10:00, so row 2 falls at 10:02.
                Assert.Equal(new DateTime(2024, 1, 15, 10, 2, 0), (DateTime)t.Rows[2][0]);
                Assert.Equal(new DateTime(2024, 1, 15, 10, 0, 0), l.StartTime);
            }
        }

        [Fact]
        public void ReadsJsonHeaderWithCsvAndItsSets()
        {
            using (TempDir d = new TempDir())
            {
                string col = "{\"serialNumber\":\"09-1901\",\"code\":4,\"sensor\":\"CO2\",\"unit\":\"ppm\",\"unitCode\":4,\"id\":\"2\"}";
                File.WriteAllText(d.File("Lab.ljh"), "{\"version\":1.0,\"generator\":\"DSII\",\"sets\":[" +
                    "{\"setID\":1,\"columns\":[" + col + "],\"devices\":[]},{\"setID\":2,\"columns\":[" + col + "],\"devices\":[]}]}");
                // Each CSV line begins with its set ID: set 1 has one row and set 2 has two, the
                // last holding N/A instead of a number.
                File.WriteAllText(d.File("Lab.lcv"), "1,2024-01-15T10:00:00,400\r\n2,2024-01-15T11:00:00,500\r\n2,2024-01-15T11:01:00,N/A\r\n");
                Location l = new Location();
                LocationDataSet set = l.ReadDataTable(d.File("Lab.ljh"));
                Assert.Equal(2, set.NumSets);
                DataTable big = l.SafeReadSingleDataTable(d.File("Lab.ljh"));
                // The single table holds set 2's rows, not set 1's: two rows, the first being 500
                // at 11:00.
                Assert.Equal(2, big.Rows.Count);
                Assert.Equal(500.0, (double)big.Rows[0]["CO2 ppm"]);
                // PeekNumRows counts every CSV line across both sets, the N/A line included,
                // giving 3.
                Assert.Equal(3, l.PeekNumRows(d.File("Lab.ljh")));
                string probe; long serial;
                Assert.True(Location.LookUpProbeSerialNum(big, "CO2 ppm", out probe, out serial));
                // The column is named from sensor and unit as CO2 ppm. Its serial 09-1901 comes
                // back as 91901, and its id comes back as probe 2.
                Assert.Equal(91901L, serial);
                Assert.Equal("2", probe);
            }
        }

        [Fact]
        public void ReadsDataArchive()
        {
            using (TempDir d = new TempDir())
            {
                DataTable t = new Location().SafeReadSingleDataTable(d.WriteXmlLocation("Office.loc", Co2, Temp));
                LocationSet ls = new LocationSet();
                ls.Data = t;
                // Saving as .lxx and reading back must keep all rows and store each column's
                // sensor code, 4 for CO2, as a string in ExtendedProperties.
                Assert.True(ls.Save(d.File("Office.lxx")));
                DataTable back = new Location().SafeReadSingleDataTable(d.File("Office.lxx"));
                Assert.Equal(3, back.Rows.Count);
                Assert.Equal(420.0, (double)back.Rows[2]["CO2 (1)"]);
                Assert.Equal("4", back.ExtendedProperties["Sensor_CO2 (1)"]);
            }
        }

        [Fact]
        public void UnreadableFileIsReportedAsError()
        {
            using (TempDir d = new TempDir())
            {
                File.WriteAllText(d.File("Bad.loc"), "not a log");
                Location l = new Location();
                // A file that is not a log gives null from the safe read with Error set, and Read
                // then reports false.
                Assert.Null(l.SafeReadSingleDataTable(d.File("Bad.loc")));
                Assert.True(l.Error);
                Assert.False(l.Read(d.File("Bad.loc")));
            }
        }

        [Fact]
        public void ArchiveRepacksAndUnpacksWithItsPassword()
        {
            using (TempDir d = new TempDir())
            {
                try
                {
                    string work = Path.Combine(d.Path, "work");
                    new TempDirWriter(work).Loc("Office.loc", Co2, Temp);
                    string lcz = d.File("Office.lcz");
                    // The password is stored before Repack, and UnPack later uses whatever is
                    // stored at that point, as the wrong-password step below shows.
                    ZipLocManager.SetCryptoPasswordinRegistry("s3cret");
                    ZipRefreshManager rm = new ZipRefreshManager(lcz, Path.Combine(work, "Office.loc"), work);
                    Assert.True(rm.Repack());
                    Assert.Equal(lcz, rm.ZipPath);

                    string temp, inner; bool pwerr;
                    Assert.True(new ZipLocManager(lcz).UnPack(out temp, out inner, out pwerr));
                    Assert.False(pwerr);
                    Assert.Equal(3, new Location().SafeReadSingleDataTable(inner).Rows.Count);
                    // The archive reads both through the unpacked inner file and directly by its
                    // .lcz path.
                    Assert.Equal(3, new Location().SafeReadSingleDataTable(lcz).Rows.Count);

                    ZipLocManager.SetCryptoPasswordinRegistry("wrong");
                    // Changing the stored password makes UnPack fail with pwerr set, and a direct
                    // read returns null with ZipPasswordError set.
                    Assert.False(new ZipLocManager(lcz).UnPack(out temp, out inner, out pwerr));
                    Assert.True(pwerr);
                    Location l = new Location();
                    Assert.Null(l.SafeReadSingleDataTable(lcz));
                    Assert.True(l.ZipPasswordError);
                }
                finally
                {
                    // Resetting the password and calling CleanUp in finally keeps this state from
                    // reaching later tests even when an assertion fails.
                    ZipLocManager.SetCryptoPasswordinRegistry("");
                    ZipLocManager.CleanUp();
                }
            }
        }

        [Fact]
        public void SiteTableHasARowPerLocation()
        {
            using (TempDir d = new TempDir())
            {
                d.WriteXmlLocation("Office.loc", Co2, Temp);
                d.WriteXmlLocation("Lab.loc", new double[] { 600, 700 }, new double[] { 19, 20 });
                // Office and Lab each give one row, and Lab's CO2 (1) cell is the mean of 600 and
                // 700, which is 650.
                DataTable st = new Site(d.Path, "Site").CreateTable(-1, new[] { "Notes" });
                Assert.Equal(2, st.Rows.Count);
                Assert.Contains("CO2 (1)", ColumnNames(st));
                // The filter uses = rather than LIKE, so the asterisk is matched literally; this
                // table's Location cell is expected to read Lab*, unlike the plain Lab in the
                // recursive table.
                DataRow lab = st.Select("Location = 'Lab*'")[0];
                Assert.Equal(650.0, (double)lab["CO2 (1)"]);
            }
        }

        [Fact]
        public void RecursiveSiteTableCarriesTextNotes()
        {
            using (TempDir d = new TempDir())
            {
                string a = d.WriteXmlLocation("Office.loc", Co2, Temp);
                string b = d.WriteXmlLocation("Sub" + Path.DirectorySeparatorChar + "Lab.loc", new double[] { 600 }, new double[] { 19 });
                // The note is written straight to the text path Notes gives for Lab.loc, and the
                // recursive table copies its contents into the Text Note column.
                File.WriteAllText(new Notes(b).Path(Notes.NoteType.Text), "Fume hood on");
                DataTable st = new Site(d.Path, "Site").CreateRecursiveSiteTable(new[] { a, b }, d.Path, "Site", true);
                Assert.Equal(2, st.Rows.Count);
                DataRow lab = st.Select("Location = 'Lab'")[0];
                Assert.Equal("Fume hood on", lab["Text Note"]);
                Assert.Equal(600.0, (double)lab["CO2 (1)"]);
            }
        }

        static string[] ColumnNames(DataTable t)
        {
            string[] n = new string[t.Columns.Count];
            for (int i = 0; i < n.Length; i++) n[i] = t.Columns[i].ColumnName;
            return n;
        }

        [Fact]
        public void CompositeMergesTwoLocationsOnTimeOfDay()
        {
            using (TempDir d = new TempDir())
            {
                string a = d.WriteXmlLocation("Office.loc", Co2, Temp);
                // Lab starts a day later at 10:01 with four readings. Merging on time of day
                // leaves only 10:01 and 10:02 in both logs, so there are two rows, the first with
                // Office 410 and Lab 500.
                string b = d.WriteXmlLocation("Lab.loc", new double[] { 500, 510, 520, 530 }, new double[] { 19, 19, 19, 19 }, "2024-01-16 10:01:00");
                string msg;
                DataTable c = new Composite(new ErrorLogger(false)).MergeFiles_V2(new[] { a, b }, "CO2 (1)", "Comparison", TimeSpan.FromMinutes(1), 30, out msg);
                Assert.Equal("", msg);
                Assert.Equal(2, c.Rows.Count);
                Assert.Equal(410.0, (double)c.Rows[0]["CO2 (1) [Office]"]);
                Assert.Equal(500.0, (double)c.Rows[0]["CO2 (1) [Lab]"]);
            }
        }

        [Fact]
        public void ExportsLocationToCsvWithItsEvents()
        {
            using (TempDir d = new TempDir())
            {
                string loc = d.WriteXmlLocation("Office.loc", Co2, Temp);
                // The events file goes to the path Notes gives for Event, next to the location, so
                // the export finds it.
                Events ev = new Events(new Notes(loc).Path(Notes.NoteType.Event));
                ev.Table.Rows.Add(new DateTime(2024, 1, 15, 10, 1, 0), "Door opened");
                Assert.True(ev.Save());
                Directory.CreateDirectory(d.File("out"));
                string dest = Path.Combine(d.File("out"), "Office");
                bool skipped;
                ExportLocationData x = new ExportLocationData(new WolfErrorLog(WolfErrorLog.LogMessageLevel.ErrorsOnly, d.File("log.txt"), "test"));
                Assert.True(x.ExportLocationCSVandHumanReadableNotes(loc, dest, false, out skipped));
                Assert.False(skipped);
                string[] csv = File.ReadAllLines(dest + ".csv");
                Assert.Contains("CO2 (1)", csv[0]);
                // A header plus three readings gives four CSV lines, and the events are written to
                // a separate _Events.txt beside it.
                Assert.Equal(4, csv.Length);
                Assert.Contains("Door opened", File.ReadAllText(dest + "_Events.txt"));
            }
        }

        /// <summary>Writes location files into a given folder.</summary>
        class TempDirWriter
        {
            readonly TempDir _d;
            /// <summary>
            /// The target folder is created first so the File.Copy in Loc has somewhere to write.
            /// </summary>
            public TempDirWriter(string path) { Directory.CreateDirectory(path); _d = new TempDir(); _folder = path; }
            readonly string _folder;
            /// <summary>
            /// Writes the log in the scratch TempDir, copies it into the folder under the same
            /// name, then disposes the scratch TempDir, so each writer serves one Loc call.
            /// </summary>
            public void Loc(string name, double[] a, double[] b)
            {
                File.Copy(_d.WriteXmlLocation(name, a, b), Path.Combine(_folder, name));
                _d.Dispose();
            }
        }
    }
}
