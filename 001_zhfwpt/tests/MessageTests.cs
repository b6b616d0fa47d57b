/*
 * Covers several paths. The first is STOMP text reaching QueueListener's queue. The second is how
 * getReceiveMsgByMq turns a queued text into a check-in row, a new log-in or a self-closing news
 * window. The third is the timer tick that scrolls the notice and refocuses the check-in box, and
 * the last is ClsIniUtil round trips. Receive skips the broker by putting the text straight into
 * the form's private queue and calling the handler once. Only the broker test needs a STOMP server
 * running locally.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Windows.Forms;
using AppConfig;
using MessageQueue;
using Xunit;
using static zhfwpt.Tests.TestHost;

namespace zhfwpt.Tests
{
    /// <summary>Broker messages, the timer that hands them on, and the INI helper.</summary>
    public class MessageTests
    {
        /// <summary>Sends one text to a broker queue as another STOMP client would.</summary>
        static void SendToBroker(string queue, string text)
        {
            using (TcpClient client = new TcpClient("127.0.0.1", 61616))
            {
                // Three frames go out in one write: CONNECT, SEND to /queue/ plus the queue name,
                // and DISCONNECT with a receipt. Each frame ends in the NUL byte that STOMP uses
                // as its terminator.
                byte[] frames = Encoding.UTF8.GetBytes("CONNECT\naccept-version:1.2\nhost:localhost\n\n\0SEND\ndestination:/queue/" + queue
                    + "\ncontent-type:text/plain;charset=utf-8\n\n" + text + "\0DISCONNECT\nreceipt:1\n\n\0");
                client.GetStream().Write(frames, 0, frames.Length);
                // ReadByte blocks until the broker starts answering, so the socket is not closed
                // straight after the write.
                client.GetStream().ReadByte();
            }
        }

        [Fact]
        public void Broker_MessageFromAnotherClientReachesTheListenersQueue()
        {
            AppSettings.BrokerUri = "";
            // The SEND destination shows that the listener's queue is named by ClientId. A new
            // GUID on each run keeps messages left over from earlier runs out of this queue.
            AppSettings.ClientId = "T" + Guid.NewGuid().ToString("N");
            Queue<string> queue = new Queue<string>();
            QueueListener listener = new QueueListener(queue);
            listener.Start();
            try
            {
                SendToBroker(AppSettings.ClientId, "张三|110101199001011234|2026-12-15 10:00|发票代开");
                // The count is read under the queue's own lock while PumpUntil keeps polling.
                Assert.True(PumpUntil(() => { lock (queue) return queue.Count == 1; }));
                Assert.Equal("张三|110101199001011234|2026-12-15 10:00|发票代开", queue.Dequeue());
            }
            finally
            {
                listener.Stop();
            }
        }

        internal static void Receive(FrmService form, string message)
        {
            // The text goes straight into the form's private queue, and the handler is called at
            // once, with no timer or broker involved.
            Get<Queue<string>>(form, "queue").Enqueue(message);
            Call(form, "getReceiveMsgByMq");
        }

        [Fact]
        public void CheckInMessage_AddsSignedInRowOnTop()
        {
            using (FrmService form = new FrmService())
            {
                // Of two check-ins, the later one is row 0. Its fields split on '|' into name, ID
                // number, business time and business name, and receiving it makes the tray icon
                // visible.
                Receive(form, "a|b|c|d");
                Receive(form, "e|f|g|h");
                DataGridViewRow top = Get<DataGridView>(form, "dataGridView1").Rows[0];
                Assert.Equal(new object[] { "e", "已签到", "f", "g", "h" }, new[] { "Col_Name", "Col_Status", "Col_IdCard", "Col_BizTime", "Col_BizName" }.Select(c => top.Cells[c].Value));
                Assert.True(Get<NotifyIcon>(form, "notifyIcon").Visible);
            }
        }

        [Fact]
        public void UpdateStartMessage_LogsInAgainAndRebuildsQrCode()
        {
            ResetSettings();
            WriteData(qrContent: "http://127.0.0.1:8095/files/qr-new");
            using (FrmService form = new FrmService())
            {
                // 更新开始 triggers a fresh log-in. The QR content from the written data becomes
                // QrCodeUrl, and the picture is rebuilt from it, which is checked by decoding the
                // image.
                Receive(form, "更新开始");
                Assert.Equal("T0001", AppSettings.ClientId);
                Assert.Equal("http://127.0.0.1:8095/files/qr-new", AppSettings.QrCodeUrl);
                Assert.Equal("http://127.0.0.1:8095/files/qr-new", ServiceTests.Decode(Get<PictureBox>(form, "pictureBoxQrCode").Image));
            }
        }

        [Fact]
        public void OtherMessage_OpensNewsWindowThatClosesItself()
        {
            using (FrmService form = new FrmService())
            {
                Receive(form, "系统将于今晚维护");
                // Single requires exactly one news window to be open. One tick of its own timer
                // then closes it.
                FrmNews news = Application.OpenForms.OfType<FrmNews>().Single();
                Assert.Equal("系统将于今晚维护", Get<RichTextBox>(news, "richTextBox1").Text);
                Call(news, "timer1_Tick", null, null);
                Assert.Empty(Application.OpenForms.OfType<FrmNews>());
            }
        }

        [Fact]
        public void Timer_ScrollsNoticeAndEverySixthTickFocusesTheCheckInBox()
        {
            ResetSettings();
            WriteData();
            using (FrmService form = new FrmService())
            {
                form.Show();
                // Once the log-in thread has ended, the form's timer is stopped so that only the
                // explicit calls below tick. refreshTicks is zeroed so the count starts from a
                // known value.
                PumpUntil(() => !Get<System.Threading.Thread>(form, "threadLogin").IsAlive);
                Get<Timer>(form, "timerMessage").Stop();
                Set(form, "refreshTicks", 0);
                TextBox checkIn = Get<TextBox>(form, "tbIDCard");
                Label notice = Get<Label>(form, "lbNotice");
                int left = notice.Left;
                DataGridView grid = Get<DataGridView>(form, "dataGridView1");
                grid.Focus();
                Assert.True(PumpUntil(() => grid.Focused));
                // Five ticks leave focus on the grid. The sixth moves it to the check-in box and
                // sets refreshTicks back to 0.
                for (int i = 0; i < 5; i++)
                    Call(form, "getMessageFromQueue", null, null);
                Assert.False(checkIn.Focused);
                Call(form, "getMessageFromQueue", null, null);
                Assert.True(PumpUntil(() => checkIn.Focused));
                Assert.Equal(0, Get<int>(form, "refreshTicks"));
                // Each of the six ticks moves the notice label 5 pixels left, so 6 × 5 = 30 pixels
                // in all.
                Assert.Equal(left - 6 * 5, notice.Left);
            }
        }

        [Fact]
        public void IniFile_WritesAndReadsBack_MissingKeyIsEmpty()
        {
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".ini");
            ClsIniUtil ini = new ClsIniUtil(path);
            ini.WriteValue("终端", "队列", "T0001");
            ini.WriteValue("终端", "版本", "1.0.2.0");
            Assert.Equal("T0001", ini.ReadValue("终端", "队列"));
            Assert.Equal("1.0.2.0", ini.ReadValue("终端", "版本"));
            // A key absent from the section reads back as an empty string.
            Assert.Equal("", ini.ReadValue("终端", "无此项"));
            File.Delete(path);
        }
    }
}
