using System;
using System.Data;
using System.Data.SqlClient;

namespace HoaDonBangKeToXML_V2
{
    /// <summary>
    /// Class dùng để cho phép khách hàng tùy chỉnh thêm chức năng trên sản phẩm.
    /// </summary>
    public class clsHoaDonBusinessXMLOverridable
    {
        #region ---HoaDon'---
        /// <summary>
        /// Function dùng để tùy biến code thêm vào lúc tạo XML của bảng hang.
        /// </summary>
        public virtual String GoodsAddXMLCustomize(Decimal dHoadonId,  DataSet dsHoaDon, DataSet dsHang,DataRow RowHang, SqlConnection connection, ref String sError)
        {
            // An empty string adds nothing to the goods XML; an override returns an XML fragment
            // and may report a problem through sError.
            return "";//Trả về code xml nếu muốn thêm một số tham số của ETAX ở đây
        }
        /// <summary>
        /// Function dùng để tùy biến code thêm vào lúc tạo XML của bảng hang Nghị định 70.
        /// </summary>
        public virtual String GoodsAddXMLCustomize_TT68(Decimal dHoadonId,  DataSet dsHoaDon, DataSet dsHang,DataRow RowHang, SqlConnection connection, ref String sError,SqlTransaction sTransaction = null,int isSuDungTran = 0)
        {
            // Same contract as GoodsAddXMLCustomize, but may run inside the caller's transaction
            // when one is passed.
            return "";//Trả về code xml nếu muốn thêm một số tham số của ETAX ở đây
        }      
        /// <summary>
        /// Function dùng để tùy biến code thêm vào lúc tạo XML của bảng Hóa đơn.
        /// </summary>
        public virtual String InvoiceMasterAddXMLCustomize(Decimal dHoadonId,  DataSet dsHoaDon, DataSet dsHang, SqlConnection connection, ref String sError)
        {
            // An empty string leaves the invoice master XML unchanged; an override returns extra
            // elements for it.
            return "";//Trả về code xml nếu muốn thêm một số tham số của ETAX ở đây;
        }
        /// <summary>
        /// Function dùng để tùy biến code thêm vào lúc tạo XML của bảng Hóa đơn Nghị định 70.
        /// </summary>
        public virtual String InvoiceMasterAddXMLCustomize_TT68(Decimal dHoadonId, DataSet dsHoaDon, DataSet dsHang, SqlConnection connection, int iSTTVung, ref String sError, SqlTransaction sTransaction = null, int isSuDungTran = 0)
        {
            // Same contract for the master record, with iSTTVung passed through unchanged and an
            // optional transaction.
            return "";//Trả về code xml nếu muốn thêm một số tham số của ETAX ở đây;
        }
        /// <summary>
        /// Function dùng để tùy biến code thêm vào lúc tạo XML của bảng Hang Hóa đơn Nghị định 70.
        /// </summary>
        public virtual String GoodsAddXMLCustomize_HangChung(Decimal dHoadonId, DataSet dsHoaDon, DataSet dsHang, SqlConnection connection, ref String sError, SqlTransaction sTransaction = null, int isSuDungTran = 0)
        {
            // Called once for the goods table as a whole rather than per row, so no single DataRow
            // is passed.
            return "";//Trả về code xml nếu muốn thêm một số tham số của ETAX ở đây;
        }
        #endregion
    }
}
