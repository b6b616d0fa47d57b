/*
 * About dialog that, on load, overwrites the designer's version label with the prefix plus
 * AppSettings.AppVersion.
 */
using System;
using System.Windows.Forms;
using AppConfig;

namespace zhfwpt
{
    public partial class FrmAbout : Form
    {
        public FrmAbout()
        {
            InitializeComponent();
        }

        private void FrmAbout_Load(object sender, EventArgs e)
        {
            this.lblVersion.Text = "当前版本：" + AppSettings.AppVersion;
        }
    }
}
