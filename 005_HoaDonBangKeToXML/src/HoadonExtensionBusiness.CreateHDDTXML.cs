/*
 * Builds the electronic invoice XML for one invoice by reading its format flag and passing the
 * work to the builder for that format. The connection, error holder and options go unchanged to
 * the chosen builder.
 */
using System;
using HoaDonBangKeToXML_V2;
using System.Data;
using System.Data.SqlClient;
using System.Xml.Serialization;
using System.Security.Cryptography.X509Certificates;

using System.Security.Cryptography.Xml;
using System.Security.Cryptography;
namespace HoaDonBangKeToXML
{
    public static partial class HoadonExtensionBusiness
    {
        public static string CreateHDDTXML(decimal dHoadonId, ref MsgError error, SqlConnection connection, string glbUrlWebTraCuu, bool isBangKe_ShowHangChung = true, Int32 glbIsSuDungHoaDonExtension = 0)
        {
			// Opens the connection only when needed and leaves it open for the builder that
			// follows.
			if (connection.State != ConnectionState.Open) connection.Open();
			// The left join keeps the invoice row even without a matching setup row, in which case
			// KT68 is null.
			string sql = "SELECT a.IS_TT68, b.IS_TT68 As KT68 FROM DHOADON a Left join DPHATHANH_KHOITAO b On b.DPHATHANH_KHOITAOID = a.DPHATHANH_KHOITAOID WHERE DHOADONID=@DHOADONID";
			DataSet dset = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql, new SqlParameter("@DHOADONID", dHoadonId));
			
			int is_tt68 = 0;
			is_tt68 = Common.CheckNullInt(dset.Tables[0].Rows[0]["IS_TT68"]);
			// When the invoice's own flag reads as 0, the linked setup's flag is used instead; for
			// example, IS_TT68 0 and KT68 3 gives 3, so the TT123 builder runs.
			if (is_tt68 == 0) is_tt68 = Common.CheckNullInt(dset.Tables[0].Rows[0]["KT68"]);
			// Values 1, 2 and 3 each pick their own builder; any other value, including 0 after
			// the fallback, goes to the TT32 builder.
			if(is_tt68 == 1 )//tt68
				return CreateHDDTXML_TT68(dHoadonId, ref error, connection, glbUrlWebTraCuu, isBangKe_ShowHangChung, glbIsSuDungHoaDonExtension);
			else if (is_tt68 == 2)//tt32 khuyen nghi
				return CreateHDDTXML_TT32_KhuyenNghi(dHoadonId, ref error, connection, glbUrlWebTraCuu, isBangKe_ShowHangChung, glbIsSuDungHoaDonExtension);
			else if (is_tt68 == 3)//tt123
				return CreateHDDTXML_TT123(dHoadonId, ref error, connection, glbUrlWebTraCuu, isBangKe_ShowHangChung, glbIsSuDungHoaDonExtension);
			else//tt32
				return CreateHDDTXML_TT32(dHoadonId, ref error, connection, glbUrlWebTraCuu, isBangKe_ShowHangChung, glbIsSuDungHoaDonExtension);
        }
    }
}
