/*
 * Opens the FrmService window on an STA thread, but first refuses to start when another process
 * with the same name is running and shows a message naming zhfwpt.exe. Startup exceptions are
 * logged and shown.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using System.Windows.Forms;
using log4net;

namespace Launcher
{
	internal static class AppStarter
	{
		private static ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		[STAThread]
		private static void Main()
		{
			try
			{
				if (Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length > 1)
				{
					MessageBox.Show("程序已经在运行中！" + "\r\n" + "如果当前程序未运行，请找到进程\"zhfwpt.exe\",并结束掉该进程");
					return;
				}
				Application.EnableVisualStyles();
				Application.SetCompatibleTextRenderingDefault(false);
				Application.Run(new zhfwpt.FrmService());
			}
			catch (Exception ex)
			{
				log.Error("Main异常:" + ex.Message);
				MessageBox.Show(ex.Message);
			}
		}
	}
}
