/*
 * Exercises TransferForm's transfer, upload, delete and clean actions against a device that is a
 * temp folder named by the RAPI2_DEVICE_FOLDER environment variable. Device sets that variable
 * along with the registry's transfer destination and overwrite mode, and clears the variable on
 * Dispose. Connect shows the form and pumps until the status label reports a connection outcome.
 * Run clicks a handler, waits for a Completed status and returns that text, blanking the label so
 * the next Run waits for a fresh result. Tests find rows by location name rather than assuming
 * grid order.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using com.PrineRex.FileLocation;
using com.PrineRex.RENTALIX;
using com.PrineRex.Utilities;
using Xunit;

namespace Rentalix.Tests
{
    /// <summary>TransferForm against the RAPI2 stand-in: the device is a folder named by RAPI2_DEVICE_FOLDER.</summary>
    public class TransferTests
    {
        /// <summary>
        /// Owns one temp folder that holds both the device root and the transfer destination.
        /// </summary>
        sealed class Device : IDisposable
        {
            public readonly TempDir Dir = new TempDir();
            public readonly string Root;
            public readonly string Dest;
            public Device(bool connected = true)
            {
                Root = Dir.File("device");
                Dest = Dir.File("dest");
                Directory.CreateDirectory(Root);
                Directory.CreateDirectory(Dest);
                // A null value removes the variable; that is how the no-device test disconnects.
                Environment.SetEnvironmentVariable("RAPI2_DEVICE_FOLDER", connected ? Root : null);
                RegistryRelated.WriteRENTALIXRegistryItem("TransferRoot", Dest);
                // With this overwrite mode, the repeated transfer below skips the existing copy;
                // the test later switches to Auto through its radio button.
                RegistryRelated.WriteRENTALIXRegistryItem("TransferOverwriteMode", 1);
            }
            public string Loc(string site, string name, int rows)
            {
                // Writes device/SD Card/<folder>/<site>/<name>.loc inside the temp folder, the
                // layout the form lists sites and locations from.
                return Dir.WriteLocation(Path.Combine("device", "SD Card", "GarreLio", site, name + ".loc"), rows);
            }
            public void Dispose()
            {
                // The variable is cleared before the folder goes, so it never names a deleted
                // folder.
                Environment.SetEnvironmentVariable("RAPI2_DEVICE_FOLDER", null);
                Dir.Dispose();
            }
        }

        static TransferForm Connect(bool upload)
        {
            TransferForm t = new TransferForm(new ErrorLogger(false), upload);
            t.Show();
            Label status = Ui.Field<Label>(t, "labelStatus");
            // Either status prefix ends the wait; on timeout the assertion message carries the
            // status text.
            Assert.True(Ui.PumpUntil(() => status.Text.StartsWith("Connected") || status.Text.StartsWith("Can not")), status.Text);
            return t;
        }

        static string Run(TransferForm t, string handler)
        {
            Label status = Ui.Field<Label>(t, "labelStatus");
            Ui.Click(t, handler);
            Assert.True(Ui.PumpUntil(() => status.Text.StartsWith("Completed")), status.Text + " " + string.Join(" | ", Ui.Messages));
            string text = status.Text;
            // Blanking the label stops the next Run from matching this Completed text before its
            // own work ends.
            status.Text = "";
            return text;
        }

        static void SelectRow(TransferForm t, int row)
        {
            // Column 1 is the column the tests read location names from.
            Ui.Field<C1.Win.C1FlexGrid.C1FlexGrid>(t, "c1FlexGrid1").Select(row, 1);
        }

        [Fact]
        public void TransferCopiesALocationAndASecondOneFollowsTheOverwritePolicy()
        {
            using (Device dev = new Device())
            {
                string loc = dev.Loc("North", "L1", 20);
                // Note files share the location's base name plus their own suffix: a photo and a
                // survey form.
                File.WriteAllText(Path.ChangeExtension(loc, null) + "_photo1.jpg", "photo");
                File.WriteAllText(Path.ChangeExtension(loc, null) + " Survey.xml", "<form/>");
                // The device get copies every "L1*" file, so L10 comes along and keeps its own name.
                string l10 = dev.Loc("North", "L10", 5);
                File.WriteAllText(Path.ChangeExtension(l10, null) + "_photo1.jpg", "photo");
                Ui.Run(() =>
                {
                    TransferForm t = Connect(false);
                    // Row 1 or 2, whichever holds L1, since L10 is listed as well.
                    int row = Ui.Field<C1.Win.C1FlexGrid.C1FlexGrid>(t, "c1FlexGrid1")[1, 1].ToString() == "L1" ? 1 : 2;
                    SelectRow(t, row);
                    // The site's note file is asked for too, and counts as transferred.
                    Assert.EndsWith("0 skipped.", Run(t, "buttonTransfer_Click"));
                    // The pattern "L1 (" matches the L1 copy but not the L10 one, so exactly one
                    // file is expected.
                    string[] got = Directory.GetFiles(Path.Combine(dev.Dest, "North"), "L1 (*.loc");
                    Assert.Single(got);
                    Assert.Equal(File.ReadAllText(loc), File.ReadAllText(got[0]));
                    // The note files keep the location's dated name in front of their own suffix.
                    Notes notes = new Notes(got[0]);
                    // The copied photo ends in ")_photo1.jpg", so the location's bracketed name
                    // sits in front of the suffix.
                    Assert.EndsWith(")_photo1.jpg", Assert.Single(notes.FindPhotoNotes(false)));
                    Assert.Equal(new[] { " Survey" }, notes.GetShortFormNames(true));
                    string l10got = Assert.Single(Directory.GetFiles(Path.Combine(dev.Dest, "North"), "L10 (*.loc"));
                    Assert.Single(new Notes(l10got).FindPhotoNotes(false));

                    // Skip leaves the copy there, Auto adds a numbered one.
                    SelectRow(t, row);
                    // The same row again: the existing copy is left alone and counted as skipped.
                    Assert.Contains("1 skipped", Run(t, "buttonTransfer_Click"));
                    Ui.Field<RadioButton>(t, "radioButtonOverwriteAuto").Checked = true;
                    SelectRow(t, row);
                    Assert.EndsWith("0 skipped.", Run(t, "buttonTransfer_Click"));
                    // Auto added a second, numbered copy next to the first.
                    Assert.Equal(2, Directory.GetFiles(Path.Combine(dev.Dest, "North"), "L1 (*.loc").Length);
                    t.Close();
                });
            }
        }

        [Fact]
        public void UploadCreatesSitesAndLocationsOnTheDevice()
        {
            using (Device dev = new Device())
            {
                dev.Loc("North", "L1", 5);
                Ui.Run(() =>
                {
                    TransferForm t = Connect(true);
                    // Column 0 takes a site and column 1 a location. Row 2 has no site, so its
                    // location is expected at the top folder, as the asserts below show.
                    C1.Win.C1FlexGrid.C1FlexGrid grid = Ui.Field<C1.Win.C1FlexGrid.C1FlexGrid>(t, "c1FlexGridCreateSites");
                    grid[1, 0] = "South";
                    grid[1, 1] = "Kitchen";
                    grid[2, 1] = "Lobby";
                    // Two location entries give two created files.
                    Assert.StartsWith("Completed. 2 file(s) created", Run(t, "buttonUpload_Click"));
                    string garrelio = Path.Combine(dev.Root, "SD Card", "GarreLio");
                    Assert.True(File.Exists(Path.Combine(garrelio, "South", "Kitchen.loc")));
                    Assert.True(File.Exists(Path.Combine(garrelio, "Lobby.loc")));
                    t.Close();
                });
            }
        }

        [Fact]
        public void DeleteRemovesALocationAndCleanEmptiesOne()
        {
            using (Device dev = new Device())
            {
                string l1 = dev.Loc("North", "L1", 5);
                string l2 = dev.Loc("North", "L2", 5);
                Ui.Run(() =>
                {
                    TransferForm t = Connect(false);
                    C1.Win.C1FlexGrid.C1FlexGrid grid = Ui.Field<C1.Win.C1FlexGrid.C1FlexGrid>(t, "c1FlexGrid1");
                    int row = grid[1, 1].ToString() == "L1" ? 1 : 2;
                    SelectRow(t, row);
                    // Answers the delete confirmation with Yes; any later box gets OK.
                    Ui.MessageAnswers.Enqueue(DialogResult.Yes);
                    Assert.StartsWith("Completed. 1 file(s) deleted", Run(t, "buttonDelete_Click"));
                    Assert.False(File.Exists(l1));
                    // After the delete the grid refreshes to a header row plus L2.
                    Assert.True(Ui.PumpUntil(() => grid.Rows.Count == 2));
                    SelectRow(t, 1);
                    Ui.MessageAnswers.Enqueue(DialogResult.Yes);
                    Assert.StartsWith("Completed. 1 file(s) cleaned", Run(t, "buttonClean_Click"));
                    // Cleaning leaves the file in place but empties it to zero length.
                    Assert.Equal(0, new FileInfo(l2).Length);
                    t.Close();
                });
            }
        }

        [Fact]
        public void WithNoDeviceFolderConnectingReportsNoDevice()
        {
            using (Device dev = new Device(false))
            {
                Ui.Run(() =>
                {
                    bool help = false;
                    // The help form the failed connection opens is closed as soon as it appears.
                    Ui.OnForm<SyncHelp>(f => { help = true; f.Close(); });
                    TransferForm t = Connect(false);
                    // The status reports the failed connection rather than Connected.
                    Assert.StartsWith("Can not connect", Ui.Field<Label>(t, "labelStatus").Text);
                    Assert.True(help);
                    t.Close();
                });
            }
        }
    }
}
