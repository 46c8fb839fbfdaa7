/*
 * Builds the inv:invoiceTaxBreakdowns XML fragment for one invoice from the first row of the
 * DataSet's first table, adding one inv:invoiceTaxBreakdown block per tax category in a fixed
 * order: -2, -1, 0, 5 and 10. A block is written when its caller flag is set or when its trigger
 * amount in the row is non-zero. Amounts are written as absolute values, and each sign goes into
 * the separate isVatTaxableAmountPos and isVatTaxAmountPos elements. Discount columns are
 * optional, so they are checked for before they are read, and the XML is assembled by appending
 * strings.
 */
using System;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.SqlClient;

namespace HoaDonBangKeToXML_V2
{
    public static partial class HoadonExtensionBusiness
    {
        /// <summary>
        /// The five flags force their blocks even when the row's amounts are zero. The table must
        /// have at least one row, and every column the code reads unconditionally must exist,
        /// because DataRow indexing throws on a missing column.
        /// </summary>
        private static string CreateXMLChiTietThue(DataSet dsHoaDon, bool hasVAT_KhongKeKhaiThue, bool hasVAT_KhongChiuThue, bool hasVAT_Thue0, bool hasVAT_Thue5, bool hasVAT_Thue10)
        {
            DataRow row = dsHoaDon.Tables[0].Rows[0];
            StringBuilder sb = new StringBuilder("");
            sb.Append("<inv:invoiceTaxBreakdowns>");

            // If the flag is false and the row holds -150000, Math.Abs gives 150000, so the block
            // is still written, with vatTaxableAmount 150000 and isVatTaxableAmountPos false.
            if (hasVAT_KhongKeKhaiThue || Math.Abs(Common.CheckNullNumber(row["TONG_TIEN_HANG_KHONG_KE_KHAI_THUE"])) > 0)
            {
                sb.Append("<inv:invoiceTaxBreakdown>");
                // This block uses -2 as its vatPercentage code and the next block uses -1, keeping
                // these two categories apart from the real rates 0, 5 and 10.
                sb.Append("<inv:vatPercentage>-2</inv:vatPercentage>");
                // Calling ToString() with no format on a numeric value uses the current culture's
                // formatting, so the decimal separator in the XML follows the machine's settings.
                sb.Append("<inv:vatTaxableAmount>" + Math.Abs(Common.CheckNullNumber(row["TONG_TIEN_HANG_KHONG_KE_KHAI_THUE"])).ToString() + "</inv:vatTaxableAmount>");
                // No tax is computed for this category, so the tax amount is left as an empty
                // element, and so is its sign flag further down.
                sb.Append("<inv:vatTaxAmount/>");
                // The column is looked up first because indexing a missing column throws. A DBNull
                // value gives an empty string from ToString(), so a null discount leaves out the
                // whole element rather than writing a number.
                if (dsHoaDon.Tables[0].Columns.Contains("TONG_CHIET_KHAU_KHONG_KE_KHAI_THUE"))
                {
                    if (!string.IsNullOrEmpty(row["TONG_CHIET_KHAU_KHONG_KE_KHAI_THUE"].ToString()))
                    {
                        sb.Append("<inv:totalDiscount>" + Math.Abs(Common.CheckNullNumber(row["TONG_CHIET_KHAU_KHONG_KE_KHAI_THUE"])).ToString() + "</inv:totalDiscount>");
                    }
                }
                // Same guard pattern for the after-discount amount, which becomes
                // inv:vatAmountAfterDiscount.
                if (dsHoaDon.Tables[0].Columns.Contains("TONG_TIEN_HANG_KHONG_KE_KHAI_THUE_CK"))
                {
                    if (!string.IsNullOrEmpty(row["TONG_TIEN_HANG_KHONG_KE_KHAI_THUE_CK"].ToString()))
                    {
                        sb.Append("<inv:vatAmountAfterDiscount>" + Math.Abs(Common.CheckNullNumber(row["TONG_TIEN_HANG_KHONG_KE_KHAI_THUE_CK"])).ToString() + "</inv:vatAmountAfterDiscount>");
                    }
                }

                // The sign test reads the raw value, not the absolute one, so a negative amount
                // writes its magnitude above but false here. Zero also gives false.
                if (Common.CheckNullNumber(Common.CheckNullNumber(row["TONG_TIEN_HANG_KHONG_KE_KHAI_THUE"])) > 0)
                    sb.Append("<inv:isVatTaxableAmountPos>true</inv:isVatTaxableAmountPos>");
                else
                    sb.Append("<inv:isVatTaxableAmountPos>false</inv:isVatTaxableAmountPos>");

                sb.Append("<inv:isVatTaxAmountPos/>");
                sb.Append("</inv:invoiceTaxBreakdown>");
            }
            // Same structure as the previous block, keyed on the TONG_TIEN_HANG_KHONG_CHIU_THUE
            // columns and coded -1.
            if (hasVAT_KhongChiuThue || Math.Abs(Common.CheckNullNumber(row["TONG_TIEN_HANG_KHONG_CHIU_THUE"])) > 0)
            {
                sb.Append("<inv:invoiceTaxBreakdown>");
                sb.Append("<inv:vatPercentage>-1</inv:vatPercentage>");
                sb.Append("<inv:vatTaxableAmount>" + Math.Abs(Common.CheckNullNumber(row["TONG_TIEN_HANG_KHONG_CHIU_THUE"])).ToString() + "</inv:vatTaxableAmount>");
                sb.Append("<inv:vatTaxAmount/>");
                if (dsHoaDon.Tables[0].Columns.Contains("TONG_CHIET_KHAU_KHONG_CHIU_THUE"))
                {
                    if (!string.IsNullOrEmpty(row["TONG_CHIET_KHAU_KHONG_CHIU_THUE"].ToString()))
                    {
                        sb.Append("<inv:totalDiscount>" + Math.Abs(Common.CheckNullNumber(row["TONG_CHIET_KHAU_KHONG_CHIU_THUE"])).ToString() + "</inv:totalDiscount>");
                    }
                }
                if (dsHoaDon.Tables[0].Columns.Contains("TONG_TIEN_HANG_KHONG_CHIU_THUE_CK"))
                {
                    if (!string.IsNullOrEmpty(row["TONG_TIEN_HANG_KHONG_CHIU_THUE_CK"].ToString()))
                    {
                        sb.Append("<inv:vatAmountAfterDiscount>" + Math.Abs(Common.CheckNullNumber(row["TONG_TIEN_HANG_KHONG_CHIU_THUE_CK"])).ToString() + "</inv:vatAmountAfterDiscount>");
                    }
                }
                if (Common.CheckNullNumber(row["TONG_TIEN_HANG_KHONG_CHIU_THUE"]) > 0)
                    sb.Append("<inv:isVatTaxableAmountPos>true</inv:isVatTaxableAmountPos>");
                else
                    sb.Append("<inv:isVatTaxableAmountPos>false</inv:isVatTaxableAmountPos>");

                sb.Append("<inv:isVatTaxAmountPos/>");
                sb.Append("</inv:invoiceTaxBreakdown>");
            }
            // For the 0% rate the tax amount is the literal 0 rather than a column value, while
            // the taxable amount and discounts are read as in the blocks above.
            if (hasVAT_Thue0 || Math.Abs(Common.CheckNullNumber(row["TONG_TIEN_HANG_0"])) > 0)
            {
                sb.Append("<inv:invoiceTaxBreakdown>");
                sb.Append("<inv:vatPercentage>0</inv:vatPercentage>");
                sb.Append("<inv:vatTaxableAmount>" + Math.Abs(Common.CheckNullNumber(row["TONG_TIEN_HANG_0"])).ToString() + "</inv:vatTaxableAmount>");
                sb.Append("<inv:vatTaxAmount>0</inv:vatTaxAmount>");
                if (dsHoaDon.Tables[0].Columns.Contains("TONG_CHIET_KHAU_0"))
                {
                    if (!string.IsNullOrEmpty(row["TONG_CHIET_KHAU_0"].ToString()))
                    {
                        sb.Append("<inv:totalDiscount>" + Math.Abs(Common.CheckNullNumber(row["TONG_CHIET_KHAU_0"])).ToString() + "</inv:totalDiscount>");
                    }
                }
                if (dsHoaDon.Tables[0].Columns.Contains("TONG_TIEN_HANG_CK_0"))
                {
                    if (!string.IsNullOrEmpty(row["TONG_TIEN_HANG_CK_0"].ToString()))
                    {
                        sb.Append("<inv:vatAmountAfterDiscount>" + Math.Abs(Common.CheckNullNumber(row["TONG_TIEN_HANG_CK_0"])).ToString() + "</inv:vatAmountAfterDiscount>");
                    }
                }
                if (Common.CheckNullNumber(row["TONG_TIEN_HANG_0"]) > 0)
                    sb.Append("<inv:isVatTaxableAmountPos>true</inv:isVatTaxableAmountPos>");
                else
                    sb.Append("<inv:isVatTaxableAmountPos>false</inv:isVatTaxableAmountPos>");

                sb.Append("<inv:isVatTaxAmountPos/>");
                sb.Append("</inv:invoiceTaxBreakdown>");
            }
            // The trigger here tests the tax column TONG_TIEN_THUE_5, not the goods column. With
            // TONG_TIEN_HANG_5 = 200000, TONG_TIEN_THUE_5 = 0 and the flag false, no 5% block is
            // written.
            if (hasVAT_Thue5 || Math.Abs(Common.CheckNullNumber(row["TONG_TIEN_THUE_5"])) > 0)
            {
                sb.Append("<inv:invoiceTaxBreakdown>");
                sb.Append("<inv:vatPercentage>5</inv:vatPercentage>");
                // The taxable amount comes from TONG_TIEN_HANG_5, a different column from the one
                // that decided whether this block appears.
                sb.Append("<inv:vatTaxableAmount>" + Math.Abs(Common.CheckNullNumber(row["TONG_TIEN_HANG_5"])).ToString() + "</inv:vatTaxableAmount>");

                // Unlike the -2, -1 and 0 blocks, this rate carries a real tax amount, again
                // written as an absolute value.
                sb.Append("<inv:vatTaxAmount>" + Math.Abs(Common.CheckNullNumber(row["TONG_TIEN_THUE_5"])).ToString() + "</inv:vatTaxAmount>");
                if (dsHoaDon.Tables[0].Columns.Contains("TONG_CHIET_KHAU_5"))
                {
                    if (!string.IsNullOrEmpty(row["TONG_CHIET_KHAU_5"].ToString()))
                    {
                        sb.Append("<inv:totalDiscount>" + Math.Abs(Common.CheckNullNumber(row["TONG_CHIET_KHAU_5"])).ToString() + "</inv:totalDiscount>");
                    }
                }
                if (dsHoaDon.Tables[0].Columns.Contains("TONG_TIEN_HANG_CK_5"))
                {
                    if (!string.IsNullOrEmpty(row["TONG_TIEN_HANG_CK_5"].ToString()))
                    {
                        sb.Append("<inv:vatAmountAfterDiscount>" + Math.Abs(Common.CheckNullNumber(row["TONG_TIEN_HANG_CK_5"])).ToString() + "</inv:vatAmountAfterDiscount>");
                    }
                }

                if (Common.CheckNullNumber(row["TONG_TIEN_HANG_5"]) > 0)
                    sb.Append("<inv:isVatTaxableAmountPos>true</inv:isVatTaxableAmountPos>");
                else
                    sb.Append("<inv:isVatTaxableAmountPos>false</inv:isVatTaxableAmountPos>");

                // The tax sign is tested on its own, apart from the taxable sign. For
                // TONG_TIEN_THUE_5 = -10000 the output is vatTaxAmount 10000 and isVatTaxAmountPos
                // false.
                if (Common.CheckNullNumber(row["TONG_TIEN_THUE_5"]) > 0)
                    sb.Append("<inv:isVatTaxAmountPos>true</inv:isVatTaxAmountPos>");
                else
                    sb.Append("<inv:isVatTaxAmountPos>false</inv:isVatTaxAmountPos>");

                sb.Append("</inv:invoiceTaxBreakdown>");
            }
            // The 10% block mirrors the 5% block: it is triggered by the tax column
            // TONG_TIEN_THUE_10, reads goods from TONG_TIEN_HANG_10, and writes both sign flags.
            if (hasVAT_Thue10 || Math.Abs(Common.CheckNullNumber(row["TONG_TIEN_THUE_10"])) > 0)
            {
                sb.Append("<inv:invoiceTaxBreakdown>");
                sb.Append("<inv:vatPercentage>10</inv:vatPercentage>");
                sb.Append("<inv:vatTaxableAmount>" + Math.Abs(Common.CheckNullNumber(row["TONG_TIEN_HANG_10"])).ToString() + "</inv:vatTaxableAmount>");

                sb.Append("<inv:vatTaxAmount>" + Math.Abs(Common.CheckNullNumber(row["TONG_TIEN_THUE_10"])).ToString() + "</inv:vatTaxAmount>");
                if (dsHoaDon.Tables[0].Columns.Contains("TONG_CHIET_KHAU_10"))
                {
                    if (!string.IsNullOrEmpty(row["TONG_CHIET_KHAU_10"].ToString()))
                    {
                        sb.Append("<inv:totalDiscount>" + Math.Abs(Common.CheckNullNumber(row["TONG_CHIET_KHAU_10"])).ToString() + "</inv:totalDiscount>");
                    }
                }
                if (dsHoaDon.Tables[0].Columns.Contains("TONG_TIEN_HANG_CK_10"))
                {
                    if (!string.IsNullOrEmpty(row["TONG_TIEN_HANG_CK_10"].ToString()))
                    {
                        sb.Append("<inv:vatAmountAfterDiscount>" + Math.Abs(Common.CheckNullNumber(row["TONG_TIEN_HANG_CK_10"])).ToString() + "</inv:vatAmountAfterDiscount>");
                    }
                }

                // Taxable-amount sign for the 10% rate, taken from the raw goods value.
                if (Common.CheckNullNumber(row["TONG_TIEN_HANG_10"]) > 0)
                    sb.Append("<inv:isVatTaxableAmountPos>true</inv:isVatTaxableAmountPos>");
                else
                    sb.Append("<inv:isVatTaxableAmountPos>false</inv:isVatTaxableAmountPos>");

                // Tax-amount sign for the 10% rate. As with the 5% block, zero is written as
                // false.
                if (Common.CheckNullNumber(row["TONG_TIEN_THUE_10"]) > 0)
                    sb.Append("<inv:isVatTaxAmountPos>true</inv:isVatTaxAmountPos>");
                else
                    sb.Append("<inv:isVatTaxAmountPos>false</inv:isVatTaxAmountPos>");

                sb.Append("</inv:invoiceTaxBreakdown>");
            }
            // When no flag is set and every trigger amount is zero, the result is just the empty
            // wrapper pair with no breakdown inside.
            sb.Append("</inv:invoiceTaxBreakdowns>");

            // The returned fragment has no XML declaration or namespace binding for the inv
            // prefix, so the caller must put it inside a document that declares that prefix.
            return sb.ToString();
        }
    }
}
