/*
 * Holds process-wide static settings shared by the rest of the program: credentials, connection
 * string, signing file, MauSo and KyHieu, and flags. Alongside them are helpers: a query-result
 * cache keyed by SQL text, a lookup of units of measure, XML escaping, conversions from database
 * values that tolerate null, an HTTP request helper, a mapping from payment-method text to a code,
 * a product key built from the local IPv4 address and MaSoThue, and loading of a customization
 * class from a side DLL. Because everything is static, all callers see the same values, so
 * sqlConnectionString and MaSoThue must be set before the methods that read them are called.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;

namespace TruyenNhanTVAN
{
    public class Common
    {
        /// <summary>
        /// Holds an object of the type GetInstanceObject returns; this class only declares it, so
        /// it stays null until some caller assigns it.
        /// </summary>
        public static clsTruyenNhanOverridable objCustomize;


        public const string SoHoaDonZero = "0000000";
        public static bool IsGiaLap { get; set; }
        /// <summary>
        /// Mã số thuế của công ty phát hành hóa đơn
        /// </summary>
        public static string MaSoThue = "";

        /// <summary>
        /// Thông tin đơn vị tính
        /// </summary>
        public static DataSet DonViTinhDataSet { get; set; }
        /// <summary>
        /// Backing store for the three FillDataSetInHashTableCache overloads, keyed by the exact
        /// SQL text. It is created on first use, and nothing in this class removes entries, so a
        /// cached result lives as long as the process or until the property is replaced.
        /// </summary>
        public static System.Collections.Hashtable HashTableCache { get; set; }
        /// <summary>
        /// Folder in which GetInstanceObject looks for the customization DLL; when it is empty,
        /// GetInstanceObject fills it with the folder of the running assembly.
        /// </summary>
        public static string LogPath { get; set; }
        public static string UserName { get; set; }
        public static string Password { get; set; }
        public static string SystemCode { get; set; }
        public static string MauSo { get; set; }
        public static string KyHieu { get; set; }
        /// <summary>
        /// C# is case-sensitive, so systemkey and SystemKey are two separate values, and setting
        /// one does not change the other.
        /// </summary>
        public static string systemkey { get; set; }
        public static string SystemKey { get; set; }
        /// <summary>
        /// Chuỗi kết nối đến cơ sở dữ liệu
        /// </summary>
        public static string sqlConnectionString { get; set; }
        public static bool IsValidService { get; set; }

        /// <summary>
        /// Đường dẫn file chữ ký số
        /// </summary>
        public static string FileChuKySo { get; set; }
        /// <summary>
        /// Mật khẩu chữ ký số
        /// </summary>
        public static string MatKhauChuKySo { get; set; }
        public static string MaLoaiHoaDon { get; set; }
        public static bool IsTheHienPDF { get; set; }
        public static bool IsSign { get; set; }
        public static string MaHoaDonTemp { get; set; }
        public static bool IsLog { get; set; }
        public static DataSet DsChuKySo { get; set; }
        public static System.Collections.Hashtable HashTableChuKySo { get; set; }

        //CustomizeStart
        public static bool CheckIsMivebex(string mst)
        {
            // Substring test: any string that contains these digits anywhere matches, not only an
            // exact value. A null mst throws NullReferenceException.
            return (mst.Contains("0100777512") ? true : false);
        }
        public static bool CheckIsMideno(string masothue)
        {
            // Same substring test as CheckIsMivebex, with a different digit string.
            return (masothue.Contains("0308808576") ? true : false);
        }
        //CustomizeEnd

        /// <summary>
        /// Lưu bảng vào bộ nhớ để lấy lần sau cho
        /// </summary>
        public static DataSet FillDataSetInHashTableCache(string sqlText, System.Data.SqlClient.SqlTransaction sqlTransaction, string tableName)
        {
            // Created on first use, so the cache needs no setup call.
            if (HashTableCache == null) HashTableCache = new System.Collections.Hashtable();
            // A hit returns a copy so callers can edit their DataSet without changing the cached
            // one. A miss caches a separate copy, so the first caller's edits do not show up in
            // later copies.
            if (HashTableCache.Contains(sqlText)) return ((DataSet)HashTableCache[sqlText]).Copy();
            else
            {
                // On a miss the query runs inside the caller's transaction, and the result read
                // there is what every later caller gets for the same SQL text.
                DataSet dataSet = SqlHelper.ExecuteDataset(sqlTransaction, sqlText, tableName);
                // Hashtable.Add throws ArgumentException on a duplicate key, so the ContainsKey
                // check guards the insert.
                if (!HashTableCache.ContainsKey(sqlText)) HashTableCache.Add(sqlText, dataSet.Copy());
                return dataSet;
            }
        }


        /// <summary>
        /// Lưu bảng vào bộ nhớ để lấy lần sau cho
        /// </summary>
        public static DataSet FillDataSetInHashTableCache(string sqlText, System.Data.SqlClient.SqlConnection connection, string tableName)
        {
            // All three overloads share one cache keyed only by SQL text, so a query already
            // cached through one overload is answered by the others without touching the database.
            if (HashTableCache == null)
                HashTableCache = new System.Collections.Hashtable();
            if (HashTableCache.Contains(sqlText))
                return ((DataSet)HashTableCache[sqlText]).Copy();
            else
            {
                DataSet dataSet = SqlHelper.ExecuteDataset(connection, sqlText, tableName);
                if (!HashTableCache.ContainsKey(sqlText))
                    HashTableCache.Add(sqlText, dataSet.Copy());
                return dataSet;
            }
        }
        public static DataSet FillDataSetInHashTableCache(string sqlText, string connectionString, string tableName)
        {
            if (HashTableCache == null)
                HashTableCache = new System.Collections.Hashtable();
            if (HashTableCache.Contains(sqlText))
                return ((DataSet)HashTableCache[sqlText]).Copy();
            else
            {
                DataSet dataSet = SqlHelper.ExecuteDataset(connectionString, CommandType.Text, sqlText);
                if (!HashTableCache.ContainsKey(sqlText))
                    HashTableCache.Add(sqlText, dataSet.Copy());
                return dataSet;
            }
        }

        /// <summary>
        /// Finds a unit of measure whose code or name equals input and writes both back through the
        /// ref parameters. The SDVT table is loaded once into DonViTinhDataSet and reused, so later
        /// changes to the table are not seen. When no row matches, both ref arguments keep the
        /// values the caller passed in.
        /// </summary>
        public static void GetDonViTinh(string input, ref string maDonViTinh, ref string tenDonViTinh)
        {
            if (DonViTinhDataSet == null)
                DonViTinhDataSet = SqlHelper.ExecuteDataset(Common.sqlConnectionString, CommandType.Text, "SELECT * FROM SDVT");
            // Doubling single quotes keeps the input inside the quoted literal of the
            // DataTable.Select filter, for example 5'x becomes 5''x. A null input becomes empty
            // and matches only rows whose code or name is an empty string.
            string safeInput = (input ?? "").Replace("'", "''");
            DataRow[] rows = DonViTinhDataSet.Tables[0].Select("MA_DVT='" + safeInput + "' OR TEN_DVT='" + safeInput + "'");
            // When several rows match, for example one by code and another by name, the first row
            // in table order wins.
            if (rows.Length > 0)
            {
                maDonViTinh = Common.CheckNullString(rows[0]["MA_DVT"]);
                tenDonViTinh = Common.CheckNullString(rows[0]["TEN_DVT"]);
            }
        }
        /// <summary>
        /// null and DBNull give an empty string; any other value is turned into text and its five
        /// XML special characters are escaped.
        /// </summary>
        public static string ConvertXMLData(object objResult)
        {
            if (objResult == DBNull.Value)
                return "";
            else if (objResult == null)
                return "";
            else
            {
                string result = objResult.ToString();
                // & must be replaced first, otherwise the & inside &gt; and the other entities
                // would become &amp;gt;. Example: a<b&c becomes a&lt;b&amp;c.
                result = result.Replace("&", "&amp;");
                result = result.Replace(">", "&gt;");
                result = result.Replace("<", "&lt;");
                result = result.Replace("'", "&apos;");
                result = result.Replace("\"", "&quot;");
                return result;
            }
        }

        /// <summary>
        /// Returns the first IPv4 address in this host's DNS entry, or null when no network is
        /// available or the host has no IPv4 address. With several adapters, the order of
        /// AddressList decides which address is returned.
        /// </summary>
        private static System.Net.IPAddress LocalIPAddress()
        {
            if (!System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable())
            {
                return null;
            }

            System.Net.IPHostEntry host = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName());

            return host
                .AddressList
                .FirstOrDefault(ip => ip.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork);
        }
        /// <summary>
        /// Tạo mã productkey dựa trên thông mã số thuế của công ty phát hành hóa đơn
        /// </summary>
        /// <returns></returns>
        public static string GetProductKey()
        {
            //CustomizeStart
            if (MaSoThue == "0101335193" || MaSoThue.Contains("0101300842")) return MaSoThue.Replace("-", "").Replace(" ", "");
            //CustomizeEnd

            System.Net.IPAddress ipaddress = LocalIPAddress();
            string result = string.Format("{0}{1}", ipaddress.ToString().Replace(".", ""), MaSoThue.Replace("-", "").Replace(" ", ""));
            return result;
        }

        /// <summary>
        /// Returns a connection built from sqlConnectionString that is already open; the caller
        /// owns it and must close or dispose it. Failures to open reach the caller unchanged
        /// through the rethrow.
        /// </summary>
        public static System.Data.SqlClient.SqlConnection CreateSqlConnection()
        {
            try
            {
                System.Data.SqlClient.SqlConnection sqlConnection = new System.Data.SqlClient.SqlConnection(sqlConnectionString);
                sqlConnection.Open();
                return sqlConnection;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// null, DBNull and any text that double.TryParse rejects all give 0, so a bad value looks
        /// the same as a real zero. Parsing uses the current culture.
        /// </summary>
        public static double CheckNullNumber(object obj)
        {
            if (obj == null) return 0;
            else if (obj == DBNull.Value) return 0;
            else
            {
                double result = 0;
                double.TryParse(obj.ToString(), out result);
                return result;
            }
        }
        public static decimal CheckNullNumberD(object obj)
        {
            if (obj == null) return 0;
            else if (obj == DBNull.Value) return 0;
            else
            {
                decimal result = 0;
                decimal.TryParse(obj.ToString(), out result);
                // Formatting with G29 and parsing back drops trailing zeros from the decimal's
                // scale, for example 12.500 becomes 12.5.
                decimal.TryParse(result.ToString("G29"), out result);
                // Math.Round without a mode uses banker's rounding: 2.345 gives 2.34 and 2.355
                // gives 2.36.
                return Math.Round(result, 2);
            }
        }
        /// <summary>
        /// Same as CheckNullNumberD but without rounding, so every digit is kept and only trailing
        /// zeros are dropped.
        /// </summary>
        public static decimal CheckNullDecimal(object obj)
        {
            if (obj == null) return 0;
            else if (obj == DBNull.Value) return 0;
            else
            {
                decimal result = 0;
                decimal.TryParse(obj.ToString(), out result);
                decimal.TryParse(result.ToString("G29"), out result);
                return result;
            }
        }
        /// <summary>
        /// Unlike the other helpers this uses Convert.ToInt32, which throws on text that is not an
        /// integer, such as 1.5 or an empty string, and rounds a double such as 2.5 to the nearest
        /// even value, 2.
        /// </summary>
        public static int CheckNullInt(object obj)
        {
            if (obj == null) return 0;
            else if (obj == DBNull.Value) return 0;
            else
                return Convert.ToInt32(obj);
        }
        /// <summary>
        /// Negative or fractional text, or anything above 4294967295, fails uint.TryParse and gives
        /// 0.
        /// </summary>
        public static uint CheckNullUnit(object obj)
        {
            if (obj == null) return 0;
            else if (obj == DBNull.Value) return 0;
            else
            {
                uint iNumber = 0;
                uint.TryParse(obj.ToString(), out iNumber);
                return iNumber;
            }
        }
        /// <summary>
        /// Trims leading and trailing whitespace, so a value made only of spaces comes back empty.
        /// </summary>
        public static string CheckNullString(object obj)
        {
            if (obj == null) return "";
            else if (obj == DBNull.Value) return "";
            else return obj.ToString().Trim();
        }
        /// <summary>
        /// Tạm chưa sử dụng mã hóa dữ liệu
        /// </summary>
        private static string key = "YOUR_KEY_HERE";
        /// <summary>
        /// Sends jsonRequest as a UTF-8 body with the given method and content type and returns the
        /// response body as text. Basic credentials are attached only when User is non-empty. Any
        /// exception, including the non-OK status check below, is written to the console and turns
        /// into an empty string, so an empty result can mean either failure or an empty reply.
        /// </summary>
        public static string MakeRequest(string requestUrl, string jsonRequest, string JSONmethod, string JSONContentType, string User, string Password)
        {
            try
            {
                System.Net.HttpWebRequest request = System.Net.WebRequest.Create(requestUrl) as System.Net.HttpWebRequest;
                if (!string.IsNullOrEmpty(User))
                {
                    System.Net.CredentialCache cache = new System.Net.CredentialCache();
                    cache.Add(new Uri(requestUrl), "Basic", new System.Net.NetworkCredential(User, Password));
                    request.Credentials = cache;
                }
                string requestString = jsonRequest;

                request.Method = JSONmethod;
                request.ContentType = JSONContentType;

                byte[] requestBytes = System.Text.Encoding.UTF8.GetBytes(requestString);
                // Method and ContentType must be set before GetRequestStream. A method that
                // carries no body, such as GET, makes GetRequestStream throw, which ends up as an
                // empty result.
                System.IO.Stream stream = request.GetRequestStream();
                stream.Write(requestBytes, 0, requestBytes.Length);
                stream.Close();

                using (System.Net.HttpWebResponse response = request.GetResponse() as System.Net.HttpWebResponse)
                {
                    // GetResponse already throws WebException for error statuses, so this check
                    // only catches success codes other than 200, such as 201 or 204, and treats
                    // them as failures too.
                    if (response.StatusCode != System.Net.HttpStatusCode.OK)
                        throw new Exception(String.Format("Server error (HTTP {0}: {1}).", response.StatusCode, response.StatusDescription));

                    System.IO.Stream dataStream = response.GetResponseStream();
                    System.IO.StreamReader reader = new System.IO.StreamReader(dataStream);
                    string responseFromServer = reader.ReadToEnd();
                    return responseFromServer;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                return string.Empty;
            }
        }

        /// <summary>
        /// Maps payment-method text to a code from "1" to "5" by comparing lowercased text, so
        /// "Chuyển khoản" and "CHUYỂN KHOẢN" both give "2". Text that matches none of the values
        /// gives an empty string. Both columns must exist in the row, or the indexer throws.
        /// </summary>
        public static string GetHinhThucThanhToan(DataRow _Row)
        {
            string result = "";
            string hinhThucTT = _Row["TEN_HINHTHUCTT"].ToString();
            // DBNull.ToString() is empty, so a DBNull TEN_HINHTHUCTT also falls back to
            // HINH_THUC_TT.
            if (string.IsNullOrEmpty(hinhThucTT))
                hinhThucTT = _Row["HINH_THUC_TT"].ToString();
            if (hinhThucTT.ToLower() == "Tiền mặt".ToLower())
                result = "1";
            else if (hinhThucTT.ToLower() == "Chuyển khoản".ToLower())
                result = "2";
            else if (hinhThucTT.ToLower() == "Tiền mặt/Chuyển khoản".ToLower() || hinhThucTT.ToLower() == "TM/CK".ToLower())
                result = "3";
            else if (hinhThucTT.ToLower() == "Đối trừ công nợ".ToLower() || hinhThucTT.ToLower() == "Bù trừ công nợ".ToLower())
                result = "4";
            else if (hinhThucTT.ToLower() == "Không thu tiền".ToLower())
                result = "5";
            return result;
        }

        //CustomizeStart
        public static clsTruyenNhanOverridable GetInstanceObject(string mst, ref string sError)
        {
            // Loads TruyenNhanTVAN.Customize.dll from LogPath and returns a new instance of the
            // first public type whose name, split on underscores, has a part equal to mst; a type
            // named A_123_456 answers both 123 and 456. Returns null when the DLL is missing or no
            // type matches. Load, constructor and cast errors also return null, with the message
            // plus _GetInstanceObject written to sError.
            try
            {

                if (string.IsNullOrEmpty(LogPath))
                {
                    LogPath = System.Reflection.Assembly.GetExecutingAssembly().Location;
                    // Keeps the folder part by cutting at the last backslash, so C:\app\x.dll
                    // gives C:\app.
                    LogPath = LogPath.Substring(0, LogPath.LastIndexOf("\\"));
                }
                //Kiểm tra tồn tại file hay không
                if (!File.Exists(LogPath + "\\TruyenNhanTVAN.Customize.dll")) return null;
                // IndexOf must be greater than 0, so 123-456 becomes 123456, but -12-3, whose
                // first dash is at index 0, keeps all its dashes.
                if (mst.IndexOf("-") > 0) mst = mst.Replace("-", "");

                //Load file dll vào
                System.Reflection.Assembly a = System.Reflection.Assembly.LoadFrom(LogPath + "\\TruyenNhanTVAN.Customize.dll");
                // GetTypes throws ReflectionTypeLoadException if any type in the DLL fails to
                // load; that lands in the catch and the method returns null.
                Type[] ExportedTypes = a.GetTypes();

                //Kiểm tra tồn tại hay không
                foreach (var item in ExportedTypes)
                {
                    // Nested public classes report IsPublic as false, so only top-level public
                    // types are considered.
                    if (item.IsPublic)
                    {
                        //Duyet từng class trong thư viện
                        string[] listmst = item.Name.Split('_');
                        for (int i = 0; i < listmst.Length; i++)
                        {
                            if (listmst[i] == mst)
                            {
                                object o = System.Activator.CreateInstance(item);
                                return (clsTruyenNhanOverridable)o;
                            }
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                sError = ex.Message + "_GetInstanceObject";
            }
            return null;
        }
        //CustomizeEnd
    }
}
