using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using ZXing;
using ZXing.Common;

namespace TruyenNhanTVAN
{
    /// <summary>
    /// Tạo ảnh mã vạch / mã QR (PNG, base64) từ thông tin khác của hóa đơn do cơ quan thuế trả về.
    /// An empty string means the image could not be made; the reason goes to sError.
    /// </summary>
    public static class clsBarQRCode
    {
        public static string GenBarcode(string sNoiDung, ref string sError)
        {
            return TaoAnh(sNoiDung, BarcodeFormat.CODE_128, 300, 80, ref sError);
        }

        public static string GenQRCode(string sNoiDung, ref string sError)
        {
            return TaoAnh(sNoiDung, BarcodeFormat.QR_CODE, 200, 200, ref sError);
        }

        private static string TaoAnh(string sNoiDung, BarcodeFormat format, int width, int height, ref string sError)
        {
            try
            {
                BarcodeWriter writer = new BarcodeWriter();
                writer.Format = format;
                writer.Options = new EncodingOptions { Width = width, Height = height, Margin = 2 };
                writer.Options.Hints[EncodeHintType.CHARACTER_SET] = "UTF-8";
                using (Bitmap bmp = writer.Write(sNoiDung))
                using (MemoryStream ms = new MemoryStream())
                {
                    bmp.Save(ms, ImageFormat.Png);
                    return Convert.ToBase64String(ms.ToArray());
                }
            }
            catch (Exception ex)
            {
                sError = ex.Message;
            }
            return "";
        }
    }
}
