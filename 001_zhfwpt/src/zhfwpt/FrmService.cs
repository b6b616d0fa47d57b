/*
 * Runs a borderless tray window that logs in to a web service with a machine code built from
 * hardware values. It shows check-ins, which arrive from a message queue or are typed into an
 * off-panel text box, as rows in a grid, alongside a QR code tab and a notice browser. Startup
 * work runs on threadLogin in Firstprocess: it stores server settings in AppSettings, pushes
 * control changes back through uiContext, starts the QueueListener that shares queue, spawns the
 * update check and arms the 12-hour refresh timer. The 1-second timerMessage drains one queued
 * message per tick on the form's thread, which adds a row, re-runs login and the QR code, or opens
 * a news popup. Update checks compare the version with the server, write a list file and start
 * Update.exe before the process exits.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Drawing.Imaging;
using System.Threading;
using ThoughtWorks.QRCode.Codec;
using System.Drawing.Printing;
using System.Diagnostics;
using System.Timers;
using System.Reflection;
using Microsoft.Win32;

using zhfwpt.cc.vicp.welreza;
using log4net;
using AppConfig;
using HardwareInfo;
using MessageQueue;
using XmlParsers;

namespace zhfwpt
{
    #region 窗体

    public class FrmService : System.Windows.Forms.Form
    {

        #region 成员变量
        /// <summary>
        /// The same instance is handed to QueueListener in Firstprocess, while getReceiveMsgByMq
        /// takes one item per timer tick inside lock (queue).
        /// </summary>
        private Queue<string> queue = new Queue<string>(); // 定义存放接收到的消息的队列
        /// <summary>
        /// Created and started by Firstprocess only after a successful login, so it stays null when
        /// login is refused or throws.
        /// </summary>
        QueueListener queueListener;
        private string machineCode = "";  //本地计算机串号


        /// <summary>
        /// Used by both MouseDown handlers: SendMessage gets WM_SYSCOMMAND with SC_MOVE +
        /// HTCAPTION, 0xF010 + 0x0002 = 0xF012, as wParam, so dragging the form or its top panel
        /// moves the borderless window.
        /// </summary>
        public const int WM_SYSCOMMAND = 0x0112;

        public const int SC_MOVE = 0xF010;

        public const int HTCAPTION = 0x0002;

        /// <summary>
        /// 1000 × 60 × 60 × 12 = 43,200,000 ms. Firstprocess hands UpdateData to the form's thread
        /// (SynchronizingObject), since GetQrCode changes the QR picture and the browser.
        /// </summary>
        System.Timers.Timer dataTimer = new System.Timers.Timer(1000 * 60 * 60 * 12); // 12小时自动刷新一次数据

        private System.Threading.Thread threadLogin;   // 启动程序的第一次启动的线程
        private System.Threading.Thread threadUpdate;  // 检查版本更新的线程
        private System.Threading.SynchronizationContext uiContext;  // the form's thread: Firstprocess changes controls through it

        /// <summary>
        /// Row picked by double-click or search. UpdateRowState later writes into this row, and null
        /// means none has been picked yet. The row itself is kept, so check-ins inserted above it
        /// while FrmInfo is open do not move the mark to another row.
        /// </summary>
        private DataGridViewRow openedRow = null; // 当前数据行
        /// <summary>
        /// Set true after a QR image is encoded, either in GetQrCode or on the QR tab. GetQrCode
        /// clears it before encoding, and tabControl_SelectedIndexChanged skips encoding while it
        /// is true.
        /// </summary>
        private bool QrCodeState = false; // 二维码创建完成状态
        private bool menuOpen = false; // 右键菜单打开状态
        /// <summary>
        /// Counts notice-scroll ticks in getMessageFromQueue. Past 300 the notice is hidden, and
        /// nothing resets it.
        /// </summary>
        private int flashtimes = 0; // 网页提示信息滚动计数
        private int refreshTicks = 0; // 释放内存计数
        /// <summary>
        /// True only while the menu-driven self-check runs. It decides whether CheckUpdate shows
        /// message boxes.
        /// </summary>
        private bool manualCheck = false; // 手动检查更新状态



        /// <summary>
        /// One log4net logger named after FrmService, shared by every method here for both info and
        /// error entries.
        /// </summary>
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Holds the tooltip, tray icon, menus, image list and timerMessage, which Dispose releases
        /// together.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.ToolTip toolTip1;
        private System.Windows.Forms.Label lbTitle;
        private System.Windows.Forms.Panel pnTop;
        private System.Windows.Forms.NotifyIcon notifyIcon;
        private System.Windows.Forms.TabControl tabControl;
        private System.Windows.Forms.TabPage tabPageList;
        private System.Windows.Forms.TabPage tabPage1;
        private System.Windows.Forms.WebBrowser ieBrowser;
        private System.Windows.Forms.DataGridView dataGridView1;
        private System.Windows.Forms.PictureBox pictureBoxQrCode;
        private System.Windows.Forms.Button btnPrint;
        private System.Drawing.Printing.PrintDocument printDocument;
        private System.Windows.Forms.PictureBox pictureBoxLogo;
        private System.Windows.Forms.ContextMenuStrip contextMenuStrip;
        private System.Windows.Forms.ToolStripMenuItem tsmExit;
        private System.Windows.Forms.ToolStripMenuItem tsmLinkUs;
        private System.Windows.Forms.ToolStripMenuItem tsmWebLink;
        private System.Windows.Forms.ToolStripMenuItem tsmAbout;
        private System.Windows.Forms.ToolStripMenuItem tsmVersion;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.Button btnSaveIMG;
        private System.Windows.Forms.SaveFileDialog saveFileDialogQrcodeIMG;
        private System.Windows.Forms.ContextMenuStrip contextMenuGrid;
        private System.Windows.Forms.ToolStripMenuItem tsmDeleteRow;
        private System.Windows.Forms.Label lbNotice;
        private System.Windows.Forms.ImageList imageList;
        private System.Windows.Forms.Timer timerMessage;
        private System.Windows.Forms.PictureBox pictureBoxStand;
        private System.Windows.Forms.PictureBox pictureBoxJump;
        private System.Windows.Forms.PictureBox pictureBoxCode;
        private System.Windows.Forms.DataGridViewTextBoxColumn Col_RSID;
        private System.Windows.Forms.DataGridViewTextBoxColumn Col_Time;
        private System.Windows.Forms.DataGridViewTextBoxColumn Col_Name;
        private System.Windows.Forms.DataGridViewTextBoxColumn Col_Status;
        private System.Windows.Forms.DataGridViewTextBoxColumn Col_IdCard;
        private System.Windows.Forms.DataGridViewTextBoxColumn Col_BizTime;
        private System.Windows.Forms.DataGridViewTextBoxColumn Col_BizName;
        private System.Windows.Forms.ToolStripMenuItem tsmDelete;
        private System.Windows.Forms.PictureBox pictureBoxSearch;
        private System.Windows.Forms.TextBox tbIDCard;

        #endregion

        #region DLL引入
        /// <summary>
        /// 引入动态库
        /// </summary>

        [DllImport("user32.dll", EntryPoint = "ReleaseCapture")]
        public static extern bool ReleaseCapture();
        /// <summary>
        /// Called only from the two MouseDown handlers, right after ReleaseCapture, to start a
        /// system-command window move.
        /// </summary>
        [DllImport("user32.dll", EntryPoint = "SendMessage")]
        public static extern bool SendMessage(IntPtr hwnd, int wMsg, int wParam, int lParam);
        /// <summary>
        /// Used on each FrmNews popup's handle before Show, animating for 1500 ms with the flags
        /// passed at the call.
        /// </summary>
        [DllImport("user32.dll", EntryPoint = "AnimateWindow")]
        public static extern bool AnimateWindow(System.IntPtr hwnd, int dwTime, int dwFlags);
        /// <summary>
        /// Called every sixth timer tick with -1 for both sizes, which asks Windows to trim the
        /// working set of the given process. The bool result is not checked.
        /// </summary>
        [DllImport("KERNEL32.DLL", EntryPoint = "SetProcessWorkingSetSize", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
        internal static extern bool SetProcessWorkingSetSize(IntPtr pProcess, int dwMinimumWorkingSetSize, int dwMaximumWorkingSetSize);
        [DllImport("KERNEL32.DLL", EntryPoint = "GetCurrentProcess", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
        internal static extern IntPtr GetCurrentProcess();
        [DllImport("user32.dll", EntryPoint = "GetWindowLong", SetLastError = true)]
        public static extern int GetWindowLong(IntPtr hWnd, int nIndex);
        [System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint = "SetClassLong",CharSet = CharSet.Auto)]
        public static extern int SetClassLong(IntPtr hwnd,  int nIndex,  int dwNewLong);
        [System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint = "GetClassLong", CharSet = CharSet.Auto)]
        public static extern int GetClassLong(IntPtr hwnd, int nIndex);
        #endregion

        #region 构造方法
        /// <summary>
        /// 构造方法
        /// </summary>
        public FrmService()
        {
            // Builds all controls first. The positioning below reads this.Width and this.Height,
            // which the designer sets through ClientSize 337 × 475.
            InitializeComponent();

            #region 窗体移动到右下角
            try
            {
                // Turns off cross-thread checks for all controls. Firstprocess and CheckUpdate run
                // off the UI thread; what they do to controls is handed to the form's thread.
                Control.CheckForIllegalCrossThreadCalls = false;  // 跨线程访问控件
                // Example: a working area 1920 wide and 1040 tall with the 337 × 475 form gives x
                // = 1920 − 337 − 5 = 1578 and y = 1040 − 475 − 5 = 560, just inside the
                // bottom-right corner.
                int x = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Right - this.Width - 5;
                int y = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Bottom - this.Height - 5;
                System.Drawing.Point p = new System.Drawing.Point(x, y);
                this.PointToScreen(p);
                // The designer's CenterScreen would override the Location set next.
                this.StartPosition = FormStartPosition.Manual;
                this.Location = p;
            }
            catch (Exception)
            {
            }
            #endregion
        }
        #endregion

        #region 窗体加载时初始化事件
        /// <summary>
        /// 窗体加载时初始化事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void FrmService_Load(object sender, EventArgs e)
        {
            #region 美化DataGridView

            try
            {
                // The grid sits at y −6, so 401 px reaches y 395 and covers the notice browser at
                // y 314. The grid stays at this height until a login returns a message server,
                // which sets it to 318.
                this.dataGridView1.Height = 401;
                // this.Left is a screen coordinate, so this puts the box well beyond the top
                // panel's right edge, where it is not seen but can still take keyboard focus.
                tbIDCard.Left = this.Left + this.Width + 100;
                // 初始化提示
                toolTip1.ShowAlways = true;
                SetToolTip(pictureBoxStand, "最小化");
                SetToolTip(pictureBoxCode, "二维码");
                SetToolTip(pictureBoxSearch, "搜索");
                SetToolTip(pictureBoxJump, "开票平台");



                //设置样式
                DataGridViewCellStyle dataGridViewCellStyle2 = new DataGridViewCellStyle();

                DataGridViewCellStyle dataGridViewCellStyle3 = new DataGridViewCellStyle();

                dataGridViewCellStyle2.BackColor = Color.LightCyan;

                dataGridView1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;


                //对齐方式全部为居中
                dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
                // Header cells are centred bold text on light grey. EnableHeadersVisualStyles is
                // switched off below, because otherwise the theme would draw the headers and
                // ignore these colours.
                dataGridViewCellStyle3.BackColor = Color.FromArgb(237, 237, 237);
                dataGridViewCellStyle3.Font = new System.Drawing.Font("黑体", 9.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
                dataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black;
                dataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight;
                dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
                dataGridView1.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle3;

                //全部样式一样
                dataGridView1.EnableHeadersVisualStyles = false;
                dataGridView1.GridColor = System.Drawing.SystemColors.GradientInactiveCaption;
                dataGridView1.ReadOnly = true;


                dataGridView1.ForeColor = System.Drawing.Color.Black;
                //网格列标题的显示
                dataGridView1.RowHeadersVisible = false;

                //行高度
                dataGridView1.RowTemplate.Height = 20;
                //行的字体
                dataGridView1.Font = new System.Drawing.Font("黑体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
                //不允许选中单元格
                dataGridView1.RowTemplate.ReadOnly = true;
                // Body cells are left-aligned, while the header style above stays centred.
                dataGridView1.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
                log.Info("从业务接口获取WebService参数：" + AppSettings.AppVersion);
                // Login and setup run on threadLogin so the web-service calls do not hold up Load.
                uiContext = SynchronizationContext.Current;
                // tabControl_SelectedIndexChanged polls this thread's IsAlive to know when to stop
                // waiting for QR content. If anything above throws, the thread is never started.
                threadLogin = new Thread(Firstprocess);
                threadLogin.Start();

            }
            catch (Exception ex)
            {
                // An error here shows a box and logs it. Login is then not started, so no
                // listener, update check or refresh timer runs.
                System.Windows.Forms.MessageBox.Show(ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                log.Error("美化表格异常：" + ex.Message);
            }
            #endregion



        }
        #endregion

        #region 接收消息处理方法
        /// <summary>
        /// 检查版本更新
        /// </summary>
        private void CheckUpdate()
        {
            // Runs in two ways: on threadUpdate at startup with manualCheck false, and on the
            // form's thread from the self-check menu with manualCheck true. Only the latter shows
            // boxes for failures and for the up-to-date case.
            try
            {
                Application.DoEvents();
                zhfwpt.cc.vicp.welreza.YYWebService yysvr = new YYWebService();
                string result = yysvr.FetchNotice();
                log.Info("从业务接口CheckUpdate获取返回的结果");
                ExtendedResponse notice = ResponseParser.ParseExtendedResponse(result);

                // Constant.CHECKSUCCESS is the success code. Any other code from FetchNotice ends
                // the check without an update.
                if (!notice.GetReturnCode().Equals(Constant.CHECKSUCCESS))
                {
                    if (manualCheck)//仅在手动检查时提示
                    {
                        System.Windows.Forms.MessageBox.Show("业务系统没打开排队采集状态，请联系相关人员开通，重新打开本服务", "提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    }
                    return;
                }
                // This is an exact string match, so any difference from the server version, higher
                // or lower, goes on toward an update. For example, "2.1" and "2.10" count as
                // different.
                if (notice.GetVersion().Equals(AppSettings.AppVersion))
                {
                    if (manualCheck)
                    {
                        System.Windows.Forms.MessageBox.Show("当前已是最新版本", "提示", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                    return;
                }
                // When the server's update flag equals CHECKSUCCESS, the automatic check stops
                // here. In that case only the menu self-check goes on to download the file list
                // and update.
                if (notice.GetUpdateFlag().Equals(Constant.CHECKSUCCESS) && !manualCheck)
                {                    
                    return;
                }

                result = yysvr.getBbcb();
                log.Info("从业务接口获取返回的结果CheckUpdate为：" + result);
                // The item list from getBbcb has its own return code, checked the same way as the
                // notice.
                FileListResponse fileList = ResponseParser.ParseItemListResponse(result);
                if (!fileList.GetReturnCode().Equals(Constant.CHECKSUCCESS))
                {
                    if (manualCheck)//仅在手动检查时提示
                    {
                        System.Windows.Forms.MessageBox.Show("业务系统没打开排队采集状态，请联系相关人员开通，重新打开本服务", "提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    }
                    return;
                }

                // Item names become keys, so a repeated name makes Add throw. The catch below then
                // ends the check without writing a file or starting the updater.
                Dictionary<String, String> files = new Dictionary<string, string>();
                for (int i = 0; i < fileList.GetItems().Count; i++)
                {
                    Application.DoEvents();
                    files.Add(fileList.GetItems()[i].GetName(), fileList.GetItems()[i].GetValue());

                }

                // A false result, from a write error or a missing file, ends the check without a
                // message and the app keeps running.
                bool outcome = WriteUpdateFile(notice.GetVersion(), files);
                if (!outcome)
                {
                    return;
                }
                // The box blocks the calling thread until it is closed, so the updater starts only
                // after the user clicks OK.
                System.Windows.Forms.MessageBox.Show("更新开始", "提示", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                // Update.exe is started from the startup folder, then this process exits at once.
                // Path.Combine: under Mono a path joined with a backslash starts the program from the
                // wrong folder, where it finds neither its assemblies nor its config.
                System.Diagnostics.Process.Start(System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "Update.exe"));

                // ExitApp moves to the form's thread if needed and ends the process, so nothing
                // after the updater start runs.
                ExitApp();
            }
            catch (Exception ex)
            {
                // Logs the full exception with its stack. On the automatic path this log entry is
                // the only trace of a failure.
                log.Error("创建二维码异常：" + ex.ToString());
                if (manualCheck)
                {
                    System.Windows.Forms.MessageBox.Show("检查更新异常", "提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
            }

        }

        /// <summary>
        /// Writes the version and each name/value pair into the dated update file in the startup
        /// folder. It returns true only when the file exists after flushing; any exception returns
        /// false.
        /// </summary>
        private bool WriteUpdateFile(String version, Dictionary<string, string> files)
        {
            System.IO.FileStream fs = null;
            System.IO.StreamWriter sw = null;
            try
            {
                // The updater reads today's file of this name, as gb2312. FileMode.Create
                // overwrites an earlier file of the same day.
                string fileName = System.Windows.Forms.Application.StartupPath + "\\update_"
                                    + DateTime.Now.ToString("yyyy-MM-dd") + ".log";

                // Builds "version@name#value@…". The Substring then cuts the last separator. For
                // example, version "2.1" and {a:1} give "2.1@a#1@", which is written as "2.1@a#1".
                string txt = version + "@";
                foreach (string k in files.Keys)
                {
                    Application.DoEvents();
                    txt = txt + k + "#" + files[k] + "@";
                }
                // With no items, "2.1@" becomes "2.1", so the file then holds only the version.
                txt = txt.Substring(0, txt.Length - 1);
                fs = new System.IO.FileStream(fileName, System.IO.FileMode.Create);
                sw = new System.IO.StreamWriter(fs, System.Text.Encoding.GetEncoding("gb2312"));
                sw.Write(txt);

                sw.Flush();
                // The existence check runs after Flush, so a true result means the file is on disk
                // under the expected name.
                if (!System.IO.File.Exists(fileName))
                {
                    log.Info("写入升级文件；" + fileName + "失败!");
                    return false;
                }
                else
                {
                    return true;
                }


            }
            catch (Exception e)
            {
                log.Error(e.Message);
                return false;
            }
            finally
            {
                try
                {
                    // sw is still null if creating the stream or writer threw, and the exception
                    // that raises here is caught and logged. Closing sw also closes fs, so the
                    // second Close finds the stream already closed.
                    sw.Close();
                    fs.Close();
                }
                catch (Exception e)
                {
                    log.Error(e.Message);
                }

            }


        }


        /// <summary>
        /// 定时处理队列信息
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void getMessageFromQueue(object sender, EventArgs e)
        {
            // Runs on the form's thread every timerMessage tick (1000 ms) and handles at most one
            // queued message per tick, so a burst of 10 messages takes about 10 s to show.
            try
            {
                Application.DoEvents();
                // 获取预约消息
                getReceiveMsgByMq();
                // refreshTicks counts 0..5. Every sixth tick, about 6 s at the 1000 ms interval,
                // focus returns to tbIDCard and the working set is trimmed.
                if (5 != refreshTicks)
                {
                    refreshTicks++;
                }
                else
                {
                    // Focus is left alone while the tray menu is open. menuOpen is set by that
                    // menu's Opening and Closing events.
                    if (!menuOpen) {

                        this.tbIDCard.Focus();

                    }
                    // 释放进程占用的工作集内存
                    SetProcessWorkingSetSize(Process.GetCurrentProcess().Handle, -1, -1);
                    refreshTicks = 0;
                }


                // 网页提示信息动态滚动
                if (flashtimes > 300)
                {
                    // After 301 ticks, about five minutes, the notice stays hidden for the rest of
                    // the run.
                    lbNotice.Visible = false;
                }
                else
                {
                    // With designer values the label starts at Left 100 and moves 5 px per tick,
                    // reaching 30 after 14 ticks. It then jumps back to pnTop.Width −
                    // lbNotice.Width, which is 337 − 217 = 120 with the designer sizes, and
                    // scrolls again.
                    if (lbNotice.Left > 30)
                    {
                        lbNotice.Left = lbNotice.Left - 5;
                    }
                    else
                    {
                        lbNotice.Left = pnTop.Width - lbNotice.Width;

                    }
                    flashtimes++;
                }




            }
            catch (Exception ex)
            {
                log.Error("解析Queue信息：" + ex.Message);
            }
        }
        #endregion

        #region 私有方法
        /// <summary>
        /// 处理队列中的消息
        /// </summary>
        private void getReceiveMsgByMq()
        {
            try
            {
                string message = "";
                if (queue.Count > 0)
                {
                    lock (queue)
                    {
                        // Only one message is taken per call, and the rest wait for later ticks.
                        message = queue.Dequeue();
                    }
                    Application.DoEvents();

                    // 添加气泡提示
                    if (!notifyIcon.Visible)
                    {
                        // The balloon tip below is shown through notifyIcon, so the icon is made
                        // visible first.
                        notifyIcon.Visible = true;
                    }


                    //防止推送空值
                    if(message.IndexOf("|") > 0)
                    {
                        // A check-in needs four '|' fields; for example "A|123|09:00|B" gives name
                        // A, ID 123, time 09:00 and business B. Fields after the fourth are
                        // ignored. With fewer fields parts[j++] throws, the catch logs it and the
                        // message is lost. A message whose first '|' is at position 0 fails the
                        // test above and is handled by the branches below.
                        string[] parts = message.Split('|');
                        int j = 0;
                        string name = parts[j++];
                        string idCard = parts[j++];
                        string bizTime = parts[j++];
                        string bizName = parts[j++];

                        // The row number is one more than the current row count, so with 3 rows
                        // the new row gets 4. It is not renumbered when rows are removed.
                        int k = dataGridView1.Rows.Count + 1;
                        DataGridViewRow dataGridRow = new DataGridViewRow();
                        dataGridRow.CreateCells(dataGridView1);
                        int n = 0;
                        // Cells follow the column order: RSID, time, name, status, ID number,
                        // business time, business name.
                        dataGridRow.Cells[n++].Value = k;
                        dataGridRow.Cells[n++].Value = System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                        dataGridRow.Cells[n++].Value = name;
                        dataGridRow.Cells[n++].Value = "已签到";
                        dataGridRow.Cells[n++].Value = idCard;
                        dataGridRow.Cells[n++].Value = bizTime;
                        dataGridRow.Cells[n++].Value = bizName;
                        // Inserting at index 0 keeps the newest check-in at the top, which is also
                        // where the search starts.
                        dataGridView1.Rows.Insert(0, dataGridRow);

                        // The balloon shows for the 1000 ms timeout given here. Clicking it runs
                        // notifyIcon_BalloonTipClicked, which brings the window forward.
                        notifyIcon.ShowBalloonTip(1000, System.Windows.Forms.Application.ProductName, "恭喜！您排队的信息到啦！请继续办理业务。", ToolTipIcon.Info);
                    }
                    else if (message.Equals("更新开始"))
                    {
                        // This exact text re-runs login and rebuilds the QR code and notice page
                        // instead of adding a row.
                        GetQrCode();
                        log.Info("推送更新开始");
                    }
                    else
                    {
                        // Any other text, including an empty message, opens a FrmNews popup
                        // showing that text.
                        FrmNews newsF = new FrmNews(message);
                        AnimateWindow(newsF.Handle, 1500, 0x00080000 | 0x00020000 | 0x0008);
                        newsF.Show();
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error("从MQ加载内容异常：" + ex.Message);
            }
        }

        /// <summary>
        /// 重新登录并更新服务参数
        /// </summary>
        /// <returns></returns>
        private string LoginAgain()
        {
            // Returns the raw login response on success. It returns "" when the code is not
            // CHECKSUCCESS, when the validity flag rejects, or when anything throws. GetQrCode
            // treats "" as the signal to stop. Both of its callers, the queue message and the
            // 12-hour timer, run it on the form's thread.
            try
            {

                // The machine code is built only once. Later logins reuse machineCode, which
                // Firstprocess fills at startup.
                if (machineCode.Trim().Length == 0)
                {
                    // 获取机器码
                    HardwareInfoReader reader = new HardwareInfoReader();
                    machineCode = reader.GetBaseBoardSerialNumber();
                    machineCode = machineCode + "@@" + reader.GetBiosSerialNumber();
                    machineCode = machineCode + "@@" + reader.GetDiskSerialNumber();
                    machineCode = machineCode + "@@" + reader.GetEnabledMacAddress();
                    machineCode = Regex.Replace(machineCode, "\\s", "");
                }
                Application.DoEvents();
                zhfwpt.cc.vicp.welreza.YYWebService ws = new YYWebService();
                string outInfo = ws.login(machineCode);
                log.Info("调取login返回结果");
                DetailedResponse loginInfo = ResponseParser.ParseDetailedResponse(outInfo);

                if (!loginInfo.GetReturnCode().Equals(Constant.CHECKSUCCESS))
                {
                    System.Windows.Forms.MessageBox.Show(loginInfo.GetMsg(), "提示", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return "";
                }
                // An empty validity flag passes. Any non-empty value other than "1", such as "0",
                // shows the server's message and fails the login.
                if (loginInfo.GetIsValid().Length > 0 && !loginInfo.GetIsValid().Equals("1"))
                {
                    System.Windows.Forms.MessageBox.Show(loginInfo.GetValidMsg(), "提示", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return "";
                }

                //更新消息服务器地址
                if (loginInfo.GetMessageServer().Trim().Length != 0)
                {
                    // Blank fields leave the earlier AppSettings values in place, so a partial
                    // response updates only what it carries.
                    AppSettings.MessageServer = loginInfo.GetMessageServer();
                    // Shrinks the grid from 401 to 318 px. Starting at y −6, it then ends at 312,
                    // so the notice browser at y 314 shows below it.
                    dataGridView1.Height = 318;
                }
                //更新二维码服务端接口地址
                if (loginInfo.GetDispatcherServer().Trim().Length != 0)
                {
                    AppSettings.ServerHost = loginInfo.GetDispatcherServer();

                }
                //更新业务预约ID
                if (loginInfo.GetTermYyId().Trim().Length != 0)
                {
                    AppSettings.ClientId = loginInfo.GetTermYyId();
                }
                //更新二维码内容
                if (loginInfo.GetQrCodeContent().Trim().Length != 0)
                {
                    AppSettings.QrCodeUrl = loginInfo.GetQrCodeContent();
                }
                return outInfo;
            }
            catch (Exception ex)
            {
                log.Error("从MQ加载内容异常111：" + ex.Message);
            }
            return "";
        }

        /// <summary>
        /// 刷新服务参数并生成二维码图片
        /// </summary>
        private void GetQrCode()
        {

            try
            {
                // A failed login leaves the current QR image, QrCodeState and browser page as they
                // were.
                string result = LoginAgain();
                if (result.Trim().Length == 0)
                {
                    return;
                }
                // Cleared before encoding, so a failed encode leaves it false and the QR tab
                // encodes again on its next selection.
                QrCodeState = false;
                //判断生成二维码
                if (AppSettings.QrCodeUrl.Trim().Length != 0)
                {
                    // A blank QrCodeUrl skips encoding and leaves QrCodeState false, but the
                    // browser below is still navigated.
                    ThoughtWorks.QRCode.Codec.QRCodeEncoder qrCodeEncoder = new ThoughtWorks.QRCode.Codec.QRCodeEncoder();
                    qrCodeEncoder.QRCodeVersion = 0;
                    pictureBoxQrCode.Image = qrCodeEncoder.Encode(AppSettings.QrCodeUrl, System.Text.Encoding.UTF8);
                    // Refresh repaints the picture box at once rather than waiting for the next
                    // paint message.
                    pictureBoxQrCode.Refresh();
                    QrCodeState = true; //生成二维码状态
                    log.Info("二维码图片生成成功");
                }
                //设置网页
                ieBrowser.Navigate(AppSettings.MessageServer);


            }
            catch (Exception ex)
            {
                log.Error("生成二维码图片异常：" + ex.Message);
            }

        }

        /// <summary>
        /// 定时更新数据
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void UpdateData(object sender, ElapsedEventArgs e)
        {
            try
            {
                // Runs on the form's thread because dataTimer.SynchronizingObject is the form.
                // Errors inside GetQrCode are already logged there, so this catch sees only what
                // escapes it.
                GetQrCode();
                log.Info("##########结束定时更新Yymc___________");
            }
            catch (Exception ex)
            {
                log.Error("定时调用更新服务器地址发生异常：" + ex.Message);
            }
        }

        /// <summary>
        /// 设置网页控件样式
        /// </summary>
        /// <param name="browser"></param>
        private void SetRegistry(WebBrowser browser)
        {
            try
            {
                // Sets only WebBrowser properties: it hides script error dialogs and turns off the
                // page context menu, browser shortcuts, drag-and-drop and scroll bars.
                browser.ScriptErrorsSuppressed = true;
                browser.IsWebBrowserContextMenuEnabled = false;
                browser.WebBrowserShortcutsEnabled = false;
                browser.AllowWebBrowserDrop = false;
                browser.ScrollBarsEnabled = false;
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// 设置网页控件的浏览器兼容模式
        /// </summary>
        public void setIEComp()
        {
            try
            {
                // The FEATURE_BROWSER_EMULATION setting is looked up by executable name, so the
                // value is named after the running process's file.
                string appName = Process.GetCurrentProcess().ProcessName + ".exe";
                // Opened under HKEY_LOCAL_MACHINE for writing. A missing key gives null and
                // nothing is written, and missing rights throw into the outer catch, which logs
                // the error.
                RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION", RegistryKeyPermissionCheck.ReadWriteSubTree);
                int ie9Mode = 9999;
                int ie8Mode = 8888;
                System.Version version = ieBrowser.Version;
                int mode = ie9Mode;
                try
                {
                    string[] parts = version.ToString().Split('.');
                    int major = 0;
                    int.TryParse(parts[0], out major);
                    // mode stays at ie9Mode when the major version is 9 or 0, or when parsing
                    // fails. Any other major version selects ie8Mode.
                    if (major != 0)
                    {
                        if (major == 9)
                        {
                            mode = ie9Mode;
                        }
                        else
                        {
                            mode = ie8Mode;
                        }
                    }
                }
                catch
                {
                    mode = ie9Mode;
                }
                if (key != null)
                {
                    try
                    {
                        // Written as a DWORD under the process's file name, replacing any earlier
                        // value. Errors while writing or closing are dropped.
                        key.SetValue(appName, mode, RegistryValueKind.DWord);
                        key.Close();
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error("设置浏览器兼容模式异常：" + ex.Message);
            }
        }

        /// <summary>
        /// 设置控件提示
        /// </summary>
        /// <param name="control"></param>
        /// <param name="text"></param>
        private void SetToolTip(Control control, string text)
        {
            try
            {
                // Failures are swallowed, so a bad control leaves no tooltip and no log entry.
                toolTip1.SetToolTip(control, text);
            }
            catch (Exception)
            {
            }
        }


        /// <summary>
        /// Hides the window and tray icon, frees the browser and the form, then ends the process.
        /// It is called from the exit menu, from CheckUpdate after starting the updater, and from
        /// Firstprocess when login throws.
        /// </summary>
        private void ExitApp()
        {
            // From another thread the whole call goes to the form's own thread: under Mono, hiding
            // the form from another thread waits for good.
            if (this.InvokeRequired)
            {
                this.Invoke(new MethodInvoker(ExitApp));
                return;
            }

            try
            {
                fHideWin();
                this.notifyIcon.Visible = false;                         
                this.ieBrowser.Dispose();
                base.Dispose();
                this.Close();
                Application.Exit();
            }
            catch (Exception ee)
            {
                log.Error(ee.Message);

            }
            finally
            {
                // 结束程序
                try
                {
                    // Environment.Exit ends the process with code 0 whether or not the steps above
                    // threw.
                    Environment.Exit(0);
                    System.Windows.Forms.Application.Exit();
                }
                catch (Exception ex)
                {
                    log.Error(ex.Message);
                }
            }

        }

        #endregion

        #region 关闭事件
        /// <summary>
        /// 窗体移动事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void FrmService_MouseDown(object sender, MouseEventArgs e)
        {
            try
            {
                // ReleaseCapture frees the mouse from the clicked control, so the system-command
                // move started by SendMessage can follow the cursor.
                ReleaseCapture();
                SendMessage(this.Handle, WM_SYSCOMMAND, SC_MOVE + HTCAPTION, 0);

            }
            catch (Exception)
            {
            }
        }

        private void pnTop_MouseDown(object sender, MouseEventArgs e)
        {
            try
            {
                ReleaseCapture();
                // Same drag handling for clicks on the top panel, which is docked over the form's
                // top edge and would otherwise catch the mouse first.
                SendMessage(this.Handle, WM_SYSCOMMAND, SC_MOVE + HTCAPTION, 0);

            }
            catch (Exception)
            {
            }
        }


        void dataGridView1_SortCompare(object sender, DataGridViewSortCompareEventArgs e)
        {
            try
            {
                // Col_RSID's Name is "RSID", so this matches that column. For any other column
                // Handled stays false and the grid's default comparison applies.
                if (e.Column.Name == "RSID")
                {
                    // Compares as integers so that 10 sorts after 9. For example, 3 and 7 give −4,
                    // so row 1 goes first. A null or non-numeric value throws and the empty catch
                    // leaves the default result.
                    e.SortResult = (Convert.ToInt32(dataGridView1.Rows[e.RowIndex1].Cells["RSID"].Value.ToString()) - Convert.ToInt32(dataGridView1.Rows[e.RowIndex2].Cells["RSID"].Value.ToString()));
                    e.Handled = true;
                }
            }
            catch (Exception)
            {
            }
        }

        private void dataGridView1_CellMouseDoubleClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            try
            {
                // A double-click on the header gives RowIndex −1, so this lookup throws and the
                // empty catch ignores the click.
                string name = (string)dataGridView1.Rows[e.RowIndex].Cells["Col_Name"].Value;
                string idCard = (string)dataGridView1.Rows[e.RowIndex].Cells["Col_IdCard"].Value;
                string bizTime = (string)dataGridView1.Rows[e.RowIndex].Cells["Col_BizTime"].Value;
                string bizName = (string)dataGridView1.Rows[e.RowIndex].Cells["Col_BizName"].Value;

                openedRow = dataGridView1.Rows[e.RowIndex];
                // FrmInfo gets UpdateRowState as its button callback. ShowDialog blocks until
                // FrmInfo closes, and openedRow is set before it opens.
                ButtonClickedDelegate onBtnClick = new ButtonClickedDelegate(UpdateRowState);
                FrmInfo frm = new FrmInfo(name,
                                         idCard,
                                         bizTime,
                                         bizName,
                                        true,
                                        onBtnClick);
                frm.ShowDialog();



            }
            catch (Exception)
            {
            }
        }

        private void FrmService_FormClosing(object sender, FormClosingEventArgs e)
        {
            try
            {
                // Hides the window to the tray without cancelling, so the close goes on.
                fHideWin();
                this.notifyIcon.Visible = false;
            }
            catch (Exception)
            {
            }
        }



        #endregion

        #region 窗体显示与隐藏
        /// <summary>
        /// 窗体放在最上面显示
        /// </summary>
        private void showWinTop()
        {
            try
            {
                this.Visible = true;
                this.WindowState = FormWindowState.Normal;
                this.ShowInTaskbar = true;
            }
            catch (Exception)
            {
            }

        }

        /// <summary>
        /// 窗体隐藏,任务栏新增气泡图标
        /// </summary>
        private void fHideWin()
        {
            try
            {
                // The tray icon stays visible while the window is hidden; clicking a balloon or
                // left-clicking the icon brings the window back.
                this.Visible = false;
                this.ShowInTaskbar = false;
                notifyIcon.Visible = true;
            }
            catch (Exception)
            {
            }
        }
        #endregion

        #region 气泡右键菜单

        private void notifyIcon_BalloonTipClicked(object sender, EventArgs e)
        {
            try
            {
                showWinTop();

                // Turning TopMost on and then off brings the window in front of others without
                // leaving it always on top.
                this.TopMost = true;
                this.Activate();
                this.TopMost = false;

            }
            catch (Exception)
            {
            }
        }

        private void FrmService_Resize(object sender, EventArgs e)
        {
            // 窗体最小化到任务栏
            try
            {
                // Minimizing, whether from the stand button or from the system, hides the window
                // to the tray.
                if (this.WindowState == FormWindowState.Minimized)
                {
                    fHideWin();
                }
            }
            catch (Exception)
            {
            }
        }

        private void btnPrint_Click(object sender, EventArgs e)
        {

            try
            {


                if (pictureBoxQrCode.Image == null)
                {
                    System.Windows.Forms.MessageBox.Show("二维码未生成", "提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }
                // UseEXDialog asks for the newer print dialog style, and the dialog edits
                // printDocument's settings before Print runs.
                PrintDialog printDialog = new PrintDialog();

                printDialog.UseEXDialog = true;

                printDialog.Document = printDocument;

                if (printDialog.ShowDialog(this) == DialogResult.OK)
                {
                    try
                    {
                        this.printDocument.Print();
                    }
                    catch (Exception)
                    {
                        // If Print throws, the controller's OnEndPrint is called directly to end
                        // the print job. Any error from it is swallowed by the outer catch.
                        printDocument.PrintController.OnEndPrint(printDocument, new System.Drawing.Printing.PrintEventArgs());
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        private void printDocument_PrintPage(object sender, PrintPageEventArgs e)
        {
            try
            {
                // Draws the QR image from the page origin, scaled to the picture box's width and
                // height, which are 250 × 250 in the designer.
                e.Graphics.DrawImage(pictureBoxQrCode.Image, 0, 0, pictureBoxQrCode.Width, pictureBoxQrCode.Height);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// 切换到二维码界面时生成二维码
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void tabControl_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {

                // Compares the tab's Name, set in the designer to "tabPage1". Selecting the list
                // tab does nothing here.
                if (tabControl.SelectedTab.Name == "tabPage1")
                {
                    this.btnPrint.Focus();
                    // Pumps messages every 100 ms while the login at start runs. A login that ended
                    // without QR content leaves the tab without a code.
                    while (AppSettings.QrCodeUrl.Trim().Length == 0)
                    {
                        if (threadLogin == null || !threadLogin.IsAlive)
                        {
                            return;
                        }
                        Application.DoEvents();
                        System.Threading.Thread.Sleep(100);
                    }
                    // A code already made by GetQrCode or on an earlier visit is kept as it is.
                    if (QrCodeState)
                    {
                        return;
                    }
                    // 显示生成的二维码图片
                    QRCodeEncoder qrCodeEncoder = new ThoughtWorks.QRCode.Codec.QRCodeEncoder();
                    qrCodeEncoder.QRCodeVersion = 0;
                    pictureBoxQrCode.Image = qrCodeEncoder.Encode(AppSettings.QrCodeUrl, System.Text.Encoding.UTF8);
                    QrCodeState = true;
                    log.Info("切换界面生成二维码成功");
                }
            }
            catch (Exception ex)
            {
                log.Error(ex.Message);
            }
        }

        private void notifyIcon_MouseDown(object sender, MouseEventArgs e)
        {
            try
            {
                // Restores the window only on a left click while minimized.
                if (e.Button == MouseButtons.Left)
                    if (this.WindowState == FormWindowState.Minimized)
                    {
                        showWinTop();
                    }
            }
            catch (Exception)
            {
            }
        }
        /// <summary>
        /// 退出程序
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void tsmExit_Click(object sender, EventArgs e)
        {
            try
            {
                // Only OK exits; Cancel or closing the box leaves the app running.
                DialogResult dialogRes = System.Windows.Forms.MessageBox.Show("确定关闭我帮开票系统？", "提示", System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Question);
                //判断用户是否确认关闭窗口
                if (dialogRes == DialogResult.OK)
                {
                    ExitApp();
                }
            }
            catch (Exception)
            {
            }
        }


        private void tsmWebLink_Click(object sender, EventArgs e)
        {

            try
            {
                // Opens the QR content address in a 1024 × 768 FrmWeb window. It is not modal, so
                // several can be open.
                FrmWeb frmWeb = new FrmWeb("服务台", AppSettings.QrCodeUrl, 1024, 768);
                frmWeb.Show();

            }
            catch (Exception)
            {
            }
        }

        private void tsmLinkUs_Click(object sender, EventArgs e)
        {
            //联系我们
            try
            {
                // Only shows a message box; nothing is dialled.
                System.Windows.Forms.MessageBox.Show("tel:010-00000000", "热线电话", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
            catch (Exception)
            {
            }
        }

        private void tsmAbout_Click(object sender, EventArgs e)
        {
            //关于
            try
            {
                //关于窗体
                FrmAbout frmAbout = new FrmAbout();
                // Modal, so the main window waits until the about window closes.
                frmAbout.ShowDialog();
            }
            catch (Exception)
            {
            }
        }


        private void tsmVersion_Click(object sender, EventArgs e)
        {
            try
            {
                // Turns on message boxes for this run of CheckUpdate. The flag is reset afterwards
                // unless CheckUpdate exits the app first.
                manualCheck = true;
                //系统自检
                CheckUpdate();
                manualCheck = false;
            }                                 
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// 保存二维码图片
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnSaveIMG_Click(object sender, EventArgs e)
        {
            try
            {
                if (pictureBoxQrCode.Image == null)
                {
                    System.Windows.Forms.MessageBox.Show("二维码未生成", "提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
                else
                {

                    if (this.saveFileDialogQrcodeIMG.ShowDialog() == DialogResult.OK)
                    {
                        // ImageFormat.Png writes PNG data whatever extension was typed, and the
                        // dialog filter offers only .png.
                        pictureBoxQrCode.Image.Save(saveFileDialogQrcodeIMG.FileName, ImageFormat.Png);
                        System.Windows.Forms.MessageBox.Show("二维码保存成功", "保存二维码", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error("二维码保存异常" + ex.Message);
            }
        }

        private void tsmDeleteRow_Click(object sender, EventArgs e)
        {
            // 清理当前记录
            try
            {
                // With no rows there is nothing to remove, and no question is asked.
                if (dataGridView1.RowCount <= 0)
                    return;
                DialogResult dialogRes = System.Windows.Forms.MessageBox.Show("确认清理所有记录", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation);
                if (dialogRes == DialogResult.Yes)
                {

                    if (dataGridView1.CurrentCell.RowIndex != -1)
                    {
                        // Removes only the row holding the current cell. With no current cell,
                        // CurrentCell is null and the exception is logged.
                        dataGridView1.Rows.RemoveAt(dataGridView1.CurrentCell.RowIndex);
                    }

                }
            }
            catch (Exception ex)
            {
                log.Error("清空列表记录异常：" + ex.Message);
            }
        }

        #endregion

        #region 辅助方法


        #region 按钮图片切换
        //鼠标进入按钮，改变图片，提示信息
        private void pictureBoxStand_MouseHover(object sender, EventArgs e)
        {
            try
            {
                // MouseHover and MouseLeave swap between the hover and normal bitmaps. The same
                // pattern repeats for the code and search buttons below.
                pictureBoxStand.Image = Properties.Resources.LoadStandHoverBitmap();
            }
            catch (Exception)
            {
            }
        }

        //鼠标离开按钮，原图
        private void pictureBoxStand_MouseLeave(object sender, EventArgs e)
        {
            try
            {

                pictureBoxStand.Image = Properties.Resources.LoadStandBitmap();

            }
            catch (Exception)
            {
            }
        }
        //鼠标离开按钮，原图
        private void pictureBoxCode_MouseLeave(object sender, EventArgs e)
        {
            try
            {

                pictureBoxCode.Image = Properties.Resources.LoadCodeBitmap();

            }
            catch (Exception)
            {
            }
        }
        //鼠标进入按钮，改变图片
        private void pictureBoxCode_MouseHover(object sender, EventArgs e)
        {
            try
            {

                pictureBoxCode.Image = Properties.Resources.LoadCodeHoverBitmap();

            }
            catch (Exception)
            {
            }
        }
        //点击按钮，界面最小化
        private void pictureBoxStand_Click(object sender, EventArgs e)
        {
            try
            {
                // Minimizing raises Resize, which hides the form to the tray. The next line resets
                // the hover image set on MouseHover.
                this.WindowState = FormWindowState.Minimized;
                pictureBoxStand.Image = Properties.Resources.LoadStandBitmap();

            }
            catch (Exception)
            {
            }
        }


        //点击按钮，进入二维码界面
        private void pictureBoxCode_Click(object sender, EventArgs e)
        {
            try
            {
                FrmCode codeForm = new FrmCode();
                // Modal; the button image is reset to normal only after FrmCode closes.
                codeForm.ShowDialog();
                pictureBoxCode.Image = Properties.Resources.LoadCodeBitmap();
            }
            catch (Exception)
            {
            }
        }


        //点击按钮，进入开票平台界面
        private void pictureBoxJump_Click(object sender, EventArgs e)
        {
            try
            {
                // Opens the dispatcher address from the last login in a 640 × 540 FrmWeb window.
                FrmWeb frmWeb = new FrmWeb("开票平台", AppSettings.ServerHost, 640, 540);
                frmWeb.Show();

            }
            catch (Exception)
            {
            }
        }

        //鼠标进入按钮，改变图片
        private void pictureBoxSearch_MouseHover(object sender, EventArgs e)
        {
            try
            {

                pictureBoxSearch.Image = Properties.Resources.LoadSearchHoverBitmap();

            }
            catch (Exception)
            {
            }
        }
        //鼠标离开按钮，原图
        private void pictureBoxSearch_MouseLeave(object sender, EventArgs e)
        {
            try
            {

                pictureBoxSearch.Image = Properties.Resources.LoadSearchBitmap();

            }
            catch (Exception)
            {
            }
        }

        private void tsmDelete_Click(object sender, EventArgs e)
        {
            //清空记录
            try
            {
                // An empty grid returns before the question is asked.
                if (dataGridView1.RowCount == 0)
                    return;
                DialogResult dialogRes = System.Windows.Forms.MessageBox.Show("确认清理选中记录", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation);
                if (dialogRes == DialogResult.Yes)
                {

                    // Walks backwards so removing row i does not move rows not yet visited. It
                    // removes rows whose status was set to Constant.NULLCHAR by UpdateRowState. A
                    // null status value throws and stops the loop.
                    for (int i = (dataGridView1.RowCount - 1); i >= 0; i--)
                    {
                        Application.DoEvents();
                        if (dataGridView1.Rows[i].Cells["Col_Status"].Value.Equals(Constant.NULLCHAR))
                        {
                            dataGridView1.Rows.RemoveAt(i);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error("清空记录异常：" + ex.Message);
            }
        }
        #endregion

        #region 搜索业务
        /// <summary>
        /// 搜索预约业务
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void pictureBoxSearch_Click(object sender, EventArgs e)
        {

            try
            {

                // Resets the hover image first, because the dialogs below can keep MouseLeave from
                // firing.
                pictureBoxSearch.Image = Properties.Resources.LoadSearchBitmap();

                // An empty grid gives a notice and opens no search box.
                if (dataGridView1.RowCount == 0)
                {
                    System.Windows.Forms.MessageBox.Show("业务记录为空", "提示", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return;
                }
                FrmSearch frmSrh = new FrmSearch();
                frmSrh.ShowDialog();
                // FrmSearch leaves the search text in AppSettings.SearchKey. Empty means
                // cancelled.
                if (AppSettings.SearchKey.Length == 0)
                {
                    return;
                }
                //模式匹配
                else
                {

                    bool found = false;
                    Int32 n = 0;
                    string key = AppSettings.SearchKey;
                    // Scans from row 0, the newest check-in, and stops at the first name that
                    // contains the key. For example, the key "ab" matches "xaby". A row with a
                    // null name throws, and the search ends with a log entry.
                    for (n = 0; n < dataGridView1.RowCount; n++)
                    {
                        Application.DoEvents();

                        string name = (string)dataGridView1.Rows[n].Cells["Col_Name"].Value;

                        // string.IndexOf(string) is case-sensitive and uses the current culture's
                        // comparison.
                        if (name.IndexOf(key) >= 0)
                        {
                            dataGridView1.Rows[n].Selected = true;
                            found = true;
                            break;
                        }
                    }
                    if (!found)
                    {
                        System.Windows.Forms.MessageBox.Show("记录未查询到", "提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    }
                    else
                    {
                        // n still indexes the matched row, because the loop broke there.
                        string name = (string)dataGridView1.Rows[n].Cells["Col_Name"].Value;
                        string idCard = (string)dataGridView1.Rows[n].Cells["Col_IdCard"].Value;
                        string bizTime = (string)dataGridView1.Rows[n].Cells["Col_BizTime"].Value;
                        string bizName = (string)dataGridView1.Rows[n].Cells["Col_BizName"].Value;
                        // From here the search path matches the double-click path: openedRow is
                        // set, then FrmInfo opens modally with UpdateRowState as its callback.
                        openedRow = dataGridView1.Rows[n];

                        ButtonClickedDelegate onBtnClick = new ButtonClickedDelegate(UpdateRowState);
                        FrmInfo frm = new FrmInfo(name,
                                                 idCard,
                                                bizTime,
                                                bizName,
                                                true,
                                                onBtnClick);
                        frm.ShowDialog();

                    }


                }
            }
            catch (Exception ex)
            {
                log.Error("搜索异常：" + ex.Message);
            }

        }
        #endregion

        #region 响应输入的身份证ID
        /// <summary>
        /// 响应输入的身份证ID
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void tbIDCard_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Only Enter acts; other keys type into the box as usual. The box is placed outside
            // the visible panel in Load and gets focus back every sixth tick, so text entered
            // while it has focus lands here.
            if (e.KeyChar == '\r')
            {
                string buffer = tbIDCard.Text;
                // Same field layout as a queued check-in, but a buffer with fewer than four fields
                // is dropped rather than throwing. Text with no '|', or with '|' only at position
                // 0, is also just cleared.
                if (buffer.IndexOf("|") > 0)
                {
                    string[] parts = buffer.Split('|');
                    if (parts.Length < 4)
                    {
                        tbIDCard.Text = "";
                        return;
                    }
                    int j = 0;
                    string name = parts[j++];
                    string idCard = parts[j++];
                    string bizTime = parts[j++];
                    string bizName = parts[j++];
                    // j now holds the row number, Rows.Count + 1, as in getReceiveMsgByMq.
                    j = dataGridView1.Rows.Count + 1;
                    DataGridViewRow dataGridRow = new DataGridViewRow();
                    dataGridRow.CreateCells(dataGridView1);
                    int n = 0;
                    dataGridRow.Cells[n++].Value = j;
                    dataGridRow.Cells[n++].Value = System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                    dataGridRow.Cells[n++].Value = name;
                    dataGridRow.Cells[n++].Value = "已签到";
                    dataGridRow.Cells[n++].Value = idCard;
                    dataGridRow.Cells[n++].Value = bizTime;
                    dataGridRow.Cells[n++].Value = bizName;
                    // Inserted at the top, like queued check-ins, but without a balloon tip.
                    dataGridView1.Rows.Insert(0, dataGridRow);
                }
                // Cleared on every Enter, so the next entry starts empty.
                tbIDCard.Text = "";
            }
        }

        /// <summary>
        /// Console右键操作
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void contextMenuStrip_Closing(object sender, ToolStripDropDownClosingEventArgs e)
        {
            menuOpen = false;
        }

        private void contextMenuStrip_Opening(object sender, System.ComponentModel.CancelEventArgs e)
        {
            menuOpen = true;
        }

        #endregion
        #endregion

        #region 更新相关接口
        /// <summary>
        /// 第一次启动执行同步业务参数信息
        /// </summary>
        private void Firstprocess()
        {
            // Order on threadLogin: login, browser, queue listener, update-check thread, then the
            // 12-hour timer. A refused login returns before the listener starts. An exception
            // shows a notice and exits the app.
            bool IfSuccess = false;
            // 业务参数取得
            try
            {
                // 获取机器码
                HardwareInfoReader reader = new HardwareInfoReader();
                // Example: board "X 1", BIOS "Y", disk "Z" and MAC "M" give "X1@@Y@@Z@@M" after
                // whitespace is removed. The web service receives this value at login.
                machineCode = reader.GetBaseBoardSerialNumber();
                machineCode = machineCode + "@@" + reader.GetBiosSerialNumber();
                machineCode = machineCode + "@@" + reader.GetDiskSerialNumber();
                machineCode = machineCode + "@@" + reader.GetEnabledMacAddress();
                machineCode = Regex.Replace(machineCode, "\\s", "");
                log.Info("本地计算机串号：" + machineCode);
                zhfwpt.cc.vicp.welreza.YYWebService ws = new YYWebService();
                // login is a blocking web-service call on threadLogin. A network failure throws
                // into the catch, which shows a notice and exits.
                string outInfo = ws.login(machineCode);
                log.Info("调取login返回结果");
                DetailedResponse loginInfo = ResponseParser.ParseDetailedResponse(outInfo);

                if (!loginInfo.GetReturnCode().Equals(Constant.CHECKSUCCESS))
                {
                    System.Windows.Forms.MessageBox.Show(loginInfo.GetMsg(), "提示", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return;
                }
                if (loginInfo.GetIsValid().Length > 0 && !loginInfo.GetIsValid().Equals("1"))
                {
                    System.Windows.Forms.MessageBox.Show(loginInfo.GetValidMsg(), "提示", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return;
                }
                //更新消息服务器地址
                if (loginInfo.GetMessageServer().Trim().Length != 0)
                {
                    AppSettings.MessageServer = loginInfo.GetMessageServer();
                    // Send blocks threadLogin until the form's thread has resized the grid.
                    uiContext.Send(delegate { dataGridView1.Height = 318; }, null);
                }
                //更新二维码服务端接口地址
                if (loginInfo.GetDispatcherServer().Trim().Length != 0)
                {
                    AppSettings.ServerHost = loginInfo.GetDispatcherServer();
                        
                }
                //更新业务预约ID
                if (loginInfo.GetTermYyId().Trim().Length != 0)
                {
                    AppSettings.ClientId = loginInfo.GetTermYyId();
                }
                //更新二维码内容
                if (loginInfo.GetQrCodeContent().Trim().Length != 0)
                {
                    AppSettings.QrCodeUrl = loginInfo.GetQrCodeContent();
                }

                log.Info("获取到业务预约ID为：" + AppSettings.ClientId);
                // Only this line sets IfSuccess, so a refusal or an exception above leaves it
                // false and the steps below are skipped.
                IfSuccess = true;
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show("亲，网络可能有点异常，请刷新后再试", "提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                log.Error("WebService接口调用异常：" + ex.Message);
                ExitApp();
            }

            try
            {
                if (!IfSuccess)
                {
                    return;
                }
            }
            catch (Exception ex)
            {
                log.Error(ex.Message);
            }

            //打开网页
            try
            {
                // The emulation value is written before the first Navigate so the page opens in
                // the chosen mode. The browser is driven from the form's own thread.
                uiContext.Send(delegate
                {
                    setIEComp();

                    SetRegistry(ieBrowser);

                    ieBrowser.Navigate(AppSettings.MessageServer);
                }, null);

            }
            catch (Exception ex)
            {
                log.Error(ex.Message);
            }

            // 启动消息接收
            try
            {
                // Starts filling queue, which the 1-second timer has been polling since the form
                // was built.
                queueListener = new QueueListener(queue);

                queueListener.Start();
            }
            catch (Exception ex)
            {
                log.Error(ex.Message);
            }

            // 检查版本更新
            try
            {
                // The automatic update check runs with manualCheck false, so it fails quietly.
                threadUpdate = new Thread(CheckUpdate);
                // Runs on its own thread so that threadLogin can go on to arm the timer without
                // waiting for the web calls.
                threadUpdate.Start();
            }
            catch (Exception ex)
            {
                log.Error(ex.Message);
            }

            // 设置定时器，定时请求接口
            try
            {
                // SynchronizingObject is set before the timer starts, so the first Elapsed already
                // runs on the form's thread. The timer repeats, first firing 12 hours after this
                // point.
                dataTimer.SynchronizingObject = this;
                dataTimer.Elapsed += new System.Timers.ElapsedEventHandler(UpdateData);
                dataTimer.Enabled = true;
                dataTimer.Start();
            }
            catch (Exception ex)
            {
                log.Error(ex.Message);
            }

        }
        #endregion


        #region 刷新网页方法
        /// <summary>
        /// 设置接收列状态
        /// </summary>
        private void UpdateRowState()
        {
            try
            {
                // openedRow is null until a row has been opened. The error is then swallowed.
                openedRow.Cells["Col_Status"].Value = Constant.NULLCHAR;
            }
            catch (Exception)
            {
            }
        }
        #endregion

        #region 窗体设计
        protected override void Dispose(bool disposing)
        {
            // components owns timerMessage and the tray icon, so disposing it stops the timer and
            // removes the icon along with the other components.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout: the grid and the notice browser share the list tab, the grid at y −6
        /// and 318 tall, the browser at y 314 and 81 tall. timerMessage is enabled here at 1000 ms,
        /// so queue polling starts once the message loop runs, before login ends.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmService));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.notifyIcon = new System.Windows.Forms.NotifyIcon(this.components);
            this.contextMenuStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.tsmWebLink = new System.Windows.Forms.ToolStripMenuItem();
            this.tsmAbout = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.tsmLinkUs = new System.Windows.Forms.ToolStripMenuItem();
            this.tsmVersion = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.tsmExit = new System.Windows.Forms.ToolStripMenuItem();
            this.tabControl = new System.Windows.Forms.TabControl();
            this.tabPageList = new System.Windows.Forms.TabPage();
            this.dataGridView1 = new System.Windows.Forms.DataGridView();
            this.Col_RSID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Col_Time = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Col_Name = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Col_Status = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Col_IdCard = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Col_BizTime = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Col_BizName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.contextMenuGrid = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.tsmDeleteRow = new System.Windows.Forms.ToolStripMenuItem();
            this.tsmDelete = new System.Windows.Forms.ToolStripMenuItem();
            this.ieBrowser = new System.Windows.Forms.WebBrowser();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.btnSaveIMG = new System.Windows.Forms.Button();
            this.pictureBoxLogo = new System.Windows.Forms.PictureBox();
            this.btnPrint = new System.Windows.Forms.Button();
            this.pictureBoxQrCode = new System.Windows.Forms.PictureBox();
            this.imageList = new System.Windows.Forms.ImageList(this.components);
            this.printDocument = new System.Drawing.Printing.PrintDocument();
            this.saveFileDialogQrcodeIMG = new System.Windows.Forms.SaveFileDialog();
            this.timerMessage = new System.Windows.Forms.Timer(this.components);
            this.pnTop = new System.Windows.Forms.Panel();
            this.pictureBoxSearch = new System.Windows.Forms.PictureBox();
            this.pictureBoxJump = new System.Windows.Forms.PictureBox();
            this.pictureBoxCode = new System.Windows.Forms.PictureBox();
            this.pictureBoxStand = new System.Windows.Forms.PictureBox();
            this.lbNotice = new System.Windows.Forms.Label();
            this.lbTitle = new System.Windows.Forms.Label();
            this.tbIDCard = new System.Windows.Forms.TextBox();
            this.contextMenuStrip.SuspendLayout();
            this.tabControl.SuspendLayout();
            this.tabPageList.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView1)).BeginInit();
            this.contextMenuGrid.SuspendLayout();
            this.tabPage1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxLogo)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxQrCode)).BeginInit();
            this.pnTop.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxSearch)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxJump)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxCode)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxStand)).BeginInit();
            this.SuspendLayout();
            // 
            // notifyIcon
            // 
            this.notifyIcon.ContextMenuStrip = this.contextMenuStrip;
            this.notifyIcon.Icon = ((System.Drawing.Icon)(resources.GetObject("notifyIcon.Icon")));
            this.notifyIcon.Text = "我帮开票";
            this.notifyIcon.Visible = true;
            this.notifyIcon.BalloonTipClicked += new System.EventHandler(this.notifyIcon_BalloonTipClicked);
            this.notifyIcon.MouseDown += new System.Windows.Forms.MouseEventHandler(this.notifyIcon_MouseDown);
            // 
            // contextMenuStrip
            // 
            this.contextMenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.tsmWebLink,
            this.tsmAbout,
            this.toolStripSeparator1,
            this.tsmLinkUs,
            this.tsmVersion,
            this.toolStripSeparator2,
            this.tsmExit});
            this.contextMenuStrip.Name = "contextMenuStrip";
            this.contextMenuStrip.Size = new System.Drawing.Size(153, 148);
            this.contextMenuStrip.Closing += new System.Windows.Forms.ToolStripDropDownClosingEventHandler(this.contextMenuStrip_Closing);
            this.contextMenuStrip.Opening += new System.ComponentModel.CancelEventHandler(this.contextMenuStrip_Opening);
            // 
            // tsmWebLink
            // 
            this.tsmWebLink.Name = "tsmWebLink";
            this.tsmWebLink.Size = new System.Drawing.Size(152, 22);
            this.tsmWebLink.Text = "服务台";
            this.tsmWebLink.Click += new System.EventHandler(this.tsmWebLink_Click);
            // 
            // tsmAbout
            // 
            this.tsmAbout.Name = "tsmAbout";
            this.tsmAbout.Size = new System.Drawing.Size(152, 22);
            this.tsmAbout.Text = "关于";
            this.tsmAbout.Click += new System.EventHandler(this.tsmAbout_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(149, 6);
            // 
            // tsmLinkUs
            // 
            this.tsmLinkUs.Name = "tsmLinkUs";
            this.tsmLinkUs.Size = new System.Drawing.Size(152, 22);
            this.tsmLinkUs.Text = "热线电话";
            this.tsmLinkUs.Click += new System.EventHandler(this.tsmLinkUs_Click);
            // 
            // tsmVersion
            // 
            this.tsmVersion.Name = "tsmVersion";
            this.tsmVersion.Size = new System.Drawing.Size(152, 22);
            this.tsmVersion.Text = "系统自检";
            this.tsmVersion.Click += new System.EventHandler(this.tsmVersion_Click);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            this.toolStripSeparator2.Size = new System.Drawing.Size(149, 6);
            // 
            // tsmExit
            // 
            this.tsmExit.Name = "tsmExit";
            this.tsmExit.Size = new System.Drawing.Size(152, 22);
            this.tsmExit.Text = "退出";
            this.tsmExit.Click += new System.EventHandler(this.tsmExit_Click);
            // 
            // tabControl
            // 
            this.tabControl.Alignment = System.Windows.Forms.TabAlignment.Bottom;
            this.tabControl.Controls.Add(this.tabPageList);
            this.tabControl.Controls.Add(this.tabPage1);
            this.tabControl.Font = new System.Drawing.Font("黑体", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.tabControl.ImageList = this.imageList;
            this.tabControl.ItemSize = new System.Drawing.Size(167, 24);
            this.tabControl.Location = new System.Drawing.Point(0, 42);
            this.tabControl.Margin = new System.Windows.Forms.Padding(0);
            this.tabControl.Name = "tabControl";
            this.tabControl.Padding = new System.Drawing.Point(0, 0);
            this.tabControl.SelectedIndex = 0;
            this.tabControl.Size = new System.Drawing.Size(337, 428);
            this.tabControl.SizeMode = System.Windows.Forms.TabSizeMode.Fixed;
            this.tabControl.TabIndex = 8;
            this.tabControl.SelectedIndexChanged += new System.EventHandler(this.tabControl_SelectedIndexChanged);
            // 
            // tabPageList
            // 
            this.tabPageList.BackColor = System.Drawing.Color.Silver;
            this.tabPageList.Controls.Add(this.dataGridView1);
            this.tabPageList.Controls.Add(this.ieBrowser);
            this.tabPageList.Font = new System.Drawing.Font("宋体", 10F);
            this.tabPageList.ImageIndex = 0;
            this.tabPageList.Location = new System.Drawing.Point(4, 4);
            this.tabPageList.Margin = new System.Windows.Forms.Padding(0, 3, 0, 3);
            this.tabPageList.Name = "tabPageList";
            this.tabPageList.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.tabPageList.Size = new System.Drawing.Size(329, 396);
            this.tabPageList.TabIndex = 0;
            this.tabPageList.Text = "排队列表";
            this.tabPageList.ToolTipText = "排队列表";
            // 
            // dataGridView1
            // 
            this.dataGridView1.AllowUserToAddRows = false;
            this.dataGridView1.AllowUserToDeleteRows = false;
            this.dataGridView1.AllowUserToResizeColumns = false;
            this.dataGridView1.AllowUserToResizeRows = false;
            this.dataGridView1.BackgroundColor = System.Drawing.SystemColors.Window;
            this.dataGridView1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.dataGridView1.ColumnHeadersHeight = 30;
            this.dataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
            this.dataGridView1.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.Col_RSID,
            this.Col_Time,
            this.Col_Name,
            this.Col_Status,
            this.Col_IdCard,
            this.Col_BizTime,
            this.Col_BizName});
            this.dataGridView1.ContextMenuStrip = this.contextMenuGrid;
            this.dataGridView1.Location = new System.Drawing.Point(-2, -6);
            this.dataGridView1.Margin = new System.Windows.Forms.Padding(0);
            this.dataGridView1.MultiSelect = false;
            this.dataGridView1.Name = "dataGridView1";
            this.dataGridView1.ReadOnly = true;
            this.dataGridView1.RowTemplate.Height = 20;
            this.dataGridView1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.dataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dataGridView1.Size = new System.Drawing.Size(333, 318);
            this.dataGridView1.TabIndex = 184;
            this.dataGridView1.CellMouseDoubleClick += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.dataGridView1_CellMouseDoubleClick);
            // 
            // Col_RSID
            // 
            dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.ActiveBorder;
            this.Col_RSID.DefaultCellStyle = dataGridViewCellStyle1;
            this.Col_RSID.HeaderText = "序号";
            this.Col_RSID.Name = "RSID";
            this.Col_RSID.ReadOnly = true;
            this.Col_RSID.ToolTipText = "序号";
            this.Col_RSID.Visible = false;
            this.Col_RSID.Width = 40;
            // 
            // Col_Time
            // 
            this.Col_Time.HeaderText = "时间";
            this.Col_Time.Name = "Col_Time";
            this.Col_Time.ReadOnly = true;
            this.Col_Time.ToolTipText = "签到时间";
            this.Col_Time.Width = 95;
            // 
            // Col_Name
            // 
            dataGridViewCellStyle2.BackColor = System.Drawing.Color.White;
            this.Col_Name.DefaultCellStyle = dataGridViewCellStyle2;
            this.Col_Name.HeaderText = "姓名";
            this.Col_Name.Name = "Col_Name";
            this.Col_Name.ReadOnly = true;
            this.Col_Name.ToolTipText = "客户姓名";
            this.Col_Name.Width = 179;
            // 
            // Col_Status
            // 
            this.Col_Status.HeaderText = "状态";
            this.Col_Status.Name = "Col_Status";
            this.Col_Status.ReadOnly = true;
            this.Col_Status.ToolTipText = "签到状态";
            this.Col_Status.Width = 42;
            // 
            // Col_IdCard
            // 
            this.Col_IdCard.HeaderText = "证件号码";
            this.Col_IdCard.Name = "Col_IdCard";
            this.Col_IdCard.ReadOnly = true;
            this.Col_IdCard.Visible = false;
            this.Col_IdCard.Width = 180;
            // 
            // Col_BizTime
            // 
            this.Col_BizTime.HeaderText = "业务时间";
            this.Col_BizTime.Name = "Col_BizTime";
            this.Col_BizTime.ReadOnly = true;
            this.Col_BizTime.Visible = false;
            this.Col_BizTime.Width = 500;
            // 
            // Col_BizName
            // 
            this.Col_BizName.HeaderText = "业务名称";
            this.Col_BizName.Name = "Col_BizName";
            this.Col_BizName.ReadOnly = true;
            this.Col_BizName.Visible = false;
            this.Col_BizName.Width = 400;
            // 
            // contextMenuGrid
            // 
            this.contextMenuGrid.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.tsmDeleteRow,
            this.tsmDelete});
            this.contextMenuGrid.Name = "contextMenuGrid";
            this.contextMenuGrid.Size = new System.Drawing.Size(149, 48);
            // 
            // tsmDeleteRow
            // 
            this.tsmDeleteRow.Name = "tsmDeleteRow";
            this.tsmDeleteRow.Size = new System.Drawing.Size(148, 22);
            this.tsmDeleteRow.Text = "清理记录";
            this.tsmDeleteRow.Click += new System.EventHandler(this.tsmDeleteRow_Click);
            // 
            // tsmDelete
            // 
            this.tsmDelete.Name = "tsmDelete";
            this.tsmDelete.Size = new System.Drawing.Size(148, 22);
            this.tsmDelete.Text = "清理选中记录";
            this.tsmDelete.Click += new System.EventHandler(this.tsmDelete_Click);
            // 
            // ieBrowser
            // 
            this.ieBrowser.Location = new System.Drawing.Point(-1, 314);
            this.ieBrowser.Margin = new System.Windows.Forms.Padding(0);
            this.ieBrowser.MinimumSize = new System.Drawing.Size(20, 20);
            this.ieBrowser.Name = "ieBrowser";
            this.ieBrowser.ScrollBarsEnabled = false;
            this.ieBrowser.Size = new System.Drawing.Size(330, 81);
            this.ieBrowser.TabIndex = 185;
            // 
            // tabPage1
            // 
            this.tabPage1.Controls.Add(this.btnSaveIMG);
            this.tabPage1.Controls.Add(this.pictureBoxLogo);
            this.tabPage1.Controls.Add(this.btnPrint);
            this.tabPage1.Controls.Add(this.pictureBoxQrCode);
            this.tabPage1.ImageIndex = 8;
            this.tabPage1.Location = new System.Drawing.Point(4, 4);
            this.tabPage1.Margin = new System.Windows.Forms.Padding(0, 3, 0, 3);
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Size = new System.Drawing.Size(329, 396);
            this.tabPage1.TabIndex = 1;
            this.tabPage1.Text = "二维码";
            this.tabPage1.ToolTipText = "二维码";
            this.tabPage1.UseVisualStyleBackColor = true;
            // 
            // btnSaveIMG
            // 
            this.btnSaveIMG.Image = ((System.Drawing.Image)(resources.GetObject("btnSaveIMG.Image")));
            this.btnSaveIMG.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.btnSaveIMG.Location = new System.Drawing.Point(181, 336);
            this.btnSaveIMG.Name = "btnSaveIMG";
            this.btnSaveIMG.Size = new System.Drawing.Size(120, 40);
            this.btnSaveIMG.TabIndex = 4;
            this.btnSaveIMG.Text = "保存";
            this.btnSaveIMG.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.btnSaveIMG.UseVisualStyleBackColor = true;
            this.btnSaveIMG.Click += new System.EventHandler(this.btnSaveIMG_Click);
            // 
            // pictureBoxLogo
            // 
            this.pictureBoxLogo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.pictureBoxLogo.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxLogo.Image")));
            this.pictureBoxLogo.Location = new System.Drawing.Point(22, 8);
            this.pictureBoxLogo.Name = "pictureBoxLogo";
            this.pictureBoxLogo.Size = new System.Drawing.Size(263, 58);
            this.pictureBoxLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pictureBoxLogo.TabIndex = 3;
            this.pictureBoxLogo.TabStop = false;
            // 
            // btnPrint
            // 
            this.btnPrint.Image = ((System.Drawing.Image)(resources.GetObject("btnPrint.Image")));
            this.btnPrint.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.btnPrint.Location = new System.Drawing.Point(29, 336);
            this.btnPrint.Name = "btnPrint";
            this.btnPrint.Size = new System.Drawing.Size(120, 40);
            this.btnPrint.TabIndex = 2;
            this.btnPrint.Text = "打印";
            this.btnPrint.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.btnPrint.UseVisualStyleBackColor = true;
            this.btnPrint.Click += new System.EventHandler(this.btnPrint_Click);
            // 
            // pictureBoxQrCode
            // 
            this.pictureBoxQrCode.Location = new System.Drawing.Point(38, 68);
            this.pictureBoxQrCode.Name = "pictureBoxQrCode";
            this.pictureBoxQrCode.Size = new System.Drawing.Size(250, 250);
            this.pictureBoxQrCode.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.pictureBoxQrCode.TabIndex = 1;
            this.pictureBoxQrCode.TabStop = false;
            // 
            // imageList
            // 
            this.imageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList.ImageStream")));
            this.imageList.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList.Images.SetKeyName(0, "tab0.png");
            this.imageList.Images.SetKeyName(1, "tab1.png");
            this.imageList.Images.SetKeyName(2, "tab2.png");
            this.imageList.Images.SetKeyName(3, "tab3.png");
            this.imageList.Images.SetKeyName(4, "tab4.png");
            this.imageList.Images.SetKeyName(5, "tab5.png");
            this.imageList.Images.SetKeyName(6, "tab6.png");
            this.imageList.Images.SetKeyName(7, "tab7.png");
            this.imageList.Images.SetKeyName(8, "tab8.png");
            // 
            // printDocument
            // 
            this.printDocument.PrintPage += new System.Drawing.Printing.PrintPageEventHandler(this.printDocument_PrintPage);
            // 
            // saveFileDialogQrcodeIMG
            // 
            this.saveFileDialogQrcodeIMG.Filter = "PNG图片|*.png";
            // 
            // timerMessage
            // 
            this.timerMessage.Enabled = true;
            this.timerMessage.Interval = 1000;
            this.timerMessage.Tick += new System.EventHandler(this.getMessageFromQueue);
            // 
            // pnTop
            // 
            this.pnTop.BackColor = System.Drawing.SystemColors.GradientInactiveCaption;
            this.pnTop.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("pnTop.BackgroundImage")));
            this.pnTop.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.pnTop.Controls.Add(this.tbIDCard);
            this.pnTop.Controls.Add(this.pictureBoxSearch);
            this.pnTop.Controls.Add(this.pictureBoxJump);
            this.pnTop.Controls.Add(this.pictureBoxCode);
            this.pnTop.Controls.Add(this.pictureBoxStand);
            this.pnTop.Controls.Add(this.lbNotice);
            this.pnTop.Controls.Add(this.lbTitle);
            this.pnTop.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnTop.Location = new System.Drawing.Point(0, 0);
            this.pnTop.Margin = new System.Windows.Forms.Padding(0);
            this.pnTop.Name = "pnTop";
            this.pnTop.Size = new System.Drawing.Size(337, 45);
            this.pnTop.TabIndex = 7;
            this.pnTop.MouseDown += new System.Windows.Forms.MouseEventHandler(this.pnTop_MouseDown);
            // 
            // pictureBoxSearch
            // 
            this.pictureBoxSearch.BackColor = System.Drawing.Color.Transparent;
            this.pictureBoxSearch.Cursor = System.Windows.Forms.Cursors.Hand;
            this.pictureBoxSearch.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxSearch.Image")));
            this.pictureBoxSearch.Location = new System.Drawing.Point(265, 5);
            this.pictureBoxSearch.Name = "pictureBoxSearch";
            this.pictureBoxSearch.Size = new System.Drawing.Size(18, 18);
            this.pictureBoxSearch.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pictureBoxSearch.TabIndex = 12;
            this.pictureBoxSearch.TabStop = false;
            this.pictureBoxSearch.Click += new System.EventHandler(this.pictureBoxSearch_Click);
            this.pictureBoxSearch.MouseLeave += new System.EventHandler(this.pictureBoxSearch_MouseLeave);
            this.pictureBoxSearch.MouseHover += new System.EventHandler(this.pictureBoxSearch_MouseHover);
            // 
            // pictureBoxJump
            // 
            this.pictureBoxJump.BackColor = System.Drawing.Color.Transparent;
            this.pictureBoxJump.Cursor = System.Windows.Forms.Cursors.Hand;
            this.pictureBoxJump.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxJump.Image")));
            this.pictureBoxJump.Location = new System.Drawing.Point(5, 5);
            this.pictureBoxJump.Name = "pictureBoxJump";
            this.pictureBoxJump.Size = new System.Drawing.Size(22, 22);
            this.pictureBoxJump.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pictureBoxJump.TabIndex = 11;
            this.pictureBoxJump.TabStop = false;
            this.pictureBoxJump.Click += new System.EventHandler(this.pictureBoxJump_Click);
            // 
            // pictureBoxCode
            // 
            this.pictureBoxCode.BackColor = System.Drawing.Color.Transparent;
            this.pictureBoxCode.Cursor = System.Windows.Forms.Cursors.Hand;
            this.pictureBoxCode.Image = Properties.Resources.LoadCodeBitmap();
            this.pictureBoxCode.Location = new System.Drawing.Point(288, 5);
            this.pictureBoxCode.Name = "pictureBoxCode";
            this.pictureBoxCode.Size = new System.Drawing.Size(18, 18);
            this.pictureBoxCode.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pictureBoxCode.TabIndex = 10;
            this.pictureBoxCode.TabStop = false;
            this.pictureBoxCode.Click += new System.EventHandler(this.pictureBoxCode_Click);
            this.pictureBoxCode.MouseLeave += new System.EventHandler(this.pictureBoxCode_MouseLeave);
            this.pictureBoxCode.MouseHover += new System.EventHandler(this.pictureBoxCode_MouseHover);
            // 
            // pictureBoxStand
            // 
            this.pictureBoxStand.BackColor = System.Drawing.Color.Transparent;
            this.pictureBoxStand.Cursor = System.Windows.Forms.Cursors.Hand;
            this.pictureBoxStand.Image = Properties.Resources.LoadStandBitmap();
            this.pictureBoxStand.Location = new System.Drawing.Point(311, 5);
            this.pictureBoxStand.Name = "pictureBoxStand";
            this.pictureBoxStand.Size = new System.Drawing.Size(18, 18);
            this.pictureBoxStand.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pictureBoxStand.TabIndex = 9;
            this.pictureBoxStand.TabStop = false;
            this.pictureBoxStand.Click += new System.EventHandler(this.pictureBoxStand_Click);
            this.pictureBoxStand.MouseLeave += new System.EventHandler(this.pictureBoxStand_MouseLeave);
            this.pictureBoxStand.MouseHover += new System.EventHandler(this.pictureBoxStand_MouseHover);
            // 
            // lbNotice
            // 
            this.lbNotice.AutoSize = true;
            this.lbNotice.BackColor = System.Drawing.Color.Transparent;
            this.lbNotice.Font = new System.Drawing.Font("黑体", 8F);
            this.lbNotice.ForeColor = System.Drawing.Color.Gold;
            this.lbNotice.Location = new System.Drawing.Point(100, 28);
            this.lbNotice.Name = "lbNotice";
            this.lbNotice.Size = new System.Drawing.Size(217, 16);
            this.lbNotice.TabIndex = 8;
            this.lbNotice.Text = "欢迎使用";
            // 
            // lbTitle
            // 
            this.lbTitle.AutoSize = true;
            this.lbTitle.BackColor = System.Drawing.Color.Transparent;
            this.lbTitle.Font = new System.Drawing.Font("黑体", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lbTitle.ForeColor = System.Drawing.Color.White;
            this.lbTitle.Location = new System.Drawing.Point(32, 5);
            this.lbTitle.Name = "lbTitle";
            this.lbTitle.Size = new System.Drawing.Size(65, 20);
            this.lbTitle.TabIndex = 1;
            this.lbTitle.Text = "我帮开票";
            // 
            // tbIDCard
            // 
            this.tbIDCard.Location = new System.Drawing.Point(136, 15);
            this.tbIDCard.Name = "tbIDCard";
            this.tbIDCard.Size = new System.Drawing.Size(31, 21);
            this.tbIDCard.TabIndex = 13;
            this.tbIDCard.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.tbIDCard_KeyPress);
            // 
            // FrmService
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.ClientSize = new System.Drawing.Size(337, 475);
            this.Controls.Add(this.pnTop);
            this.Controls.Add(this.tabControl);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "FrmService";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "我帮开票";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.FrmService_FormClosing);
            this.Load += new System.EventHandler(this.FrmService_Load);
            this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.FrmService_MouseDown);
            this.Resize += new System.EventHandler(this.FrmService_Resize);
            this.contextMenuStrip.ResumeLayout(false);
            this.tabControl.ResumeLayout(false);
            this.tabPageList.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView1)).EndInit();
            this.contextMenuGrid.ResumeLayout(false);
            this.tabPage1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxLogo)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxQrCode)).EndInit();
            this.pnTop.ResumeLayout(false);
            this.pnTop.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxSearch)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxJump)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxCode)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxStand)).EndInit();
            this.ResumeLayout(false);

        }
        #endregion

        
    }
    #endregion
}
