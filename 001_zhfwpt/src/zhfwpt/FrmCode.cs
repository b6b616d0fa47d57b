/*
 * Opens a fixed 280-pixel square dialog whose Load handler encodes AppSettings.QrCodeUrl as UTF-8
 * into a QR image that fills the window. Any exception in that handler is swallowed, so the dialog
 * still opens, just without a picture.
 */
namespace zhfwpt {
    using System;
    using System.Drawing;
    using System.Windows.Forms;
    using AppConfig;
    using ThoughtWorks.QRCode.Codec;

    /// <summary>
    /// 二维码窗口: shows the QR code of the log-in's QR content (AppSettings.QrCodeUrl), encoded
    /// as the QR tab does. Before log-in has supplied it the window stays blank.
    /// </summary>
    public class FrmCode : Form {
        private PictureBox pictureBoxQrCode;

        public FrmCode() {
            InitializeComponent();
        }

        private void FrmCode_Load(object sender, EventArgs e) {
            try {
                // Trim makes whitespace-only content count as empty. A null QrCodeUrl throws here
                // and lands in the empty catch, which also leaves the window blank.
                if (AppSettings.QrCodeUrl.Trim().Length != 0) {
                    QRCodeEncoder qrCodeEncoder = new QRCodeEncoder();
                    // Version 0 lets the encoder choose the QR version that fits the content's
                    // length.
                    qrCodeEncoder.QRCodeVersion = 0;
                    this.pictureBoxQrCode.Image = qrCodeEncoder.Encode(AppSettings.QrCodeUrl, System.Text.Encoding.UTF8);
                }
            } catch (Exception) {
            }
        }

        private void InitializeComponent() {
            this.pictureBoxQrCode = new PictureBox();
            this.SuspendLayout();
            this.pictureBoxQrCode.Dock = DockStyle.Fill;
            this.pictureBoxQrCode.Name = "pictureBoxQrCode";
            this.pictureBoxQrCode.SizeMode = PictureBoxSizeMode.CenterImage;
            this.ClientSize = new Size(280, 280);
            this.Controls.Add(this.pictureBoxQrCode);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmCode";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "二维码";
            this.Load += new EventHandler(this.FrmCode_Load);
            this.ResumeLayout(false);
        }
    }
}
