/*
 * Prompts for a taxpayer name or abbreviation and hands the trimmed text back through
 * AppConfig.AppSettings.SearchKey. The constructor clears that setting first. Clicking OK and
 * pressing Enter both run SearchUser. SearchUser warns and keeps the dialog open on blank input,
 * and otherwise stores the term and closes.
 */
namespace zhfwpt {
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// 根据用户名和拼音搜索窗口
    /// </summary>
    public class FrmSearch : Form {
        private IContainer components;
        private TextBox txtKey;
        private Label label1;
        private Button btnClear;
        private Button btnOk;

        public FrmSearch() {
            InitializeComponent();
            // Cleared so that a value from an earlier search does not survive if this dialog is
            // closed without confirming a term.
            AppConfig.AppSettings.SearchKey = "";
        }

        private void btnClear_Click(object sender, EventArgs e) {
            // Only empties the box; SearchKey is left unchanged.
            this.txtKey.Clear();
        }

        private void btnOk_Click(object sender, EventArgs e) {
            try {
                this.SearchUser();
            } catch (Exception) {
            }
        }

        private void FrmSearch_Load(object sender, EventArgs e) {
            this.txtKey.Focus();
        }

        private void SearchUser() {
            try {
                // Whitespace-only input counts as empty; for example, "   " trims to length 0 and
                // shows the warning.
                if (this.txtKey.Text.Trim().Length == 0) {
                    MessageBox.Show("纳税人的名称或缩写不能为空！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                } else {
                    // The trimmed term is handed to the caller through the shared SearchKey
                    // setting, which the caller reads after the dialog closes.
                    AppConfig.AppSettings.SearchKey = this.txtKey.Text.Trim();
                    this.Close();
                    base.Dispose();
                }
            } catch (Exception) {
            }
        }

        private void txtKey_KeyDown(object sender, KeyEventArgs e) {
            try {
                // Pressing Enter gives the same result as clicking OK.
                if (e.KeyCode == Keys.Return) {
                    this.SearchUser();
                }
            } catch (Exception) {
            }
        }

        protected override void Dispose(bool disposing) {
            if (disposing && this.components != null) {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent() {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(FrmSearch));
            this.txtKey = new TextBox();
            this.label1 = new Label();
            this.btnClear = new Button();
            this.btnOk = new Button();
            this.SuspendLayout();
            // 
            // txtKey
            // 
            this.txtKey.Font = new Font(Resources2.LocalStrings.GetString(1968), 9f);
            this.txtKey.Location = new Point(75, 22);
            this.txtKey.Margin = new Padding(3, 4, 3, 4);
            this.txtKey.Name = Resources2.LocalStrings.GetString(3214);
            this.txtKey.Size = new Size(223, 21);
            this.txtKey.TabIndex = 1;
            this.txtKey.KeyDown += new KeyEventHandler(this.txtKey_KeyDown);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new Font(Resources2.LocalStrings.GetString(1968), 9f);
            this.label1.Location = new Point(3, 26);
            this.label1.Name = Resources2.LocalStrings.GetString(1992);
            this.label1.Size = new Size(77, 12);
            this.label1.TabIndex = 22;
            this.label1.Text = Resources2.LocalStrings.GetString(3232);
            // 
            // btnClear
            // 
            this.btnClear.Font = new Font(Resources2.LocalStrings.GetString(1968), 9f);
            this.btnClear.ImageAlign = ContentAlignment.MiddleLeft;
            this.btnClear.Location = new Point(178, 57);
            this.btnClear.Margin = new Padding(3, 4, 3, 4);
            this.btnClear.Name = Resources2.LocalStrings.GetString(1714);
            this.btnClear.Size = new Size(80, 33);
            this.btnClear.TabIndex = 3;
            this.btnClear.Text = Resources2.LocalStrings.GetString(1734);
            this.btnClear.UseVisualStyleBackColor = true;
            this.btnClear.Click += new EventHandler(this.btnClear_Click);
            // 
            // btnOk
            // 
            this.btnOk.Font = new Font(Resources2.LocalStrings.GetString(1968), 9f);
            this.btnOk.ImageAlign = ContentAlignment.MiddleLeft;
            this.btnOk.Location = new Point(45, 58);
            this.btnOk.Margin = new Padding(3, 4, 3, 4);
            this.btnOk.Name = Resources2.LocalStrings.GetString(2020);
            this.btnOk.Size = new Size(80, 33);
            this.btnOk.TabIndex = 2;
            this.btnOk.Text = Resources2.LocalStrings.GetString(2038);
            this.btnOk.UseVisualStyleBackColor = true;
            this.btnOk.Click += new EventHandler(this.btnOk_Click);
            // 
            // FrmSearch
            // 
            this.AutoScaleDimensions = new SizeF(6f, 12f);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(310, 108);
            this.Controls.Add(this.txtKey);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.btnClear);
            this.Controls.Add(this.btnOk);
            this.FormBorderStyle = FormBorderStyle.FixedSingle;
            this.Icon = (Icon)resources.GetObject(Resources2.LocalStrings.GetString(1784));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = Resources2.LocalStrings.GetString(3248);
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = Resources2.LocalStrings.GetString(3270);
            this.Load += new EventHandler(this.FrmSearch_Load);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
