/*
 * Runs FrmService's start path against data written by WriteData, waiting on the private
 * threadLogin and threadUpdate until they end. An accepted log-in must fill AppSettings from the
 * reply and create the queue listener. It must also shrink the grid from 401 to 318 pixels and
 * start dataTimer. A refused log-in must show one message and leave the listener, grid height and
 * timer as they were.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using AppConfig;
using Xunit;
using static zhfwpt.Tests.TestHost;

namespace zhfwpt.Tests
{
    /// <summary>Start, log-in and what it starts.</summary>
    public class StartTests
    {
        [Fact]
        public void Start_LogsInAndStartsListenerUpdateCheckAndTimer()
        {
            ResetSettings();
            WriteData();
            using (FrmService form = new FrmService())
            {
                form.Show();
                // Log-in runs on threadLogin once the form is shown. PumpUntil keeps the message
                // loop running until that thread has ended.
                Assert.True(PumpUntil(() => !Get<System.Threading.Thread>(form, "threadLogin").IsAlive));
                Assert.NotNull(Get<object>(form, "queueListener"));
                Assert.Equal("T0001", AppSettings.ClientId);
                Assert.Equal("http://127.0.0.1:8095/files/qr.html?queue=T0001", AppSettings.QrCodeUrl);
                Assert.Equal("http://127.0.0.1:8095/files/d.html", AppSettings.ServerHost);
                Assert.Equal("http://127.0.0.1:8095/files/m.html", AppSettings.MessageServer);
                // 318 is the grid height after an accepted log-in; a refused one leaves 401.
                Assert.Equal(318, Get<DataGridView>(form, "dataGridView1").Height);
                Assert.True(Get<System.Timers.Timer>(form, "dataTimer").Enabled);
                Assert.True(PumpUntil(() => !Get<System.Threading.Thread>(form, "threadUpdate").IsAlive));

                // The 12-hour refresh logs in again on the form's thread, where it may change controls.
                System.Timers.Timer refresh = Get<System.Timers.Timer>(form, "dataTimer");
                // offThread stays null until the added Elapsed handler runs. The timer is cut to
                // one 100 ms shot so that happens quickly.
                bool? offThread = null;
                refresh.Elapsed += delegate { offThread = form.InvokeRequired; };
                refresh.AutoReset = false;
                refresh.Interval = 100;
                Assert.True(PumpUntil(() => offThread.HasValue));
                // False means Elapsed was raised on the form's thread, which a System.Timers.Timer
                // does only when a synchronizing object is set.
                Assert.False(offThread);
            }
        }

        /// <summary>
        /// There are two refusals: an unregistered machine code, and the registered MachineCode
        /// with validity flag 0. Each expects its own message text.
        /// </summary>
        [Theory]
        [InlineData("UNKNOWN", "1", "本机机器码未登记")]
        [InlineData(MachineCode, "0", "本终端已停用")]
        public void Start_RefusedLogin_ShowsMessageAndStartsNothing(string code, string valid, string message)
        {
            ResetSettings();
            WriteData(code: code, valid: valid);
            using (FrmService form = new FrmService())
            {
                List<string> boxes = Answering(() =>
                {
                    form.Show();
                    PumpUntil(() => !Get<System.Threading.Thread>(form, "threadLogin").IsAlive);
                }, DialogResult.OK);
                // Exactly one message box must appear, and its text only has to contain the
                // expected message, not equal it.
                Assert.Single(boxes);
                Assert.Contains(message, boxes[0]);
                Assert.Null(Get<object>(form, "queueListener"));
                Assert.Equal(401, Get<DataGridView>(form, "dataGridView1").Height);
                Assert.False(Get<System.Timers.Timer>(form, "dataTimer").Enabled);
            }
        }
    }
}
