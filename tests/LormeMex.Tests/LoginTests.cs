/*
 * Exercises the Login dialog against the shared test service. Each test creates a fresh Cloud
 * user, sets US as the last region in the registry, and clicks the buttons directly. Ui.Answer
 * closes message boxes or presses Cancel while the dialog pumps messages.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using com.PrineRex.LormeMex;
using Xunit;

namespace LormeMex.Tests
{
    public class LoginTests
    {
        [Fact]
        public void Login_AcceptsTheUserTheServiceKnows()
        {
            using (Cloud cloud = new Cloud())
            {
                Ui.SetRegistry("US", cloud);
                using (Login login = new Login(cloud.User, Cloud.Password, false))
                {
                    login.Show();
                    Ui.Get<Button>(login, "btnLogin").PerformClick();

                    // A correct password closes the dialog with OK, keeps the user name and leaves
                    // a non-null WebService.
                    Assert.Equal(DialogResult.OK, login.DialogResult);
                    Assert.Equal(cloud.User, login.GetUser());
                    Assert.NotNull(login.WebService);
                }
            }
        }

        [Fact]
        public void Login_WrongPassword_RefusedThreeTimesThenLocked()
        {
            using (Cloud cloud = new Cloud())
            {
                Ui.SetRegistry("US", cloud);
                List<string> boxes = new List<string>();
                using (Login login = new Login(cloud.User, "wrong", false))
                using (Ui.Answer(f => { if (Ui.IsMessageBox(f)) { boxes.Add(f.Text); f.Close(); } }))
                {
                    login.Show();
                    Button btn = Ui.Get<Button>(login, "btnLogin");
                    // Three clicks with the wrong password: the first two each raise a message
                    // box, which the timer records and closes, and the third disables the button.
                    for (int i = 0; i < 3; i++)
                        btn.PerformClick();

                    Assert.Equal(2, boxes.Count);          // the third refusal locks the button instead
                    Assert.False(btn.Enabled);
                    Assert.NotEqual(DialogResult.OK, login.DialogResult);
                }
            }
        }

        [Theory]
        [InlineData(2, "EU")]
        [InlineData(3, "CN")]
        public void Login_SavesTheChosenRegionsCode(int index, string code)
        {
            using (Cloud cloud = new Cloud())
            {
                Ui.SetRegistry("US", cloud);
                using (Login login = new Login(cloud.User, Cloud.Password, false))
                using (Ui.Answer(f => { if (Ui.IsMessageBox(f)) f.Close(); }))   // "restart when changing regions"
                {
                    login.Show();
                    // Index 2 of the regions list must be saved as EU and index 3 as CN; the timer
                    // closes the message box that follows a region change.
                    Ui.Get<ComboBox>(login, "comboBoxRegions").SelectedIndex = index;
                    Ui.Get<Button>(login, "btnLogin").PerformClick();

                    Assert.Equal(DialogResult.OK, login.DialogResult);
                    Assert.Equal(code, Ui.Endpoint());
                }
            }
        }

        [Fact]
        public void Login_CancelClosesTheDialog()
        {
            using (Cloud cloud = new Cloud())
            {
                Ui.SetRegistry("US", cloud);
                using (Login login = new Login(cloud.User, "", false))
                using (Ui.Answer(f => { if (f == login) Ui.Get<Button>(f, "btnCancel").PerformClick(); }))
                {
                    // ShowDialog blocks, so the Cancel click comes from the timer once the dialog
                    // is open, and the returned result must be Cancel.
                    Assert.Equal(DialogResult.Cancel, login.ShowDialog());
                }
            }
        }
    }
}
