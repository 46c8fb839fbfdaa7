/*
 * Forwards the per-customer XML hooks to a customization object and rewrites the amount in words
 * for negative totals. The object is kept in the shared static objCustomize field, which
 * Customize() fills on first use. Each wrapper returns an empty string when no object exists, so
 * callers keep their built-in output.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace HoaDonBangKeToXML_V2
{
    public static partial class HoadonExtensionBusiness
    {
        /// <summary>
        /// The customer's own class (HoaDonBangKeToXML_V2.CUSTOMIZENEW) for this service's tax code, loaded
        /// by Common.GetInstanceObject while none is loaded; null when the customer has none.
        /// </summary>
        private static clsHoaDonBusinessXMLOverridable Customize()
        {
            // While objCustomize stays null, every call asks Common.GetInstanceObject again, so a
            // customer without a class repeats the lookup on each hook.
            if (objCustomize == null) objCustomize = Common.GetInstanceObject(Common.MaSoThue);
            return objCustomize;
        }

        private static string GoodsAddXMLCustomize(decimal dHoadonId, DataSet dsHoaDon, DataSet dsHang, DataRow RowHang, SqlConnection connection, ref string sError)
        {
            // Customize() must run first because it fills objCustomize, which the right-hand side
            // then reads directly.
            return Customize() == null ? "" : objCustomize.GoodsAddXMLCustomize(dHoadonId, dsHoaDon, dsHang, RowHang, connection, ref sError);
        }

        private static string GoodsAddXMLCustomize_TT68(decimal dHoadonId, DataSet dsHoaDon, DataSet dsHang, DataRow RowHang, SqlConnection connection, ref string sError, SqlTransaction sTransaction = null, int isSuDungTran = 0)
        {
            // The transaction and its flag are passed through unchanged, so the hook runs in the
            // caller's connection mode.
            return Customize() == null ? "" : objCustomize.GoodsAddXMLCustomize_TT68(dHoadonId, dsHoaDon, dsHang, RowHang, connection, ref sError, sTransaction, isSuDungTran);
        }

        private static string GoodsAddXMLCustomize_HangChung(decimal dHoadonId, DataSet dsHoaDon, DataSet dsHang, SqlConnection connection, ref string sError, SqlTransaction sTransaction = null, int isSuDungTran = 0)
        {
            return Customize() == null ? "" : objCustomize.GoodsAddXMLCustomize_HangChung(dHoadonId, dsHoaDon, dsHang, connection, ref sError, sTransaction, isSuDungTran);
        }

        private static string InvoiceMasterAddXMLCustomize(decimal dHoadonId, DataSet dsHoaDon, DataSet dsHang, SqlConnection connection, ref string sError)
        {
            return Customize() == null ? "" : objCustomize.InvoiceMasterAddXMLCustomize(dHoadonId, dsHoaDon, dsHang, connection, ref sError);
        }

        private static string InvoiceMasterAddXMLCustomize_TT68(decimal dHoadonId, DataSet dsHoaDon, DataSet dsHang, SqlConnection connection, int iSTTVung, ref string sError, SqlTransaction sTransaction = null, int isSuDungTran = 0)
        {
            return Customize() == null ? "" : objCustomize.InvoiceMasterAddXMLCustomize_TT68(dHoadonId, dsHoaDon, dsHang, connection, iSTTVung, ref sError, sTransaction, isSuDungTran);
        }

        /// <summary>
        /// The amount in words of a negative adjustment: the DOC_TIEN_AM_VN text (e.g. "Âm") before the words,
        /// in place of the "(Âm) " sign that SpellTien puts there.
        /// </summary>
        private static string DocTienAm(string sDocTienAm, string sBangChu)
        {
            // "(Âm) " is five characters, so Substring(5) removes exactly that prefix.
            string chu = sBangChu.StartsWith("(Âm) ") ? sBangChu.Substring(5) : sBangChu;
            // For example, "Âm " and "(Âm) Một triệu đồng" give "Âm một triệu đồng". An input of
            // exactly "(Âm) " leaves chu empty, and Substring(0, 1) then throws.
            return sDocTienAm.Trim() + " " + chu.Substring(0, 1).ToLower() + chu.Substring(1);
        }
    }
}
