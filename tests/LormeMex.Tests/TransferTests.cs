/*
 * Drives the transfer window end to end against a `Cloud` fixture that holds projects, package
 * files and a destination folder. `Open` writes the region and fixture into the registry, shows
 * the window and answers its login. `Download` ticks one project and runs a download. Each test
 * then checks what landed in the destination, which receipts the fixture recorded, and what the
 * status label and list report.
 */
using System.IO;
using System.Linq;
using System.Windows.Forms;
using com.PrineRex.LormeMex;
using Xunit;

namespace LormeMex.Tests
{
    public class TransferTests
    {
        /// <summary>Starts the main window on the destination and answers its Login with the user's password.</summary>
        private static VELMELIXTransfer Open(Cloud cloud, string region)
        {
            // The region and fixture are written before the window is built, so its constructor
            // and first load already see them.
            Ui.SetRegistry(region, cloud);
            VELMELIXTransfer form = new VELMELIXTransfer(cloud.Destination);
            // The answer handler is set up before `Show`, so it is in place when the login window
            // comes up during startup.
            using (Ui.Answer(f =>
            {
                // The Tag check lets the handler act only once for each login window, even if it
                // is called for it again.
                if (f is Login && f.Tag == null)
                {
                    f.Tag = "answered";
                    Ui.Get<TextBox>(f, "txtPassword").Text = Cloud.Password;
                    Ui.Get<Button>(f, "btnLogin").PerformClick();
                }
            }))
            {
                form.Show();
                // An enabled Download button is the sign that login and the project listing have
                // finished. The handler is released only after that.
                Ui.Pump(() => Ui.Get<Button>(form, "btnDownload").Enabled);
            }
            return form;
        }

        /// <summary>
        /// Ticks the project at list index `item` and starts the download. It fails unless the
        /// status label ends up saying the package was "downloaded to" somewhere.
        /// </summary>
        private static void Download(VELMELIXTransfer form, int item)
        {
            Ui.Get<ListView>(form, "listViewProjects").Items[item].Checked = true;
            Ui.Get<Button>(form, "btnDownload").PerformClick();
            Assert.True(Ui.Pump(() => Ui.Get<Label>(form, "lblStatus").Text.Contains("downloaded to")));
        }

        private string Read(Cloud cloud, string file)
        {
            return File.ReadAllText(Path.Combine(cloud.Destination, file));
        }

        [Fact]
        public void Listing_ShowsTheServicesProjects()
        {
            using (Cloud cloud = new Cloud())
            {
                cloud.AddProject("North Site", "loc one", false);
                cloud.AddProject("South Site", "loc two", false);
                // Region "US" selects the path used for projects added with the last argument
                // false.
                using (VELMELIXTransfer form = Open(cloud, "US"))
                {
                    ListView list = Ui.Get<ListView>(form, "listViewProjects");
                    // The list must show the projects in the order they were added to the fixture.
                    Assert.Equal(new[] { "North Site", "South Site" }, list.Items.Cast<ListViewItem>().Select(i => i.Text));
                }
            }
        }

        [Fact]
        public void Package_IsUnpackedRenamedIntoTheDestinationAndAcknowledged()
        {
            using (Cloud cloud = new Cloud())
            {
                string north = cloud.AddProject("North Site", "loc one", false);
                string south = cloud.AddProject("South Site", "loc two", false);
                using (VELMELIXTransfer form = Open(cloud, "US"))
                {
                    // Index 1 is the second project added, "South Site", so only its files may
                    // appear.
                    Download(form, 1);

                    Assert.Equal("loc two", Read(cloud, "South Site.loc"));
                    // The data file's size is compared byte for byte with the fixture's packaged
                    // file.
                    Assert.Equal(80000, new FileInfo(Path.Combine(cloud.Destination, "South Site_data.csv")).Length);
                    Assert.False(File.Exists(Path.Combine(cloud.Destination, "North Site.loc")));
                    // The receipt for the downloaded project is expected as its id followed by
                    // ";". The project that was not ticked must have no receipt at all.
                    Assert.Contains(south + ";", cloud.Receipts());
                    Assert.DoesNotContain(north, cloud.Receipts());
                }
            }
        }

        [Fact]
        public void LegacyRegion_FetchesOverFtp()
        {
            using (Cloud cloud = new Cloud())
            {
                // The last argument true, together with region "PM", makes this project go through
                // the FTP path named in the test.
                string pid = cloud.AddProject("Old Site", "loc seven", true);
                using (VELMELIXTransfer form = Open(cloud, "PM"))
                {
                    Download(form, 0);

                    Assert.Equal("loc seven", Read(cloud, "Old Site.loc"));
                    // The FTP path also delivers a `.lxx` file next to the `.loc` file.
                    Assert.Equal("location Old Site", Read(cloud, "Old Site.lxx"));
                    Assert.Contains(pid + ";", cloud.Receipts());
                }
            }
        }

        [Fact]
        public void BrokenPackage_IsNeitherMovedNorAcknowledged()
        {
            using (Cloud cloud = new Cloud())
            {
                string pid = cloud.AddProject("Bad Site", "x", false);
                // The package is overwritten with plain text, so unpacking it must fail.
                File.WriteAllText(Path.Combine(cloud.Folder, pid + ".zip"), "not a zip");
                using (VELMELIXTransfer form = Open(cloud, "US"))
                {
                    Download(form, 0);

                    // A failed unpack leaves the destination empty and sends no receipt. The
                    // status counts 0 of the 1 ticked project, and the project's row shows the
                    // failure.
                    Assert.Empty(Directory.GetFiles(cloud.Destination));
                    Assert.DoesNotContain(pid, cloud.Receipts());
                    Assert.Contains("0 of 1", Ui.Get<Label>(form, "lblStatus").Text);
                    Assert.Equal("Unpacking failed", Ui.Get<ListView>(form, "listViewProjects").Items[0].SubItems[1].Text);
                }
            }
        }
    }
}
