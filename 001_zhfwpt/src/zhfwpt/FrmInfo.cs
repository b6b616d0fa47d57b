/*
 * Defines the callback type and a fixed-size details dialog. The constructor fills four labels,
 * stacked 30 pixels apart, each with its fixed prefix. The optional 确认办理 button runs the callback
 * first and closes the dialog only if that call returns without throwing.
 */
namespace zhfwpt {
    using System;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// Called when FrmInfo's button is pressed; FrmService hands in UpdateRowState.
    /// </summary>
    public delegate void ButtonClickedDelegate();

    /// <summary>
    /// 签到记录详情窗口: shows one row's name, ID number, business time and business name. Its button,
    /// shown only when asked for, calls the caller back and closes the window.
    /// </summary>
    public class FrmInfo : Form {
        private ButtonClickedDelegate onBtnClick;
        private Label lblName;
        private Label lblIdCard;
        private Label lblBizTime;
        private Label lblBizName;
        private Button btnOk;

        public FrmInfo(string name, string idCard, string bizTime, string bizName, bool showButton, ButtonClickedDelegate onBtnClick) {
            InitializeComponent();
            // The callback is stored even when showButton is false; it only ever runs from
            // btnOk_Click.
            this.onBtnClick = onBtnClick;
            this.lblName.Text = "姓名：" + name;
            this.lblIdCard.Text = "证件号码：" + idCard;
            this.lblBizTime.Text = "业务时间：" + bizTime;
            this.lblBizName.Text = "业务名称：" + bizName;
            this.btnOk.Visible = showButton;
        }

        private void btnOk_Click(object sender, EventArgs e) {
            try {
                // Close comes after the callback. An exception from it, including one from a null
                // callback, skips Close, and the dialog stays open with nothing reported.
                this.onBtnClick();
                this.Close();
            } catch (Exception) {
            }
        }

        /// <summary>
        /// Each label is added to Controls here, so InitializeComponent adds only the button by
        /// hand.
        /// </summary>
        private Label NewLabel(int y) {
            Label label = new Label();
            label.AutoSize = true;
            label.Font = new Font("宋体", 10f);
            label.Location = new Point(20, y);
            this.Controls.Add(label);
            return label;
        }

        private void InitializeComponent() {
            this.SuspendLayout();
            this.lblName = NewLabel(20);
            this.lblIdCard = NewLabel(50);
            this.lblBizTime = NewLabel(80);
            this.lblBizName = NewLabel(110);
            this.btnOk = new Button();
            this.btnOk.Font = new Font("宋体", 9f);
            this.btnOk.Location = new Point(120, 145);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new Size(90, 33);
            this.btnOk.Text = "确认办理";
            this.btnOk.UseVisualStyleBackColor = true;
            this.btnOk.Click += new EventHandler(this.btnOk_Click);
            this.Controls.Add(this.btnOk);
            this.AutoScaleDimensions = new SizeF(6f, 12f);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(330, 195);
            this.FormBorderStyle = FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmInfo";
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "签到信息";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
