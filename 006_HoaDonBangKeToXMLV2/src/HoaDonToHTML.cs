/*
 * Helpers that prepare invoice report output. SaveFileReportPathInHangLoat loads a report template
 * by key, swaps its static QR image for an XSL-bound source, saves it under the log folder and
 * returns the saved path. GetStringBase64QRCode renders text as a QR GIF and returns it as Base64.
 * ConvertDecompress turns Base64 GZip text back into a UTF-8 string. The static sXmlDataInListTemp
 * is shared state that the save method overwrites.
 */
using System;
using System.Data.SqlClient;
using System.Data;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.Xml.Serialization;
using System.Security.AccessControl;
//
using Gma.QrCodeNet.Encoding;
using System.Drawing;
using System.IO.Compression;
using System.Windows.Forms;

namespace HoaDonBangKeToXML_V2
{
    public static class HoaDonToHTML
    {
        /// <summary>
        /// Hàm dùng để gọi lưu file báo cáo tại đường dẫn được cấu hình trong hàng loạt
        /// </summary>
        /// <param name="sKey">ID của bảng hàng loạt.</param>
        /// <param name="connection">Connection kết nối SQL.</param>
        /// <returns>Đường dẫn file.</returns>
        private static String SaveFileReportPathInHangLoat(String sKey, SqlConnection connection)
        {
            String functionReturnValue = "";
            System.Xml.XmlDocument tempDoc = new System.Xml.XmlDocument();
            String _SQL;
            DataSet _ds = new DataSet();
            String fileNameReport, sXmlTemplateInHangLoat, _path;
            try
            {
                // FILE_REPORT_NAME is appended directly to this path when saving and when building
                // the return value.
                _path = Common.LogPath + "\\Report";
                // Single quotes in the key are doubled so it stays inside the SQL literal, and a
                // null key becomes an empty string.
                _SQL = "Select * from DPHATHANH_KHOITAO_TEMPLATE Where DPHATHANH_KHOITAOID = '" + (sKey ?? "").Replace("'", "''") + "'";
                _ds = Common.FillDataSetInHashTableCache(_SQL, connection, "DPHATHANH_KHOITAO_TEMPLATE");
                // Only the first row is read below; no matching row raises an exception that names
                // the key.
                if (_ds.Tables[0].Rows.Count == 0)
                {
                    throw new Exception("SaveFileReportPathInHangLoat - Không tồn tại dữ liệu bảng khởi tạo template tại ID " + sKey);
                }
                fileNameReport = Common.CheckNullString(_ds.Tables[0].Rows[0]["FILE_REPORT_NAME"]);
                sXmlTemplateInHangLoat = Common.CheckNullString(_ds.Tables[0].Rows[0]["FILE_REPORT_XML"]);
                //Lưu vào biến
                sXmlDataInListTemp = Common.CheckNullString(_ds.Tables[0].Rows[0]["FILE_REPORT_XML"]);
                //Thay the BarCodeImage thành BarCodeLink
                String _replace = "<img id=\"barCode\" src=\"picBarCode.png\" style=\"width:103px;height:103px\" />";
                // Only an exact match of this fixed img tag is replaced; the fixed picBarCode.png
                // source becomes an xsl:attribute whose value is read from the qrBase64 attribute
                // of inv:controlData/inv:qrCodeData when the template is applied.
                sXmlTemplateInHangLoat = sXmlTemplateInHangLoat.Replace(_replace ?? "", "<img id=\"barCode\"  style=\"width:103px;height:103px\" ><xsl:attribute name=\"src\"><xsl:value-of select=\"inv:controlData/inv:qrCodeData/@qrBase64\" /></xsl:attribute></img>");

                //Save file xml
                tempDoc.LoadXml(sXmlTemplateInHangLoat);
                tempDoc.Save(_path + fileNameReport);
                functionReturnValue = _path + fileNameReport;

                return functionReturnValue;
            }
            catch (Exception ex)
            {
                // The method name is appended to Source so the failing step can be traced before
                // rethrowing.
                ex.Source += "/SaveFileReportPathInHangLoat";
                throw ex;
            }
            finally
            {
                tempDoc = null;
            }
        }

        /// <summary>
        /// Sử dụng hàm đoạn không chữ ký hợp lý cho QRCode
        /// </summary>
        /// <param name="strQRCode"></param>
        /// <returns></returns>
        public static String GetStringBase64QRCode(String strQRCode)
        {
            try
            {
               
                var qrEncoder = new Gma.QrCodeNet.Encoding.QrCodeControl();
                qrEncoder.AutoSize = true;
                qrEncoder.Size = new System.Drawing.Size(105, 105);
                qrEncoder.Text = strQRCode;
                // The bitmap is sized from the control's Size as it stands after AutoSize and the
                // 105x105 request.
                Bitmap bm = new Bitmap(qrEncoder.Size.Width, qrEncoder.Size.Height);
                qrEncoder.DrawToBitmap(bm, new System.Drawing.Rectangle(new System.Drawing.Point(0, 0), bm.Size));
                qrEncoder.Dispose();
                MemoryStream ms = new MemoryStream();
                // The image is GIF-encoded, and the returned string is plain Base64 with no data
                // URI prefix.
                bm.Save(ms, System.Drawing.Imaging.ImageFormat.Gif);
                byte[] byteImage = ms.ToArray();
                string s = Convert.ToBase64String(byteImage);
                ms.Close();
                return s;
            }
            catch (Exception ex)
            {
                ex.Source += "/GetStringBase64QRCode";
                throw ex;
            }
        }

        #region --- Phục hồi data ---
        /// <summary>
        /// Static and shared across calls; each SaveFileReportPathInHangLoat call overwrites it
        /// with the raw template.
        /// </summary>
        private static String sXmlDataInListTemp = "";

        /// <summary>
        /// Giải nén chuỗi.
        /// </summary>
        /// <param name="stringInput"></param>
        /// <returns></returns>
        private static String ConvertDecompress(String stringInput)
        {
            // Get compress byte
            byte[] bCompress = Convert.FromBase64String(stringInput);

            using (MemoryStream originalFileStream = new MemoryStream(bCompress))
            {
                using (GZipStream decompressionStream = new GZipStream(originalFileStream, CompressionMode.Decompress))
                {
                    byte[] buffer = new byte[4096];
                    using (MemoryStream ms = new MemoryStream())
                    {
                        int numRead;
                        // Reads 4096-byte chunks until Read returns 0, then decodes the whole
                        // buffer as UTF-8 at once, so multibyte characters split across chunks
                        // stay intact.
                        while ((numRead = decompressionStream.Read(buffer, 0, 4096)) > 0)
                        {
                            ms.Write(buffer, 0, numRead);
                        }
                        return Encoding.UTF8.GetString(ms.ToArray());
                    }


                }
            }
        }
        #endregion
    }
}
