/*
 * Exercises ResponseParser on a partly broken file list, and FrmService's self-check and update
 * hand-off against the data written by WriteData. It also covers the QR tab's image, saving and
 * printing without a code, and the two web windows. QR output is checked by decoding images with
 * ZXing's BarcodeReader, so assertions compare decoded text with AppSettings.QrCodeUrl rather than
 * pixels. Tests that change the data file or write the dated update log restore or delete them
 * before they finish.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using AppConfig;
using XmlParsers;
using Xunit;
using ZXing;
using static zhfwpt.Tests.TestHost;

namespace zhfwpt.Tests
{
    /// <summary>Replies of the web service, the QR code, the web windows and the self-check.</summary>
    public class ServiceTests
    {
        public static string Decode(Image image)
        {
            // When no code is found, Decode returns null and reading Text throws, so a missing
            // code fails the test with an exception.
            return new BarcodeReader().Decode((Bitmap)image).Text;
        }

        [Fact]
        public void FileListReply_ItemMissingANode_KeepsEarlierItemsAndSaysWhy()
        {
            // The first item has five child nodes, the second only one. Parsing keeps the complete
            // first item, drops the second and leaves a non-empty return message.
            FileListResponse r = ResponseParser.ParseItemListResponse("<r><s0>.//s98</s0><s50/><s966>"
                + "<i><s998>http://h/a.dll</s998><s1006>2</s1006><s1020/><s1036/><s1044/></i><i><s998>http://h/b.dll</s998></i></s966></r>");
            Assert.Equal(".//s98", r.GetReturnCode());
            Assert.Equal(new[] { "http://h/a.dll=2" }, r.GetItems().Select(i => i.GetName() + "=" + i.GetValue()));
            Assert.NotEqual("", r.GetMsg());
        }

        static List<string> SelfCheck(FrmService form)
        {
            return Answering(() => Call(form, "tsmVersion_Click", null, null), DialogResult.OK);
        }

        [Fact]
        public void SelfCheck_NoticeFailedOrSameVersion_SaysSoByHandOnly()
        {
            using (FrmService form = new FrmService())
            {
                // A data file holding only an unclosed tag makes the notice step fail. The manual
                // self-check reports that with the 排队采集 message.
                File.WriteAllText(DataFile, "<service>");
                Assert.Equal(new[] { "业务系统没打开排队采集状态，请联系相关人员开通，重新打开本服务" }, SelfCheck(form));
                WriteData();
                // With the default data the published version is the running one, so a manual
                // check says 当前已是最新版本.
                Assert.Equal(new[] { "当前已是最新版本" }, SelfCheck(form));
                // The same case through the automatic CheckUpdate shows no message at all.
                Assert.Empty(Answering(() => Call(form, "CheckUpdate"), DialogResult.OK));
            }
        }

        static string HandOffFile()
        {
            // The hand-off log sits in the program's folder, with today's date in yyyy-MM-dd form
            // in its name.
            return Path.Combine(Application.StartupPath, "update_" + DateTime.Now.ToString("yyyy-MM-dd") + ".log");
        }

        [Fact]
        public void AutomaticCheck_UpdateOnlyByHand_StopsBeforeTheUpdate()
        {
            // The log is deleted first so that its absence at the end can only mean CheckUpdate
            // did not write it.
            File.Delete(HandOffFile());
            // A newer version is flagged for manual update only. The automatic check must neither
            // show a message nor write the hand-off log.
            WriteData(version: "1.0.3.0", manualOnly: "1");
            using (FrmService form = new FrmService())
            {
                Assert.Empty(Answering(() => Call(form, "CheckUpdate"), DialogResult.OK));
                Assert.False(File.Exists(HandOffFile()));
            }
            WriteData();
        }

        [Fact]
        public void UpdateFileList_IsWrittenInTheUpdatersForm()
        {
            WriteData(version: "1.0.3.0");
            // An extra file in UpdateFolder is what getBbcb's reply is expected to list for this
            // version.
            File.WriteAllText(Path.Combine(UpdateFolder, "说明.txt"), "new");
            try
            {
                FileListResponse list = ResponseParser.ParseItemListResponse(new zhfwpt.cc.vicp.welreza.YYWebService().getBbcb());
                Dictionary<string, string> files = list.GetItems().ToDictionary(i => i.GetName(), i => i.GetValue());
                using (FrmService form = new FrmService())
                    Assert.True((bool)Call(form, "WriteUpdateFile", "1.0.3.0", files));
                // The log is GB2312 text: the target version, '@', then the file's URL, '#', and
                // its version.
                Assert.Equal("1.0.3.0@http://127.0.0.1:8095/update/说明.txt#1.0.3.0", File.ReadAllText(HandOffFile(), Encoding.GetEncoding("gb2312")));
            }
            finally
            {
                // The finally block removes the extra file and the log and restores the default
                // data even when an assertion failed, so later tests see the normal version.
                File.Delete(Path.Combine(UpdateFolder, "说明.txt"));
                File.Delete(HandOffFile());
                WriteData();
            }
        }

        /// <summary>Switches to the QR tab; a form never shown raises no SelectedIndexChanged itself.</summary>
        static void QrTab(FrmService form)
        {
            Get<TabControl>(form, "tabControl").SelectedIndex = 1;
            Call(form, "tabControl_SelectedIndexChanged", null, null);
        }

        [Fact]
        public void QrTab_CodeButtonAndPrintPage_ShowTheLoginsQrContent()
        {
            ResetSettings();
            // QR content is set directly, with no log-in. The tab, the print page and FrmCode must
            // all encode this same text.
            AppSettings.QrCodeUrl = "http://127.0.0.1:8095/files/qr.html?queue=T0001";
            using (FrmService form = new FrmService())
            {
                QrTab(form);
                Image code = Get<PictureBox>(form, "pictureBoxQrCode").Image;
                Assert.Equal(AppSettings.QrCodeUrl, Decode(code));

                using (Bitmap page = new Bitmap(300, 300))
                using (Graphics g = Graphics.FromImage(page))
                {
                    g.Clear(Color.White);
                    // The handler draws onto a white 300×300 bitmap, with empty bounds passed in,
                    // and the code must still be readable there.
                    Call(form, "printDocument_PrintPage", null, new PrintPageEventArgs(g, Rectangle.Empty, Rectangle.Empty, new PageSettings()));
                    Assert.Equal(AppSettings.QrCodeUrl, Decode(page));
                }

                string shown = null;
                // pictureBoxCode_Click opens FrmCode. The callback decodes that window's picture
                // and then cancels it.
                Answering(() => Call(form, "pictureBoxCode_Click", null, null), (f, text) =>
                {
                    shown = Decode(Get<PictureBox>(f, "pictureBoxQrCode").Image);
                    return DialogResult.Cancel;
                });
                Assert.Equal(AppSettings.QrCodeUrl, shown);
            }
        }

        [Fact]
        public void SaveAndPrint_WithoutQrCode_SayItIsNotMade()
        {
            ResetSettings();
            using (FrmService form = new FrmService())
            {
                // No log-in is running or gave QR content: the tab returns with no code. (Were it
                // to wait, the content set 2 s later would end the wait and fail the test.)
                using (new System.Threading.Timer(delegate { AppSettings.QrCodeUrl = "late"; }, null, 2000, -1))
                    QrTab(form);
                Assert.Null(Get<PictureBox>(form, "pictureBoxQrCode").Image);
                // With no picture, both save and print refuse, each with 二维码未生成.
                Assert.Equal(new[] { "二维码未生成", "二维码未生成" }, Answering(() =>
                {
                    Call(form, "btnSaveIMG_Click", null, null);
                    Call(form, "btnPrint_Click", null, null);
                }, DialogResult.OK));
            }
        }

        [Fact]
        public void InvoicePlatformAndServiceDesk_OpenWebWindowsOnTheirAddresses()
        {
            ResetSettings();
            // ServerHost feeds the invoice-platform window and QrCodeUrl the service-desk window.
            AppSettings.ServerHost = "http://127.0.0.1:8095/files/d.html";
            AppSettings.QrCodeUrl = "http://127.0.0.1:8095/files/qr.html";
            using (FrmService form = new FrmService())
            {
                Call(form, "pictureBoxJump_Click", null, null);
                Call(form, "tsmWebLink_Click", null, null);
                FrmWeb[] webs = Application.OpenForms.OfType<FrmWeb>().ToArray();
                // The windows appear in OpenForms in the order they were opened, sized 640×540 and
                // 1024×768, each showing its title and its url field.
                Assert.Equal(new[] { "640x540 开票平台 " + AppSettings.ServerHost, "1024x768 服务台 " + AppSettings.QrCodeUrl },
                    webs.Select(w => w.Width + "x" + w.Height + " " + w.Text + " " + Get<string>(w, "url")));
                foreach (FrmWeb w in webs)
                    w.Close();
            }
        }
    }
}
