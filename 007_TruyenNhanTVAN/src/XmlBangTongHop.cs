/*
 * Builds the XML of an invoice summary table by string concatenation. A header comes from the
 * summary-table row and the taxpayer row, then one DLieu element follows per invoice row, in table
 * order. Text values pass through Common.ConvertXMLData, amounts through SoXml and dates through
 * NgayXml, so each field's format is fixed here. Failure is reported through the ref error string
 * and an empty result, not an exception.
 */
using System;
using System.Data;
using System.Globalization;
using System.Text;

namespace TruyenNhanTVAN
{
    /// <summary>
    /// Tạo XML bảng tổng hợp dữ liệu hóa đơn điện tử (mẫu 01/TH-HĐĐT, thông điệp 400) from the
    /// invoice rows of SP_TaoBangDuLieuTH_GuiThue, the summary-table row and the taxpayer row.
    /// The part to sign is DLBTHop (Id "data"); the signature goes into DSCKS/NNT.
    /// </summary>
    public static class XmlBangTongHop
    {
        /// <summary>
        /// Any exception, such as a missing column or a date Convert cannot parse, is caught. Then
        /// error gets the message plus "_TaoBangTongHop" and the method returns "". On success
        /// error is left untouched, so callers should test for an empty result.
        /// </summary>
        public static string TaoBangTongHop(DataTable dtHoaDon, DataRow drBangTH, DataRow drDonVi, string MaSoThue, ref string error)
        {
            try
            {
                StringBuilder xml = new StringBuilder();
                xml.Append("<BTHDLieu><DLBTHop Id=\"data\"><TTChung>");
                xml.Append("<PBan>2.0.0</PBan>");
                xml.Append("<MSo>01/TH-HĐĐT</MSo>");
                xml.Append("<Ten>Bảng tổng hợp dữ liệu hóa đơn điện tử gửi cơ quan thuế</Ten>");
                // Each batch sent adds one to SO_THU_TU, so this batch is the next number.
                xml.Append("<SBTHDLieu>" + (Common.CheckNullInt(drBangTH["SO_THU_TU"]) + 1) + "</SBTHDLieu>");
                xml.Append("<LKDLieu>" + Common.ConvertXMLData(drBangTH["LOAI_KY_DU_LIEU"]) + "</LKDLieu>");
                xml.Append("<KDLieu>" + Common.ConvertXMLData(drBangTH["KY_DU_LIEU"]) + "</KDLieu>");
                xml.Append("<LDau>" + Common.CheckNullInt(drBangTH["LAN_DAU"]) + "</LDau>");
                xml.Append("<BSLThu>" + Common.CheckNullInt(drBangTH["BO_SUNG_LAN_THU"]) + "</BSLThu>");
                // NLap is the build date from the local clock, not a value from the rows.
                xml.Append("<NLap>" + DateTime.Now.ToString("yyyy-MM-dd") + "</NLap>");
                xml.Append("<TNNT>" + Common.ConvertXMLData(drDonVi["TEN_DV"]) + "</TNNT>");
                xml.Append("<MST>" + Common.ConvertXMLData(MaSoThue) + "</MST>");
                // HDDIn and LHHoa are written as 0 and 9 for every table, whatever the rows hold.
                xml.Append("<HDDIn>0</HDDIn>");
                xml.Append("<LHHoa>9</LHHoa>");
                xml.Append("</TTChung><NDBTHDLieu><DSDLieu>");
                for (int i = 0; i < dtHoaDon.Rows.Count; i++)
                {
                    DataRow dr = dtHoaDon.Rows[i];
                    xml.Append("<DLieu>");
                    // STT counts from 1 in row order, so the third row gets 3, independent of
                    // SO_HOA_DON.
                    xml.Append("<STT>" + (i + 1) + "</STT>");
                    xml.Append("<KHMSHDon>" + Common.ConvertXMLData(dr["MAU_SO"]) + "</KHMSHDon>");
                    xml.Append("<KHHDon>" + Common.ConvertXMLData(dr["KY_HIEU"]) + "</KHHDon>");
                    xml.Append("<SHDon>" + Common.ConvertXMLData(dr["SO_HOA_DON"]) + "</SHDon>");
                    xml.Append("<NLap>" + NgayXml(dr["NGAY_HOA_DON"]) + "</NLap>");
                    string tenNguoiMua = Common.CheckNullString(dr["BEN_MUA_TEN_DV"]);
                    // When BEN_MUA_TEN_DV yields an empty string, the buyer's personal name is
                    // used instead.
                    if (tenNguoiMua == "") tenNguoiMua = Common.CheckNullString(dr["BEN_MUA_HO_TEN"]);
                    xml.Append("<TNMua>" + Common.ConvertXMLData(tenNguoiMua) + "</TNMua>");
                    xml.Append("<MSTNMua>" + Common.ConvertXMLData(dr["BEN_MUA_MA_DV"]) + "</MSTNMua>");
                    // Amounts go through SoXml, so 1500000.50 is written as 1500000.5 with a dot,
                    // whatever the machine culture.
                    xml.Append("<TTCThue>" + SoXml(dr["TONG_TIEN_HANG"]) + "</TTCThue>");
                    xml.Append("<TgTThue>" + SoXml(dr["TONG_VAT"]) + "</TgTThue>");
                    xml.Append("<TgTTToan>" + SoXml(dr["TONG_THANH_TOAN"]) + "</TgTTToan>");
                    xml.Append("<TThai>" + TrangThaiBangTH(dr) + "</TThai>");
                    xml.Append("<GChu>" + Common.ConvertXMLData(dr["LY_DO_XU_LY"]) + "</GChu>");
                    xml.Append("</DLieu>");
                }
                // These closing tags must mirror the nesting opened above. An empty invoice table
                // still yields a well-formed document with an empty DSDLieu.
                xml.Append("</DSDLieu></NDBTHDLieu></DLBTHop><DSCKS><NNT></NNT></DSCKS></BTHDLieu>");
                return xml.ToString();
            }
            catch (Exception ex)
            {
                error = ex.Message + "_TaoBangTongHop";
            }
            return "";
        }

        /// <summary>
        /// 0 mới, 2 điều chỉnh (TRANG_THAI_DIEU_CHINH 5), 3 thay thế (TRANG_THAI_DIEU_CHINH 3).
        /// </summary>
        private static int TrangThaiBangTH(DataRow dr)
        {
            // TRANG_THAI_DIEU_CHINH 3 maps to 3 and 5 maps to 2; any other value gives 0.
            int dieuChinh = Common.CheckNullInt(dr["TRANG_THAI_DIEU_CHINH"]);
            if (dieuChinh == 3) return 3;
            if (dieuChinh == 5) return 2;
            return 0;
        }

        internal static string NgayXml(object value)
        {
            // Null or DBNull gives an empty element. Any other value goes through
            // Convert.ToDateTime, so an unparseable string throws, and TaoBangTongHop catches it.
            if (value == null || value == DBNull.Value) return "";
            return Convert.ToDateTime(value).ToString("yyyy-MM-dd");
        }

        internal static string SoXml(object value)
        {
            // The format "0.####" keeps at most four decimals, rounding beyond that, and drops
            // trailing zeros. So 12.30000 prints as 12.3, 7 as 7 and 0.123456 as 0.1235.
            return Common.CheckNullDecimal(value).ToString("0.####", CultureInfo.InvariantCulture);
        }
    }
}
