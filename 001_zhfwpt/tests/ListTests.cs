/*
 * Drives FrmService through its private handlers, called by name, and feeds check-in lines into
 * tbIDCard followed by an Enter key press. Each test builds a fresh form and types its lines in
 * order, so the last line typed ends up as row 0. Dialogs raised inside a handler go through
 * Answering. It is given either a fixed result or a callback that fills and clicks FrmSearch or
 * reads FrmInfo's labels. The assertions then check cell values, RSIDs, statuses, search selection
 * and which rows clearing removes.
 */
using System.Linq;
using System.Windows.Forms;
using AppConfig;
using Xunit;
using static zhfwpt.Tests.TestHost;

namespace zhfwpt.Tests
{
    /// <summary>Check-ins typed into the list, search, row details and clearing.</summary>
    public class ListTests
    {
        static DataGridView Grid(FrmService form)
        {
            return Get<DataGridView>(form, "dataGridView1");
        }

        /// <summary>
        /// The whole line becomes the box text, and a carriage-return key press makes the form take
        /// it; nothing else is sent.
        /// </summary>
        static void Type(FrmService form, string line)
        {
            TextBox box = Get<TextBox>(form, "tbIDCard");
            box.Text = line;
            Call(form, "tbIDCard_KeyPress", box, new KeyPressEventArgs('\r'));
        }

        static FrmService WithRows(params string[] lines)
        {
            // Settings are reset before construction, so each form starts from the same
            // AppSettings.
            ResetSettings();
            FrmService form = new FrmService();
            foreach (string line in lines)
                Type(form, line);
            return form;
        }

        [Fact]
        public void TypedCheckIn_AddsRowOnTop_ShortLineIsOnlyCleared()
        {
            // Two four-field lines go in. The second one typed becomes row 0 with RSID 2, so RSIDs
            // count up by arrival while rows are shown newest first.
            using (FrmService form = WithRows("张三|110101199001011234|2026-12-15 10:00|发票代开", "李四|2|3|4"))
            {
                DataGridViewRow top = Grid(form).Rows[0];
                // RSID is compared as the int 2, not a string. A typed check-in gets the status
                // 已签到.
                Assert.Equal(new object[] { 2, "李四", "已签到", "2", "3", "4" },
                    new[] { top.Cells["RSID"].Value, top.Cells["Col_Name"].Value, top.Cells["Col_Status"].Value,
                        top.Cells["Col_IdCard"].Value, top.Cells["Col_BizTime"].Value, top.Cells["Col_BizName"].Value });
                Assert.Equal("发票代开", Grid(form).Rows[1].Cells["Col_BizName"].Value);

                // A three-field line adds no row, so the count stays 2, but the box is still
                // cleared.
                Type(form, "王五|3|4");
                Assert.Equal(2, Grid(form).RowCount);
                Assert.Equal("", Get<TextBox>(form, "tbIDCard").Text);
            }
        }

        [Fact]
        public void Search_EmptyList_SaysSo()
        {
            using (FrmService form = WithRows())
            {
                // With no rows, the search button yields exactly one message, 业务记录为空.
                Assert.Equal(new[] { "业务记录为空" }, Answering(() => Call(form, "pictureBoxSearch_Click", null, null), DialogResult.OK));
            }
        }

        [Fact]
        public void Search_BlankTermWarnsAndStays_UnknownNameIsNotFound()
        {
            using (FrmService form = WithRows("张三|1|2|3"))
            {
                // searches counts how many terms were submitted. waiting stops the callback from
                // typing again into the same open FrmSearch before the message box from the last
                // submission has been answered.
                int searches = 0;
                bool waiting = false;
                var boxes = Answering(() => Call(form, "pictureBoxSearch_Click", null, null), (f, text) =>
                {
                    if (f is FrmSearch)
                    {
                        if (!waiting)
                        {
                            // The first term is two spaces, which must produce the blank-name
                            // warning and leave the search window usable. The second term matches
                            // no row.
                            Get<TextBox>(f, "txtKey").Text = searches++ == 0 ? "  " : "赵六";
                            Click(f, "btnOk");
                            waiting = true;
                        }
                        // The search window gets None, while every message box below gets OK.
                        return DialogResult.None;
                    }
                    // A message box was just answered, so the next time FrmSearch appears, the
                    // next term is typed.
                    waiting = false;
                    return DialogResult.OK;
                });
                Assert.Equal(new[] { "纳税人的名称或缩写不能为空！", "记录未查询到" }, boxes);
                Assert.Equal(2, searches);
            }
        }

        [Fact]
        public void Search_Match_SelectsFirstRowAndOpensItsDetails()
        {
            // Three rows are added. The last one typed contains the search term in a longer name
            // and becomes row 0, above the exact-name row.
            using (FrmService form = WithRows("张三|110|2026-12-15 10:00|发票代开", "李四|2|3|4", "张三丰|9|9|9"))
            {
                string[] shown = null;
                bool searched = false;
                Answering(() => Call(form, "pictureBoxSearch_Click", null, null), (f, text) =>
                {
                    if (f is FrmSearch)
                    {
                        if (!searched)
                        {
                            Get<TextBox>(f, "txtKey").Text = "张三";
                            Click(f, "btnOk");
                            searched = true;
                        }
                        return DialogResult.None;
                    }
                    shown = Labels(f);
                    return DialogResult.Cancel;
                });
                // The term matches two rows by containment. The first match from the top, row 0,
                // is selected, and its details are the ones shown, not those of the exact-name row
                // further down.
                Assert.True(Grid(form).Rows[0].Selected);
                Assert.Equal(new[] { "姓名：张三丰", "证件号码：9", "业务时间：9", "业务名称：9" }, shown);
            }
        }

        static string[] Labels(Form f)
        {
            return new[] { "lblName", "lblIdCard", "lblBizTime", "lblBizName" }.Select(n => Get<Label>(f, n).Text).ToArray();
        }

        [Fact]
        public void DoubleClick_ShowsRowDetails_ButtonMarksRow()
        {
            using (FrmService form = WithRows("张三|110|2026-12-15 10:00|发票代开", "李四|2|3|4"))
            {
                string[] shown = null;
                // rowIndex 1 with two rows points at the first line typed.
                Answering(() => Call(form, "dataGridView1_CellMouseDoubleClick", null,
                    new DataGridViewCellMouseEventArgs(1, 1, 0, 0, new MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))), (f, text) =>
                {
                    // On the first call, a broker check-in arrives while the details window is
                    // open, and then its button is pressed. The labels are read after the click
                    // and must still describe the row that was double-clicked.
                    if (shown == null)
                    {
                        MessageTests.Receive(form, "王五|3|4|5");   // a check-in arrives while the details are open
                        Click(f, "btnOk");
                    }
                    shown = Labels(f);
                    return DialogResult.None;
                });
                Assert.Equal(new[] { "姓名：张三", "证件号码：110", "业务时间：2026-12-15 10:00", "业务名称：发票代开" }, shown);
                // The arrival pushed the opened row from index 1 to 2. Even so, the button marked
                // that row, giving it NULLCHAR, and left the new row and the other row at 已签到.
                Assert.Equal(new object[] { "王五", "李四", "张三" }, Grid(form).Rows.Cast<DataGridViewRow>().Select(r => r.Cells["Col_Name"].Value));
                Assert.Equal(new object[] { "已签到", "已签到", Constant.NULLCHAR }, Grid(form).Rows.Cast<DataGridViewRow>().Select(r => r.Cells["Col_Status"].Value));
            }
        }

        [Fact]
        public void ClearRecord_RemovesCurrentRowOnlyAfterYes()
        {
            using (FrmService form = WithRows("a|1|2|3", "b|1|2|3", "c|1|2|3"))
            {
                // Setting CurrentCell makes row 1, the middle row "b", the row that
                // tsmDeleteRow_Click acts on.
                Grid(form).CurrentCell = Grid(form).Rows[1].Cells["Col_Time"];
                // Answering No leaves all three rows in place.
                Answering(() => Call(form, "tsmDeleteRow_Click", null, null), DialogResult.No);
                Assert.Equal(3, Grid(form).RowCount);
                Answering(() => Call(form, "tsmDeleteRow_Click", null, null), DialogResult.Yes);
                // After Yes, only the current row "b" is gone, and the remaining order stays
                // newest first.
                Assert.Equal(new object[] { "c", "a" }, Grid(form).Rows.Cast<DataGridViewRow>().Select(r => r.Cells["Col_Name"].Value));
            }
        }

        [Fact]
        public void ClearMarked_RemovesEveryMarkedRow()
        {
            using (FrmService form = WithRows("a|1|2|3", "b|1|2|3", "c|1|2|3"))
            {
                // Rows 0 and 2, "c" and "a", get the handled status set directly, the same value
                // FrmInfo's button leaves.
                Grid(form).Rows[0].Cells["Col_Status"].Value = Constant.NULLCHAR;
                Grid(form).Rows[2].Cells["Col_Status"].Value = Constant.NULLCHAR;
                Answering(() => Call(form, "tsmDelete_Click", null, null), DialogResult.Yes);
                // One Yes removes both marked rows, even though they are not adjacent, and leaves
                // only "b".
                Assert.Equal(new object[] { "b" }, Grid(form).Rows.Cast<DataGridViewRow>().Select(r => r.Cells["Col_Name"].Value));
            }
        }
    }
}
