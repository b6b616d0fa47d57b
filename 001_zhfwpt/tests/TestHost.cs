using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using AppConfig;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace zhfwpt.Tests
{
    /// <summary>
    /// What the tests share: the stand-in web service on 127.0.0.1:8095 (the test config's
    /// YYWebService), its data file, reflection on the forms' private members, and answering the
    /// modal dialogs a handler opens.
    /// </summary>
    static class TestHost
    {
        public const string MachineCode = "@@@@@@00-00-00-00-00-00";
        public static readonly string DataFile = Path.Combine(Path.GetTempPath(), "yyws-test-" + Guid.NewGuid().ToString("N"), "data.xml");
        public static string UpdateFolder { get { return Path.Combine(Path.GetDirectoryName(DataFile), "update"); } }

        static TestHost()
        {
            Directory.CreateDirectory(UpdateFolder);
            WriteData();
            MethodInfo main = Type.GetType("YYWebServer.Program, YYWebServer").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);
            Thread server = new Thread(() => main.Invoke(null, new object[] { new[] { "8095", DataFile } }));
            server.IsBackground = true;
            server.Start();
            Thread.Sleep(500);
        }

        /// <summary>Writes the stand-in's data file: the published version and one terminal.</summary>
        public static void WriteData(string version = "1.0.2.0", string manualOnly = "0", string code = MachineCode,
            string valid = "1", string qrContent = "http://127.0.0.1:8095/files/qr.html?queue=T0001")
        {
            File.WriteAllText(DataFile, "<service><notice version='" + version + "' manualOnly='" + manualOnly + "'/><update folder='update'/>"
                + "<terminal code='" + code + "' valid='" + valid + "' validMsg='本终端已停用' messageServer='http://127.0.0.1:8095/files/m.html'"
                + " dispatcherServer='http://127.0.0.1:8095/files/d.html' queue='T0001' qrContent='" + qrContent + "'/></service>");
        }

        public static void ResetSettings()
        {
            AppSettings.ClientId = "";
            AppSettings.QrCodeUrl = "";
            AppSettings.ServerHost = "";
            AppSettings.MessageServer = "";
            AppSettings.SearchKey = "";
        }

        public static T Get<T>(object o, string field)
        {
            return (T)o.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
        }

        public static void Set(object o, string field, object value)
        {
            o.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(o, value);
        }

        public static object Call(object o, string method, params object[] args)
        {
            return o.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Public).Invoke(o, args);
        }

        /// <summary>Pumps this thread's messages until the condition holds or 20 s pass.</summary>
        public static bool PumpUntil(Func<bool> condition)
        {
            DateTime end = DateTime.Now.AddSeconds(20);
            while (!condition() && DateTime.Now < end)
            {
                Application.DoEvents();
                Thread.Sleep(20);
            }
            return condition();
        }

        /// <summary>
        /// Runs the action while a timer answers each modal dialog it opens, on any thread: answer
        /// gets the dialog and its text (a message box's message, else the caption) and returns the
        /// result to close it with, or None to leave it open. Returns the texts in order.
        /// </summary>
        public static List<string> Answering(Action action, Func<Form, string, DialogResult> answer)
        {
            List<string> seen = new List<string>();
            HashSet<Form> handled = new HashSet<Form>();
            // A dialog still open after 20 s is cancelled, so a broken job fails its test instead
            // of hanging the run.
            DateTime deadline = DateTime.Now.AddSeconds(20);
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer();
            timer.Interval = 50;
            timer.Tick += delegate
            {
                foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                {
                    if (!f.Modal || !f.Visible || handled.Contains(f))
                        continue;
                    FieldInfo text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                    string s = text != null ? (string)text.GetValue(f) : f.Text;
                    DialogResult r = DateTime.Now < deadline ? answer(f, s) : DialogResult.Cancel;
                    if (r == DialogResult.None)
                        continue;
                    handled.Add(f);
                    seen.Add(s);
                    f.BeginInvoke((Action)(() => { f.DialogResult = r; f.Close(); }));
                }
            };
            timer.Start();
            try
            {
                action();
            }
            finally
            {
                timer.Stop();
                timer.Dispose();
            }
            return seen;
        }

        /// <summary>Clicks a form's private button once its dialog loop is running.</summary>
        public static void Click(Form f, string button)
        {
            f.BeginInvoke((Action)(() => Get<Button>(f, button).PerformClick()));
        }

        public static List<string> Answering(Action action, DialogResult result)
        {
            return Answering(action, (f, s) => result);
        }
    }
}
