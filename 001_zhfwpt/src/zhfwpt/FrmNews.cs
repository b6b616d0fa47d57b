/*
 * Shows a message in a borderless, read-only text box on a small always-on-top dialog that opens
 * at the bottom-right of the primary screen's working area and closes itself. The constructor sets
 * the text and position, Load starts the timer, and the timer's tick closes and disposes the form.
 * Each of these steps swallows its own exceptions.
 */
namespace zhfwpt {
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;

    public class FrmNews : Form {
        private Timer timer1;
        private RichTextBox richTextBox1;
        private IContainer components;

        public FrmNews(string message) {
            InitializeComponent();
            try {
                richTextBox1.Text = message;
                Rectangle workingArea = Screen.PrimaryScreen.WorkingArea;
                // Keeps a 5-pixel gap from the working area's right and bottom edges, wherever the
                // taskbar is; e.g. a 1920-wide working area from 0 and a 300-wide form give x = 1615.
                int x = workingArea.Right - base.Width - 5;
                int y = workingArea.Bottom - base.Height - 5;
                Point screenPos = new Point(x, y);
                // The result is discarded; x and y are already screen coordinates.
                base.PointToScreen(screenPos);
                // Without Manual, the form ignores Location and Windows chooses where it opens.
                this.StartPosition = FormStartPosition.Manual;
                this.Location = screenPos;
            } catch (Exception) {
            }
        }

        private void FrmNews_Load(object sender, EventArgs e) {
            try {
                this.timer1.Start();
            } catch (Exception) {
            }
        }

        /// <summary>
        /// Runs 20000 ms after Load, so the notice stays up for 20 seconds unless it is closed
        /// earlier.
        /// </summary>
        private void timer1_Tick(object sender, EventArgs e) {
            try {
                this.Close();
                base.Dispose();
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
            this.components = new Container();
            ComponentResourceManager resources = new ComponentResourceManager(typeof(FrmNews));
            this.timer1 = new Timer(this.components);
            this.richTextBox1 = new RichTextBox();
            this.SuspendLayout();
            // 
            // timer1
            // 
            this.timer1.Interval = 20000;
            this.timer1.Tick += new EventHandler(this.timer1_Tick);
            // 
            // richTextBox1
            // 
            this.richTextBox1.BackColor = SystemColors.Control;
            this.richTextBox1.BorderStyle = BorderStyle.None;
            this.richTextBox1.Font = new Font(Resources2.LocalStrings.GetString(1308), 10f);
            this.richTextBox1.Location = new Point(3, 19);
            this.richTextBox1.Name = Resources2.LocalStrings.GetString(3134);
            this.richTextBox1.ReadOnly = true;
            this.richTextBox1.Size = new Size(278, 159);
            this.richTextBox1.TabIndex = 2;
            this.richTextBox1.Text = "";
            // 
            // FrmNews
            // 
            this.AutoScaleDimensions = new SizeF(6f, 12f);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = SystemColors.Control;
            this.ClientSize = new Size(284, 183);
            this.Controls.Add(this.richTextBox1);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.Icon = (Icon)resources.GetObject(Resources2.LocalStrings.GetString(1784));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = Resources2.LocalStrings.GetString(3162);
            this.Text = Resources2.LocalStrings.GetString(3180);
            this.TopMost = true;
            this.Load += new EventHandler(this.FrmNews_Load);
            this.ResumeLayout(false);
        }
    }
}
