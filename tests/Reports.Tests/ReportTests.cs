/*
 * Tests the report generator's parts without its licence-gated worker. Templates are built from
 * element objects, then saved and loaded, or rendered through the writer from
 * DocumentBehindLicence, with the saved RTF searched as text. Each test runs inside a
 * ReportTestData, which points registry folders into a temp folder and puts the settings back on
 * Dispose. Editor windows, a wizard step and the guided questionnaire are driven with Answer,
 * which hands open forms to a callback while a modal call pumps messages, and with Find and Click,
 * which locate controls by type or button text.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using com.PrineRex.DocumentInterface;
using com.PrineRex.Reports;
using com.PrineRex.Utilities;
using Xunit;

namespace Reports.Tests
{
    public class ReportTests
    {
        /// <summary>
        /// Seven one-minute readings. CO2 sums to 3632, so its mean is 518.86, shown as 519, and it
        /// peaks at 610; temperature tops out at 23.3. These are the figures the render test looks
        /// for.
        /// </summary>
        private static readonly double[] Co2 = { 412, 455, 498, 530, 610, 587, 540 };
        private static readonly double[] Temp = { 21.5, 21.7, 22.0, 22.4, 22.9, 23.1, 23.3 };

        private static ReportFile Template(ErrorLogger logger)
        {
            // Three elements in a fixed order (text, site table, location detail); the load test
            // reads them back by index 0 to 2.
            ReportFile rf = new ReportFile(logger);
            rf.Description = "Survey";
            // The <<CLIENTNAME>> tag is the one ReplaceSubstitutions fills in the render test.
            rf.Add(new Report_Text("Readings were taken for <<CLIENTNAME>>.", "Introduction", FontType.Heading2, FontType.Normal, Report_Text_Storage.LinkTypes.Static));
            rf.Add(new Report_SiteTable("Site Summary", true, false, false, false));
            // TemplateSavesAndLoadsBack expects this element's statistics flag to read back true
            // after a save and load.
            rf.Add(new Report_Locations(-1, false, true, false, false, true, false, false, false, false, false, false, Report_Locations_Storage.ChartType.XY));
            return rf;
        }

        /// <summary>Renders the elements into the document as Generator's worker does after its gates, and saves RTF.</summary>
        private static string Render(ReportFile rf, ErrorLogger logger)
        {
            OpenWordInterface doc = ReportTestData.DocumentBehindLicence(logger);
            doc.StartNewDocument(null);
            // Margins and orientation come from the template's page setup.
            doc.Margins(rf.Setup.PageMargins, rf.Setup.Landscape);
            doc.AddPageBreaks = true;
            foreach (IReportElement element in rf.GetElements())
            {
                element.RenderTo(doc);
            }
            // Complete must come before Save; the RTF saved to WordName is then read back as plain
            // text for the asserts.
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
                // The file name is made from the description, and Load below reads that same file.
                string file = ReportFile.MakeGoodTemplateName(rf.Description);
                Assert.True(rf.Save(file));

                ReportFile back = new ReportFile(logger);
                Assert.True(back.Load(file));
                Assert.Equal("Survey", back.Description);
                // Equal names in equal order show the element list survived the round trip.
                Assert.Equal(rf.Names, back.Names);
                Report_Text_Storage text = (Report_Text_Storage)back.GetElement(0).Storage;
                Assert.Equal("Readings were taken for <<CLIENTNAME>>.", text.data);
                Assert.True(((Report_SiteTable_Storage)back.GetElement(1).Storage).textnotes);
                Assert.True(((Report_Locations_Storage)back.GetElement(2).Storage).statistics);
                // The template manager lists the template just saved in the temp Templates folder.
                Assert.Equal("Survey", ReportTemplateManager.GetTemplates()[0].desc);
            }
        }

        [Fact]
        public void GeneratorWithoutKeyStopsAtItsGate()
        {
            using (ReportTestData d = new ReportTestData())
            {
                // Blank key and serial; ReportTestData puts the old values back on Dispose.
                d.Set("LIC:Key", "");
                d.Set("LIC:Serial", "");
                ReportFile rf = Template(new ErrorLogger(false));
                rf.WordName = d.File("Survey.rtf");
                Generator gen = new Generator(rf, new ErrorLogger(false), LicenseType.IAQ);
                // The dialog is expected to stop at its licence gate, so neither a document nor
                // the RTF file is made.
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
                // The trailing backslash matches how ReportTestData writes its folder settings.
                rf.DataPath = d.File("Site1") + "\\";
                rf.WordName = d.File("Survey.rtf");
                // The value goes in before ReplaceSubstitutions, which puts it in place of
                // <<CLIENTNAME>> ahead of FillSites.
                rf.TextSubstitutions.AddOld("CLIENTNAME", "Acme");
                rf.ReplaceSubstitutions();
                // FillSites reads the locations under DataPath; here that is only Office.
                rf.FillSites();

                string rtf = Render(rf, logger);
                Assert.StartsWith("{\\rtf1", rtf);
                Assert.Contains("Readings were taken for Acme.", rtf);
                Assert.Contains("Location detail for Office", rtf);
                // the site summary averages CO2 over the site's location
                Assert.Contains("519", rtf);
                // 610 is the largest CO2 reading and 23.3 the largest temperature.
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
                // Even when it fails, the out parameter gets the output path, which the manual
                // Save below reuses.
                Assert.False(Generator.GenerateOneSheet(loc, logger, out name));
                Assert.False(File.Exists(name));

                // Behind it, the same steps GenerateOneSheet takes.
                OpenWordInterface doc = ReportTestData.DocumentBehindLicence(logger);
                doc.StartNewDocument(null);
                Report_OnePage one = new Report_OnePage();
                // The one-page element is pointed at a single location file, not a folder.
                one.Storage.DataPath = loc;
                one.Storage.HeadLine = "";
                one.RenderTo(doc);
                doc.Complete();
                Assert.True(doc.Save(name, OutputType.Rtf));
                doc.Close();

                // The quick report takes the location's file name plus " Quick Report.rtf".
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
                // The cover follows the template's three elements, so the text added next sits at
                // index 4.
                rf.Add(new Report_Cover());
                rf.Add(new Report_Text("air handler <<CLIENTNAME>>-<<REPORTTITLE>>", "Units", FontType.Heading2, FontType.Normal, Report_Text_Storage.LinkTypes.Static));
                // Scanning gathers every <<...>> tag from the elements, the cover's included.
                rf.ScanSubstitutions();
                string[] found = rf.TextSubstitutions.GetList();
                Assert.Contains("CLIENTNAME", found);
                Assert.Contains("REPORTTITLE", found);

                rf.TextSubstitutions.AddOld("CLIENTNAME", "Acme");
                rf.TextSubstitutions.AddOld("REPORTTITLE", "Indoor Air Survey");
                rf.ReplaceSubstitutions();
                Assert.Equal("Readings were taken for Acme.", ((Report_Text)rf.GetElement(0)).TextData);
                // Both tags of one text are replaced, though the first value is shorter than its tag.
                Assert.Equal("air handler Acme-Indoor Air Survey", ((Report_Text)rf.GetElement(4)).TextData);
                // The cover's title field takes the REPORTTITLE value.
                Assert.Equal("Indoor Air Survey", ((Report_Cover_Storage)rf.FindType(typeof(Report_Cover)).Storage).title);
                // A variable with no value is marked in the text.
                Assert.Equal("ERROR", ((Report_Cover_Storage)rf.FindType(typeof(Report_Cover)).Storage).covertext);
            }
        }

        [Fact]
        public void SubstitutionValuesAreSavedAndOnlyTheirCollectionIsReadBack()
        {
            using (ReportTestData d = new ReportTestData())
            {
                Substitutions subs = new Substitutions();
                subs.AddOld("CLIENTNAME", "Acme");
                // A new Substitutions reads the saved value back as its default.
                Assert.True(subs.Save());
                Assert.Equal("Acme", new Substitutions().GetDefault("CLIENTNAME"));

                // A data file holding anything but the value collection is not read.
                using (FileStream fs = new FileStream(d.File("Templates") + "\\myinfo.dat", FileMode.Create))
                {
                    // A Hashtable with the same key and value, so the only difference from a valid
                    // file is the type that was serialised.
                    new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(fs, new Hashtable { { "CLIENTNAME", "Acme" } });
                }
                Substitutions other = new Substitutions();
                // StartUpValues is still created, yet the Hashtable's entry does not become a
                // default.
                Assert.NotNull(other.StartUpValues);
                Assert.Null(other.GetDefault("CLIENTNAME"));
            }
        }

        [Fact]
        public void TextBlockCategoryIsCreatedAndReadBack()
        {
            using (ReportTestData d = new ReportTestData())
            {
                Assert.True(TextManager.CreateCategory("Findings"));
                // Text blocks are stored as RTF, so the plain sentence is converted first.
                TextManager.CreateTextFile("Findings", "Ventilation", RTFConverter.StringToRTF("Ventilation was adequate."));
                Assert.Contains("Findings", TextManager.GetCategories(false));
                Assert.Contains("Ventilation", TextManager.GetTextInCategory("Findings", false));
                // GetTextData returns RTF, so the sentence is looked for inside it.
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
                // Builds the program's Text/<category> layout under the backup folder.
                Directory.CreateDirectory(d.File("ARG/Text/Findings"));
                File.WriteAllText(d.File("ARG/Text/Findings/Ventilation.rtf"), "adequate");
                // A recovery archive may appear in the application data folder, so the test notes
                // whether one existed and deletes only one it caused.
                string recovery = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\ARG_AutoBackup.arx";
                bool hadrecovery = File.Exists(recovery);
                ErrorLogger logger = new ErrorLogger(false);
                string arx = d.File("custom.arx");

                // The backup's save dialog is answered with the archive path; any message box gets
                // its first button.
                using (new DialogAnswerer(arx))
                {
                    BackupARG.DoBackup(logger);
                }
                Assert.True(File.Exists(arx));

                // Changing the file after the backup lets the restore prove it brought back the
                // saved content.
                File.WriteAllText(d.File("ARG/Text/Findings/Ventilation.rtf"), "changed");
                using (new DialogAnswerer(arx))
                {
                    // The restore's open dialog is given the same archive.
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
                // Plain text, not a block the converter can read.
                File.WriteAllText(legacy, "not an encrypted text block");
                UpgradeToRTF.ConvertText();
                Assert.True(File.Exists(legacy));
                // The unreadable block is left in place, and no RTF file is made beside it.
                Assert.False(File.Exists(d.File("Text/Findings/Old.rtf")));
            }
        }
    
        /// <summary>Hands every open form to <paramref name="answer"/> five times a second while a call runs.</summary>
        private static Timer Answer(Func<Form, bool> answer)
        {
            Timer t = new Timer();
            t.Interval = 200;
            // Answered outside the tick, so that a dialog the answer opens is answered in turn.
            t.Tick += delegate { foreach (Form f in Application.OpenForms.Cast<Form>().ToList()) f.BeginInvoke((MethodInvoker)delegate { if (!f.IsDisposed) answer(f); }); };
            t.Start();
            // Callers wrap the timer in using; disposing it stops the ticks.
            return t;
        }

        private static Control Find(Control parent, Func<Control, bool> match)
        {
            foreach (Control c in parent.Controls)
            {
                // Depth first: a match deep in an earlier child is returned before any later
                // sibling is looked at.
                Control found = match(c) ? c : Find(c, match);
                if (found != null) return found;
            }
            return null;
        }

        /// <summary>
        /// Clicks the first visible button with exactly this text; if none matches, the cast result
        /// is null and the call throws.
        /// </summary>
        private static void Click(Form f, string text)
        {
            ((Button)Find(f, c => c is Button && c.Text == text && c.Visible)).PerformClick();
        }

        private static ReportTestData EquipmentData()
        {
            // One equipment item, ABC1, with an RTF description and a JPEG photo that share its
            // name.
            ReportTestData d = new ReportTestData();
            d.Set("Directory:Equipment", d.File("Equipment") + "\\");
            Directory.CreateDirectory(d.File("Equipment"));
            File.WriteAllText(d.File("Equipment/ABC1.rtf"), RTFConverter.StringToRTF("A CO2 meter."));
            // A blank 40 by 30 bitmap is enough to give the item a photo.
            using (Bitmap b = new Bitmap(40, 30)) b.Save(d.File("Equipment/ABC1.jpg"), ImageFormat.Jpeg);
            return d;
        }

        [Fact]
        public void EquipmentPhotoShowsInEditorAndReport()
        {
            using (ReportTestData d = EquipmentData())
            using (EditEquipment editor = new EditEquipment())
            {
                editor.Show();
                ((ListBox)Find(editor, c => c is ListBox)).SelectedIndex = 0;
                // Selecting the first list item loads its photo into the picture box.
                Assert.NotNull(((PictureBox)Find(editor, c => c is PictureBox)).Image);

                ErrorLogger logger = new ErrorLogger(false);
                ReportFile rf = new ReportFile(logger);
                rf.WordName = d.File("Equipment.rtf");
                Report_Equipment_Storage s = new Report_Equipment_Storage();
                // Selected names are a comma-terminated list.
                s.selectedequip = "ABC1,";
                s.photos = true;
                rf.Add(new Report_Equipment(s));
                string rtf = Render(rf, logger);
                Assert.Contains("A CO2 meter.", rtf);
                // \pict marks an embedded picture in RTF, so the photo reached the report.
                Assert.Contains("\\pict", rtf);
            }
        }

        [Fact]
        public void EquipmentTextIsEditedWithoutAName()
        {
            using (ReportTestData d = EquipmentData())
            using (EditEquipment editor = new EditEquipment())
            {
                editor.Show();
                ((ListBox)Find(editor, c => c is ListBox)).SelectedIndex = 0;
                bool prompted = false;
                // A message box here counts as a prompt. After one, the text editor is cancelled,
                // so a prompt leads both asserts below to fail.
                using (Answer(f =>
                {
                    if (f.GetType().FullName.Contains("MessageBoxForm")) { prompted = true; Click(f, "OK"); }
                    else if (f is RichEditText) { Find(f, c => c is RichTextBox).Text = "Calibrated before use."; Click(f, prompted ? "Cancel" : "OK"); }
                    return true;
                }))
                {
                    // The edit runs while the timer is alive, so its modal windows are answered;
                    // leaving the using stops the answering.
                    Click(editor, "Edit Text...");
                }
                Assert.False(prompted);
                // The description is read back from disk through a fresh Equipment.
                Assert.Contains("Calibrated before use.", new Equipment().GetDescription("ABC1"));
            }
        }

        [Fact]
        public void EquipmentStepEditedInPlaceKeepsItsSensors()
        {
            using (ReportTestData d = EquipmentData())
            {
                d.Set("Directory:Sensors", d.File("Sensors") + "\\");
                Directory.CreateDirectory(d.File("Sensors"));
                File.WriteAllText(d.File("Sensors/CO-1.rtf"), RTFConverter.StringToRTF("CO sensor."));
                ReportFile rf = new ReportFile(new ErrorLogger(false));
                Report_Equipment_Storage s = new Report_Equipment_Storage();
                // One sensor, in the comma-terminated form, which the in-place edit must keep.
                s.selectedsensors = "CO-1,";
                s.sensors = true;
                rf.Add(new Report_Equipment(s));
                // as the designer opens the step for an in-place edit
                using (ReportWiz_AddEquipment step = new ReportWiz_AddEquipment(rf))
                {
                    // The step gets the stored element and its index; Next >> is clicked with no
                    // change to the sensors, and the saved storage must still list CO-1.
                    step.SetInPlaceEdit(s, 0);
                    step.Show();
                    Click(step, "Next >>");
                }
                Report_Equipment_Storage saved = (Report_Equipment_Storage)((Report_Equipment)rf.FindType(typeof(Report_Equipment))).Storage;
                Assert.Equal("CO-1,", saved.selectedsensors);
            }
        }

        [Fact]
        public void MeasurementParameterAndOutdoorAirTablesFindTheirLocations()
        {
            using (ReportTestData d = new ReportTestData())
            {
                d.WriteLocation("Site1\\Office.loc", Co2, Temp);
                d.WriteLocation("Site1\\Lab.loc", Co2, Temp);
                // Only two readings; the outdoor air table is expected to pick this location out
                // by its name.
                d.WriteLocation("Site1\\Outdoor Air.loc", new double[] { 400, 410 }, new double[] { 5, 6 });
                ErrorLogger logger = new ErrorLogger(false);
                ReportFile rf = new ReportFile(logger);
                // The measurement table is given one parameter, by its label.
                rf.Add(new Report_MeasurementTable(new string[] { "Carbon Dioxide ppm" }, false));
                rf.Add(new Report_OutdoorAirTable());
                rf.DataPath = d.File("Site1") + "\\";
                rf.WordName = d.File("Survey.rtf");
                rf.FillSites();

                string rtf = Render(rf, logger);
                // The first two asserts check the measurement table's output; the last checks the
                // outdoor air table's.
                Assert.Contains("CO2 (1)", rtf);
                Assert.Contains("Lab", rtf);
                Assert.Contains("Outdoor air location: Outdoor Air", rtf);
            }
        }

        [Fact]
        public void GuidedWizardTextAnswersRenderTheirBlocks()
        {
            using (ReportTestData d = new ReportTestData())
            {
                d.Set("Directory:Questionaire", d.File("Q") + "\\");
                d.Set("ASSIST:OneTime1", 1);
                Directory.CreateDirectory(d.File("Q"));
                // One question whose text answer is stored under the variable FINDINGS.
                File.WriteAllText(d.File("Q/questionaire.xml"), "<questions title=\"Guided\"><q title=\"Findings\" variable=\"FINDINGS\">" +
                    "<text prompt=\"Pick\" category=\"Find\" promptedinstructs=\"Later\"/></q></questions>");
                TextManager.CreateCategory("Findings");
                TextManager.CreateTextFile("Findings", "Ventilation", RTFConverter.StringToRTF("Ventilation was adequate."));
                d.WriteLocation("Site1\\Office.loc", Co2, Temp);

                // Add a text block, tick both, NEXT.
                bool added = false;
                ReportQuestionaire q = new ReportQuestionaire(new ErrorLogger(false), LicenseType.IAQ);
                using (Answer(f =>
                {
                    if (f is RichEditText)
                    {
                        Find(f, c => c is TextBox && c.Visible && !(c is RichTextBox)).Text = "Noise";
                        Find(f, c => c is RichTextBox).Text = "Noise was low.";
                        Click(f, "OK");
                    }
                    else if (f is ReportBuilderGenericWindow && !added) { added = true; Click(f, "Add"); }
                    else if (f is ReportBuilderGenericWindow && Application.OpenForms.Count == 1)
                    {
                        // Once the generic window is the only open form, every block (the existing
                        // one and the new one) is ticked before NEXT.
                        CheckedListBox list = (CheckedListBox)Find(f, c => c is CheckedListBox);
                        for (int i = 0; i < list.Items.Count; i++) list.SetItemChecked(i, true);
                        Click(f, "NEXT >>");
                    }
                    return true;
                }))
                {
                    // RunQuestionaire runs the modal windows that the timer answers, and is
                    // expected to return true once they finish.
                    Assert.True(q.RunQuestionaire(ReportQuestionaire.QuestionairePath + "questionaire.xml"));
                }

                ErrorLogger logger = new ErrorLogger(false);
                ReportFile rf = new ReportFile(logger);
                // The questionnaire exposes the name of the template it saved, which loads like
                // any other.
                Assert.True(rf.Load(q.ReportTemplateName));
                rf.DataPath = d.File("Site1") + "\\";
                rf.WordName = d.File("Guided.rtf");
                rf.FillSites();
                // as the designer's DoWizard does before generating
                foreach (Report_Text t in rf.GetTextElements()) t.Preload();
                string rtf = Render(rf, logger);
                Assert.Contains("Ventilation was adequate.", rtf);
                Assert.Contains("Noise was low.", rtf);
                Assert.DoesNotContain("ERROR!", rtf);
            }
        }

        [Fact]
        public void LeedSummaryCallsNoValueFarAboveItsTargetWithinTwoPercent()
        {
            using (ReportTestData d = new ReportTestData())
            {
                // ozone (sensor 72, ppm) at 0.5, far above its 0.075 ppm target
                string rows = "";
                // Five single-column rows of 0.5, one a minute.
                for (int i = 0; i < 5; i++) rows += "<r e=\"" + (i * 60) + "\">0.5</r>";
                string loc = d.File("Office.loc");
                File.WriteAllText(loc, "<location name=\"Office\" site=\"Site\"><header startdatetime=\"2024-01-15 10:00:00\" deviceid=\"D1\" pid=\"P1\"><columns>" +
                    "<column label=\"O3\" unit=\"4\" sensor=\"72\" dec=\"3\" width=\"6\"/></columns></header><data>" + rows + "</data></location>");
                OpenWordInterface doc = ReportTestData.DocumentBehindLicence(new ErrorLogger(false));
                doc.StartNewDocument(null);
                System.Data.DataTable outdoor = null;
                int numpoints;
                // Renders only the location table; outdoor starts null and is passed by reference,
                // and the point count comes back through numpoints.
                new Report_LEED().RenderLocationTable(loc, ref outdoor, doc, false, out numpoints);
                doc.Complete();
                Assert.True(doc.Save(d.File("Leed.rtf"), OutputType.Rtf));
                doc.Close();

                string rtf = File.ReadAllText(d.File("Leed.rtf"));
                // 0.5 is about 6.7 times 0.075, so the table must not call the value within 2% of
                // its target.
                Assert.Contains("Exceeds Target", rtf);
                Assert.DoesNotContain("within 2%", rtf);
            }
        }

        [Fact]
        public void DeletingASensorTipCategoryKeepsTheTipsOfLongerCategories()
        {
            using (ReportTestData d = new ReportTestData())
            {
                d.Set("Directory:SensorTips", d.File("Tips") + "\\");
                Directory.CreateDirectory(d.File("Tips"));
                // Three categories, two of them longer names that begin with "Care"; each tip file
                // is named category plus sensor.
                File.WriteAllText(d.File("Tips/sensortips.xml"), "<Categories><Category>Care</Category><Category>Careful</Category><Category>Care Home</Category></Categories>");
                foreach (string tip in new string[] { "Care CO2", "Careful CO2", "Care Home CO2" })
                    File.WriteAllText(d.File("Tips/" + tip + ".rtf"), RTFConverter.StringToRTF(tip));

                // Only the exact category's tips go; matching by prefix would also remove the
                // Careful and Care Home tips.
                Assert.True(new SensorTips().DeleteCategory("Care"));
                Assert.False(File.Exists(d.File("Tips/Care CO2.rtf")));
                Assert.True(File.Exists(d.File("Tips/Careful CO2.rtf")));
                Assert.True(File.Exists(d.File("Tips/Care Home CO2.rtf")));
            }
        }
    }
}
