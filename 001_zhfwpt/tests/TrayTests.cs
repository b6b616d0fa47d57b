/*
 * Calls FrmService's tray handlers directly through TestHost's reflection helpers, with a timer
 * cancelling each modal dialog they open, then checks the dialog texts, the hide-to-tray round
 * trip and the registry value setIEComp writes. The minimise test resets settings and rewrites the
 * data file first, so the login the shown form starts finds the default terminal.
 */
using System.Diagnostics;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;
using static zhfwpt.Tests.TestHost;

namespace zhfwpt.Tests
{
    /// <summary>Tray menu, hiding to the tray and back, browser emulation value.</summary>
    public class TrayTests
    {
        [Fact]
        public void TrayMenu_AboutShowsVersion_HotlineSays_ExitAsksFirst()
        {
            using (FrmService form = new FrmService())
            {
                string version = null;
                // Every dialog is answered Cancel, so the exit confirmation is declined and the
                // form must still be undisposed; the returned texts follow the order the three
                // handlers opened them.
                var boxes = Answering(() =>
                {
                    Call(form, "tsmAbout_Click", null, null);
                    Call(form, "tsmLinkUs_Click", null, null);
                    Call(form, "tsmExit_Click", null, null);
                }, (f, text) =>
                {
                    // The label is read while the About dialog is still open, before Cancel closes
                    // it.
                    if (f is FrmAbout)
                        version = Get<Label>(f, "lblVersion").Text;
                    return DialogResult.Cancel;
                });
                Assert.Equal("当前版本：1.0.2.0", version);
                Assert.Equal(new[] { ".//s1640", "tel:010-00000000", "确定关闭我帮开票系统？" }, boxes);
                Assert.False(form.IsDisposed);
            }
        }

        [Fact]
        public void Minimise_HidesToTray_BalloonClickBringsItBack()
        {
            ResetSettings();
            WriteData();
            using (FrmService form = new FrmService())
            {
                form.Show();
                // The click waits until startup has set queueListener, so it never races the
                // form's own load work.
                PumpUntil(() => Get<object>(form, "queueListener") != null);
                Call(form, "pictureBoxStand_Click", null, null);
                Assert.True(PumpUntil(() => !form.Visible));
                Assert.True(Get<NotifyIcon>(form, "notifyIcon").Visible);
                Call(form, "notifyIcon_BalloonTipClicked", null, null);
                Assert.True(form.Visible);
                Assert.Equal(FormWindowState.Normal, form.WindowState);
                Assert.False(form.TopMost);
                // Under Mono hiding and showing load the form anew, and each load logs in again.
                Assert.True(PumpUntil(() => !Get<System.Threading.Thread>(form, "threadLogin").IsAlive));
            }
        }

        [Fact]
        public void BrowserEmulation_IsWrittenForThisProgram()
        {
            const string key = @"SOFTWARE\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION";
            using (FrmService form = new FrmService())
            {
                // The key is created first so it exists when setIEComp runs; only the key is
                // needed here, so its handle closes at once.
                Registry.LocalMachine.CreateSubKey(key).Close();
                form.setIEComp();
                object mode = Registry.LocalMachine.OpenSubKey(key).GetValue(Process.GetCurrentProcess().ProcessName + ".exe");
                Assert.Equal(8888, mode);
            }
        }
    }
}
