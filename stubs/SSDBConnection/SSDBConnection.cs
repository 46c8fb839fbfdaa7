// Stand-in of the database gateway (outside the repository) that 004's SSDBConnection proxy calls:
// the same 11 operations and SOAP actions (http://tempuri.org/), served by the web host
// (002_BRAVOVIAWebServiceDongBo/host/start). Its SQL operations run on the database of the web.config
// setting "conn" (the SQL Server stand-in), CreateHDDT_XML builds the invoice XML through
// HoaDonBangKeToXML_V2's CreateHDDTXML, and isCheckHoaDon reads the invoice's row. The SQL arrives as
// plain text; the iv each SQL operation carries is taken and not used. CreateListHDDToHTML, whose
// work the repository doesn't hold, answers with the number of invoices it was given.
using System;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Web;
using System.Web.Services;
using HoaDonBangKeToXML_V2;

namespace SSDBConnectionStandIn
{
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(Name = "SSDBConnectionSoap", Namespace = "http://tempuri.org/")]
    public class SSDBConnection : WebService
    {
        static SSDBConnection()
        {
            Common.LogPath = HttpRuntime.AppDomainAppPath;
        }

        static SqlConnection Open()
        {
            var connection = new SqlConnection(ConfigurationManager.AppSettings["conn"]);
            connection.Open();
            return connection;
        }

        [WebMethod]
        public bool SQLOpenConn()
        {
            try { using (Open()) return true; }
            catch (SqlException) { return false; }
        }

        [WebMethod]
        public DataSet SQLOpenDataSet(string strSQL, string strTableName, byte[] iv)
        {
            using (var connection = Open()) return SqlHelper.ExecuteDataset(connection, strSQL, strTableName);
        }

        [WebMethod]
        public DataTable SQLOpenDataTable(string strSQL, string strTableName, byte[] iv)
        {
            DataTable table = SQLOpenDataSet(strSQL, strTableName, iv).Tables[0];
            table.DataSet.Tables.Remove(table);
            return table;
        }

        [WebMethod]
        public int SQLExecuteSQL(string strSQL, byte[] iv)
        {
            using (var connection = Open()) return SqlHelper.ExecuteNonQuery(connection, CommandType.Text, strSQL);
        }

        [WebMethod]
        public int SQLUpdateDataset(string strSQL, string strTableName, DataSet dsData, byte[] iv)
        {
            using (var connection = Open()) return SqlHelper.UpdateDataSet(strSQL, strTableName, dsData, connection);
        }

        [WebMethod]
        public object SQLExecuteScalar(string strSQL, byte[] iv)
        {
            using (var connection = Open()) return SqlHelper.ExecuteScalar(connection, CommandType.Text, strSQL);
        }

        /// <summary>
        /// Writes the rows back, then returns the identity (column table + "ID") of the last row found
        /// by its GUID (column "GUID_" + table), as the program's tables name them.
        /// </summary>
        [WebMethod]
        public int SQLUpdateDatasetGetIDByGuid(string strSQL, string strTableName, DataSet dsData, byte[] iv)
        {
            DataTable table = dsData.Tables.Contains(strTableName) ? dsData.Tables[strTableName] : dsData.Tables[0];
            object guid = table.Rows[table.Rows.Count - 1]["GUID_" + strTableName];
            using (var connection = Open())
            {
                SqlHelper.UpdateDataSet(strSQL, strTableName, dsData, connection);
                return Convert.ToInt32(SqlHelper.ExecuteScalar(connection, CommandType.Text,
                    string.Format("SELECT {0}ID FROM {0} WHERE GUID_{0} = @guid", strTableName), new SqlParameter("@guid", guid)));
            }
        }

        [WebMethod]
        public int SQLUpdateDatasetGetID(string strSQL, string strTableName, DataSet dsData, byte[] iv)
        {
            using (var connection = Open())
            using (var transaction = connection.BeginTransaction())
            {
                int id = SqlHelper.UpdateDataSetGetID(strSQL, strTableName, dsData, transaction);
                transaction.Commit();
                return id;
            }
        }

        /// <summary>True when the invoice's row has the given type, form, series and seller.</summary>
        [WebMethod]
        public bool isCheckHoaDon(long HoaDonID, string sLOAI_HOA_DON, string sKY_HIEU, string sMAU_SO, string Key_MADN)
        {
            using (var connection = Open())
                return Convert.ToInt32(SqlHelper.ExecuteScalar(connection, CommandType.Text,
                    "SELECT COUNT(*) FROM DHOADON WHERE DHOADONID = @id AND MA_LOAI_HOA_DON = @loai AND KY_HIEU = @kyHieu AND MAU_SO = @mauSo AND BEN_BAN_MA_DV = @maDv",
                    new SqlParameter("@id", HoaDonID), new SqlParameter("@loai", sLOAI_HOA_DON), new SqlParameter("@kyHieu", sKY_HIEU),
                    new SqlParameter("@mauSo", sMAU_SO), new SqlParameter("@maDv", Key_MADN))) > 0;
        }

        /// <summary>The invoice's XML; a failure comes back as a SOAP fault with the error.</summary>
        [WebMethod]
        public string CreateHDDT_XML(string dHoadonId, int glbIsSuDungNgoaiTeVAT, string glbUrlWebTraCuu)
        {
            MsgError error = null;
            string xml;
            using (var connection = Open())
                xml = HoadonExtensionBusiness.CreateHDDTXML(decimal.Parse(dHoadonId), ref error, connection, glbUrlWebTraCuu);
            if (error != null) throw new InvalidOperationException(error.ToString());
            return xml;
        }

        [WebMethod]
        public string CreateListHDDToHTML(string[] lstGUID_HOADON, bool isChuyenDoi, bool isHTML, bool IsSuDungQRCode, bool InBangKeDuoiHoaDonHTML, int SoLuongHangTren1HD, int glbIsSuDungNgoaiTeVAT, string glbUrlWebTraCuu, string path)
        {
            return (lstGUID_HOADON ?? new string[0]).Length.ToString();
        }
    }
}
