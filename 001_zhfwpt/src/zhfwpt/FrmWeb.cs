/*
 * Hosts a docked WebBrowser. The four-argument constructor stores a title, URL and size, and Load
 * applies them after turning off the browser's menu, shortcuts and drag-drop. FormClosing disposes
 * the browser and trims the process working set.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace zhfwpt
{
	public class FrmWeb : Form
	{
		private string url = "";

		private string title = "";

		private IContainer components;

		private WebBrowser webBrowser1;

		[DllImport("KERNEL32.DLL", EntryPoint = "SetProcessWorkingSetSize", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
		internal static extern bool SetProcessWorkingSetSize(nint processHandle, int minimumSize, int maximumSize);

		[DllImport("KERNEL32.DLL", EntryPoint = "GetCurrentProcess", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
		internal static extern nint GetCurrentProcess();

		public FrmWeb()
		{
			InitializeComponent();
		}

		public FrmWeb(string title, string url, int width, int height)
		{
			InitializeComponent();
			this.title = title;
			this.url = url;
			Width = width;
			Height = height;
		}

		private void FrmWeb_Load(object sender, EventArgs e)
		{
			try
			{
				webBrowser1.ScriptErrorsSuppressed = true;
				webBrowser1.IsWebBrowserContextMenuEnabled = false;
				webBrowser1.WebBrowserShortcutsEnabled = false;
				webBrowser1.AllowWebBrowserDrop = false;
				// An empty title keeps the designer caption, and an empty url leaves the browser
				// blank; the parameterless constructor leaves both empty.
				if (title.Length > 0)
				{
					Text = title;
				}
				if (url.Length > 0)
				{
					webBrowser1.Navigate(url);
				}
			}
			catch (Exception)
			{
			}
		}

		private void FrmWeb_FormClosing(object sender, FormClosingEventArgs e)
		{
			try
			{
				webBrowser1.Dispose();
				webBrowser1 = null;
				nint processHandle = GetCurrentProcess();
				// Passing -1 for both sizes asks Windows to remove as many pages as possible from
				// the working set; the collect and the finalizer wait then release what the
				// disposed browser left.
				SetProcessWorkingSetSize(processHandle, -1, -1);
				GC.Collect();
				GC.WaitForPendingFinalizers();
			}
			catch (Exception)
			{
			}
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			ComponentResourceManager componentResourceManager = new ComponentResourceManager(typeof(zhfwpt.FrmWeb));
			webBrowser1 = new System.Windows.Forms.WebBrowser();
			SuspendLayout();
			// 
			// webBrowser1
			// 
			webBrowser1.Dock = System.Windows.Forms.DockStyle.Fill;
			webBrowser1.Location = new System.Drawing.Point(0, 0);
			webBrowser1.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
			webBrowser1.MinimumSize = new System.Drawing.Size(20, 27);
			webBrowser1.Name = "webBrowser1";
			webBrowser1.Size = new System.Drawing.Size(784, 561);
			webBrowser1.TabIndex = 0;
			// 
			// FrmWeb
			// 
			AutoScaleDimensions = new System.Drawing.SizeF(6F, 16F);
			AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			ClientSize = new System.Drawing.Size(784, 561);
			Controls.Add(webBrowser1);
			Font = new System.Drawing.Font("宋体", 7.5F, FontStyle.Regular, GraphicsUnit.Point, 134);
			Icon = ((System.Drawing.Icon)(componentResourceManager.GetObject("$this.Icon")));
			Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
			MaximizeBox = false;
			MinimizeBox = false;
			Name = "FrmWeb";
			StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			Text = "知慧发票助手 - 商品编码对照系统";
			FormClosing += new System.Windows.Forms.FormClosingEventHandler(FrmWeb_FormClosing);
			Load += new System.EventHandler(FrmWeb_Load);
			ResumeLayout(false);
		}
	}
}
