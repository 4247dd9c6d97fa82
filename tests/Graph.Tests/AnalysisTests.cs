/*
 * Drives the air-change experiments end to end. Readings builds a synthetic CO2 table. RunWizard
 * pushes an experiment through the wizard by clicking Next from an Idle handler. Get reads a
 * numeric result and fails the test if any messages were collected. The tests then check the
 * computed rates, the CSV and RTF result writers, the merging of a data form into its template,
 * and the column totals of a scored form.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using Xunit;
using com.PrineRex.Analysis;
using Shared.Tests;

namespace Graph.Tests
{
    /// <summary>The VentCal experiments through the wizard, their result files, and the data forms.</summary>
    public class AnalysisTests
    {
        /// <summary>CO2 readings every 5 minutes for 3 hours from f(hours).</summary>
        static DataTable Readings(Func<double, double> f)
        {
            DataTable t = new DataTable("Office");
            t.Columns.Add("Date Time", typeof(DateTime));
            t.Columns.Add("CO2", typeof(double));
            DateTime s = new DateTime(2024, 1, 15, 18, 0, 0);
            // There are 37 rows (i from 0 to 36), so the readings span 0 to 3 hours in twelfths of
            // an hour, and f is given hours: i = 6 gives f(0.5), 30 minutes after the first
            // reading.
            for (int i = 0; i <= 36; i++) t.Rows.Add(s.AddMinutes(5 * i), f(i / 12.0));
            return t;
        }

        /// <summary>Runs one experiment through the wizard, pressing Next on its page with the entries it offers.</summary>
        static ExperimentData RunWizard(IExperiment experiment)
        {
            ExperimentData data = new ExperimentData();
            // h is declared before its lambda so the handler can detach itself. It fires when the
            // message loop goes idle, does nothing until a visible wizard page exists, and then
            // clicks Next once.
            EventHandler h = null;
            h = delegate
            {
                Form page = Application.OpenForms.OfType<GenericExperimentWizard>().FirstOrDefault(x => x.Visible);
                if (page == null) return;
                Application.Idle -= h;
                ((Button)page.Controls.Find("buttonNext", true)[0]).PerformClick();
            };
            Application.Idle += h;
            // The Idle handler is attached before Run, because the Next click has to happen while
            // Run is showing the page. Results windows left open afterwards are closed so they do
            // not carry into the next test.
            Assert.True(new GenericWizard(new ArrayList { experiment }, data).Run());
            foreach (Form f in Application.OpenForms.OfType<ExperimentResults>().ToArray()) f.Close();
            return data;
        }

        static double Get(ExpDataStore store, string key)
        {
            StringCollection sc = new StringCollection();
            // GetDouble reports problems by adding them to sc through the ref parameter, so a
            // non-empty collection after the call fails the test.
            double v = store.GetDouble(key, ref sc);
            Assert.Empty(sc);
            return v;
        }

        [Fact]
        public void TracerDecayGivesTheAirChangeRate()
        {
            VentCal_TD td = new VentCal_TD();
            // CO2 decays from 1575 ppm toward the 375 ppm outdoor level, with an excess of
            // 1200·e^(-0.8h). The computed rate must therefore be 0.8 air changes per hour, to
            // three decimals.
            td.LocationData = Readings(h => 375 + 1200 * Math.Exp(-0.8 * h));
            ExperimentData data = RunWizard(td);
            Assert.Equal(0.8, Get(data.ResultsSummary, "Air Changes per Hour"), 3);
        }

        [Fact]
        public void TracerDecayRefusesRisingCO2()
        {
            VentCal_TD td = new VentCal_TD();
            // CO2 rises 100 ppm an hour, from 500 to 800, so there is no decay to fit. The wizard
            // is bypassed: settings are passed straight in as XML, and Data is set before
            // validation and processing run.
            td.LocationData = Readings(h => 500 + 100 * h);
            td.Data = new ExperimentData();
            // Validation returns no errors for English units and a 375 ppm outdoor value, so the
            // single message Process returns comes from the rising data.
            Assert.Empty(td.ValidateAndExtractUserInput("<experimentsettings><data name=\"units\" type=\"string\" unit=\"\">English</data><data name=\"outdoor_co2\" type=\"double\" unit=\"ppm\">375</data></experimentsettings>"));
            Assert.Single(td.Process());
        }

        [Fact]
        public void EquilibriumFillsTheBandTheTrendGraphDraws()
        {
            VentCal_EQ eq = new VentCal_EQ();
            // For the first hour CO2 climbs linearly from 400 to 900; after that it oscillates ±10
            // around 900. Equilibrium should therefore start one hour or more after the first
            // reading, the median should fall between 890 and 910, and the drift should lie
            // between 1 and 50.
            eq.LocationData = Readings(h => h < 1 ? 400 + 500 * h : 900 + 10 * Math.Sin(h * 7));
            ExperimentData data = RunWizard(eq);
            StringCollection sc = new StringCollection();
            DateTime start = DateTime.Parse(data.ResultsDetail.GetString("Equilibrium Start", ref sc));
            Assert.True(start >= new DateTime(2024, 1, 15, 19, 0, 0));
            double median = Get(data.ResultsDetail, "Median CO2");
            Assert.InRange(median, 890, 910);
            Assert.InRange(Get(data.ResultsDetail, "Equilibrium CO2 Drift +/-"), 1, 50);
            // Outdoor air per person must equal 10600 divided by the median's excess over 375 ppm;
            // for example, a median of 905 gives 10600 / 530 = 20.
            Assert.Equal(10600 / (median - 375), Get(data.ResultsSummary, "Outdoor Air per Person"), 6);
        }

        [Fact]
        public void ResultsAreWrittenAsCsvAndRtf()
        {
            using (TempDir d = new TempDir())
            {
                VentCal_TD td = new VentCal_TD();
                // A decay rate of 0.5 per hour means the summary line in the CSV must show the
                // quoted name, 0.50 with two decimals, and the quoted ACH unit.
                td.LocationData = Readings(h => 375 + 1200 * Math.Exp(-0.5 * h));
                ExperimentData data = RunWizard(td);
                Assert.True(data.WriteResultCSV(d.File("r.csv")));
                Assert.Contains(File.ReadAllLines(d.File("r.csv")), l => l.StartsWith("\"Air Changes per Hour\",0.50,\"ACH\""));
                Assert.True(data.WriteResultRTF(d.File("r.rtf")));
                string rtf = File.ReadAllText(d.File("r.rtf"));
                Assert.StartsWith("{\\rtf", rtf);
                Assert.Contains("Air Changes per Hour", rtf);
            }
        }

        [Fact]
        public void DataFormIsMergedIntoItsTemplate()
        {
            using (TempDir d = new TempDir())
            {
                File.WriteAllText(d.File("f.xml"), "<form><item name=\"Inspector\" type=\"string\">Ann</item><item name=\"Mould\" type=\"checkbox\">TRUE</item></form>");
                // Placeholders are ##(name)## and match regardless of case (inspector finds
                // Inspector). A TRUE checkbox is written as X, and an unknown name such as Other
                // is left as it stands. Trailing whitespace is trimmed before the comparison.
                File.WriteAllText(d.File("t.html"), "<p>##(inspector)##</p><p>##(Mould)##</p><p>##(Other)##</p>");
                Assert.Equal("<p>Ann</p><p>X</p><p>##(Other)##</p>", DataForms.MergeDataForm(d.File("f.xml"), d.File("t.html")).TrimEnd());
            }
        }

        [Fact]
        public void NioshColumnTotalsTellOfAMissingScore()
        {
            XmlDocument doc = new XmlDocument();
            // Walls are marked present but their damage score is empty, so both the total and the
            // average come back as the text error rather than numbers.
            doc.LoadXml("<form><item name=\"Ceiling Present\" type=\"checkbox\">TRUE</item><item name=\"Ceiling Damage or Stains\" type=\"double\">2</item>" +
                "<item name=\"Walls Present\" type=\"checkbox\">TRUE</item><item name=\"Walls Damage or Stains\" type=\"double\"></item></form>");
            string avg, total;
            DataForms.NIOSH_ColTotals(doc, "Damage or Stains", out avg, out total);
            Assert.Equal("error", total);
            Assert.Equal("error", avg);
        }
    }
}
