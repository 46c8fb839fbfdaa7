using System.Collections.Generic;
using System.Data.SqlClient;

namespace TruyenNhanTVAN
{
    /// <summary>
    /// Class dùng để cho phép khách hàng tùy chỉnh thêm chức năng trên sản phẩm
    /// (TruyenNhanTVAN.Customize.dll, loaded by Common.GetInstanceObject).
    /// </summary>
    public class clsTruyenNhanOverridable
    {
        /// <summary>
        /// Function dùng để tùy biến xử lý sau khi lấy được mã cơ quan thuế cấp.
        /// </summary>
        public virtual bool EventChangeAfter_GetMCQT(string mst, List<decimal> ids, SqlConnection conn, ref string err)
        {
            return true;
        }
    }
}
