namespace zhfwpt
{
    partial class FrmAbout
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmAbout));
            this.lblVersion = new System.Windows.Forms.Label();
            this.lblDetail = new System.Windows.Forms.Label();
            this.lblChannel = new System.Windows.Forms.Label();
            this.lblInfo = new System.Windows.Forms.Label();
            this.picLogo = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.picLogo)).BeginInit();
            this.SuspendLayout();
            // 
            // lblVersion
            // 
            this.lblVersion.AutoSize = true;
            this.lblVersion.Font = new System.Drawing.Font(Resources2.LocalStrings.GetString(1308), 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lblVersion.Location = new System.Drawing.Point(88, 218);
            this.lblVersion.Name = Resources2.LocalStrings.GetString(1320);
            this.lblVersion.Size = new System.Drawing.Size(130, 22);
            this.lblVersion.TabIndex = 1;
            this.lblVersion.Text = Resources2.LocalStrings.GetString(1344);
            // 
            // lblDetail
            // 
            this.lblDetail.AutoSize = true;
            this.lblDetail.Font = new System.Drawing.Font(Resources2.LocalStrings.GetString(1308), 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lblDetail.Location = new System.Drawing.Point(48, 345);
            this.lblDetail.Name = Resources2.LocalStrings.GetString(1370);
            this.lblDetail.Size = new System.Drawing.Size(204, 17);
            this.lblDetail.TabIndex = 2;
            this.lblDetail.Text = Resources2.LocalStrings.GetString(1398);
            // 
            // lblChannel
            // 
            this.lblChannel.AutoSize = true;
            this.lblChannel.Font = new System.Drawing.Font(Resources2.LocalStrings.GetString(1308), 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lblChannel.Location = new System.Drawing.Point(81, 379);
            this.lblChannel.Name = Resources2.LocalStrings.GetString(1436);
            this.lblChannel.Size = new System.Drawing.Size(132, 17);
            this.lblChannel.TabIndex = 3;
            this.lblChannel.Text = Resources2.LocalStrings.GetString(1238);
            // 
            // lblInfo
            // 
            this.lblInfo.AutoSize = true;
            this.lblInfo.Font = new System.Drawing.Font(Resources2.LocalStrings.GetString(1308), 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lblInfo.Location = new System.Drawing.Point(30, 319);
            this.lblInfo.Name = Resources2.LocalStrings.GetString(1452);
            this.lblInfo.Size = new System.Drawing.Size(262, 17);
            this.lblInfo.TabIndex = 5;
            this.lblInfo.Text = Resources2.LocalStrings.GetString(1468);
            // 
            // picLogo
            // 
            this.picLogo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.picLogo.Image = ((System.Drawing.Image)(resources.GetObject(Resources2.LocalStrings.GetString(1556))));
            this.picLogo.Location = new System.Drawing.Point(88, 43);
            this.picLogo.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.picLogo.Name = Resources2.LocalStrings.GetString(1594);
            this.picLogo.Size = new System.Drawing.Size(128, 122);
            this.picLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.picLogo.TabIndex = 4;
            this.picLogo.TabStop = false;
            // 
            // FrmAbout
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(311, 403);
            this.Controls.Add(this.lblInfo);
            this.Controls.Add(this.picLogo);
            this.Controls.Add(this.lblChannel);
            this.Controls.Add(this.lblDetail);
            this.Controls.Add(this.lblVersion);
            this.Font = new System.Drawing.Font(Resources2.LocalStrings.GetString(1308), 7.5F);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = Resources2.LocalStrings.GetString(1620);
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = Resources2.LocalStrings.GetString(1640);
            this.Load += new System.EventHandler(this.FrmAbout_Load);
            ((System.ComponentModel.ISupportInitialize)(this.picLogo)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.Label lblVersion;
        private System.Windows.Forms.Label lblDetail;
        private System.Windows.Forms.Label lblChannel;
        private System.Windows.Forms.PictureBox picLogo;
        private System.Windows.Forms.Label lblInfo;
    }
}
