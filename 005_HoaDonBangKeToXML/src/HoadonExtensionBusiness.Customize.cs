/*
 * Each customization hook below calls Customize() first, which fills the shared static
 * objCustomize field, and then calls that field directly. When no customer class exists, every
 * hook returns an empty string and leaves sError untouched, so callers add nothing and record no
 * error.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using HoaDonBangKeToXML_V2;

namespace HoaDonBangKeToXML
{
    public static partial class HoadonExtensionBusiness
    {
        /// <summary>
        /// The customer's own class (HoaDonBangKeToXML_V2.CUSTOMIZENEW) for this service's tax code, loaded
        /// by Common.GetInstanceObject while none is loaded; null when the customer has none.
        /// </summary>
        private static clsHoaDonBusinessXMLOverridable Customize()
        {
            // The field stays null when no class is found, so in that case the lookup runs again
            // on every hook call.
            if (objCustomize == null) objCustomize = Common.GetInstanceObject(Common.MaSoThue);
            return objCustomize;
        }

        private static string GoodsAddXMLCustomize(decimal dHoadonId, DataSet dsHoaDon, DataSet dsHang, DataRow RowHang, SqlConnection connection, ref string sError)
        {
            // Customize() must be evaluated before objCustomize is read, because it is what fills
            // the field.
            return Customize() == null ? "" : objCustomize.GoodsAddXMLCustomize(dHoadonId, dsHoaDon, dsHang, RowHang, connection, ref sError);
        }

        private static string GoodsAddXMLCustomize_TT68(decimal dHoadonId, DataSet dsHoaDon, DataSet dsHang, DataRow RowHang, SqlConnection connection, ref string sError, SqlTransaction sTransaction = null, int isSuDungTran = 0)
        {
            // The transaction arguments pass through unchanged, with defaults of null and 0.
            return Customize() == null ? "" : objCustomize.GoodsAddXMLCustomize_TT68(dHoadonId, dsHoaDon, dsHang, RowHang, connection, ref sError, sTransaction, isSuDungTran);
        }

        private static string InvoiceMasterAddXMLCustomize(decimal dHoadonId, DataSet dsHoaDon, DataSet dsHang, SqlConnection connection, ref string sError)
        {
            return Customize() == null ? "" : objCustomize.InvoiceMasterAddXMLCustomize(dHoadonId, dsHoaDon, dsHang, connection, ref sError);
        }

        private static string InvoiceMasterAddXMLCustomize_TT68(decimal dHoadonId, DataSet dsHoaDon, DataSet dsHang, SqlConnection connection, int iSTTVung, ref string sError, SqlTransaction sTransaction = null, int isSuDungTran = 0)
        {
            // iSTTVung picks the XML section the extra XML goes into: 1 general info, 2 seller, 3
            // buyer, 4 totals, 5 trailing TTKhac.
            return Customize() == null ? "" : objCustomize.InvoiceMasterAddXMLCustomize_TT68(dHoadonId, dsHoaDon, dsHang, connection, iSTTVung, ref sError, sTransaction, isSuDungTran);
        }

        /// <summary>Null-safe reads of a data value, as Common.CheckNullString and Common.CheckNullInt.</summary>
        public static string CheckNullString(this object obj)
        {
            return Common.CheckNullString(obj);
        }

        public static int CheckNullInt(this object obj)
        {
            return Common.CheckNullInt(obj);
        }
    }
}
