using System;
using System.Configuration;
using System.Data.SqlClient;
using System.IO;
using BRAVOVIA_WS.Bravovia.DongBo;
using BRAVOVIA_WS.DONG_BO_WEBSITE;

namespace EinvoiceDongBoClient
{
    /// <summary>
    /// Settings of the sync client, read once from the program's config file, and the helpers
    /// that every sync job uses.
    /// </summary>
    public class Common
    {
        /// <summary>
        /// Chuỗi kết nối đến cơ sở dữ liệu
        /// </summary>
        public static string sqlConnectionString { get; set; }
        /// <summary>
        /// Địa chỉ web service đồng bộ
        /// </summary>
        public static string Url { get; set; }
        public static string UserName { get; set; }
        public static string Password { get; set; }
        /// <summary>
        /// Mã số thuế của công ty phát hành hóa đơn
        /// </summary>
        public static string MaSoThue { get; set; }
        /// <summary>
        /// Số hóa đơn lấy mỗi lần đồng bộ
        /// </summary>
        public static int SoLuongHoaDonDongBo { get; set; }
        public static bool isDongBoKhachHangMST { get; set; }
        public static int isNotDongBoKhachLe { get; set; }
        public static string LoaiFileDongBo { get; set; }
        public static string LogPath { get; set; }

        /// <summary>
        /// Load file config
        /// </summary>
        public static void LoadApp_V2()
        {
            sqlConnectionString = ConfigurationManager.AppSettings["conn"];
            Url = ConfigurationManager.AppSettings["url"];
            UserName = ConfigurationManager.AppSettings["UserName"];
            Password = ConfigurationManager.AppSettings["Password"];
            MaSoThue = ConfigurationManager.AppSettings["mst"] ?? "";
            SoLuongHoaDonDongBo = (int)CheckNullNumberD(ConfigurationManager.AppSettings["SoLuongHoaDonDongBo"]);
            isDongBoKhachHangMST = ConfigurationManager.AppSettings["isDongBoKhachHangMST"] == "1";
            isNotDongBoKhachLe = (int)CheckNullNumberD(ConfigurationManager.AppSettings["isNotDongBoKhachLe"]);
            LoaiFileDongBo = ConfigurationManager.AppSettings["LoaiFileDongBo"];
            LogPath = ConfigurationManager.AppSettings["LogPath"];
            LogInfo("Url " + Url + ", MST " + MaSoThue + ", SoLuongHoaDonDongBo " + SoLuongHoaDonDongBo, "LoadApp_V2");
        }

        /// <summary>
        /// CreateSqlConnection
        /// </summary>
        public static SqlConnection CreateSqlConnection()
        {
            SqlConnection connection = new SqlConnection(sqlConnectionString);
            connection.Open();
            return connection;
        }

        /// <summary>
        /// The proxy of the sync web service, at the configured address, with the configured account
        /// in its SOAP header.
        /// </summary>
        public static DongBoService CreateService()
        {
            var service = new DongBoService();
            service.Url = Url;
            service.AuthenticationValue = new Authentication { userName = UserName, password = Password };
            return service;
        }

        /// <summary>
        /// True when the service reported an error: a MsgError with a Code.
        /// </summary>
        public static bool CheckHasError(MsgError msg)
        {
            if (msg == null)
            {
                return false;
            }
            if (string.IsNullOrEmpty(msg.Code))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// CheckNull Decimal
        /// </summary>
        public static decimal CheckNullNumberD(object obj)
        {
            if (obj == null || obj == DBNull.Value)
            {
                return 0;
            }
            decimal result = 0;
            decimal.TryParse(obj.ToString(), out result);
            return result;
        }

        public static void LogInfo(string message, string source)
        {
            WriteLog("INFO", source + ": " + message);
        }

        public static void LogError(Exception ex, string source)
        {
            WriteLog("ERROR", source + ": " + ex);
        }

        /// <summary>
        /// Writes one line to the console and, when LogPath is set, to that day's file in LogPath.
        /// </summary>
        private static void WriteLog(string level, string text)
        {
            var line = string.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2}", DateTime.Now, level, text);
            Console.WriteLine(line);
            if (string.IsNullOrEmpty(LogPath)) return;
            Directory.CreateDirectory(LogPath);
            File.AppendAllText(Path.Combine(LogPath, DateTime.Now.ToString("yyyyMMdd") + ".txt"), line + Environment.NewLine);
        }
    }
}
