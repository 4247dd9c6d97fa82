using System;
using System.Collections;
using System.IO;
using System.Windows.Forms;
using com.PrineRex.DocumentInterface;
using com.PrineRex.Reports;
using com.PrineRex.Utilities;
using Xunit;

namespace Reports.Tests
{
    public class ReportTests
    {
        private static readonly double[] Co2 = { 412, 455, 498, 530, 610, 587, 540 };
        private static readonly double[] Temp = { 21.5, 21.7, 22.0, 22.4, 22.9, 23.1, 23.3 };

        private static ReportFile Template(ErrorLogger logger)
        {
            ReportFile rf = new ReportFile(logger);
            rf.Description = "Survey";
            rf.Add(new Report_Text("Readings were taken for <<CLIENTNAME>>.", "Introduction", FontType.Heading2, FontType.Normal, Report_Text_Storage.LinkTypes.Static));
            rf.Add(new Report_SiteTable("Site Summary", true, false, false, false));
            rf.Add(new Report_Locations(-1, false, true, false, false, true, false, false, false, false, false, false, Report_Locations_Storage.ChartType.XY));
            return rf;
        }

        /// <summary>Renders the elements into the document as Generator's worker does after its gates, and saves RTF.</summary>
        private static string Render(ReportFile rf, ErrorLogger logger)
        {
            OpenWordInterface doc = ReportTestData.DocumentBehindLicence(logger);
            doc.StartNewDocument(null);
            doc.Margins(rf.Setup.PageMargins, rf.Setup.Landscape);
            doc.AddPageBreaks = true;
            foreach (IReportElement element in rf.GetElements())
            {
                element.RenderTo(doc);
            }
            doc.Complete();
            Assert.True(doc.Save(rf.WordName, OutputType.Rtf));
            // The writer makes no PDF, and says so.
            string pdf = Path.ChangeExtension(rf.WordName, "pdf");
            Assert.False(doc.Save(pdf, OutputType.Pdf));
            Assert.False(File.Exists(pdf));
            doc.Close();
            return File.ReadAllText(rf.WordName);
        }

        [Fact]
        public void TemplateSavesAndLoadsBack()
        {
            using (ReportTestData d = new ReportTestData())
            {
                ErrorLogger logger = new ErrorLogger(false);
                ReportFile rf = Template(logger);
                string file = ReportFile.MakeGoodTemplateName(rf.Description);
                Assert.True(rf.Save(file));

                ReportFile back = new ReportFile(logger);
                Assert.True(back.Load(file));
                Assert.Equal("Survey", back.Description);
                Assert.Equal(rf.Names, back.Names);
                Report_Text_Storage text = (Report_Text_Storage)back.GetElement(0).Storage;
                Assert.Equal("Readings were taken for <<CLIENTNAME>>.", text.data);
                Assert.True(((Report_SiteTable_Storage)back.GetElement(1).Storage).textnotes);
                Assert.True(((Report_Locations_Storage)back.GetElement(2).Storage).statistics);
                Assert.Equal("Survey", ReportTemplateManager.GetTemplates()[0].desc);
            }
        }

        [Fact]
        public void GeneratorWithoutKeyStopsAtItsGate()
        {
            using (ReportTestData d = new ReportTestData())
            {
                d.Set("LIC:Key", "");
                d.Set("LIC:Serial", "");
                ReportFile rf = Template(new ErrorLogger(false));
                rf.WordName = d.File("Survey.rtf");
                Generator gen = new Generator(rf, new ErrorLogger(false), LicenseType.IAQ);
                gen.ShowDialog();
                Assert.False(gen.WasDocumentCreated);
                Assert.False(File.Exists(rf.WordName));
            }
        }

        [Fact]
        public void RenderedTemplateHoldsTheLocationData()
        {
            using (ReportTestData d = new ReportTestData())
            {
                d.WriteLocation("Site1\\Office.loc", Co2, Temp);
                ErrorLogger logger = new ErrorLogger(false);
                ReportFile rf = Template(logger);
                rf.DataPath = d.File("Site1") + "\\";
                rf.WordName = d.File("Survey.rtf");
                rf.TextSubstitutions.AddOld("CLIENTNAME", "Acme");
                rf.ReplaceSubstitutions();
                rf.FillSites();

                string rtf = Render(rf, logger);
                Assert.StartsWith("{\\rtf1", rtf);
                Assert.Contains("Readings were taken for Acme.", rtf);
                Assert.Contains("Location detail for Office", rtf);
                // the site summary averages CO2 over the site's location
                Assert.Contains("519", rtf);
                Assert.Contains("610", rtf);
                Assert.Contains("23.3", rtf);
            }
        }

        [Fact]
        public void QuickReportIsWrittenBehindTheDocumentLicence()
        {
            using (ReportTestData d = new ReportTestData())
            {
                string loc = d.WriteLocation("Site1\\Lab.loc", Co2, Temp);
                ErrorLogger logger = new ErrorLogger(false);

                // The writer's licence check refuses, so the quick report stops before writing.
                string name;
                Assert.False(Generator.GenerateOneSheet(loc, logger, out name));
                Assert.False(File.Exists(name));

                // Behind it, the same steps GenerateOneSheet takes.
                OpenWordInterface doc = ReportTestData.DocumentBehindLicence(logger);
                doc.StartNewDocument(null);
                Report_OnePage one = new Report_OnePage();
                one.Storage.DataPath = loc;
                one.Storage.HeadLine = "";
                one.RenderTo(doc);
                doc.Complete();
                Assert.True(doc.Save(name, OutputType.Rtf));
                doc.Close();

                Assert.EndsWith("Lab Quick Report.rtf", name);
                string rtf = File.ReadAllText(name);
                Assert.Contains("Location detail for Lab", rtf);
                Assert.Contains("Trend Log Statistics", rtf);
            }
        }

        [Fact]
        public void SubstitutionsAreScannedAndReplaced()
        {
            using (ReportTestData d = new ReportTestData())
            {
                ReportFile rf = Template(new ErrorLogger(false));
                rf.Add(new Report_Cover());
                rf.ScanSubstitutions();
                string[] found = rf.TextSubstitutions.GetList();
                Assert.Contains("CLIENTNAME", found);
                Assert.Contains("REPORTTITLE", found);

                rf.TextSubstitutions.AddOld("CLIENTNAME", "Acme");
                rf.TextSubstitutions.AddOld("REPORTTITLE", "Indoor Air Survey");
                rf.ReplaceSubstitutions();
                Assert.Equal("Readings were taken for Acme.", ((Report_Text)rf.GetElement(0)).TextData);
                Assert.Equal("Indoor Air Survey", ((Report_Cover_Storage)rf.FindType(typeof(Report_Cover)).Storage).title);
                // A variable with no value is marked in the text.
                Assert.Equal("ERROR", ((Report_Cover_Storage)rf.FindType(typeof(Report_Cover)).Storage).covertext);
            }
        }

        [Fact]
        public void TextBlockCategoryIsCreatedAndReadBack()
        {
            using (ReportTestData d = new ReportTestData())
            {
                Assert.True(TextManager.CreateCategory("Findings"));
                TextManager.CreateTextFile("Findings", "Ventilation", RTFConverter.StringToRTF("Ventilation was adequate."));
                Assert.Contains("Findings", TextManager.GetCategories(false));
                Assert.Contains("Ventilation", TextManager.GetTextInCategory("Findings", false));
                Assert.Contains("Ventilation was adequate.", TextManager.GetTextData("Findings", "Ventilation"));
            }
        }

        [Fact]
        public void CustomizationsAreBackedUpAndRestored()
        {
            using (ReportTestData d = new ReportTestData())
            {
                // The program keeps this folder as a backslash path (Documents\PrineRex\Advanced Report Generator\).
                d.Set("Directory", d.Path + "\\ARG\\");
                Directory.CreateDirectory(d.File("ARG/Text/Findings"));
                File.WriteAllText(d.File("ARG/Text/Findings/Ventilation.rtf"), "adequate");
                string recovery = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\ARG_AutoBackup.arx";
                bool hadrecovery = File.Exists(recovery);
                ErrorLogger logger = new ErrorLogger(false);
                string arx = d.File("custom.arx");

                using (new DialogAnswerer(arx))
                {
                    BackupARG.DoBackup(logger);
                }
                Assert.True(File.Exists(arx));

                File.WriteAllText(d.File("ARG/Text/Findings/Ventilation.rtf"), "changed");
                using (new DialogAnswerer(arx))
                {
                    BackupARG.DoRestore(logger);
                }
                Assert.Equal("adequate", File.ReadAllText(d.File("ARG/Text/Findings/Ventilation.rtf")));
                if (!hadrecovery)
                {
                    File.Delete(recovery);
                }
            }
        }

        [Fact]
        public void UpgradeKeepsLegacyTextItCannotRead()
        {
            using (ReportTestData d = new ReportTestData())
            {
                Assert.True(TextManager.CreateCategory("Findings"));
                string legacy = d.File("Text/Findings/Old.txe");
                File.WriteAllText(legacy, "not an encrypted text block");
                UpgradeToRTF.ConvertText();
                Assert.True(File.Exists(legacy));
                Assert.False(File.Exists(d.File("Text/Findings/Old.rtf")));
            }
        }
    }
}
