// Stand-in for the ThoughtWorks.QRCode encoder, which no package registry serves: only the members
// the program calls, with the encoding done by the QRCoder package.
using System.Drawing;
using System.Text;
using QRCoder;

namespace ThoughtWorks.QRCode.Codec
{
    public class QRCodeEncoder
    {
        /// <summary>QR version 1-40; 0 lets the encoder pick the smallest that fits.</summary>
        public int QRCodeVersion { get; set; }

        public Bitmap Encode(string content, Encoding encoding)
        {
            using (QRCodeGenerator generator = new QRCodeGenerator())
            {
                QRCodeData data = generator.CreateQrCode(content, QRCodeGenerator.ECCLevel.M, encoding is UTF8Encoding, false,
                    QRCodeGenerator.EciMode.Default, QRCodeVersion == 0 ? -1 : QRCodeVersion);
                return new QRCoder.QRCode(data).GetGraphic(4);
            }
        }
    }
}
