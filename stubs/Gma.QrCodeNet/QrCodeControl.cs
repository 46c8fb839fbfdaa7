// Stand-in for the outside library Gma.QrCodeNet, which no registry serves here: only the members that
// HoaDonToHTML.GetStringBase64QRCode calls (AutoSize, Size, Text, DrawToBitmap, Dispose). ZXing.Net encodes the QR code.
using System.Collections.Generic;
using System.Drawing;
using ZXing;
using ZXing.Common;
using ZXing.QrCode;

namespace Gma.QrCodeNet.Encoding
{
    public class QrCodeControl : System.ComponentModel.Component
    {
        private Size size;
        public bool AutoSize { get; set; }
        public string Text { get; set; }

        /// <summary>With AutoSize, the largest whole number of pixels a module that fits the size set.</summary>
        public Size Size
        {
            get
            {
                if (!AutoSize || string.IsNullOrEmpty(Text)) return size;
                int modules = Encode().Width;
                int side = modules * System.Math.Max(1, System.Math.Min(size.Width, size.Height) / modules);
                return new Size(side, side);
            }
            set { size = value; }
        }

        private BitMatrix Encode()
        {
            var hints = new Dictionary<EncodeHintType, object> { { EncodeHintType.CHARACTER_SET, "UTF-8" }, { EncodeHintType.MARGIN, 4 } };
            return new QRCodeWriter().encode(Text, BarcodeFormat.QR_CODE, 0, 0, hints);
        }

        public void DrawToBitmap(Bitmap bitmap, Rectangle targetBounds)
        {
            using (Graphics g = Graphics.FromImage(bitmap))
            {
                g.FillRectangle(Brushes.White, targetBounds);
                if (string.IsNullOrEmpty(Text)) return;
                BitMatrix matrix = Encode();
                int module = System.Math.Max(1, System.Math.Min(targetBounds.Width, targetBounds.Height) / matrix.Width);
                for (int y = 0; y < matrix.Height; y++)
                    for (int x = 0; x < matrix.Width; x++)
                        if (matrix[x, y]) g.FillRectangle(Brushes.Black, targetBounds.X + x * module, targetBounds.Y + y * module, module, module);
            }
        }
    }
}
