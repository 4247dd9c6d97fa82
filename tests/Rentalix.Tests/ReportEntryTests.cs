/*
 * Drives the main form's Advanced Reporting entry points on the shared UI thread. Before each call
 * it registers handlers, so the modal dialogs the call opens are answered in turn. The first test
 * blanks the stored key and serial, gives the licence form a key it should refuse, and checks that
 * the wizard never opens and the key stays empty. The other tests pick the start wizard's quick
 * and new-report choices. They judge the result by a file's removal or by flags set inside the
 * handlers, not by return values.
 */
using System;
using System.IO;
using System.Windows.Forms;
using com.PrineRex.RENTALIX;
using com.PrineRex.Reports;
using com.PrineRex.Utilities;
using Xunit;

namespace Rentalix.Tests
{
    /// <summary>The Advanced Reporting entry: its licence gate, then (behind the gate) the wizard's choices.</summary>
    public class ReportEntryTests
    {
        [Fact]
        public void AdvancedReportingWithNoKeyStopsAtTheLicenceForm()
        {
            // With key and serial blank, DoARG is expected to show the licence form before
            // anything else.
            RegistryRelated.WriteRENTALIXRegistryItem("LIC:Key", "");
            RegistryRelated.WriteRENTALIXRegistryItem("LIC:Serial", "");
            Ui.Run(() =>
            {
                MainForm m = LocationTests.Main();
                bool licence = false, wizard = false;
                Ui.OnForm<LicenseForm>(f =>
                {
                    licence = true;
                    Ui.Field<TextBox>(f, "textBoxSerial").Text = "12345";
                    Ui.Field<TextBox>(f, "textBoxKey").Text = "not-a-key";
                    // Setting DialogResult closes the modal licence form as if OK were pressed,
                    // with a key the test expects to be refused.
                    f.DialogResult = DialogResult.OK;
                });
                Ui.OnForm<ReportWiz_Start>(f => { wizard = true; f.Close(); });
                Ui.Call(m, "DoARG");
                // About 300 ms of pumping lets a wizard that opens after DoARG returns still reach
                // its handler and set the flag.
                Ui.Pump(300);
                Assert.True(licence);
                Assert.False(wizard);
                // The refused key was not stored: the registry value reads back empty.
                Assert.Equal("", RegistryRelated.GetRENTALIXRegistryItem("LIC:Key", "").ToString());
                m.Close();
            });
        }

        [Fact]
        public void QuickChoiceRunsTheOneSheetReportOnTheChosenFileAndOpensNoDesigner()
        {
            using (TempDir d = new TempDir())
            {
                // Ten rows, one a minute with the default step.
                string loc = d.WriteLocation("north.loc", 10);
                // The generator clears an old quick report of the file first; the document writer's
                // own licence check then stops it before it writes a new one.
                string old = d.File("north Quick Report.rtf");
                // A file with the name the quick report uses for this location; its removal is the
                // sign the generator ran on the chosen file.
                File.WriteAllText(old, "old");
                Ui.Run(() =>
                {
                    MainForm m = LocationTests.Main();
                    bool designer = false;
                    Ui.OnForm<ReportWiz_Start>(f =>
                    {
                        Ui.Field<RadioButton>(f, "radioQuick").Checked = true;
                        Ui.Click(f, "next_Click");
                    });
                    // The quick choice asks for a location file, and the file dialog is answered
                    // with the one written above.
                    Ui.OnFileDialog(loc);
                    Ui.OnForm<ReportDesigner>(f => { designer = true; f.Close(); });
                    Ui.Call(m, "StartARG");
                    Assert.False(File.Exists(old));
                    Assert.False(designer);
                    m.Close();
                });
            }
        }

        [Fact]
        public void NewReportModesOpenTheDesignerOrStopAtAMissingQuestionnaire()
        {
            using (TempDir d = new TempDir())
            {
                // Points the questionnaire folder at the empty temp folder, so no questionnaire
                // file is found there.
                RegistryRelated.WriteRENTALIXRegistryItem("Directory:Questionaire", d.Path + "\\");
                Ui.Run(() =>
                {
                    MainForm m = LocationTests.Main();
                    bool designer = false;
                    Ui.OnForm<ReportWiz_Start>(f =>
                    {
                        Ui.Field<RadioButton>(f, "radioNew").Checked = true;
                        Ui.Click(f, "next_Click");
                    });
                    Ui.OnForm<CreateReport>(f =>
                    {
                        // With the user choice accepted, the designer is expected to open.
                        Ui.Field<RadioButton>(f, "radioUser").Checked = true;
                        f.DialogResult = DialogResult.OK;
                    });
                    Ui.OnForm<ReportDesigner>(f => { designer = true; f.Close(); });
                    Ui.Call(m, "StartARG");
                    // On failure the message boxes seen so far are shown, to tell why the designer
                    // did not open.
                    Assert.True(designer, string.Join(" | ", Ui.Messages));

                    designer = false;
                    Ui.OnForm<ReportWiz_Start>(f =>
                    {
                        Ui.Field<RadioButton>(f, "radioNew").Checked = true;
                        Ui.Click(f, "next_Click");
                    });
                    // This time CreateReport is accepted without picking radioUser, and this test
                    // expects that path to stop at the missing questionnaire with no designer.
                    Ui.OnForm<CreateReport>(f => f.DialogResult = DialogResult.OK);
                    Ui.OnForm<ReportDesigner>(f => { designer = true; f.Close(); });
                    Ui.Call(m, "StartARG");
                    Assert.False(designer);
                    m.Close();
                });
                // Writes the questionnaire folder as the path under the user's Personal folder,
                // rather than leaving it at the temp folder deleted when d is disposed.
                RegistryRelated.WriteRENTALIXRegistryItem("Directory:Questionaire",
                    Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\PrineRex\\Advanced Report Generator\\Questionaire\\");
            }
        }
    }
}
