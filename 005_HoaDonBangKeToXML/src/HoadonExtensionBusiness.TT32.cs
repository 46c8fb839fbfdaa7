/*
 * Builds the XML text of one invoice, read from its DHOADON row, its DHOADON_HANG lines and
 * several lookup tables, by appending elements of an inv:invoice document to a StringBuilder.
 * CreateHDDTXML_TT32 loads the header row first. When that row is flagged for the list printout
 * and the caller allows it, the whole job goes to CreateHDDTXMLBangKe. Otherwise it writes, in a
 * fixed order: header and reference data, seller and buyer data, optional extension fields, one
 * inv:item per line row, the tax block from CreateXMLChiTietThue, totals, branch data, and extra
 * XML from GoodsAddXMLCustomize and InvoiceMasterAddXMLCustomize. The thread culture is en-US for
 * the whole call and is restored at the end, and the connection passed in is closed on exit.
 * Failures are reported through the ref MsgError and an empty return string.
 */
using HoaDonBangKeToXML_V2;
using System;
using System.Data;
using System.Linq;
using System.Data.SqlClient;
using System.Collections.Generic;
using System.Data.SqlTypes;
using System.Globalization;
using System.Threading;
using System.Drawing.Imaging;
using System.Collections.Concurrent;
using System.Text;
using static HoaDonBangKeToXML_V2.HoaDonToHTML;

namespace HoaDonBangKeToXML
{
    public static partial class HoadonExtensionBusiness
    {
        /// <summary>
        /// Returns the finished XML for invoice dHoadonId, or an empty string after setting error
        /// to MsgLib.LoiXuatHoaDon when anything throws. A glbIsSuDungHoaDonExtension of 1 turns on
        /// the extension fields configured in DCAUHINH_MORONG, and any other value skips them.
        /// glbUrlWebTraCuu is written as given and is read from SYSPARA only when it is null or
        /// empty. The caller's connection is closed before this returns, so it must be reopened for
        /// any later use.
        /// </summary>
        public static string CreateHDDTXML_TT32(decimal dHoadonId, ref MsgError error, SqlConnection connection, string glbUrlWebTraCuu, bool isBangKe_ShowHangChung = true, int glbIsSuDungHoaDonExtension = 0)
        {
            CultureInfo originalCulture = Thread.CurrentThread.CurrentCulture;
            // The en-US culture is set before the first string.Format, so numbers formatted with
            // the current culture use a dot as the decimal separator. This covers the decimal id
            // in the SQL text and vvat.ToString() in the item loop: a rate of 3.5 prints as 3.5,
            // not with a comma. The finally block puts back the culture saved just above.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
            string tmpMauSo = "";
            DataSet ds = null;
            DataSet dsDetail = null;
            DataSet dsDHoaDon_Extension = null;
            DataSet dsDHoaDon_Hang_Extension = null;
            DataSet ds1 = null; // dataset ds lấy tên loại hóa đơn
            DataSet dsField = null;
            DataSet dsSyspara = null;
            string glbURLImageBackground = string.Empty;
            try
            {
                // Only a closed connection is opened here, but the finally block closes it
                // whatever its state was on entry, so an already open connection handed in is
                // closed as well.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }


                string sql = "";
                // Every later Rows[0] access on ds depends on this single header row. If no row
                // matches, the first Rows[0] below throws, and the catch turns that into
                // LoiXuatHoaDon with an empty result.
                sql = string.Format("SELECT * FROM DHOADON WHERE DHOADONID = {0}", dHoadonId);
                ds = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);
                // Only the value 1 changes the flow, both in the delegation just below and in the
                // printType choice further on; any other value, including an empty one, builds the
                // regular document.
                double thongBaoBangKe = Common.CheckNullNumber(ds.Tables[0].Rows[0]["THONG_BAO_BANG_KE"]);
                // With THONG_BAO_BANG_KE equal to 1 and the flag true, the CreateHDDTXMLBangKe
                // result is returned unchanged. The finally block still runs after this return, so
                // the connection is closed and the culture restored on this path too.
                if (thongBaoBangKe == 1 && isBangKe_ShowHangChung == true)
                    return HoadonExtensionBusiness.CreateHDDTXMLBangKe(dHoadonId, ref error, connection, glbUrlWebTraCuu, glbIsSuDungHoaDonExtension);
                // The LEFT JOIN keeps line rows whose MA_DVT has no SDVT match, and for those
                // TEN_DVT2 is DBNull, which matters for the unit-name fallback in the loop. The
                // query has no ORDER BY, and items are written in the order rows come back.
                sql = string.Format("SELECT h.*, s.TEN_DVT As TEN_DVT2 FROM DHOADON_HANG h LEFT JOIN SDVT s ON h.MA_DVT=s.MA_DVT WHERE DHOADONID={0}", dHoadonId);
                dsDetail = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);

                if (string.IsNullOrEmpty(glbUrlWebTraCuu))
                {
                    // The seller code from BEN_BAN_MA_DV is embedded as a SQL string literal with
                    // each single quote doubled, so A'B becomes A''B. The same Replace is applied
                    // in every later query built from row text.
                    sql = string.Format("SELECT A.ECUSSTRING FROM SYSPARA  A  WHERE A.MA_DV = '{0}' AND A.CODE='URL_WEB_TRA_CUU'", Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_BAN_MA_DV"]).Replace("'", "''"));

                    dsSyspara = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);
                    if (dsSyspara.Tables[0].Rows.Count > 0)
                    {
                        // The column is selected as ECUSSTRING but read as ECUSString. DataRow
                        // lookup by name falls back to a case-insensitive match, so both name the
                        // same column. If SYSPARA has no row, the URL stays empty and later
                        // becomes an empty UrlWebTraCuu element.
                        glbUrlWebTraCuu = dsSyspara.Tables[0].Rows[0]["ECUSString"].ToString();
                    }

                }

                sql = string.Format("SELECT TEN_HINHTHUCTT FROM SHINHTHUCTT WHERE MA_HINHTHUCTT = '{0}'", Common.CheckNullString(ds.Tables[0].Rows[0]["MA_HINHTHUCTT"]).Replace("'", "''"));
                // Convert.ToString turns both a null scalar (no SHINHTHUCTT row) and DBNull into
                // an empty string, so tenHinhThucTT is never null when it reaches ConvertXMLData.
                string tenHinhThucTT = Convert.ToString(SqlHelper.ExecuteScalar(connection, CommandType.Text, sql));

                // A non-blank HINH_THUC_TT on the invoice replaces the looked-up name. The row
                // indexer gives DBNull for an empty cell, and its ToString is empty, so an empty
                // column keeps the SHINHTHUCTT name. A value made only of spaces is also treated
                // as blank because of the Trim.
                if (ds.Tables[0].Rows[0]["HINH_THUC_TT"] != null)
                {
                    if (!ds.Tables[0].Rows[0]["HINH_THUC_TT"].ToString().Trim().Equals(string.Empty))
                    {
                        tenHinhThucTT = ds.Tables[0].Rows[0]["HINH_THUC_TT"].ToString();
                    }
                }

                if (glbIsSuDungHoaDonExtension == 1)
                {
                    sql = string.Format(@"Select * from DCAUHINH_MORONG where   MA_DV = '{0}'", Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_BAN_MA_DV"]).Replace("'", "''"));
                }
                else
                {
                    // WHERE 1 = 0 returns an empty table that still has the DCAUHINH_MORONG
                    // columns. The two Select calls below therefore run without error and return
                    // empty arrays, which switches off both extension branches.
                    sql = string.Format(@"Select * from DCAUHINH_MORONG where 1 =0");
                }

                dsField = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);

                // The configuration rows are split into those for the header table and those for
                // the line table; only the first row of each group is passed to GetColumnActive.
                var lstColumns_Header = dsField.Tables[0].Select("BANG_DU_LIEU='DHOADON'");
                var lstColumns_Hang = dsField.Tables[0].Select("BANG_DU_LIEU='DHOADON_HANG'");

                List<TruongMoRong> lstColumnsHeader = new List<TruongMoRong>();
                List<TruongMoRong> lstColumnsHang = new List<TruongMoRong>();

                // dsDHoaDon_Extension is loaded only here and stays null otherwise. The
                // userDefines block tests the same lstColumns_Header.Length condition before using
                // it, so the two checks have to change together.
                if (lstColumns_Header.Length > 0)
                {
                    lstColumnsHeader = GetColumnActive(lstColumns_Header[0]);
                    sql = string.Format("SELECT * FROM DHOADON_EXTENSION WHERE DHOADONID = {0}", dHoadonId);
                    dsDHoaDon_Extension = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);
                }


                // The same pairing holds for lines: dsDHoaDon_Hang_Extension is non-null only when
                // lstColumns_Hang has entries, and the per-item extension lookup guards on that
                // same length.
                if (lstColumns_Hang.Length > 0)
                {
                    lstColumnsHang = GetColumnActive(lstColumns_Hang[0]);
                    sql = string.Format("SELECT * FROM DHOADON_HANG_EXTENSION WHERE DHOADONID = {0}", dHoadonId);
                    dsDHoaDon_Hang_Extension = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);
                }

                string maLoaiHoaDon = ds.Tables[0].Rows[0]["MA_LOAI_HOA_DON"].ToString();
                sql = string.Format("SELECT TEN_LOAI_HOA_DON FROM SLOAI_HOA_DON WHERE MA_LOAI_HOA_DON = '{0}'", maLoaiHoaDon.Replace("'", "''"));
                // The type-name lookup goes through Common.FillDataSetInHashTableCache with the
                // key SLOAI_HOA_DON rather than a direct ExecuteDataset. When no row matches,
                // tenLoaiHoaDon keeps its default text.
                ds1 = Common.FillDataSetInHashTableCache(sql, connection, "SLOAI_HOA_DON");

                string tenLoaiHoaDon = "Hóa đơn";
                if (ds1.Tables[0].Rows.Count > 0)
                {
                    tenLoaiHoaDon = Common.CheckNullString(ds1.Tables[0].Rows[0]["TEN_LOAI_HOA_DON"]);
                }

                StringBuilder strb = new StringBuilder("");
                strb.Append(@"<?xml version='1.0' encoding='utf-8'?>");
                strb.Append(@"<inv:invoice xmlns:ds='http://www.w3.org/2000/09/xmldsig#' xmlns:inv='http://laphoadon.gdt.gov.vn/2014/09/invoicexml/v1'>");
                strb.Append(@"<inv:viewData>");

                // BK can be written only when the caller passed isBangKe_ShowHangChung as false,
                // because with the flag true a THONG_BAO_BANG_KE of 1 has already returned above.
                if (thongBaoBangKe == 1)
                {
                    strb.Append(@"<inv:printType>BK</inv:printType>");
                }
                else
                {
                    strb.Append(@"<inv:printType>HD</inv:printType>");
                }

                strb.Append(@"</inv:viewData>");
                strb.Append(@"<inv:invoiceData id='data'>");
                strb.Append(@"<inv:sellerAppRecordId />");
                // invoiceAppRecordId repeats the DHOADONID of the loaded row, which is the
                // requested id, written without conversion.
                strb.Append(@"<inv:invoiceAppRecordId>" + ds.Tables[0].Rows[0]["DHOADONID"] + "</inv:invoiceAppRecordId>");
                // For type 07 the whole MAU_SO becomes invoiceType; for every other type only its
                // first six characters do, so ABCDEF/123 gives ABCDEF. A MAU_SO shorter than six
                // characters makes Substring throw, which ends in the catch with an empty result.
                if (Common.CheckNullString(ds.Tables[0].Rows[0]["MA_LOAI_HOA_DON"]) == "07")
                {
                    strb.Append("<inv:invoiceType>" + Common.CheckNullString(ds.Tables[0].Rows[0]["MAU_SO"]) + "</inv:invoiceType>");
                }
                else
                {
                    strb.Append("<inv:invoiceType>" + Common.CheckNullString(ds.Tables[0].Rows[0]["MAU_SO"]).Substring(0, 6) + "</inv:invoiceType>");
                }

                strb.Append(@"<inv:templateCode>" + ds.Tables[0].Rows[0]["MAU_SO"] + "</inv:templateCode>");
                // tmpMauSo is kept for later tests: the 03XKNB prefix check and the
                // first-two-characters check inside the item loop. That second check also throws
                // on a template shorter than two characters.
                tmpMauSo = Common.CheckNullString(ds.Tables[0].Rows[0]["MAU_SO"]);
                strb.Append(@"<inv:invoiceSeries>" + ds.Tables[0].Rows[0]["KY_HIEU"] + "</inv:invoiceSeries>");
                strb.Append(@"<inv:invoiceNumber>" + ds.Tables[0].Rows[0]["SO_HOA_DON"] + "</inv:invoiceNumber>");
                strb.Append(@"<inv:invoiceName>" + tenLoaiHoaDon + "</inv:invoiceName>");
                // The one invoice date fills issuedDate, signedDate and submittedDate alike, and
                // with no usable NGAY_HOA_DON all three are written as empty elements.
                // InvariantCulture fixes the slash separator regardless of the thread culture.
                DateTime? invoiceDate = GetDatetimeFromDbValue(ds.Tables[0].Rows[0]["NGAY_HOA_DON"]);
                if (invoiceDate.HasValue)
                {
                    strb.Append(@"<inv:invoiceIssuedDate>" + invoiceDate.Value.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture) + "</inv:invoiceIssuedDate>");
                }
                else
                {
                    strb.Append(@"<inv:invoiceIssuedDate></inv:invoiceIssuedDate>");
                }

                if (invoiceDate.HasValue)
                {
                    strb.Append(@"<inv:signedDate>" + invoiceDate.Value.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture) + "</inv:signedDate>");
                }
                else
                {
                    strb.Append(@"<inv:signedDate></inv:signedDate>");
                }

                if (invoiceDate.HasValue)
                {
                    strb.Append(@"<inv:submittedDate>" + invoiceDate.Value.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture) + "</inv:submittedDate>");
                }
                else
                {
                    strb.Append(@"<inv:submittedDate></inv:submittedDate>");
                }

                // TY_GIA is rounded to two decimals before conversion, so 24150.456 becomes
                // 24150.46. Math.Round on a double rounds exact midpoints to the even digit.
                strb.Append(@"<inv:exchangeRate>" + Common.CheckNullString(Math.Round(Common.CheckNullNumber(ds.Tables[0].Rows[0]["TY_GIA"]), 2)) + "</inv:exchangeRate>");
                // Here and in the other AppendLine calls, AppendLine only adds a line break
                // between elements; it puts whitespace between tags but does not change any
                // element's content.
                strb.AppendLine(@"<inv:currencyCode>" + ds.Tables[0].Rows[0]["MA_NT"] + "</inv:currencyCode>");
                // Most optional header fields follow this pattern. DBNull.ToString() is empty, so
                // an absent value gives a self-closing element, while any other value, even
                // whitespace, goes through ConvertXMLData inside the element.
                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["GHI_CHU"].ToString()))
                {
                    strb.Append(@"<inv:invoiceNote>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["GHI_CHU"])) + "</inv:invoiceNote>");
                }
                else
                {
                    strb.Append(@"<inv:invoiceNote />");
                }

                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["GHI_CHU_NB"].ToString()))
                {
                    strb.AppendLine(@"<inv:INTERNALNOTE>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["GHI_CHU_NB"])) + "</inv:INTERNALNOTE>");
                }
                else
                {
                    strb.AppendLine(@"<inv:INTERNALNOTE />");
                }
                // adjustmentType carries the raw TRANG_THAI_DIEU_CHINH value. The same status
                // later picks the per-line isIncreaseItem handling (5 and 9) and the sign flags on
                // totals (5 only).
                strb.Append("<inv:adjustmentType>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["TRANG_THAI_DIEU_CHINH"])) + "</inv:adjustmentType>");
                // Only statuses above 1 add the original-invoice reference; a status of 1 or less
                // skips the whole block, including additionalReferenceDesc and
                // additionalReferenceDate.
                if (Common.CheckNullInt(ds.Tables[0].Rows[0]["TRANG_THAI_DIEU_CHINH"]) > 1)
                {
                    DateTime? ngay_hoa_don_goc = GetDatetimeFromDbValue(ds.Tables[0].Rows[0]["NGAY_HOA_DON_GOC"]);
                    // The reference text joins SO_HOA_DON_GOC, KY_HIEU_GOC and NGAY_HOA_DON_GOC as
                    // dd/MM/yyyy. When the original date has no value, the text ends in an empty
                    // date after its label.
                    String OriginalInvoiceId = string.Format(@"Số: {0} Ký hiệu: {1} Ngày: {2}", Common.CheckNullString(ds.Tables[0].Rows[0]["SO_HOA_DON_GOC"]), Common.CheckNullString(ds.Tables[0].Rows[0]["KY_HIEU_GOC"]), ngay_hoa_don_goc.HasValue ? ngay_hoa_don_goc.Value.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) : "");
                    strb.Append("<inv:originalInvoiceId>" + OriginalInvoiceId + "</inv:originalInvoiceId>");
                    strb.Append("<inv:additionalReferenceDesc>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["NOI_DUNG_DIEU_CHINH"])) + "</inv:additionalReferenceDesc>");
                    DateTime? ngay_dieu_chinh = GetDatetimeFromDbValue(ds.Tables[0].Rows[0]["NGAY_DIEU_CHINH"]);
                    if (ngay_dieu_chinh.HasValue)
                    {
                        // The quoted slashes in yyyy'/'MM'/'dd are literals, so this gives the
                        // same yyyy/MM/dd text as the InvariantCulture calls elsewhere without
                        // depending on the thread culture.
                        strb.Append("<inv:additionalReferenceDate>" + ngay_dieu_chinh.Value.ToString("yyyy'/'MM'/'dd") + "</inv:additionalReferenceDate>");
                    }
                    else
                    {
                        strb.Append(@"<inv:additionalReferenceDate></inv:additionalReferenceDate>");
                    }
                }
                strb.Append(@"<inv:payments>");
                strb.Append(@"<inv:payment>");
                // The payment name and note are appended through ConvertXMLData.
                strb.Append(@"<inv:paymentMethodName>" + Common.ConvertXMLData(tenHinhThucTT) + "</inv:paymentMethodName>");

                // THOI_HAN_THANH_TOAN is written without a test, so an empty value gives an empty
                // paymentNote element, not a self-closing one. The payments block always holds
                // exactly one payment.
                strb.Append(@"<inv:paymentNote>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["THOI_HAN_THANH_TOAN"])) + "</inv:paymentNote>");
                strb.Append(@"</inv:payment>");
                strb.Append(@"</inv:payments>");

                // The delivery element also carries UrlWebTraCuu, taken from the parameter or from
                // SYSPARA near the top.
                strb.Append(@"<inv:delivery>");
                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["RECEITP"].ToString()))
                {
                    strb.Append(@"<inv:deliveryOrderNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["RECEITP"])) + "</inv:deliveryOrderNumber>");
                }
                else
                {
                    strb.Append(@"<inv:deliveryOrderNumber />");
                }
                if (!string.IsNullOrEmpty(glbUrlWebTraCuu))
                {
                    strb.Append(@"<inv:UrlWebTraCuu>" + Common.ConvertXMLData(glbUrlWebTraCuu) + "</inv:UrlWebTraCuu>");
                }
                else
                {
                    strb.Append(@"<inv:UrlWebTraCuu/>");
                }
                // fromWarehouseName and containerNumber are always written, with empty content
                // when NOI_XUAT_HOA_DON or MA_NHAN_HOA_DON is empty.
                strb.AppendLine(@"<inv:fromWarehouseName>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["NOI_XUAT_HOA_DON"])) + "</inv:fromWarehouseName>");
                strb.AppendLine(@"<inv:containerNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["MA_NHAN_HOA_DON"])) + "</inv:containerNumber>");
                strb.Append(@"</inv:delivery>");
                strb.Append(@"<inv:sellerLegalName>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_BAN_TEN_DV"])) + "</inv:sellerLegalName>");
                // BEN_BAN_MA_DV, written here as sellerTaxCode, is also the key of the SYSPARA,
                // DCAUHINH_MORONG, SDONVI and SCHI_NHANH lookups.
                string strSellerTaxCode = Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_BAN_MA_DV"]);
                strb.Append(@"<inv:sellerTaxCode>" + strSellerTaxCode + "</inv:sellerTaxCode>");
                strb.Append(@"<inv:sellerAddressLine>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_BAN_DIA_CHI"])) + "</inv:sellerAddressLine>");
                DataSet drdvBanHang = null;
                sql = string.Format("SELECT * FROM SDONVI WHERE MA_DV = '{0}'", Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_BAN_MA_DV"]).Replace("'", "''"));
                // When SDONVI has no row for the seller, the five elements below are left out
                // entirely rather than written empty, so a reader of the XML may find them absent.
                drdvBanHang = Common.FillDataSetInHashTableCache(sql, connection, "SDONVI");
                if (drdvBanHang.Tables[0].Rows.Count > 0)
                {
                    strb.Append(@"<inv:sellerEmail>" + Common.CheckNullString(drdvBanHang.Tables[0].Rows[0]["EMAIL"]) + "</inv:sellerEmail>");
                    strb.Append(@"<inv:sellerPhoneNumber>" + Common.CheckNullString(drdvBanHang.Tables[0].Rows[0]["DIEN_THOAI"]) + "</inv:sellerPhoneNumber>");
                    strb.Append(@"<inv:sellerFaxNumber>" + Common.CheckNullString(drdvBanHang.Tables[0].Rows[0]["FAX"]) + "</inv:sellerFaxNumber>");
                    strb.Append(@"<inv:sellerLegalNameFrn>" + Common.ConvertXMLData(Common.CheckNullString(drdvBanHang.Tables[0].Rows[0]["TEN_DV_TIENG_ANH"])) + "</inv:sellerLegalNameFrn>");
                    strb.Append(@"<inv:sellerBankAccName>" + Common.ConvertXMLData(Common.CheckNullString(drdvBanHang.Tables[0].Rows[0]["NGAN_HANG_CHU_TAI_KHOAN1"])) + "</inv:sellerBankAccName>");
                }
                // Bank name and account come from the invoice row itself, not from SDONVI, so they
                // are written, filled or self-closing, whether or not the SDONVI row was found.
                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TEN"].ToString()))
                {
                    strb.Append(@"<inv:sellerBankName>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TEN"])) + "</inv:sellerBankName>");
                }
                else
                {
                    strb.Append(@"<inv:sellerBankName />");
                }

                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TAI_KHOAN"].ToString()))
                {
                    strb.Append(@"<inv:sellerBankAccount>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TAI_KHOAN"])) + "</inv:sellerBankAccount>");
                }
                else
                {
                    strb.Append(@"<inv:sellerBankAccount />");
                }
                // These three seller person elements are always written empty.
                strb.Append(@"<inv:sellerContactPersonName />");
                strb.Append(@"<inv:sellerSignedPersonName />");
                strb.Append(@"<inv:sellerSubmittedPersonName />");
                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_HO_TEN"].ToString()))
                {
                    strb.Append(@"<inv:buyerDisplayName>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_HO_TEN"])) + "</inv:buyerDisplayName>");
                }
                else
                {
                    strb.Append(@"<inv:buyerDisplayName />");
                }

                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_TEN_DV"].ToString()))
                {
                    strb.Append(@"<inv:buyerLegalName>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_TEN_DV"])) + "</inv:buyerLegalName>");
                }
                else
                {
                    strb.Append(@"<inv:buyerLegalName />");
                }

                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_MA_DV"].ToString()))
                {
                    strb.Append(@"<inv:buyerTaxCode>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_MA_DV"])) + "</inv:buyerTaxCode>");
                }
                else
                {
                    strb.Append(@"<inv:buyerTaxCode />");
                }

                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_MA"].ToString()))
                {
                    strb.Append(@"<inv:BuyerCode>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_MA"])) + "</inv:BuyerCode>");
                }
                else
                {
                    strb.Append(@"<inv:BuyerCode />");
                }
                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_DIA_CHI"].ToString()))
                {
                    strb.Append(@"<inv:buyerAddressLine>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_DIA_CHI"])) + "</inv:buyerAddressLine>");
                }
                else
                {
                    strb.Append(@"<inv:buyerAddressLine />");
                }

                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_DIEN_THOAI"].ToString()))
                {
                    strb.Append(@"<inv:buyerPhoneNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_DIEN_THOAI"])) + "</inv:buyerPhoneNumber>");
                }
                else
                {
                    strb.Append(@"<inv:buyerPhoneNumber />");
                }

                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_FAX"].ToString()))
                {
                    strb.Append(@"<inv:buyerFaxNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_FAX"])) + "</inv:buyerFaxNumber>");
                }
                else
                {
                    strb.Append(@"<inv:buyerFaxNumber />");
                }

                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_EMAIL"].ToString()))
                {
                    strb.Append(@"<inv:buyerEmail>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_EMAIL"])) + "</inv:buyerEmail>");
                }
                else
                {
                    strb.Append(@"<inv:buyerEmail />");
                }

                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TEN"].ToString()))
                {
                    strb.Append(@"<inv:buyerBankName>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TEN"])) + "</inv:buyerBankName>");
                }
                else
                {
                    strb.Append(@"<inv:buyerBankName />");
                }

                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TAI_KHOAN"].ToString()))
                {
                    strb.Append(@"<inv:buyerBankAccount>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TAI_KHOAN"])) + "</inv:buyerBankAccount>");
                }
                else
                {
                    strb.Append(@"<inv:buyerBankAccount />");
                }

                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["SO_HOP_DONG"].ToString()))
                {
                    strb.Append(@"<inv:contractNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["SO_HOP_DONG"])) + "</inv:contractNumber>");
                }
                else
                {
                    strb.Append(@"<inv:contractNumber />");
                }
                // Contract and receiving dates use the same rule as the invoice date: an empty
                // element pair when GetDatetimeFromDbValue gives no value.
                DateTime? ngay_hop_dong = GetDatetimeFromDbValue(ds.Tables[0].Rows[0]["NGAY_HOP_DONG"]);
                if (ngay_hop_dong.HasValue)
                {
                    strb.Append(@"<inv:contractDate>" + ngay_hop_dong.Value.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture) + "</inv:contractDate>");
                }
                else
                {
                    strb.Append(@"<inv:contractDate></inv:contractDate>");
                }
                DateTime? ngay_don_hang = GetDatetimeFromDbValue(ds.Tables[0].Rows[0]["NGAY_NHAN_DON_HANG"]);
                if (ngay_don_hang.HasValue)
                {
                    strb.Append(@"<inv:receivingDate>" + ngay_don_hang.Value.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture) + "</inv:receivingDate>");
                }
                else
                {
                    strb.Append(@"<inv:receivingDate></inv:receivingDate>");
                }

                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["SO_DON_HANG"].ToString()))
                {
                    strb.Append(@"<inv:orderNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["SO_DON_HANG"])) + "</inv:orderNumber>");
                }
                else
                {
                    strb.Append(@"<inv:orderNumber />");
                }
                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["DON_VI_NHAN_HANG"].ToString()))
                {
                    strb.Append(@"<inv:receivingComany>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["DON_VI_NHAN_HANG"])) + "</inv:receivingComany>");
                }
                else
                {
                    strb.Append(@"<inv:receivingComany />");
                }

                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["DIA_DIEM_NHAN_HANG"].ToString()))
                {
                    strb.Append(@"<inv:deliveryLocation>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["DIA_DIEM_NHAN_HANG"])) + "</inv:deliveryLocation>");
                }
                else
                {
                    strb.Append(@"<inv:deliveryLocation />");
                }
                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["DIEU_KIEN_GIAO_HANG"].ToString()))
                {
                    strb.Append(@"<inv:deliveryCondition>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["DIEU_KIEN_GIAO_HANG"])) + "</inv:deliveryCondition>");
                }
                else
                {
                    strb.Append(@"<inv:deliveryCondition />");
                }

                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["CHECK_NO"].ToString()))
                {
                    strb.Append(@"<inv:checkNo>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["CHECK_NO"])) + "</inv:checkNo>");
                }
                else
                {
                    strb.Append(@"<inv:checkNo />");
                }
                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["SO_BIEN_LAI"].ToString()))
                {
                    strb.Append(@"<inv:integrateKey>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["SO_BIEN_LAI"])) + "</inv:integrateKey>");
                }
                else
                {
                    strb.Append(@"<inv:integrateKey />");
                }
                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["SO_THAM_CHIEU_1"].ToString()))
                {
                    strb.Append(@"<inv:referenceNumber1>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["SO_THAM_CHIEU_1"])) + "</inv:referenceNumber1>");
                }
                else
                {
                    strb.Append(@"<inv:referenceNumber1 />");
                }
                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["SO_THAM_CHIEU_2"].ToString()))
                {
                    strb.Append(@"<inv:referenceNumber2>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["SO_THAM_CHIEU_2"])) + "</inv:referenceNumber2>");
                }
                else
                {
                    strb.Append(@"<inv:referenceNumber2 />");
                }
                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["PHI_KHAC"].ToString()))
                {
                    strb.Append(@"<inv:otherFees>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["PHI_KHAC"])) + "</inv:otherFees>");
                }
                else
                {
                    strb.Append(@"<inv:otherFees />");
                }

                // The column is tested first because SELECT * returns only the columns DHOADON
                // has, and the indexer throws on an unknown name. Unlike the fields above, an
                // empty value writes no element here.
                if (ds.Tables[0].Columns.Contains("IS_GIAM_TRU_30"))
                {
                    if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["IS_GIAM_TRU_30"].ToString()))
                    {
                        strb.Append(@"<inv:offVat30>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["IS_GIAM_TRU_30"])) + "</inv:offVat30>");
                    }
                }

                // useOfType, refDocNO and refDocType are left out entirely when empty, instead of
                // being written as self-closing elements.
                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["LOAI_HINH_SU_DUNG"].ToString()))
                {
                    strb.Append(@"<inv:useOfType>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["LOAI_HINH_SU_DUNG"])) + "</inv:useOfType>");
                }

                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["REF_DOC_NO"].ToString()))
                {
                    strb.Append(@"<inv:refDocNO>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["REF_DOC_NO"])) + "</inv:refDocNO>");
                }

                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["REF_DOC_TYPE"].ToString()))
                {
                    strb.Append(@"<inv:refDocType>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["REF_DOC_TYPE"])) + "</inv:refDocType>");
                }

                // The QR image is built from MA_QR_CODE by GetStringBase64QRCode and embedded as a
                // data URI with the image/png prefix. Any failure is rethrown with the Lỗi tạo
                // QRCode prefix, and the outer catch copies that message into error.Description.
                // An empty MA_QR_CODE writes a self-closing qrCode.
                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["MA_QR_CODE"].ToString()))
                {
                    string base64_urlquet_code_img = "";
                    string _invoiceKey = Common.CheckNullString(ds.Tables[0].Rows[0]["MA_QR_CODE"]);
                    try
                    {
                        if (_invoiceKey.Length > 0)
                        {
                            base64_urlquet_code_img = GetStringBase64QRCode(_invoiceKey);
                            base64_urlquet_code_img = string.Format("data:image/png;base64,{0}", base64_urlquet_code_img);
                            strb.Append(@"<inv:qrCode>" +
                                  Common.ConvertXMLData(Common.CheckNullString(base64_urlquet_code_img)) +
                                  "</inv:qrCode>");
                        }
                    }
                    catch (Exception ex)
                    {
                        throw new Exception("Lỗi tạo QRCode: " + ex.Message);
                    }
                }
                else
                {
                    strb.Append(@"<inv:qrCode />");
                }

                // THÊM GIÁ TRỊ CHO userDefines Header
                strb.AppendLine(@"<inv:userDefines>");
                // userDefines is always opened and closed. Its content comes from
                // CreateNodeExtension over the header extension data set and the active header
                // columns, so an empty result leaves the element empty.
                if (lstColumns_Header.Length > 0)
                {
                    string userDefineHeader = CreateNodeExtension(dsDHoaDon_Extension, lstColumnsHeader);
                    if (!string.IsNullOrEmpty(userDefineHeader))
                    {
                        strb.AppendLine(userDefineHeader);
                    }
                }

                strb.AppendLine(@"</inv:userDefines>");
                // end - hết phần userDefines

                // Them các hóa đơn thêm cho ngành hàng
                bool bOut = tmpMauSo.StartsWith("03XKNB");
                // bOut is true when MAU_SO starts with 03XKNB; each transport and warehouse field
                // below is then written even when DBNull, as an empty element. Otherwise a field
                // appears only when its column holds a value. These elements have no inv prefix,
                // so they sit outside the inv namespace.
                if (bOut || ds.Tables[0].Rows[0]["TEN_DON_VI_VAN_CHUYEN"] != DBNull.Value)
                    strb.Append(@"<shipPartyName>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["TEN_DON_VI_VAN_CHUYEN"].ToString())) + "</shipPartyName>");

                if (bOut || ds.Tables[0].Rows[0]["LENH_DIEU_DONG_SO"] != DBNull.Value)
                    strb.Append(@"<commandMoveNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["LENH_DIEU_DONG_SO"].ToString())) + "</commandMoveNumber>");

                if (bOut || ds.Tables[0].Rows[0]["HO_TEN_NGUOI_VAN_CHUYEN"] != DBNull.Value)
                    strb.Append(@"<shipPersonName>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["HO_TEN_NGUOI_VAN_CHUYEN"].ToString())) + "</shipPersonName>");

                if (bOut || ds.Tables[0].Rows[0]["MA_PHUONG_TIEN_VAN_CHUYEN"] != DBNull.Value)
                    strb.Append(@"<shipDriverCode>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["MA_PHUONG_TIEN_VAN_CHUYEN"].ToString())) + "</shipDriverCode>");

                if (bOut || ds.Tables[0].Rows[0]["MA_KHO_XUAT"] != DBNull.Value)
                    strb.Append(@"<storedExportCode>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["MA_KHO_XUAT"].ToString())) + "</storedExportCode>");

                if (bOut || ds.Tables[0].Rows[0]["MA_KHO_NHAP"] != DBNull.Value)
                    strb.Append(@"<storedImportCode>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["MA_KHO_NHAP"].ToString())) + "</storedImportCode>");

                if (bOut || ds.Tables[0].Rows[0]["BIEN_SO_XE"] != DBNull.Value)
                    strb.Append(@"<driverPlateNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BIEN_SO_XE"].ToString())) + "</driverPlateNumber>");

                if (bOut || ds.Tables[0].Rows[0]["LENH_DIEU_DONG_VE_VIEC"] != DBNull.Value)
                    strb.Append(@"<commandMoveOfWork>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["LENH_DIEU_DONG_VE_VIEC"].ToString())) + "</commandMoveOfWork>");

                if (bOut || ds.Tables[0].Rows[0]["SO_HOP_DONG_VAN_CHUYEN"] != DBNull.Value)
                    strb.Append(@"<shipContractNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["SO_HOP_DONG_VAN_CHUYEN"].ToString())) + "</shipContractNumber>");

                if (bOut || ds.Tables[0].Rows[0]["LENH_DIEU_DONG_CUA"] != DBNull.Value)
                    strb.Append(@"<commandMoveOfOther>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["LENH_DIEU_DONG_CUA"].ToString())) + "</commandMoveOfOther>");

                // Dates in this group follow the same rule. When bOut forces the element and
                // GetDatetimeFromDbValue gives no value, an empty storedExportDate is written.
                if (bOut || ds.Tables[0].Rows[0]["NGAY_XUAT_KHO"] != DBNull.Value)
                {
                    DateTime? ngay_xuat_kho = GetDatetimeFromDbValue(ds.Tables[0].Rows[0]["NGAY_XUAT_KHO"]);
                    if (ngay_xuat_kho.HasValue)
                    {
                        strb.Append(@"<storedExportDate>" + ngay_xuat_kho.Value.ToString("yyyy'/'MM'/'dd") + "</storedExportDate>");
                    }
                    else
                    {
                        strb.Append(@"<storedExportDate></storedExportDate>");
                    }
                }

                if (bOut || ds.Tables[0].Rows[0]["NGAY_NHAP_KHO"] != DBNull.Value)
                {
                    DateTime? ngay_nhap_kho = GetDatetimeFromDbValue(ds.Tables[0].Rows[0]["NGAY_NHAP_KHO"]);
                    if (ngay_nhap_kho.HasValue)
                    {
                        strb.Append(@"<storedImportDate>" + ngay_nhap_kho.Value.ToString("yyyy'/'MM'/'dd") + "</storedImportDate>");
                    }
                    else
                    {
                        strb.Append(@"<storedImportDate></storedImportDate>");
                    }
                }

                if (bOut || ds.Tables[0].Rows[0]["LENH_DIEU_DONG_NGAY"] != DBNull.Value)
                {
                    DateTime? ngay_dieu_dong = GetDatetimeFromDbValue(ds.Tables[0].Rows[0]["LENH_DIEU_DONG_NGAY"]);
                    if (ngay_dieu_dong.HasValue)
                    {
                        strb.Append(@"<commandMoveDate>" + ngay_dieu_dong.Value.ToString("yyyy'/'MM'/'dd") + "</commandMoveDate>");
                    }
                    else
                    {
                        strb.Append(@"<commandMoveDate></commandMoveDate>");
                    }
                }

                int intRowNo = 0;
                double tongTienChuaThue = 0;
                double tongtienThue = 0;

                // The five flags record which VAT rates occur among the lines and are passed to
                // CreateXMLChiTietThue after the loop. Each stays false unless some line's rate
                // matches it exactly.
                bool thue_suat_0 = false;
                bool thue_suat_khong_chiu = false;
                bool thue_suat_khong_kk = false;
                bool thue_suat_5 = false;
                bool thue_suat_10 = false;

                strb.Append(@"<inv:items>");

                // One inv:item is written per line row. With no line rows the items element is
                // empty, the rest of the document is still produced, and CreateXMLChiTietThue
                // receives all flags false.
                foreach (DataRow dr in dsDetail.Tables[0].Rows)
                {
                    intRowNo = intRowNo + 1;
                    strb.Append(@"<inv:item>");
                    // lineNumber comes from STT, not from a counter, so gaps or repeats in STT
                    // reach the XML unchanged.
                    strb.Append("<inv:lineNumber>" + Common.CheckNullString(dr["STT"]) + "</inv:lineNumber>");
                    if (!string.IsNullOrEmpty(dr["MA_HANG"].ToString()))
                    {
                        strb.Append(@"<inv:itemCode>" + Common.ConvertXMLData(Common.CheckNullString(dr["MA_HANG"])) + "</inv:itemCode>");
                    }
                    else
                    {
                        strb.Append(@"<inv:itemCode />");
                    }

                    strb.Append(@"<inv:itemName>" + Common.ConvertXMLData(Common.CheckNullString(dr["TEN_HANG"])) + "</inv:itemName>");
                    strb.Append(@"<inv:unitCode>" + Common.ConvertXMLData(Common.CheckNullString(dr["MA_DVT"])) + "</inv:unitCode>");

                    // A non-empty TEN_DVT on the line wins. Only an empty one falls back to
                    // TEN_DVT2 from the SDVT join, and when MA_DVT has no SDVT match both are
                    // empty and unitName is written empty.
                    string tenDvt = Common.CheckNullString(dr["TEN_DVT"]);
                    string tenDVT2 = Common.CheckNullString(dr["TEN_DVT2"]);
                    if (tenDvt.Equals(string.Empty))
                        tenDvt = tenDVT2;
                    strb.Append(@"<inv:unitName>" + Common.ConvertXMLData(tenDvt) + "</inv:unitName>");
                    if (dr["SO_LUONG"] != DBNull.Value)
                    {
                        strb.Append(@"<inv:quantity>" + Common.CheckNullString(dr["SO_LUONG"]) + "</inv:quantity>");
                    }

                    // For templates whose first two characters are 03, quantityIn is written for
                    // every line, even when SO_LUONG_NHAP is empty.
                    if (tmpMauSo.Substring(0, 2) == "03")
                    {
                        strb.Append(@"<inv:quantityIn>" + Common.CheckNullString(dr["SO_LUONG_NHAP"]) + "</inv:quantityIn>");
                    }

                    if (dr["DON_GIA"] != DBNull.Value)
                    {
                        strb.Append(@"<inv:unitPrice>" + Common.CheckNullString(dr["DON_GIA"]) + "</inv:unitPrice>");
                    }

                    // The amount elements in this run are skipped on DBNull rather than written
                    // empty, so any line may lack any of them.
                    if (dr["THANH_TIEN"] != DBNull.Value)
                    {
                        strb.Append(@"<inv:itemTotalAmountWithoutVat>" + Common.CheckNullString(dr["THANH_TIEN"]) + "</inv:itemTotalAmountWithoutVat>");
                    }

                    if (dr["DON_GIA_NT"] != DBNull.Value)
                    {
                        strb.Append(@"<inv:unitPriceFrn>" + Common.CheckNullString(dr["DON_GIA_NT"]) + "</inv:unitPriceFrn>");
                    }

                    if (dr["THANH_TIEN_NT"] != DBNull.Value)
                    {
                        strb.Append(@"<inv:itemTotalAmountWithoutVatFrn>" + Common.CheckNullString(dr["THANH_TIEN_NT"]) + "</inv:itemTotalAmountWithoutVatFrn>");
                    }
                    if (dr["VAT_TIEN_NT"] != DBNull.Value)
                    {
                        strb.Append(@"<inv:VatAmountFrn>" + Common.CheckNullString(dr["VAT_TIEN_NT"]) + "</inv:VatAmountFrn>");
                    }
                    if (dr["THANH_TIEN_SAU_THUE_NT"] != DBNull.Value)
                    {
                        strb.Append(@"<inv:ItemTotalAmountWithVatFrn>" + Common.CheckNullString(dr["THANH_TIEN_SAU_THUE_NT"]) + "</inv:ItemTotalAmountWithVatFrn>");
                    }
                    if (dr["THANH_TIEN_SAU_THUE"] != DBNull.Value)
                    {
                        strb.Append(@"<inv:ItemTotalAmountWithVat>" + Common.CheckNullString(dr["THANH_TIEN_SAU_THUE"]) + "</inv:ItemTotalAmountWithVat>");
                    }

                    if (dr["VAT"] != DBNull.Value)
                    {
                        // vatPercentage is the rate after the IS_GIAM_TRU_30 reduction. With VAT
                        // 10 and IS_GIAM_TRU_30 30, (100 - 30) * 10 / 100 gives 7; with VAT 5 it
                        // gives 3.5, printed with a dot under en-US. A reduction of 0 or less
                        // leaves the rate unchanged.
                        double vvat = Common.CheckNullNumber(dr["VAT"]);
                        if (dsDetail.Tables[0].Columns.Contains("IS_GIAM_TRU_30"))
                        {
                            double iGiamTru30 = Common.CheckNullNumber(dr["IS_GIAM_TRU_30"]);
                            if (iGiamTru30 > 0)
                            {
                                vvat = (100 - iGiamTru30) * vvat / 100;
                            }
                        }
                        strb.Append(@"<inv:vatPercentage>" + vvat.ToString() + "</inv:vatPercentage>");
                        // The flags use VAT converted by CheckNullInt, which is the rate before
                        // the reduction above, so a 10 percent line reduced to 7 still sets
                        // thue_suat_10. Only -2, -1, 0, 5 and 10 set a flag; any other rate sets
                        // none.
                        int thueSuat = Common.CheckNullInt(dr["VAT"]);
                        if (thueSuat == -2) thue_suat_khong_chiu = true;
                        if (thueSuat == -1) thue_suat_khong_kk = true;
                        if (thueSuat == 0) thue_suat_0 = true;
                        if (thueSuat == 5) thue_suat_5 = true;
                        if (thueSuat == 10) thue_suat_10 = true;
                    }

                    // isIncreaseItem is written only for status 5, where it follows the line's
                    // IS_DIEU_CHINH (1 gives true, anything else false), and for status 9, where
                    // it is always false. Other statuses leave it out.
                    if (Common.CheckNullInt(ds.Tables[0].Rows[0]["TRANG_THAI_DIEU_CHINH"]) == 5)
                    {
                        if (Common.CheckNullInt(dr["IS_DIEU_CHINH"]) == 1)
                        {
                            strb.Append(@"<inv:isIncreaseItem>true</inv:isIncreaseItem>");
                        }
                        else
                        {
                            strb.Append(@"<inv:isIncreaseItem>false</inv:isIncreaseItem>");
                        }
                    }
                    else if (Common.CheckNullInt(ds.Tables[0].Rows[0]["TRANG_THAI_DIEU_CHINH"]) == 9)
                    {
                        strb.Append(@"<inv:isIncreaseItem>false</inv:isIncreaseItem>");
                    }
                    // vatAmount is written for every line, with empty content when VAT_TIEN is
                    // DBNull, unlike the amount elements above that are skipped on DBNull.
                    strb.Append(@"<inv:vatAmount>" + Common.CheckNullString(dr["VAT_TIEN"]) + "</inv:vatAmount>");
                    if (dr["CHIET_KHAU_PHAN_TRAM"] != DBNull.Value)
                    {
                        strb.Append("<inv:CHIET_KHAU_PHAN_TRAM>" + Common.CheckNullString(dr["CHIET_KHAU_PHAN_TRAM"]) + "</inv:CHIET_KHAU_PHAN_TRAM>");
                    }
                    if (dr["CHIET_KHAU_TIEN"] != DBNull.Value)
                    {
                        strb.Append("<inv:CHIET_KHAU_TIEN>" + Common.CheckNullString(dr["CHIET_KHAU_TIEN"]) + "</inv:CHIET_KHAU_TIEN>");
                    }

                    if (dsDetail.Tables[0].Columns.Contains("THANH_TIEN_SAU_CK"))
                    {
                        if (dr["THANH_TIEN_SAU_CK"] != DBNull.Value)
                        {
                            strb.Append("<inv:ItemTotalAmountWithDiscount>" + Common.CheckNullString(dr["THANH_TIEN_SAU_CK"]) + "</inv:ItemTotalAmountWithDiscount>");
                        }
                    }
                    // On each line, offVat30 is written whenever the column exists, even with an
                    // empty value, unlike the header field, which needs a value.
                    if (dsDetail.Tables[0].Columns.Contains("IS_GIAM_TRU_30"))
                    {
                        strb.Append("<inv:offVat30>" + Common.CheckNullString(dr["IS_GIAM_TRU_30"]) + "</inv:offVat30>");
                    }
                    if (lstColumns_Hang.Length > 0)
                    {
                        // Extension values for a line are matched on DHOADON_HANGID. When several
                        // extension rows match, only the first is used; with none, the line gets
                        // no extension node.
                        DataRow[] drDetailExtension = dsDHoaDon_Hang_Extension.Tables[0].Select("DHOADON_HANGID=" + dr["DHOADON_HANGID"]);
                        if (drDetailExtension.Length > 0)
                        {
                            var userDefine = CreateNodeExtension(drDetailExtension.First(), lstColumnsHang);
                            if (!string.IsNullOrEmpty(userDefine))
                                strb.AppendLine(userDefine);
                        }
                    }


                    string strOutErr = "";
                    string strStep = "";
                    // GoodsAddXMLCustomize returns extra XML that goes inside the current item. If
                    // it returns nothing but fills strOutErr, error is set to LoiXuatHoaDon with
                    // that text, yet the loop goes on and the XML is still returned. A later
                    // failing line overwrites the description.
                    strStep = GoodsAddXMLCustomize(dHoadonId, ds, dsDetail, dr, connection, ref strOutErr);
                    if (!string.IsNullOrEmpty(strStep))
                    {
                        strb.AppendLine(strStep);
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(strOutErr))
                        {
                            error = MsgLib.LoiXuatHoaDon;
                            error.Description = strOutErr;
                        }
                    }

                    strb.Append(@"</inv:item>");
                    // Running sums of THANH_TIEN and VAT_TIEN over all lines, each added only when
                    // the line table has that column.
                    if (dr.Table.Columns.Contains("THANH_TIEN"))
                    {
                        tongTienChuaThue += Common.CheckNullNumber(dr["THANH_TIEN"]);
                    }

                    if (dr.Table.Columns.Contains("VAT_TIEN"))
                    {
                        tongtienThue += Common.CheckNullNumber(dr["VAT_TIEN"]);
                    }
                }
                strb.Append(@"</inv:items>");

                // them thong tin thue

                string strChiTietThue = CreateXMLChiTietThue(ds, dsDetail, thue_suat_khong_chiu, thue_suat_khong_kk, thue_suat_0, thue_suat_5, thue_suat_10);
                // The tax block sits right after the items and is built from the header, the lines
                // and the five rate flags gathered in the loop.
                strb.AppendLine(strChiTietThue);

                // hết thông tin thuế

                strb.Append(@"<inv:totalVATAmount>" + Math.Abs(Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_TIEN_THUE"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:totalVATAmount>");
                // These totals are written as absolute values in the G format under en-US, so a
                // TONG_VAT_NT of -150.5 becomes 150.5, with no thousands separators. The sign
                // survives only in the isTotal...Pos flags, which are written for status 5.
                strb.Append(@"<inv:totalVATAmountFrn>" + Math.Abs(Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_VAT_NT"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:totalVATAmountFrn>");
                strb.Append(@"<inv:totalAmountWithVAT>" + Math.Abs(Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_THANH_TOAN"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:totalAmountWithVAT>");
                strb.Append(@"<inv:totalAmountWithVATFrn>" + Math.Abs(Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_THANH_TOAN_NT"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:totalAmountWithVATFrn>");

                // The amount in words is taken as stored in the row; it is not derived from the
                // absolute totals written above.
                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU"].ToString()))
                {
                    strb.Append(@"<inv:totalAmountWithVATInWords>" + ds.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU"] + "</inv:totalAmountWithVATInWords>");
                }
                else
                {
                    strb.Append(@"<inv:totalAmountWithVATInWords />");
                }

                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU_NT"].ToString()))
                {
                    strb.Append(@"<inv:totalAmountWithVATInWordsFrn>" + ds.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU_NT"] + "</inv:totalAmountWithVATInWordsFrn>");
                }
                else
                {
                    strb.Append(@"<inv:totalAmountWithVATInWordsFrn />");
                }

                strb.Append("<inv:CHIET_KHAU>" + Math.Abs(Common.CheckNullNumber(ds.Tables[0].Rows[0]["CHIET_KHAU"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:CHIET_KHAU>");
                strb.Append(@"<inv:discountAmount>" + Math.Abs(Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_CHIET_KHAU"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:discountAmount>");

                if (dsDetail.Tables[0].Columns.Contains("TONG_CHIET_KHAU_HANG"))
                {
                    if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["TONG_CHIET_KHAU_HANG"].ToString()))
                    {
                        strb.Append(@"<inv:ToltalGoodDiscountAmount>" + Math.Abs(Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_CHIET_KHAU_HANG"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:ToltalGoodDiscountAmount>");//version 02
                    }

                }



                // isDiscountAmtPos is true only for a discount above zero, so a zero or negative
                // TONG_CHIET_KHAU gives false, while discountAmount already holds its absolute
                // value.
                if (Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_CHIET_KHAU"]) > 0)
                {
                    strb.Append(@"<inv:isDiscountAmtPos>true</inv:isDiscountAmtPos>");
                }
                else
                {
                    strb.Append(@"<inv:isDiscountAmtPos>false</inv:isDiscountAmtPos>");
                }
                strb.Append(@"<inv:discountAmountFrn>" + Math.Abs(Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_CHIET_KHAU_NT"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:discountAmountFrn>");
                if (Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_CHIET_KHAU_NT"]) > 0)
                {
                    strb.Append(@"<inv:isDiscountAmtPosFrn>true</inv:isDiscountAmtPosFrn>");
                }
                else
                {
                    strb.Append(@"<inv:isDiscountAmtPosFrn>false</inv:isDiscountAmtPosFrn>");
                }

                // For status 5 the sign of each total is given separately: a positive value writes
                // true, a negative one false, and exactly zero writes no element. The VAT sign
                // uses TONG_VAT plus TONG_VAT5, so 100 and -300 sum to -200 and give false,
                // although totalVATAmount itself comes from TONG_TIEN_THUE.
                if (Common.CheckNullInt(ds.Tables[0].Rows[0]["TRANG_THAI_DIEU_CHINH"]) == 5)
                {
                    if (Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_THANH_TOAN"]) > 0)
                    {
                        strb.Append(@"<inv:isTotalAmountPos>true</inv:isTotalAmountPos>");
                    }
                    if (Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_THANH_TOAN"]) < 0)
                    {
                        strb.Append(@"<inv:isTotalAmountPos>false</inv:isTotalAmountPos>");
                    }

                    if ((Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_VAT"]) + Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_VAT5"]))> 0)
                    {
                        strb.Append(@"<inv:isTotalVATAmountPos>true</inv:isTotalVATAmountPos>");
                    }
                    if ((Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_VAT"]) + Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_VAT5"])) < 0)
                    {
                        strb.Append(@"<inv:isTotalVATAmountPos>false</inv:isTotalVATAmountPos>");
                    }

                    if (Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_TIEN_HANG"]) > 0)
                    {
                        strb.Append(@"<inv:isTotalAmtWithoutVatPos>true</inv:isTotalAmtWithoutVatPos>");
                    }
                    if (Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_TIEN_HANG"]) < 0)
                    {
                        strb.Append(@"<inv:isTotalAmtWithoutVatPos>false</inv:isTotalAmtWithoutVatPos>");
                    }
                }
                // Dau am
                double thanh_tien_chua_ck = Math.Abs(Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_TIEN_HANG"]));
                // The undiscounted goods total is TONG_TIEN_HANG as an absolute value, so -500 is
                // written as 500.
                strb.Append(@"<inv:totalAmountWithoutVATNoneDiscount>" + thanh_tien_chua_ck.ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:totalAmountWithoutVATNoneDiscount>");

                // The discount is subtracted before the absolute value is taken: TONG_TIEN_HANG
                // 1000000 with TONG_CHIET_KHAU 50000 gives 950000, and -1000000 with 0 gives
                // 1000000. The foreign-currency value below uses TONG_TIEN_HANG_NT and
                // TONG_CHIET_KHAU_NT the same way.
                double thanh_tien_sau_ck = Math.Abs(Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_TIEN_HANG"]) - Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_CHIET_KHAU"]));
                strb.Append(@"<inv:totalAmountWithoutVAT>" + thanh_tien_sau_ck.ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:totalAmountWithoutVAT>");

                double thanh_tien_sau_ck_nt = Math.Abs(Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_TIEN_HANG_NT"]) - Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_CHIET_KHAU_NT"]));
                strb.Append(@"<inv:totalAmountWithoutVATFrn>" + thanh_tien_sau_ck_nt.ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:totalAmountWithoutVATFrn>");
                // hết phần tổng tiền

                string str_chi_nhanh = "";

                // ISNULL on MA_CN lets an invoice with an empty MA_CN match a branch row of the
                // same seller whose MA_CN is NULL or empty. When several rows match, only the
                // first one returned is used.
                sql = string.Format("SELECT * FROM SCHI_NHANH WHERE MA_DV = '{0}' AND ISNULL(MA_CN, '') = '{1}'",
                                    Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_BAN_MA_DV"]).Replace("'", "''"), Common.CheckNullString(ds.Tables[0].Rows[0]["MA_CN"]).Replace("'", "''"));
                DataSet dsChiNhanh = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);
                str_chi_nhanh = "";
                if (dsChiNhanh.Tables[0].Rows.Count > 0)
                {
                    // A found branch writes five elements, repeating TEN_CN as
                    // fromWarehouseName_TEN_CN. The fallback below writes only three empty ones
                    // and no MA_CN, so the element set differs between the two cases.
                    str_chi_nhanh += string.Format("<inv:MA_CN>{0}</inv:MA_CN>", Common.ConvertXMLData(Common.CheckNullString(dsChiNhanh.Tables[0].Rows[0]["MA_CN"])));
                    str_chi_nhanh += string.Format("<inv:TEN_CN>{0}</inv:TEN_CN>", Common.ConvertXMLData(Common.CheckNullString(dsChiNhanh.Tables[0].Rows[0]["TEN_CN"])));
                    str_chi_nhanh += string.Format("<inv:DIA_CHI_CN>{0}</inv:DIA_CHI_CN>", Common.ConvertXMLData(Common.CheckNullString(dsChiNhanh.Tables[0].Rows[0]["DIA_CHI"])));
                    str_chi_nhanh += string.Format("<inv:DIEN_THOAI_CN>{0}</inv:DIEN_THOAI_CN>", Common.ConvertXMLData(Common.CheckNullString(dsChiNhanh.Tables[0].Rows[0]["DIEN_THOAI"])));
                    // This branch name is escaped the same way as TEN_CN above.
                    str_chi_nhanh += string.Format("<inv:fromWarehouseName_TEN_CN>{0}</inv:fromWarehouseName_TEN_CN>", Common.ConvertXMLData(Common.CheckNullString(dsChiNhanh.Tables[0].Rows[0]["TEN_CN"])));
                }
                else // bổ sung else
                {
                    str_chi_nhanh += @"<inv:TEN_CN></inv:TEN_CN>";
                    str_chi_nhanh += @"<inv:DIA_CHI_CN></inv:DIA_CHI_CN>";
                    str_chi_nhanh += @"<inv:DIEN_THOAI_CN></inv:DIEN_THOAI_CN>";
                }

                // str_chi_nhanh is non-empty in both branches above, so this test always passes
                // and the branch block is always appended.
                if (!string.IsNullOrEmpty(str_chi_nhanh))
                {
                    strb.AppendLine(str_chi_nhanh);
                }

                // Type 07 adds driverPlateNumber when BIEN_SO_XE has a value, then the block from
                // Common.CreateTNCNXML, which receives error by reference and uses the same
                // connection.
                if (maLoaiHoaDon == "07")
                {
                    if (ds.Tables[0].Rows[0]["BIEN_SO_XE"] != DBNull.Value)
                        strb.Append(@"<driverPlateNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BIEN_SO_XE"].ToString())) + "</driverPlateNumber>");

                    string tncnstring = Common.CreateTNCNXML(Common.CheckNullDecimal(dHoadonId), ref error, connection);
                    strb.AppendLine(tncnstring);
                }

                string strOutErr3 = "";
                string strStep3 = "";
                // InvoiceMasterAddXMLCustomize follows the same contract as the per-line call: its
                // text is appended just before the closing tags, and an empty result with a
                // message sets error without stopping the output.
                strStep3 = InvoiceMasterAddXMLCustomize(dHoadonId, ds, dsDetail, connection, ref strOutErr3);
                if (!string.IsNullOrEmpty(strStep3))
                {
                    strb.AppendLine(strStep3);
                }
                else
                {
                    if (!string.IsNullOrEmpty(strOutErr3))
                    {
                        error = MsgLib.LoiXuatHoaDon;
                        error.Description = strOutErr3;
                    }
                }

                strb.Append(@"</inv:invoiceData>");
                strb.Append(@"</inv:invoice>");


                return strb.ToString();


            }
            catch (Exception ex)
            {
                // Any exception throws away the partial XML, including no header row, a short
                // MAU_SO or a QR failure. The caller sees an empty string, with error.Description
                // holding the exception message.
                error = MsgLib.LoiXuatHoaDon;
                error.Description = ex.Message;
                return "";

            }
            finally
            {
                // This runs after every path, including the early CreateHDDTXMLBangKe return, so
                // the connection is closed and the thread culture restored whether the method
                // succeeded, delegated or failed.
                connection.Close();
                Thread.CurrentThread.CurrentCulture = originalCulture;
            }
        }
    }
}
