/*
 * Builds the `inv:invoiceTaxBreakdowns` XML fragment from two DataSets: one holds the invoice
 * header row and the other its item lines. `CreateXMLChiTietThue` appends breakdowns in a fixed
 * order: vatPercentage -2, -1, 0, then the 5 and 10 rates. Each one is written when the caller's
 * flag for it is set or when its header amount is nonzero. For the 5 and 10 rates it first scans
 * the item lines. If some line has a positive IS_GIAM_TRU_30 and the lines differ in VAT or in
 * that percent, it calls `VatGiamtru` to sum the matching item lines into separate reduced and
 * unreduced breakdowns. Otherwise it writes one breakdown per rate from the header totals. Amounts
 * are written as absolute values, and their sign goes into the isVat…Pos elements.
 * `GetDatetimeFromDbValue` is a separate helper that maps a database value to a nullable DateTime.
 */
using System;
using System.Linq;
using System.Text;
using System.Data;
using HoaDonBangKeToXML_V2;

namespace HoaDonBangKeToXML
{
    public static partial class HoadonExtensionBusiness
    {
        /// <summary>
        /// Returns null only for DBNull. Any other value goes through `Convert.ToDateTime`, so a C#
        /// null yields `DateTime.MinValue`, and a value that cannot be converted throws.
        /// </summary>
        private static DateTime? GetDatetimeFromDbValue(object dbValue)
        {
            if (dbValue != DBNull.Value)
            {
                DateTime result = Convert.ToDateTime(dbValue);
                return result;
            }

            return null;
        }

        /// <summary>
        /// Tạo XML chi tiết thuế
        /// </summary>
        /// <param name="dsHoaDon">bảng HOADON</param>
        /// <returns></returns>
        private static string CreateXMLChiTietThue(DataSet dsHoaDon, DataSet dsHoaDon_Hang,
            bool hasVAT_KhongKeKhaiThue, bool hasVAT_KhongChiuThue, bool hasVAT_Thue0, bool hasVAT_Thue5, bool hasVAT_Thue10)
        {
            // Only the first row of the header table is read, so that table must hold at least one
            // row or indexing throws.
            DataRow drHD = dsHoaDon.Tables[0].Rows[0];
            StringBuilder sbXML = new StringBuilder("");

            // Every breakdown below is appended inside this wrapper. When no category qualifies,
            // the result is the empty wrapper element pair.
            sbXML.Append("<inv:invoiceTaxBreakdowns>");

            #region [KHONG_KE_KHAI_THUE]
            // Because of the leading flag test, the `!hasVAT_KhongKeKhaiThue` part never changes
            // the outcome. The block runs when the flag is set or the header amount is nonzero,
            // including a negative amount.
            if (
                hasVAT_KhongKeKhaiThue || 
                (!hasVAT_KhongKeKhaiThue && Math.Abs(Common.CheckNullNumber(drHD["TONG_TIEN_HANG_KHONG_KE_KHAI_THUE"])) > 0))
            {
                sbXML.Append("<inv:invoiceTaxBreakdown>");

                sbXML.Append("<inv:vatPercentage>-2</inv:vatPercentage>");

                // The amount is written as an absolute value, so the sign survives only in
                // `isVatTaxableAmountPos` below. Concatenating a double uses the current culture's
                // default number format.
                sbXML.Append("<inv:vatTaxableAmount>" + Math.Abs(Common.CheckNullNumber(drHD["TONG_TIEN_HANG_KHONG_KE_KHAI_THUE"])) + "</inv:vatTaxableAmount>");
                // This category carries no tax, so the tax amount and `isVatTaxAmountPos` elements
                // are written empty rather than omitted.
                sbXML.Append("<inv:vatTaxAmount/>");

                // Discount elements are optional. A column missing from the header table, or a
                // DBNull value (whose `ToString` is empty), leaves the element out entirely.
                if (dsHoaDon.Tables[0].Columns.Contains("TONG_CHIET_KHAU_KHONG_KE_KHAI_THUE"))
                {
                    if (!String.IsNullOrEmpty(drHD["TONG_CHIET_KHAU_KHONG_KE_KHAI_THUE"].ToString()))
                    {
                        sbXML.Append("<inv:totalDiscount>" + Math.Abs(Common.CheckNullNumber(drHD["TONG_CHIET_KHAU_KHONG_KE_KHAI_THUE"])) + "</inv:totalDiscount>");
                    }
                }

                if (dsHoaDon.Tables[0].Columns.Contains("TONG_TIEN_HANG_KHONG_KE_KHAI_THUE_CK"))
                {
                    if (!String.IsNullOrEmpty(drHD["TONG_TIEN_HANG_KHONG_KE_KHAI_THUE_CK"].ToString()))
                    {
                        sbXML.Append("<inv:vatAmountAfterDiscount>" + Math.Abs(Common.CheckNullNumber(drHD["TONG_TIEN_HANG_KHONG_KE_KHAI_THUE_CK"])) + "</inv:vatAmountAfterDiscount>");
                    }
                }

                // A zero or negative amount gives false. For example, -200 is written as
                // `vatTaxableAmount` 200 with `isVatTaxableAmountPos` false.
                if (Common.CheckNullNumber(Common.CheckNullNumber(drHD["TONG_TIEN_HANG_KHONG_KE_KHAI_THUE"])) > 0) sbXML.Append("<inv:isVatTaxableAmountPos>true</inv:isVatTaxableAmountPos>");
                else sbXML.Append("<inv:isVatTaxableAmountPos>false</inv:isVatTaxableAmountPos>");
                sbXML.Append("<inv:isVatTaxAmountPos/>");

                sbXML.Append("</inv:invoiceTaxBreakdown>");
            }
            #endregion
            #region [KHONG_CHIU_THUE]
            // This block follows the same pattern as the -2 block, keyed on the
            // TONG_TIEN_HANG_KHONG_CHIU_THUE columns and written with vatPercentage -1.
            if (
                hasVAT_KhongChiuThue ||
                (!hasVAT_KhongChiuThue && Math.Abs(Common.CheckNullNumber(drHD["TONG_TIEN_HANG_KHONG_CHIU_THUE"])) > 0))
            {
                sbXML.Append("<inv:invoiceTaxBreakdown>");

                sbXML.Append("<inv:vatPercentage>-1</inv:vatPercentage>");

                sbXML.Append("<inv:vatTaxableAmount>" + Math.Abs(Common.CheckNullNumber(drHD["TONG_TIEN_HANG_KHONG_CHIU_THUE"])) + "</inv:vatTaxableAmount>");
                sbXML.Append("<inv:vatTaxAmount/>");

                if (dsHoaDon.Tables[0].Columns.Contains("TONG_CHIET_KHAU_KHONG_CHIU_THUE"))
                {
                    if (!String.IsNullOrEmpty(drHD["TONG_CHIET_KHAU_KHONG_CHIU_THUE"].ToString()))
                    {
                        sbXML.Append("<inv:totalDiscount>" + Math.Abs(Common.CheckNullNumber(drHD["TONG_CHIET_KHAU_KHONG_CHIU_THUE"])) + "</inv:totalDiscount>");
                    }
                }

                if (dsHoaDon.Tables[0].Columns.Contains("TONG_TIEN_HANG_KHONG_CHIU_THUE_CK"))
                {
                    if (!String.IsNullOrEmpty(drHD["TONG_TIEN_HANG_KHONG_CHIU_THUE_CK"].ToString()))
                    {
                        sbXML.Append("<inv:vatAmountAfterDiscount>" + Math.Abs(Common.CheckNullNumber(drHD["TONG_TIEN_HANG_KHONG_CHIU_THUE_CK"])) + "</inv:vatAmountAfterDiscount>");
                    }
                }

                if (Common.CheckNullNumber(drHD["TONG_TIEN_HANG_KHONG_CHIU_THUE"]) > 0) sbXML.Append("<inv:isVatTaxableAmountPos>true</inv:isVatTaxableAmountPos>");
                else sbXML.Append("<inv:isVatTaxableAmountPos>false</inv:isVatTaxableAmountPos>");
                sbXML.Append("<inv:isVatTaxAmountPos/>");

                sbXML.Append("</inv:invoiceTaxBreakdown>");
            }
            #endregion
            #region [THUE_SUAT_=_0]
            // The 0 rate is included on the flag or a nonzero goods amount. Unlike the two blocks
            // above, it writes an explicit tax amount of 0 while leaving `isVatTaxAmountPos`
            // empty.
            if (
                hasVAT_Thue0 ||
                (!hasVAT_Thue0 && Math.Abs(Common.CheckNullNumber(drHD["TONG_TIEN_HANG_0"])) > 0))
            {
                sbXML.Append("<inv:invoiceTaxBreakdown>");

                sbXML.Append("<inv:vatPercentage>0</inv:vatPercentage>");

                sbXML.Append("<inv:vatTaxableAmount>" + Math.Abs(Common.CheckNullNumber(drHD["TONG_TIEN_HANG_0"])) + "</inv:vatTaxableAmount>");
                sbXML.Append("<inv:vatTaxAmount>0</inv:vatTaxAmount>");

                if (dsHoaDon.Tables[0].Columns.Contains("TONG_CHIET_KHAU_0"))
                {
                    if (!String.IsNullOrEmpty(drHD["TONG_CHIET_KHAU_0"].ToString()))
                    {
                        sbXML.Append("<inv:totalDiscount>" + Math.Abs(Common.CheckNullNumber(drHD["TONG_CHIET_KHAU_0"])) + "</inv:totalDiscount>");
                    }
                }

                if (dsHoaDon.Tables[0].Columns.Contains("TONG_TIEN_HANG_CK_0"))
                {
                    if (!String.IsNullOrEmpty(drHD["TONG_TIEN_HANG_CK_0"].ToString()))
                    {
                        sbXML.Append("<inv:vatAmountAfterDiscount>" + Math.Abs(Common.CheckNullNumber(drHD["TONG_TIEN_HANG_CK_0"])) + "</inv:vatAmountAfterDiscount>");
                    }
                }

                if (Common.CheckNullNumber(drHD["TONG_TIEN_HANG_0"]) > 0) sbXML.Append("<inv:isVatTaxableAmountPos>true</inv:isVatTaxableAmountPos>");
                else sbXML.Append("<inv:isVatTaxableAmountPos>false</inv:isVatTaxableAmountPos>");
                sbXML.Append("<inv:isVatTaxAmountPos/>");

                sbXML.Append("</inv:invoiceTaxBreakdown>");

            }
            #endregion
            #region [THUE_SUAT_=_5]
            // Item lines with a positive reduction percent. `isnull` makes a DBNull IS_GIAM_TRU_30
            // count as 0, and the item table must have this column or `Select` throws.
            DataRow[] rowsGiamTru30 = dsHoaDon_Hang.Tables[0].Select(" isnull(IS_GIAM_TRU_30,0) > 0 ");

            // These values stay false and 0 when the item table is empty, which forces the
            // header-total path for both the 5 and 10 rates.
            bool hasVat_Khac = false;
            double dVAT_First_Gt30 = 0;
            double dPt_Gt30 = 0;
            if (dsHoaDon_Hang.Tables[0].Rows.Count > 0)
            {
                dVAT_First_Gt30 = Common.CheckNullNumber(dsHoaDon_Hang.Tables[0].Rows[0]["VAT"]);
                dPt_Gt30 = Common.CheckNullNumber(dsHoaDon_Hang.Tables[0].Rows[0]["IS_GIAM_TRU_30"]);
                // Any item line whose VAT or reduction percent differs from the first line's marks
                // the invoice as mixed-rate. Comparing the first row with itself is harmless.
                foreach (DataRow dr in dsHoaDon_Hang.Tables[0].Rows)
                { 
                    if(dVAT_First_Gt30 != Common.CheckNullNumber(dr["VAT"]) || dPt_Gt30 != Common.CheckNullNumber(dr["IS_GIAM_TRU_30"]))
                    {
                        hasVat_Khac = true;
                        break;
                    }                        
                }
            }

            // `dVATRate` is shared by the 5 and 10 blocks and is reset to the base rate in each
            // one before any reduction is applied.
            double dVATRate = 0;
            // Single '&' is a non-short-circuit AND; both operands are already-computed values, so
            // the result is the same as '&&'. The split path needs at least one line with
            // IS_GIAM_TRU_30 > 0 and lines that differ in VAT or in reduction percent.
            if (rowsGiamTru30.Length > 0 & hasVat_Khac)
            {
                // The split path writes the reduced breakdown first, then the unreduced one, and
                // each is appended only if non-empty. `AppendLine` puts a newline between them in
                // the output.
                string sResult = VatGiamtru(dsHoaDon_Hang, 5, true);
                if (sResult.Length > 0)
                    sbXML.AppendLine(sResult);
                sResult = VatGiamtru(dsHoaDon_Hang, 5, false);
                if (sResult.Length > 0)
                    sbXML.AppendLine(sResult);
            }
            else
            {
                // In this branch, either no line has a positive reduction percent, or all lines
                // share one VAT and one percent. Inclusion here is tested on the tax amount
                // TONG_TIEN_THUE_5, not the goods amount.
                if (
                hasVAT_Thue5 ||
                (!hasVAT_Thue5 && Math.Abs(Common.CheckNullNumber(drHD["TONG_TIEN_THUE_5"])) > 0))
                {
                    sbXML.Append("<inv:invoiceTaxBreakdown>");

                    dVATRate = 5;
                    if (dPt_Gt30 > 0)
                    {
                        // The reduction percent comes from the first item line, which every
                        // line shares here. Example: IS_GIAM_TRU_30 = 30 gives (100 - 30) * 5 /
                        // 100 = 3.5, written as vatPercentage 3.5.
                        dVATRate = (100 - dPt_Gt30) * 5 / 100;
                    } 
                    // The rate goes through `double.ToString`, so a reduced rate such as 3.5 is
                    // written with the current culture's decimal separator.
                    sbXML.Append("<inv:vatPercentage>" + dVATRate.ToString() + "</inv:vatPercentage>");

                    sbXML.Append("<inv:vatTaxableAmount>" + Math.Abs(Common.CheckNullNumber(drHD["TONG_TIEN_HANG_5"])) + "</inv:vatTaxableAmount>");
                    // Both the taxable amount and the tax amount are absolute values. Their signs
                    // are reported separately in the two isVat…Pos elements at the end of this
                    // block.
                    sbXML.Append("<inv:vatTaxAmount>" + Math.Abs(Common.CheckNullNumber(drHD["TONG_TIEN_THUE_5"])) + "</inv:vatTaxAmount>");

                    if (dsHoaDon.Tables[0].Columns.Contains("TONG_CHIET_KHAU_5"))
                    {
                        if (!String.IsNullOrEmpty(drHD["TONG_CHIET_KHAU_5"].ToString()))
                        {
                            sbXML.Append("<inv:totalDiscount>" + Math.Abs(Common.CheckNullNumber(drHD["TONG_CHIET_KHAU_5"])) + "</inv:totalDiscount>");
                        }
                    }

                    if (dsHoaDon.Tables[0].Columns.Contains("TONG_TIEN_HANG_CK_5"))
                    {
                        if (!String.IsNullOrEmpty(drHD["TONG_TIEN_HANG_CK_5"].ToString()))
                        {
                            sbXML.Append("<inv:vatAmountAfterDiscount>" + Math.Abs(Common.CheckNullNumber(drHD["TONG_TIEN_HANG_CK_5"])) + "</inv:vatAmountAfterDiscount>");
                        }
                    }

                    if (Common.CheckNullNumber(drHD["TONG_TIEN_HANG_5"]) > 0) sbXML.Append("<inv:isVatTaxableAmountPos>true</inv:isVatTaxableAmountPos>");
                    else sbXML.Append("<inv:isVatTaxableAmountPos>false</inv:isVatTaxableAmountPos>");
                    // Unlike the -2, -1 and 0 blocks, the 5 and 10 rates fill `isVatTaxAmountPos`
                    // with true or false from the sign of the tax total.
                    if (Common.CheckNullNumber(drHD["TONG_TIEN_THUE_5"]) > 0) sbXML.Append("<inv:isVatTaxAmountPos>true</inv:isVatTaxAmountPos>");
                    else sbXML.Append("<inv:isVatTaxAmountPos>false</inv:isVatTaxAmountPos>");

                    sbXML.Append("</inv:invoiceTaxBreakdown>");
                }
            }
            #endregion
            #region [THUE_SUAT_=_10]
            // This test matches the one used for the 5 rate, so both rates take either the split
            // path or the header-total path together.
            if (rowsGiamTru30.Length > 0 & hasVat_Khac)
            {
                string sResult = VatGiamtru(dsHoaDon_Hang, 10, true);
                if (sResult.Length > 0)
                    sbXML.AppendLine(sResult);
                sResult = VatGiamtru(dsHoaDon_Hang, 10, false);
                if (sResult.Length > 0)
                    sbXML.AppendLine(sResult);
            }
            else
            {
                // This is the header-total path for the 10 rate, included when the flag is set or
                // the 10 tax amount is nonzero.
                if (
                    hasVAT_Thue10 ||
                    (!hasVAT_Thue10 && Math.Abs(Common.CheckNullNumber(drHD["TONG_TIEN_THUE_10"])) > 0))
                {
                    sbXML.Append("<inv:invoiceTaxBreakdown>");

                    dVATRate = 10;
                    if (dPt_Gt30 > 0)
                    {
                        // For example, IS_GIAM_TRU_30 = 30 gives (100 - 30) * 10 / 100 = 7, which
                        // is written as vatPercentage 7.
                        dVATRate = (100 - dPt_Gt30) * 10 / 100;
                    }
                    sbXML.Append("<inv:vatPercentage>" + dVATRate.ToString() + "</inv:vatPercentage>");

                    sbXML.Append("<inv:vatTaxableAmount>" + Math.Abs(Common.CheckNullNumber(drHD["TONG_TIEN_HANG_10"])) + "</inv:vatTaxableAmount>");
                    sbXML.Append("<inv:vatTaxAmount>" + Math.Abs(Common.CheckNullNumber(drHD["TONG_TIEN_THUE_10"])) + "</inv:vatTaxAmount>");

                    if (dsHoaDon.Tables[0].Columns.Contains("TONG_CHIET_KHAU_10"))
                    {
                        if (!String.IsNullOrEmpty(drHD["TONG_CHIET_KHAU_10"].ToString()))
                        {
                            sbXML.Append("<inv:totalDiscount>" + Math.Abs(Common.CheckNullNumber(drHD["TONG_CHIET_KHAU_10"])) + "</inv:totalDiscount>");
                        }
                    }
                    if (dsHoaDon.Tables[0].Columns.Contains("TONG_TIEN_HANG_CK_10"))
                    {
                        if (!String.IsNullOrEmpty(drHD["TONG_TIEN_HANG_CK_10"].ToString()))
                        {
                            sbXML.Append("<inv:vatAmountAfterDiscount>" + Math.Abs(Common.CheckNullNumber(drHD["TONG_TIEN_HANG_CK_10"])) + "</inv:vatAmountAfterDiscount>");
                        }
                    }
                    if (Common.CheckNullNumber(drHD["TONG_TIEN_HANG_10"]) > 0) sbXML.Append("<inv:isVatTaxableAmountPos>true</inv:isVatTaxableAmountPos>");
                    else sbXML.Append("<inv:isVatTaxableAmountPos>false</inv:isVatTaxableAmountPos>");
                    if (Common.CheckNullNumber(drHD["TONG_TIEN_THUE_10"]) > 0) sbXML.Append("<inv:isVatTaxAmountPos>true</inv:isVatTaxAmountPos>");
                    else sbXML.Append("<inv:isVatTaxAmountPos>false</inv:isVatTaxAmountPos>");
                    sbXML.Append("</inv:invoiceTaxBreakdown>");
                }
            }
            #endregion
            // The wrapper closes after all five categories, so the breakdowns always appear in the
            // order -2, -1, 0, 5, 10.
            sbXML.Append("</inv:invoiceTaxBreakdowns>");

            return sbXML.ToString();
        }

        /// <summary>
        /// Sums the item lines at VAT rate `dVat` into one breakdown. With `isGiamtru` true it
        /// takes only lines with a positive IS_GIAM_TRU_30; otherwise it takes lines where that
        /// value is 0 or DBNull. It returns an empty string when no line matches, and the caller
        /// then skips the append.
        /// </summary>
        private static string VatGiamtru(DataSet dsData, double dVat, bool isGiamtru)
        {
            StringBuilder sbXML = new StringBuilder("");
            DataRow[] rows;
            double dIs_Gtru30 = 0;
            if (isGiamtru)
            {
                // The rate is embedded as a quoted literal built with `dVat.ToString()`, so the
                // filter matches the VAT column through DataTable expression comparison of that
                // text.
                rows = dsData.Tables[0].Select(" VAT='" + dVat.ToString() + "' and isnull(IS_GIAM_TRU_30,0) > 0 ");
            }
            else
            {
                rows = dsData.Tables[0].Select(" VAT='" + dVat.ToString() + "' and isnull(IS_GIAM_TRU_30,0) = 0 ");
            }
            if (rows.Length > 0)
            {
                double dThanh_Tien = 0;
                double dVat_TIEN = 0;
                double dChiet_Khau_Tien = 0;
                double dThanh_Tien_Sau_Ck = 0;
                foreach (DataRow dr in rows)
                {
                    // This value is overwritten on every row, so the rate adjustment below uses
                    // the percent of the last matching line.
                    dIs_Gtru30 = Common.CheckNullNumber(dr["IS_GIAM_TRU_30"]);
                    dThanh_Tien = dThanh_Tien + Common.CheckNullNumber(dr["THANH_TIEN"]);
                    dVat_TIEN = dVat_TIEN + Common.CheckNullNumber(dr["VAT_TIEN"]);
                    dChiet_Khau_Tien = dChiet_Khau_Tien + Common.CheckNullNumber(dr["CHIET_KHAU_TIEN"]);
                    dThanh_Tien_Sau_Ck = dThanh_Tien_Sau_Ck + Common.CheckNullNumber(dr["THANH_TIEN_SAU_CK"]);
                }

                // For example, `dVat` 5 with a last-line percent of 30 gives 3.5. Unreduced lines
                // keep the base rate.
                if (isGiamtru)
                    dVat = (100-dIs_Gtru30) * dVat / 100;
                sbXML.Append("<inv:invoiceTaxBreakdown>");
                sbXML.Append("<inv:vatPercentage>" + dVat.ToString() + "</inv:vatPercentage>");

                sbXML.Append("<inv:vatTaxableAmount>" + Math.Abs(dThanh_Tien) + "</inv:vatTaxableAmount>");
                sbXML.Append("<inv:vatTaxAmount>" + Math.Abs(dVat_TIEN) + "</inv:vatTaxAmount>");

                // Here the discount elements depend on a positive summed value, not on the column
                // being present. A zero or negative total omits them.
                if (dChiet_Khau_Tien > 0)
                {
                    sbXML.Append("<inv:totalDiscount>" + Math.Abs(dChiet_Khau_Tien) + "</inv:totalDiscount>");
                }
                
                if (dThanh_Tien_Sau_Ck > 0)
                {
                    sbXML.Append("<inv:vatAmountAfterDiscount>" + Math.Abs(dThanh_Tien_Sau_Ck) + "</inv:vatAmountAfterDiscount>");
                }
                    
                // Each sign flag comes from the summed value before `Math.Abs` is applied. A
                // net-negative group therefore writes its absolute amount with false.
                if (dThanh_Tien > 0) sbXML.Append("<inv:isVatTaxableAmountPos>true</inv:isVatTaxableAmountPos>");
                else sbXML.Append("<inv:isVatTaxableAmountPos>false</inv:isVatTaxableAmountPos>");
                if (dVat_TIEN > 0) sbXML.Append("<inv:isVatTaxAmountPos>true</inv:isVatTaxAmountPos>");
                else sbXML.Append("<inv:isVatTaxAmountPos>false</inv:isVatTaxAmountPos>");
                sbXML.Append("</inv:invoiceTaxBreakdown>");
            }
            // The result is either one complete breakdown element or an empty string.
            return sbXML.ToString();
        }
    }
}
