/*
 * Holds process-wide static settings and helpers for building and signing invoice data. LoadApp
 * fills the settings from the application's appSettings, checks the decrypted system key against a
 * key built from the local IPv4 address and tax code, and reads cert.xml from LogPath into
 * DsChuKySo. LogPath must therefore be set before LoadApp runs, and LoadApp must run before any
 * certificate lookup. GetChuKySoOption uses the row for a tax code to pick either a PFX file
 * (cached per tax code in HashTableChuKySo) or a CurrentUser store certificate matched by serial.
 * The rest are shared helpers: query results cached by SQL text, null-tolerant conversions, XML
 * escaping, an HTTP request, reflection loading of a per-tax-code customization class,
 * export-configuration tables from the database, a file or built-in defaults, a
 * personal-income-tax XML fragment, and a payment-method code lookup.
 */
using CommonLog;
using System;
using System.Collections;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace HoaDonBangKeToXML_V2
{
    /// <summary>
    /// Every member is static, so all callers in the process share one set of settings, one query
    /// cache and one certificate cache.
    /// </summary>
    public class Common
    {
        #region Members

        public const string SoHoaDonZero = "0000000";

        /// <summary>
        /// Used only as the decryption key that turns the configured systemkey back into the
        /// product key compared in CheckValidService.
        /// </summary>
        private static string key = "YOUR_SYSTEM_KEY_SECRET";

        #endregion

        #region " Public Properties "
        /// <summary>
        /// Set, lấy về giá trị giả lập
        /// </summary>
        public static bool IsGiaLap { get; set; }

        /// <summary>
        /// Set, lấy về DataSet đơn vị tính
        /// </summary>
        public static DataSet DonViTinhDataSet { get; set; }

        /// <summary>
        /// Set, lấy về HashTableCache
        /// </summary>
        public static Hashtable HashTableCache { get; set; }
        #region " Set, Get log path  "
        /// <summary>
        /// Log error path
        /// </summary>
        public static string LogPath { get; set; }
        #endregion
        #region " Set, Get user name  "
        /// <summary>
        /// User name
        /// </summary>
        public static string UserName { get; set; }
        #endregion
        #region " Set, Get password here  "
        /// <summary>
        /// password
        /// </summary>
        public static string Password { get; set; }
        #endregion
        #region " Set, Get system code here  "
        /// <summary>
        /// System code
        /// </summary>
        public static string SystemCode { get; set; }
        #endregion
        #region " Set, Get ma so thue  "
        /// <summary>
        /// ma so thue
        /// </summary>
        public static string MaSoThue { get; set; }
        #endregion
        #region " Set, Get mau so  "
        /// <summary>
        /// mau so
        /// </summary>
        public static string MauSo { get; set; }
        #endregion
        #region " Set, Get ky hieu  "
        /// <summary>
        /// ky hieu
        /// </summary>
        public static string KyHieu { get; set; }
        #endregion
        #region " Set, Get system key  "
        /// <summary>
        /// System Key
        /// </summary>
        public static string systemkey { get; set; }
        #endregion
        /// <summary>
        /// Set, Get System Key
        /// </summary>
        public static string SystemKey { get; set; }

        /// <summary>
        /// Set, Get sql connection string
        /// </summary>
        public static string sqlConnectionString { get; set; }

        /// <summary>
        /// Set, Get IsValidService
        /// </summary>
        public static bool IsValidService { get; set; }

        /// <summary>
        /// Set Get file chu ky so
        /// </summary>
        public static string FileChuKySo { get; set; }

        /// <summary>
        /// Set Get matkhau chu ky so
        /// </summary>
        public static string MatKhauChuKySo { get; set; }

        /// <summary>
        /// Set Get loai hoa don
        /// </summary>
        public static string MaLoaiHoaDon { get; set; }

        /// <summary>
        /// Set Get IsTheHienPDF
        /// </summary>
        public static bool IsTheHienPDF { get; set; }

        /// <summary>
        /// Get Set IsSign
        /// </summary>
        public static bool IsSign { get; set; }

        /// <summary>
        /// Get Set MaHoaDonTemp
        /// </summary>
        public static string MaHoaDonTemp { get; set; }

        /// <summary>
        /// Get, set object da mo ket noi
        /// </summary>
        public static SqlConnection GlbConnection { get; set; }

        /// <summary>
        /// Get, set ChuKySo1
        /// </summary>
        public static X509Certificate2 GlbChuKySo1 { get; set; }

        /// <summary>
        /// Get, set IsLog
        /// </summary>
        public static bool IsLog { get; set; }

        /// <summary>
        /// Set, Get DataSet chu ky so
        /// </summary>
        public static DataSet DsChuKySo { get; set; }

        /// <summary>
        /// Hashtable chu ky so
        /// </summary>
        public static Hashtable HashTableChuKySo { get; set; }

        public static Authentication Authen { get; set; }
        #endregion

        #region Functions
        /// <summary>
        /// Load file config
        /// </summary>
        public static void LoadApp()
        {
            // A key missing from appSettings yields null here, and none of these reads is checked.
            // LogPath is not read from configuration, so the caller must set it before this method
            // runs.
            UserName = ConfigurationManager.AppSettings["UserName"];
            Password = ConfigurationManager.AppSettings["Password"];
            MaSoThue = ConfigurationManager.AppSettings["mst"];
            SystemCode = ConfigurationManager.AppSettings["systemcode"];
            sqlConnectionString = ConfigurationManager.AppSettings["conn"];
            MauSo = ConfigurationManager.AppSettings["mauso"];
            KyHieu = ConfigurationManager.AppSettings["kyhieu"];
            systemkey = ConfigurationManager.AppSettings["systemkey"];
            FileChuKySo = ConfigurationManager.AppSettings["chukyso"];
            MatKhauChuKySo = ConfigurationManager.AppSettings["matkhauchukyso"];
            MaHoaDonTemp = ConfigurationManager.AppSettings["MaHoaDonTemp"];
            MaLoaiHoaDon = ConfigurationManager.AppSettings["MaLoaiHoaDon"];

            // Each flag is true only when the setting is exactly "1". "true", " 1" or a missing
            // key all give false.
            IsGiaLap = ConfigurationManager.AppSettings["gialap"] == "1";
            IsSign = ConfigurationManager.AppSettings["issign"] == "1";
            IsLog = ConfigurationManager.AppSettings["log"] == "1";
            // The IsLog value is written to Log.txt whatever IsLog is. With LogPath still null the
            // file path becomes "//Log.txt".
            ErrorLog.WriteToErrorLog(LogPath + "//Log.txt", "IsLog " + IsLog.ToString(), "", "LoadApp");
            // The certificate cache is replaced with an empty table, so calling LoadApp again
            // drops any certificates loaded earlier and GetChuKySo reloads them from their PFX
            // files.
            HashTableChuKySo = new Hashtable();

            // This must come after systemkey and MaSoThue are read, because GetProductKey and the
            // decryption both depend on them.
            CheckValidService();

            // Any exception while reading cert.xml leaves LoadApp at this point, after
            // IsValidService has already been set.
            LoadChuKySo();
        }

        /// <summary>
        /// Check is Mivebex
        /// </summary>
        /// <returns></returns>
        public static bool CheckIsMivebex(string mst)
        {
            // This is a substring match, not equality, so a tax code with a suffix such as "-001"
            // still matches. A null argument throws NullReferenceException.
            return mst.Contains("0100777512");
        }

        /// <summary>
        /// Load chu ky so
        /// </summary>
        public static void LoadChuKySo()
        {
            DataSet dsChuKySo = new DataSet();
            // The file sits in the LogPath folder. The certificate lookups read only Tables[0] and
            // its masothue, filepfx, matkhau and seri columns.
            dsChuKySo.ReadXml(LogPath + "//cert.xml");
            // The shared DataSet is swapped only after ReadXml succeeds, so a failed read keeps
            // the previously loaded data.
            DsChuKySo = dsChuKySo;
        }

        /// <summary>
        /// Load  GetChuKySoOption
        /// </summary>
        /// <param name="mst"></param>
        /// <returns></returns>
        public static X509Certificate2 GetChuKySoOption(string mst)
        {
            DataSet dsChuKySo = DsChuKySo;
            // Finds the cert.xml rows whose masothue equals the given tax code. Only the first
            // matching row is used.
            DataRow[] dataRowCKS = dsChuKySo.Tables[0].Select("masothue='" + mst + "'");
            string seri = "";
            // When no row matches, dataRowCKS[0] throws IndexOutOfRangeException. The catch turns
            // that into an empty serial, so the PFX path is taken and returns null for an unknown
            // tax code.
            try
            {
                if (dsChuKySo.Tables[0].Columns.Contains("seri"))
                    seri = Common.CheckNullString(dataRowCKS[0]["seri"]).ToUpper();
                else
                    seri = "";
            }
            catch
            {
                seri = "";
            }
            // A non-empty serial selects the store search. That method is passed the tax code, not
            // the serial, and reads the same row again. An empty or missing serial falls back to
            // the PFX file named in the row.
            X509Certificate2 x509 = string.IsNullOrEmpty(seri) ? Common.GetChuKySo(mst) : Common.GetChuKySoBySerial(mst);

            return x509;

        }

        /// <summary>
        /// Load GetChuKySo
        /// </summary>
        /// <returns></returns>
        public static X509Certificate2 GetChuKySo(string mst)
        {
            // The global file and password settings only act as a switch here. When either is
            // empty, the method returns null even if the tax code has its own row with a file and
            // password.
            if (string.IsNullOrEmpty(FileChuKySo) || string.IsNullOrEmpty(MatKhauChuKySo))
            {
                return null;
            }

            DataSet dsChuKySo = DsChuKySo;
            // The row lookup runs before the cache check, so it happens even on a cache hit, where
            // its result is not used.
            DataRow[] dataRowCKS = dsChuKySo.Tables[0].Select("masothue='" + mst + "'");

            // The cache is keyed by the exact string passed in, so "0123456789" and "0123456789 "
            // load and cache the certificate separately.
            if (HashTableChuKySo.ContainsKey(mst))
            {
                return (X509Certificate2)HashTableChuKySo[mst];
            }
            else
            {
                // A tax code with no row returns null and is not cached, so every later call
                // repeats the lookup.
                if (dataRowCKS.Length > 0)
                {
                    string masothue = Common.CheckNullString(dataRowCKS[0]["masothue"]);
                    // filepfx may be an absolute path or a virtual one. When no file exists at the
                    // given path, it is mapped through the current ASP.NET request. Outside a web
                    // request HttpContext.Current is null and this throws.
                    string filepfx = Common.CheckNullString(dataRowCKS[0]["filepfx"]);
                    string matkhau = Common.CheckNullString(dataRowCKS[0]["matkhau"]);
                    if (!File.Exists(filepfx))
                        filepfx = System.Web.HttpContext.Current.Server.MapPath(filepfx);
                    // MachineKeySet puts the private key in the machine key store rather than the
                    // user profile. This lets the key load under accounts that have no loaded
                    // profile.
                    X509Certificate2 x509 = new X509Certificate2(filepfx, matkhau, X509KeyStorageFlags.MachineKeySet);
                    // The certificate is cached only after it has loaded. A wrong password or
                    // unreadable file throws before anything is added, so the next call tries
                    // again.
                    HashTableChuKySo.Add(mst, x509);
                    return x509;
                }

                return null;
            }
        }

        /// <summary>
        /// Check is mideno
        /// </summary>
        /// <param name="masothue"></param>
        /// <returns></returns>
        public static bool CheckIsMideno(string masothue)
        {
            // Substring match on a fixed ten-digit string, with the same suffix and null behaviour
            // as CheckIsMivebex.
            return masothue.Contains("0308808576");
        }

        /// <summary>
        /// Load GetChuKySoBySerial
        /// </summary>
        /// <returns></returns>
        public static X509Certificate2 GetChuKySoBySerial(string mst)
        {
            DataSet dsChuKySo = DsChuKySo;
            DataRow[] dataRowCKS = dsChuKySo.Tables[0].Select("masothue='" + mst + "'");
            string _serial = "";
            // This throws IndexOutOfRangeException when no row matches, and ArgumentException when
            // there is no seri column. Called from GetChuKySoOption, a row with a non-empty seri
            // is already known to exist.
            _serial = Common.CheckNullString(dataRowCKS[0]["seri"]).ToUpper();


            if (string.IsNullOrEmpty(_serial))
                return null;

            // Spaces are removed so that a serial written as "1a 2b 3c" (already upper-cased to
            // "1A 2B 3C") becomes "1A2B3C", the spaceless hex form in which
            // X509Certificate2.SerialNumber is compared.
            _serial = _serial.Replace(" ", "").Trim();
            //Lấy thông tin trên chứng thư số để ký điện tử
            var store = new X509Store(StoreLocation.CurrentUser);
            // With only a location given, X509Store opens the personal ("My") store of the current
            // user. OpenExistingOnly does not create the store, and read-only access is enough for
            // the search.
            store.Open(OpenFlags.OpenExistingOnly);

            if (string.IsNullOrEmpty(_serial))
                throw new Exception("Chua nhập thông tin số serial chứng thu số");


            X509Certificate2 x509CertSelect = null;
            X509Certificate2Enumerator enumerator = store.Certificates.GetEnumerator();
            // The store's certificates are scanned in order and the first serial match wins.
            // Expired certificates are not filtered out.
            while (enumerator.MoveNext())
            {
                X509Certificate2 x509 = enumerator.Current;
                if (x509.SerialNumber.ToUpper().Trim().CompareTo(_serial.ToUpper().Trim()) == 0)
                {
                    x509CertSelect = x509;
                    break;
                }
            }

            // A serial that is set but not found throws, while an empty serial returned null
            // above. Callers can see both outcomes.
            if (x509CertSelect == null)
                throw new Exception("Không tìm thấy chứng thư số trong hệ thống");

            return x509CertSelect;
        }

        /// <summary>
        /// Tạo hàm điền dataset vào trong bộ nhớ 
        /// </summary>
        /// <param name="sqlText">Câu lệnh SQL</param>
        /// <param name="sqlTransaction">Cơ sở dữ liệu</param>
        /// <param name="tableName">Tên bảng</param>
        /// <returns></returns>
        public static DataSet FillDataSetInHashTableCache(string sqlText, SqlTransaction sqlTransaction, string tableName)
        {

            // The cache is created on first use. It is shared by all three overloads and has no
            // expiry, so a result stays until HashTableCache is replaced.
            if (Common.HashTableCache == null)
            {
                Common.HashTableCache = new Hashtable();
            }

            //Tồn tại table trong bộ nhớ
            if (Common.HashTableCache.Contains(sqlText))
                return ((DataSet)Common.HashTableCache[sqlText]).Copy();

            //Lấy DataSet
            DataSet ds = SqlHelper.ExecuteDataset(sqlTransaction, sqlText, tableName);

            //Bỏ vào bộ nhớ
            if (!Common.HashTableCache.ContainsKey(sqlText))
            {
                // A copy is stored, and cache hits also return a copy, so changes a caller makes
                // to its DataSet never reach the cached one or other callers.
                Common.HashTableCache.Add(sqlText, ds.Copy());
            }
            // The caller gets the freshly filled DataSet itself, separate from the stored copy.
            return ds;
        }

        /// <summary>
        /// Tạo hàm điền dataset vào trong bộ nhớ 
        /// </summary>
        /// <param name="sqlText">Câu lệnh SQL</param>
        /// <param name="connection">Cơ sở dữ liệu</param>
        /// <param name="tableName">Tên bảng</param>
        /// <returns></returns>
        public static DataSet FillDataSetInHashTableCache(string sqlText, SqlConnection connection, string tableName)
        {

            // Same cache logic as the transaction overload, but the query runs on an open
            // connection passed by the caller.
            if (Common.HashTableCache == null)
            {
                Common.HashTableCache = new Hashtable();
            }

            //Tồn tại table trong bộ nhớ
            if (Common.HashTableCache.Contains(sqlText))
                return ((DataSet)Common.HashTableCache[sqlText]).Copy();

            //Lấy DataSet
            DataSet ds = SqlHelper.ExecuteDataset(connection, sqlText, tableName);

            //Bỏ vào bộ nhớ
            if (!Common.HashTableCache.ContainsKey(sqlText))
            {
                Common.HashTableCache.Add(sqlText, ds.Copy());
            }
            return ds;
        }

        /// <summary>
        /// Tạo hàm điền dataset vào trong bộ nhớ 
        /// </summary>
        /// <param name="sqlText">Câu lệnh SQL</param>
        /// <param name="connectionString">Chuỗi kết nối</param>
        /// <param name="tableName">Tên bảng</param>
        /// <returns></returns>
        public static DataSet FillDataSetInHashTableCache(string sqlText, string connectionString, string tableName)
        {

            // Same cache logic again. Here the query opens its own connection from the connection
            // string, and tableName is not passed to SqlHelper.
            if (Common.HashTableCache == null)
            {
                Common.HashTableCache = new Hashtable();
            }

            //Tồn tại table trong bộ nhớ
            if (Common.HashTableCache.Contains(sqlText))
                return ((DataSet)Common.HashTableCache[sqlText]).Copy();

            //Lấy DataSet
            DataSet ds = SqlHelper.ExecuteDataset(connectionString, CommandType.Text, sqlText);

            //Bỏ vào bộ nhớ
            if (!Common.HashTableCache.ContainsKey(sqlText))
            {
                Common.HashTableCache.Add(sqlText, ds.Copy());
            }
            return ds;
        }

        /// <summary>
        /// Lấy về Mã đơn vị tính từ tên đơn vị tính và ngược lại
        /// </summary>
        /// <param name="maDonViTinh"></param>
        /// <param name="tenDonViTinh"></param>
        public static void GetDonViTinh(string input, ref string maDonViTinh, ref string tenDonViTinh)
        {
            // The whole SDVT table is loaded once per process, through the global connection
            // string, and never refreshed. New units added to the database are not seen until
            // DonViTinhDataSet is reset.
            if (Common.DonViTinhDataSet == null)
            {
                Common.DonViTinhDataSet = SqlHelper.ExecuteDataset(sqlConnectionString, System.Data.CommandType.Text, "SELECT * FROM SDVT");
            }
            // The input may be either a unit code or a unit name. Whichever column matches, the
            // first row found supplies both the code and the name.
            DataRow[] rows = Common.DonViTinhDataSet.Tables[0].Select("MA_DVT='" + input + "' OR TEN_DVT='" + input + "'");
            // With no match, both ref arguments keep the values the caller passed in. For example,
            // a caller that preset both to "" gets "" back.
            if (rows.Length > 0)
            {
                maDonViTinh = CheckNullString(rows[0]["MA_DVT"]);
                tenDonViTinh = CheckNullString(rows[0]["TEN_DVT"]);
            }
        }

        /// <summary>
        /// ConvertXMLData
        /// </summary>
        /// <param name="objResult"></param>
        /// <returns></returns>
        public static string ConvertXMLData(object objResult)
        {
            // DBNull and null both become an empty string, so database nulls produce empty element
            // text instead of "null".
            if (objResult == DBNull.Value)
            {
                return "";
            }
            else if (objResult == null)
            {
                return "";
            }

            // Values other than strings go through ToString, which formats numbers and dates with
            // the current culture.
            string result = objResult.ToString();
            // The ampersand must be replaced first; done later it would re-escape the entities
            // made by the other replacements, e.g. "<" would end as "&amp;lt;".
            result = result.Replace("&", "&amp;");
            // The remaining four replacements cover the characters XML reserves. For example, Tom
            // & 'Jerry' <x> becomes Tom &amp; &apos;Jerry&apos; &lt;x&gt;.
            result = result.Replace(">", "&gt;");
            result = result.Replace("<", "&lt;");
            result = result.Replace("'", "&apos;");
            result = result.Replace("\"", "&quot;");
            return result;
        }

        private static IPAddress LocalIPAddress()
        {
            // Returns null when no network interface is up, so GetProductKey gets no address to
            // use.
            if (!NetworkInterface.GetIsNetworkAvailable())
            {
                return null;
            }

            // Picks the first IPv4 address from the host's DNS entry. On a machine with several
            // adapters, the result depends on that list's order and may change when the adapter
            // setup changes. A host with only IPv6 addresses gives null.
            IPHostEntry host = Dns.GetHostEntry(Dns.GetHostName());
            return host
                .AddressList
                .FirstOrDefault(ip => ip.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork);
        }
        public static string GetProductKey()
        {
            // Two fixed tax codes get a key without the IP part. The first must match exactly,
            // while the second only needs to appear somewhere in MaSoThue. A null MaSoThue fails
            // the equality test and then throws in Contains.
            if (MaSoThue == "0101335193" || MaSoThue.Contains("0101300842"))
            {
                // Dashes and spaces are removed, so "0123456789-001" becomes "0123456789001".
                return MaSoThue.Replace("-", "").Replace(" ", "");
            }

            IPAddress ipa = Common.LocalIPAddress();
            string pKey = string.Format("{0}{1}", ipa.ToString().Replace(".", ""), MaSoThue.Replace("-", "").Replace(" ", ""));

            return pKey;
        }
        public static void CheckValidService()
        {

            try
            {
                string pKey = Common.GetProductKey();

                // systemkey is decrypted with the private key. The result must equal the product
                // key exactly, character for character.
                string s1 = StringCipher.Decrypt(systemkey, key);

                if (pKey != s1)
                {
                    IsValidService = false;
                    return;
                }

                IsValidService = true;
            }
            catch (Exception)
            {

                // Any failure leaves the service marked invalid and nothing is logged. This
                // includes a missing systemkey, text that will not decrypt, no network address or
                // a null MaSoThue.
                IsValidService = false;
            }
        }

        /// <summary>
        /// CreateSqlConnection
        /// </summary>
        /// <returns></returns>
        public static SqlConnection CreateSqlConnection()
        {
            try
            {
                // Each call opens a new connection from the global connection string. The caller
                // owns it and must close it. The catch rethrows the same exception with its stack
                // intact.
                SqlConnection connection = new SqlConnection(Common.sqlConnectionString);
                connection.Open();
                return connection;
            }
            catch (Exception)
            {

                throw;
            }
        }

        /// <summary>
        /// CheckNull Number
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public static double CheckNullNumber(object obj)
        {
            if (obj == null)
            {
                return 0;
            }
            else if (obj == DBNull.Value)
            {
                return 0;
            }

            double result = 0;
            // Parsing uses the current culture and the default Float and AllowThousands styles, so
            // unparseable text gives 0. Under en-US, "1,5" parses as 15 because the comma is read
            // as a thousands separator.
            double.TryParse(obj.ToString(), out result);

            return result;
        }

        /// <summary>
        /// CheckNull Decimal
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public static decimal CheckNullNumberD(object obj)
        {
            if (obj == null)
            {
                return 0;
            }
            else if (obj == DBNull.Value)
            {
                return 0;
            }

            decimal result = 0;
            decimal.TryParse(obj.ToString(), out result);
            // Formatting with "G29" and parsing back removes trailing zeros, so 12.500 becomes
            // 12.5 with a smaller scale. Later ToString output then shows no padding.
            decimal.TryParse(result.ToString("G29"), out result);
            // Math.Round without a mode rounds midpoints to even, so 2.345 becomes 2.34 and 2.355
            // becomes 2.36.
            return Math.Round(result, 2);
        }

        /// <summary>
        /// CheckNull Decimal
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public static decimal CheckNullDecimal(object obj)
        {
            if (obj == null)
            {
                return 0;
            }
            else if (obj == DBNull.Value)
            {
                return 0;
            }

            decimal result = 0;
            decimal.TryParse(obj.ToString(), out result);
            decimal.TryParse(result.ToString("G29"), out result);
            // Same parse and trailing-zero removal as CheckNullNumberD, but without rounding, so
            // every parsed digit is kept.
            return result;
        }

        /// <summary>
        /// CheckNullInt
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public static int CheckNullInt(object obj)
        {
            if (obj == null)
            {
                return 0;
            }
            else if (obj == DBNull.Value)
            {
                return 0;
            }

            // Unlike the other converters, this one throws rather than returning 0. Text such as
            // "2.5" or "abc" gives FormatException, and values beyond the int range give
            // OverflowException. A boxed double is rounded to even, so 2.5 gives 2 and 3.5 gives
            // 4.
            return Convert.ToInt32(obj);
        }

        /// <summary>
        /// Chuyển sang chuỗi UInt - Unsigned int
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public static uint CheckNullUnit(object obj)
        {
            if (obj == null)
            {
                return 0;
            }
            else if (obj == DBNull.Value)
            {
                return 0;
            }

            uint result = 0;
            // Only plain non-negative integer text parses, so "-1", "3.0" or values above
            // uint.MaxValue all give 0.
            uint.TryParse(obj.ToString(), out result);

            return result;
        }

        /// <summary>
        /// CheckNull String
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public static string CheckNullString(object obj)
        {
            if (obj == null)
            {
                return "";
            }
            else if (obj == DBNull.Value)
            {
                return "";
            }

            // Surrounding whitespace is removed, so "  abc " becomes "abc". The certificate and
            // unit lookups rely on this for values read from their rows.
            return obj.ToString().Trim();
        }

        /// <summary>
        /// Trả về kết quả hàm trả về jsonRequest
        /// </summary>
        /// <param name="requestUrl">requestUrl</param>
        /// <param name="jsonRequest">chuỗi jsonRequest</param>
        /// <param name="JSONmethod">JSONmethod</param>
        /// <param name="JSONContentType">JSONContentType</param>
        /// <returns></returns>
        public static string MakeRequest(string requestUrl, string jsonRequest, string JSONmethod, string JSONContentType, string User, string Password)
        {
            try
            {
                // Create the web request
                HttpWebRequest request = WebRequest.Create(requestUrl) as HttpWebRequest;

                // Add authentication to request
                if (!string.IsNullOrEmpty(User))
                {
                    // The credentials are registered for the request URI and the Basic scheme
                    // only. HttpWebRequest uses them to answer a Basic challenge from the server;
                    // it does not add them to the first request up front.
                    CredentialCache MyCredentialCache = new CredentialCache();
                    MyCredentialCache.Add(new Uri(requestUrl), "Basic", new NetworkCredential(User, Password));
                    request.Credentials = MyCredentialCache;
                }

                // Set values for the request back
                string jPost = jsonRequest;
                // The body is always written below. A "GET" method therefore makes
                // GetRequestStream throw, and that call ends in the catch and returns an empty
                // string.
                request.Method = JSONmethod;
                request.ContentType = JSONContentType;

                // The body is sent as UTF-8 bytes and the byte count is taken from the encoded
                // array, not from the string. For example, "é" is one character but two bytes.
                byte[] jsonEncodedBytes = Encoding.UTF8.GetBytes(jPost);

                // Write the request
                Stream jStream = request.GetRequestStream();
                jStream.Write(jsonEncodedBytes, 0, jsonEncodedBytes.Length);
                jStream.Close();

                // Do the request to get the response
                using (HttpWebResponse response = request.GetResponse() as HttpWebResponse)
                {
                    // GetResponse already throws for 4xx and 5xx replies. This check therefore
                    // catches other success codes, such as 201 or 204, which also end as an empty
                    // result.
                    if (response.StatusCode != HttpStatusCode.OK)
                        throw new Exception(String.Format("Server error (HTTP {0}: {1}).", response.StatusCode, response.StatusDescription));

                    Stream jsonStream = response.GetResponseStream();
                    StreamReader jsonReader = new StreamReader(jsonStream);
                    string jsonOutput = jsonReader.ReadToEnd();

                    return jsonOutput;
                }
            }
            catch (Exception ex)
            {
                // Every failure is written to the console and returned as an empty string. Callers
                // cannot tell a failed call from a reply with an empty body.
                Console.WriteLine(ex.Message);
                return string.Empty;
            }
        }

        /// <summary>
        /// Lấy về object khởi tạo cho customize riêng
        /// </summary>
        /// <returns></returns>
        public static clsHoaDonBusinessXMLOverridable GetInstanceObject(string mst)
        {
            try
            {
                // Every call is logged to Log.txt under LogPath, whatever IsLog is set to.
                ErrorLog.WriteToErrorLog(LogPath + "//Log.txt", "GetInstanceObject(" + mst + ")", "", "GetInstanceObject(" + mst + ")");
                // GetFullPath resolves against the current working directory, not the folder this
                // assembly was loaded from. The application base directory below is the fallback
                // when the customization DLL is not found there.
                string pathDLL = System.IO.Path.GetFullPath("HoaDonBangKeToXML_V2.dll");
                string xmlFileName = Path.GetDirectoryName(pathDLL) + "//HoaDonBangKeToXML_V2.CUSTOMIZENEW.dll";
                if (!File.Exists(xmlFileName))
                {
                    pathDLL = AppDomain.CurrentDomain.BaseDirectory;

                    xmlFileName = pathDLL + "HoaDonBangKeToXML_V2.CUSTOMIZENEW.dll";
                    if (!File.Exists(xmlFileName))
                    {
                        ErrorLog.WriteToErrorLog(LogPath + "//Log.txt", "Không tồn tại file: " + xmlFileName, "", "GetInstanceObject");
                        return null;
                    }
                }

                string rMst = mst;
                // Only the first ten characters of the tax code are kept. "0123456789-001" becomes
                // "0123456789", so branches sharing a base code get the same class, named
                // HoaDonBangKeToXML_V2.CUSTOMIZENEW.clsHoaDonBusinessXML_0123456789.
                if (mst.Length > 10)
                    rMst = mst.Substring(0, 10);

                string nameObj = "HoaDonBangKeToXML_V2.CUSTOMIZENEW.clsHoaDonBusinessXML_" + rMst;

                // Assembly.LoadFrom returns the already-loaded assembly when the same path is
                // loaded again, so repeated calls do not load a new copy.
                Assembly assembly1 = Assembly.LoadFrom(xmlFileName);
                Type type1 = assembly1.GetType(nameObj);
                if (type1 == null)
                {
                    ErrorLog.WriteToErrorLog(LogPath + "//Log.txt", "Không tạo được type object customize" + nameObj, "", "GetInstanceObject");
                    return null;
                }
                else
                {
                    // The type must have a public parameterless constructor. If it does not derive
                    // from clsHoaDonBusinessXMLOverridable, the cast below throws and the catch
                    // returns null.
                    object obj = Activator.CreateInstance(type1);

                    if (obj != null)
                    {
                        ErrorLog.WriteToErrorLog(LogPath + "//Log.txt", "object customize" + type1.Name, "", "GetInstanceObject");
                        return (clsHoaDonBusinessXMLOverridable)obj;
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are logged by message only and the method returns null. A missing DLL,
                // a missing type and an exception all look the same to the caller.
                ErrorLog.WriteToErrorLog(LogPath + "//Log.txt", ex.Message, "", "catch GetInstanceObject");
            }

            return null;
        }

        /// <summary>
        /// Lấy về configuration file xuất XML
        /// </summary>
        /// <param name="connection"></param>
        /// <param name="sMaDV"></param>
        /// <param name="dtConfigHoaDon"></param>
        /// <param name="dtConfigHang"></param>
        public static bool GetTableConfigXML(SqlConnection connection, string sMaDV, ref DataTable dtConfigHoaDon, ref DataTable dtConfigHang, ref bool isConfigHD, ref bool isConfigHang)
        {
            try
            {
                // The private overload leaves a ref table untouched when it finds no rows for it,
                // or returns false when it finds no source at all. Each table still null
                // afterwards gets the built-in defaults and its flag set to false. The flags are
                // never set to true here, so callers must start them as true.
                GetTableConfigXML(connection, sMaDV, ref dtConfigHoaDon, ref dtConfigHang, null, 0);
                if (dtConfigHoaDon == null)
                {
                    dtConfigHoaDon = KhoiTaoHoaDonConfigXML();
                    isConfigHD = false;
                }

                if (dtConfigHang == null)
                {
                    dtConfigHang = KhoiTaoHangConfigXML();
                    isConfigHang = false;
                }
                // True means both tables are now non-null, whether they came from the database,
                // the file or the defaults.
                return true;
            }
            catch (Exception ex)
            {
                ErrorLog.WriteToErrorLog(LogPath + "//Log.txt", ex.Message, "", "GetTableConfigXML");
            }
            return false;
        }

        /// <summary>
        /// Same flow as GetTableConfigXML, but the optional transaction is passed on and the
        /// fallback defaults come from the _32KhuyenNghi builders, whose tables also have GroupBy
        /// and XMLName columns.
        /// </summary>
        public static bool GetTableConfigXML_32KhuyenNghi(SqlConnection connection, string sMaDV, ref DataTable dtConfigHoaDon, ref DataTable dtConfigHang, ref bool isConfigHD, ref bool isConfigHang, SqlTransaction sTransaction = null, int isSuDungTran = 0)
        {
            try
            {
                GetTableConfigXML(connection, sMaDV, ref dtConfigHoaDon, ref dtConfigHang, sTransaction, isSuDungTran);
                if (dtConfigHoaDon == null)
                {
                    dtConfigHoaDon = KhoiTaoHoaDonConfigXML_32KhuyenNghi();
                    isConfigHD = false;
                }

                if (dtConfigHang == null)
                {
                    dtConfigHang = KhoiTaoHangConfigXML_32KhuyenNghi();
                    isConfigHang = false;
                }

                return true;
            }
            catch (Exception ex)
            {
                ErrorLog.WriteToErrorLog(LogPath + "//Log.txt", ex.Message, "", "GetTableConfigXML_32KhuyenNghi");
            }
            return false;
        }

        private static bool GetTableConfigXML(SqlConnection connection, string sMaDV, ref DataTable dtConfigHoaDon, ref DataTable dtConfigHang, SqlTransaction sTransaction = null, int isSuDungTran = 0)
        {
            try
            {
                // Reads the export settings for one unit from DCONFIG_XML68, with ISNULL giving
                // empty InvoiceType and AdjustType and zero GroupBy. A null unit code becomes "",
                // and single quotes are doubled so the value stays inside the SQL literal.
                string strConfigTemp = string.Format("SELECT isnull(InvoiceType,'')InvoiceType,Region,[Order],NameShow,DataType,DBName,isnull(AdjustType,'')AdjustType,InforType,IsExtend,isnull(GroupBy,0)GroupBy,XMLName FROM DCONFIG_XML68 where MA_DV='{0}'", (sMaDV ?? "").Replace("'", "''"));

                DataSet dsConfigTemp = null;
                try
                {
                    // isSuDungTran set to 0 runs on the plain connection. Any other value uses
                    // sTransaction, which must then belong to that connection.
                    if (isSuDungTran == 0)
                        dsConfigTemp = SqlHelper.ExecuteDataset(connection, CommandType.Text, strConfigTemp);
                    else
                        dsConfigTemp = SqlHelper.ExecuteDataset(sTransaction, CommandType.Text, strConfigTemp);
                }
                catch (Exception)
                {

                }
                // Because && binds tighter than ||, the file is read only when the query failed
                // (null) or returned a first table with no rows. A DataSet with no tables at all
                // is kept, and Tables[0] below then throws into the outer catch.
                if (dsConfigTemp == null || dsConfigTemp.Tables.Count > 0 && dsConfigTemp.Tables[0].Rows.Count == 0)
                {
                    dsConfigTemp = new DataSet();

                    string pathDLL = System.IO.Path.GetFullPath("HoaDonBangKeToXML_V2.dll");
                    // The fallback file is looked up next to HoaDonBangKeToXML_V2.dll as resolved
                    // from the working directory. If it is missing, the method returns false and
                    // both ref tables keep their incoming values.
                    string xmlFileName = Path.GetDirectoryName(pathDLL) + "//ConfigExportXML.xml";
                    if (!File.Exists(xmlFileName))
                    {
                        return false;
                    }

                    dsConfigTemp.ReadXml(xmlFileName);
                }
                // Rows with InforType 1 become the invoice-level table and rows with InforType 2
                // the line-item table. The filter compares the value as text.
                DataRow[] rowsDetail = dsConfigTemp.Tables[0].Select("InforType='1'");

                //Neu khong ton tai thong tin => cho no bang rong
                if (rowsDetail.Length > 0)
                {
                    // Clone copies only the columns, and ImportRow then copies each selected row's
                    // values. The new tables are not tied to dsConfigTemp's table. When no rows
                    // match, the ref table is left as passed in, which lets the public wrappers
                    // fill in defaults.
                    dtConfigHoaDon = dsConfigTemp.Tables[0].Clone();
                    for (int i = 0; i < rowsDetail.Length; i++)
                        dtConfigHoaDon.ImportRow(rowsDetail[i]);
                }

                DataRow[] rowsDetail2 = dsConfigTemp.Tables[0].Select("InforType='2'");
                if (rowsDetail2.Length > 0)
                {
                    dtConfigHang = dsConfigTemp.Tables[0].Clone();
                    for (int i = 0; i < rowsDetail2.Length; i++)
                        dtConfigHang.ImportRow(rowsDetail2[i]);
                }

                return true;
            }
            catch (Exception ex)
            {
                // Errors are logged and false is returned. Any table already assigned before the
                // failure keeps its new value.
                ErrorLog.WriteToErrorLog(LogPath + "//Log.txt", ex.Message, "", "GetTableConfigXML");
            }
            return false;
        }

        /// <summary>
        /// Nếu không có file cấu hình Hóa đơn configure => Khởi tạo DataTable configure Mặc định
        /// </summary>
        /// <returns></returns>
        public static DataTable KhoiTaoHoaDonConfigXML_32KhuyenNghi()
        {
            // Columns added without a type are string columns, so the integer GroupBy values below
            // are stored as "0" and "1".
            DataTable dt = new DataTable();

            dt.Columns.Add("InvoiceType");
            dt.Columns.Add("Region");
            dt.Columns.Add("Order");
            dt.Columns.Add("NameShow");
            dt.Columns.Add("DataType");
            dt.Columns.Add("DBName");
            dt.Columns.Add("AdjustType");
            dt.Columns.Add("InforType");
            dt.Columns.Add("IsExtend");
            dt.Columns.Add("GroupBy");
            dt.Columns.Add("XMLName");

            // Rows that never set XMLName, like this one and the next two, hold DBNull in that
            // column.
            DataRow dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "1";
            dr["Order"] = "6";
            dr["NameShow"] = "Key NV";
            dr["DataType"] = "string";
            dr["DBName"] = "SO_BIEN_LAI";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            dr["GroupBy"] = 0;
            //----------------------------------------

            dr = dt.Rows.Add();

            dr["InvoiceType"] = "";
            dr["Region"] = "1";
            dr["Order"] = "7";
            dr["NameShow"] = "Ngày điều chỉnh";
            dr["DataType"] = "date";
            dr["DBName"] = "NGAY_DIEU_CHINH";
            dr["AdjustType"] = "3|5";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            dr["GroupBy"] = 0;
            //----------------------------------------

            dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "1";
            dr["Order"] = "8";
            dr["NameShow"] = "Nội dung điều chỉnh";
            dr["DataType"] = "string";
            dr["DBName"] = "NOI_DUNG_DIEU_CHINH";
            dr["AdjustType"] = "3|5";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            dr["GroupBy"] = 0;
            //----------------------------------------

            dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "3";
            dr["Order"] = "3";
            dr["NameShow"] = "MuaMR";
            dr["DataType"] = "string";
            dr["DBName"] = "BEN_MUA_FAX";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            dr["GroupBy"] = 0;
            dr["XMLName"] = "FX";
            //----------------------------------------

            dr = dt.Rows.Add();
            // InvoiceType holds pipe-separated codes, here "05" and "06". The other rows use ""
            // instead.
            dr["InvoiceType"] = "05|06";
            dr["Region"] = "3";
            dr["Order"] = "4";
            dr["NameShow"] = "MuaMR";
            dr["DataType"] = "date";
            dr["DBName"] = "NGAY_NHAP_KHO";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            dr["GroupBy"] = 1;
            dr["XMLName"] = "NK";
            //----------------------------------------

            dr = dt.Rows.Add();
            dr["InvoiceType"] = "05|06";
            dr["Region"] = "3";
            dr["Order"] = "5";
            dr["NameShow"] = "Ngày xuất kho";
            dr["DataType"] = "date";
            dr["DBName"] = "NGAY_XUAT_KHO";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            dr["GroupBy"] = 1;
            dr["XMLName"] = "XK";
            //----------------------------------------

            dr = dt.Rows.Add();
            dr["InvoiceType"] = "05|06";
            dr["Region"] = "3";
            dr["Order"] = "6";
            dr["NameShow"] = "Ngày điều động";
            dr["DataType"] = "date";
            dr["DBName"] = "LENH_DIEU_DONG_NGAY";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            dr["GroupBy"] = 1;
            dr["XMLName"] = "NDD";
            //----------------------------------------

            dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "3";
            dr["Order"] = "7";
            dr["NameShow"] = "Biển số";
            dr["DataType"] = "string";
            dr["DBName"] = "BIEN_SO_XE";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            dr["GroupBy"] = 1;
            dr["XMLName"] = "BX";
            //----------------------------------------
            dr = dt.Rows.Add();
            // This row and the next both use Region 5 with Order 1. Only the DataType and column
            // differ: numeric total and text total.
            dr["InvoiceType"] = "05|06";
            dr["Region"] = "5";
            dr["Order"] = "1";
            dr["NameShow"] = "TTMR";
            dr["DataType"] = "numeric";
            dr["DBName"] = "TONG_THANH_TOAN";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            dr["GroupBy"] = 1;
            dr["XMLName"] = "TT";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "05|06";
            dr["Region"] = "5";
            dr["Order"] = "1";
            dr["NameShow"] = "Tổng TT chữ";
            dr["DataType"] = "string";
            dr["DBName"] = "TONG_THANH_TOAN_BANG_CHU";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            dr["GroupBy"] = 1;
            dr["XMLName"] = "TTChu";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "5";
            dr["Order"] = "3";
            dr["NameShow"] = "Ghi chú";
            dr["DataType"] = "string";
            dr["DBName"] = "GHI_CHU";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            dr["GroupBy"] = 1;
            dr["XMLName"] = "GChu";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "5";
            dr["Order"] = "4";
            dr["NameShow"] = "Ghi chú NB";
            dr["DataType"] = "string";
            dr["DBName"] = "GHI_CHU_NB";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            dr["GroupBy"] = 1;
            dr["XMLName"] = "GNB";
            //----------------------------------------

            return dt;
        }
        /// <summary>
        /// Nếu không có file cấu hình Hóa đơn configure => Khởi tạo DataTable configure Mặc định
        /// </summary>
        /// <returns></returns>
        public static DataTable KhoiTaoHoaDonConfigXML()
        {
            // This default table has nine columns and no GroupBy or XMLName. Code reading those
            // columns must use the _32KhuyenNghi variant or a configured table.
            DataTable dt = new DataTable();

            dt.Columns.Add("InvoiceType");
            dt.Columns.Add("Region");
            dt.Columns.Add("Order");
            dt.Columns.Add("NameShow");
            dt.Columns.Add("DataType");
            dt.Columns.Add("DBName");
            dt.Columns.Add("AdjustType");
            dt.Columns.Add("InforType");
            dt.Columns.Add("IsExtend");

            DataRow dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "1";
            dr["Order"] = "1";
            dr["NameShow"] = "Mã NHĐ";
            dr["DataType"] = "string";
            dr["DBName"] = "MA_NHAN_HOA_DON";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "05|06";
            dr["Region"] = "1";
            dr["Order"] = "3";
            dr["NameShow"] = "Mã kho nhập";
            dr["DataType"] = "string";
            dr["DBName"] = "MA_KHO_NHAP";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "05|06";
            dr["Region"] = "1";
            dr["Order"] = "4";
            dr["NameShow"] = "Mã kho xuất";
            dr["DataType"] = "string";
            dr["DBName"] = "MA_KHO_XUAT";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "05|06";
            dr["Region"] = "1";
            dr["Order"] = "5";
            dr["NameShow"] = "Hợp đồng VC số";
            dr["DataType"] = "string";
            dr["DBName"] = "SO_HOP_DONG_VAN_CHUYEN";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "1";
            dr["Order"] = "6";
            dr["NameShow"] = "Key NV";
            dr["DataType"] = "string";
            // A single row can list several database columns in DBName, separated by pipes. Here
            // there are three.
            dr["DBName"] = "SO_BIEN_LAI|SO_THAM_CHIEU_1|SO_THAM_CHIEU_2";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();

            dr["InvoiceType"] = "";
            dr["Region"] = "1";
            dr["Order"] = "7";
            dr["NameShow"] = "Ngày điều chỉnh";
            dr["DataType"] = "date";
            dr["DBName"] = "NGAY_DIEU_CHINH";
            dr["AdjustType"] = "3|5";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------

            dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "1";
            dr["Order"] = "8";
            dr["NameShow"] = "Nội dung điều chỉnh";
            dr["DataType"] = "string";
            dr["DBName"] = "NOI_DUNG_DIEU_CHINH";
            dr["AdjustType"] = "3|5";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------

            dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "2";
            dr["Order"] = "1";
            dr["NameShow"] = "Điện thoại";
            dr["DataType"] = "string";
            dr["DBName"] = "BEN_BAN_DIEN_THOAI";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "2";
            dr["Order"] = "2";
            dr["NameShow"] = "Fax";
            dr["DataType"] = "string";
            dr["DBName"] = "BEN_BAN_FAX";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "05|06";
            dr["Region"] = "2";
            dr["Order"] = "3";
            dr["NameShow"] = "Lệnh ĐĐ của";
            dr["DataType"] = "string";
            dr["DBName"] = "LENH_DIEU_DONG_CUA";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "05|06";
            dr["Region"] = "2";
            dr["Order"] = "4";
            dr["NameShow"] = "Điều động VV";
            dr["DataType"] = "string";
            dr["DBName"] = "LENH_DIEU_DONG_VE_VIEC";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "01|02|03|04|07|08";
            dr["Region"] = "2";
            dr["Order"] = "5";
            dr["NameShow"] = "Tên ngân hàng";
            dr["DataType"] = "string";
            dr["DBName"] = "BEN_BAN_NGAN_HANG_TEN";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "01|02|03|04|07|08";
            dr["Region"] = "2";
            dr["Order"] = "6";
            dr["NameShow"] = "Số tài khoản";
            dr["DataType"] = "string";
            dr["DBName"] = "BEN_BAN_NGAN_HANG_TAI_KHOAN";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            // This row uses Order 0, so it comes before Order 1 within Region 3 when rows are
            // sorted by that value.
            dr["InvoiceType"] = "";
            dr["Region"] = "3";
            dr["Order"] = "0";
            dr["NameShow"] = "Họ tên";
            dr["DataType"] = "string";
            dr["DBName"] = "BEN_MUA_HO_TEN";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "3";
            dr["Order"] = "1";
            dr["NameShow"] = "Điện thoại";
            dr["DataType"] = "string";
            dr["DBName"] = "BEN_MUA_DIEN_THOAI";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "3";
            dr["Order"] = "2";
            dr["NameShow"] = "Email";
            dr["DataType"] = "string";
            dr["DBName"] = "BEN_MUA_EMAIL";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "3";
            dr["Order"] = "3";
            dr["NameShow"] = "Fax";
            dr["DataType"] = "string";
            dr["DBName"] = "BEN_MUA_FAX";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "05|06";
            dr["Region"] = "3";
            dr["Order"] = "4";
            dr["NameShow"] = "Ngày nhập kho";
            dr["DataType"] = "date";
            dr["DBName"] = "NGAY_NHAP_KHO";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "05|06";
            dr["Region"] = "3";
            dr["Order"] = "5";
            dr["NameShow"] = "Ngày xuất kho";
            dr["DataType"] = "date";
            dr["DBName"] = "NGAY_XUAT_KHO";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "05|06";
            dr["Region"] = "3";
            dr["Order"] = "6";
            dr["NameShow"] = "Ngày điều động";
            dr["DataType"] = "date";
            dr["DBName"] = "LENH_DIEU_DONG_NGAY";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "3";
            dr["Order"] = "7";
            dr["NameShow"] = "Biển số";
            dr["DataType"] = "string";
            dr["DBName"] = "BIEN_SO_XE";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "01|02|03|04|07|08";
            dr["Region"] = "3";
            dr["Order"] = "8";
            dr["NameShow"] = "Tên ngân hàng";
            dr["DataType"] = "string";
            dr["DBName"] = "BEN_MUA_NGAN_HANG_TEN";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "01|02|03|04|07|08";
            dr["Region"] = "3";
            dr["Order"] = "9";
            dr["NameShow"] = "Số tài khoản";
            dr["DataType"] = "string";
            dr["DBName"] = "BEN_MUA_NGAN_HANG_TAI_KHOAN";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "05|06";
            dr["Region"] = "5";
            dr["Order"] = "1";
            dr["NameShow"] = "TT MR";
            dr["DataType"] = "numeric";
            dr["DBName"] = "TONG_THANH_TOAN";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "5";
            dr["Order"] = "2";
            dr["NameShow"] = "Ghi chú";
            dr["DataType"] = "string";
            dr["DBName"] = "GHI_CHU";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "5";
            dr["Order"] = "3";
            dr["NameShow"] = "Ghi chú NB";
            dr["DataType"] = "string";
            dr["DBName"] = "GHI_CHU_NB";
            dr["AdjustType"] = "";
            dr["InforType"] = "1";
            dr["IsExtend"] = "0";
            //----------------------------------------

            return dt;
        }

        /// <summary>
        /// Khởi tạo bảng DataTable configure cho thông tin Hang
        /// </summary>
        /// <returns></returns>
        public static DataTable KhoiTaoHangConfigXML()
        {
            DataTable dt = new DataTable();

            dt.Columns.Add("InvoiceType");
            dt.Columns.Add("Region");
            dt.Columns.Add("Order");
            dt.Columns.Add("NameShow");
            dt.Columns.Add("DataType");
            dt.Columns.Add("DBName");
            dt.Columns.Add("AdjustType");
            dt.Columns.Add("InforType");
            dt.Columns.Add("IsExtend");

            //---------------------------------------------
            DataRow dr = dt.Rows.Add();
            // Line-item rows leave Region empty and set InforType to "2", the value the loader
            // uses to pick item settings.
            dr["InvoiceType"] = "01|03";
            dr["Region"] = "";
            dr["Order"] = "1";
            dr["NameShow"] = "Tiền thuế";
            dr["DataType"] = "numeric";
            dr["DBName"] = "VAT_TIEN";
            dr["AdjustType"] = "";
            dr["InforType"] = "2";
            dr["IsExtend"] = "0";


            //----------------------------------------

            dr = dt.Rows.Add();
            dr["InvoiceType"] = "05|06";
            dr["Region"] = "";
            dr["Order"] = "2";
            dr["NameShow"] = "SL nhập";
            dr["DataType"] = "numeric";
            dr["DBName"] = "SO_LUONG_NHAP";
            dr["AdjustType"] = "";
            dr["InforType"] = "2";
            dr["IsExtend"] = "0";

            //----------------------------------------

            dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "";
            dr["Order"] = "3";
            dr["NameShow"] = "Mã hàng hóa";
            dr["DataType"] = "string";
            dr["DBName"] = "MA_HANG";
            dr["AdjustType"] = "";
            dr["InforType"] = "2";
            dr["IsExtend"] = "0";


            //----------------------------------------
            dr = dt.Rows.Add();
            dr["InvoiceType"] = "";
            dr["Region"] = "";
            dr["Order"] = "4";
            dr["NameShow"] = "Điều chỉnh";
            dr["DataType"] = "numeric";
            dr["DBName"] = "IS_DIEU_CHINH";
            // AdjustType lists three codes, so this row applies to adjustment types 3, 5 and 9.
            dr["AdjustType"] = "3|5|9";
            dr["InforType"] = "2";
            dr["IsExtend"] = "0";


            return dt;
        }
        /// <summary>
        /// Line-item defaults with the GroupBy and XMLName columns. It has only two rows, and
        /// XMLName stays DBNull in both.
        /// </summary>
        public static DataTable KhoiTaoHangConfigXML_32KhuyenNghi()
        {
            DataTable dt = new DataTable();

            dt.Columns.Add("InvoiceType");
            dt.Columns.Add("Region");
            dt.Columns.Add("Order");
            dt.Columns.Add("NameShow");
            dt.Columns.Add("DataType");
            dt.Columns.Add("DBName");
            dt.Columns.Add("AdjustType");
            dt.Columns.Add("InforType");
            dt.Columns.Add("IsExtend");
            dt.Columns.Add("GroupBy");
            dt.Columns.Add("XMLName");
            //---------------------------------------------
            DataRow dr = dt.Rows.Add();
            dr["InvoiceType"] = "01|03";
            dr["Region"] = "";
            dr["Order"] = "1";
            dr["NameShow"] = "Tiền thuế";
            dr["DataType"] = "numeric";
            dr["DBName"] = "VAT_TIEN";
            dr["AdjustType"] = "";
            dr["InforType"] = "2";
            dr["IsExtend"] = "0";
            dr["GroupBy"] = 0;


            //----------------------------------------

            dr = dt.Rows.Add();
            dr["InvoiceType"] = "05|06";
            dr["Region"] = "";
            dr["Order"] = "2";
            dr["NameShow"] = "SL nhập";
            dr["DataType"] = "numeric";
            dr["DBName"] = "SO_LUONG_NHAP";
            dr["AdjustType"] = "";
            dr["InforType"] = "2";
            dr["IsExtend"] = "0";
            dr["GroupBy"] = 0;

            return dt;
        }
        /// <summary>
        /// SpellTien
        /// </summary>
        /// <param name="Number"></param>
        /// <param name="sMa"></param>
        /// <param name="sTen"></param>
        /// <returns></returns>
        public static string SpellTien(double Number, string sMa, string sTen, bool glbIsSoLeVAT = false, string glbDocNgoaiTePhanLe = "cents", string glbDocZeroVND = "linh", string glbDocSo4VND = "")
        {
            //Dinh dang doc tien theo Tieng Viet Nam
            SpellTien _SpellTien = new SpellTien();
            // The bool flag is passed to the core routine as 1 or 0. The other optional arguments
            // are passed through unchanged, including their defaults for the fraction word and the
            // word used for zero.
            return _SpellTien.SpellTienCore(Number, sMa, sTen, glbIsSoLeVAT == true ? 1 : 0, glbDocNgoaiTePhanLe, glbDocZeroVND, glbDocSo4VND);
        }


        /// <summary>
        /// Create TNCN xml
        /// </summary>
        /// <param name="KEY_DHoadonID"></param>
        /// <param name="error"></param>
        /// <param name="connection"></param>
        /// <returns></returns>
        public static string CreateTNCNXML(decimal KEY_DHoadonID, ref MsgError error, SqlConnection connection)
        {
            DataSet dsData = null;
            DateTime dtTemp;
            string return_TNCNlist = "";
            try
            {
                // Opens the connection only when it is not already open. The finally block closes
                // it in every case, so a caller that passed in an open connection gets it back
                // closed.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                #region "Lấy thông tin dữ liệu"
                //Lay thong tin DHoadonchitiet

                string sqlText1 = string.Format("SELECT top 1 * FROM DHOADON_TNCN WHERE DHOADONID = {0}"
                                      , KEY_DHoadonID);

                // TOP 1 limits the loop below to at most one pass. With no matching row the method
                // returns an empty string.
                dsData = SqlHelper.ExecuteDataset(connection, CommandType.Text, sqlText1);

                foreach (DataRow _Row in dsData.Tables[0].Rows)
                {
                    return_TNCNlist += "<inv:incomes>" + Environment.NewLine;
                    // Each text value is escaped for XML before it goes into the element. DBNull
                    // gives an empty element because its ToString is empty.
                    return_TNCNlist += "<inv:NationalityCode>" + ConvertXMLData(_Row["MA_QUOC_TICH"].ToString()) + "</inv:NationalityCode>" + Environment.NewLine;
                    return_TNCNlist += "<inv:ApplicantName>" + ConvertXMLData(_Row["NGUOI_NOP_QUOC_TICH"].ToString()) + "</inv:ApplicantName>" + Environment.NewLine;
                    return_TNCNlist += "<inv:Resident>" + ConvertXMLData(_Row["IS_CA_NHAN_CU_TRU"].ToString()) + "</inv:Resident>" + Environment.NewLine;
                    return_TNCNlist += "<inv:ApplicantID>" + ConvertXMLData(_Row["NGUOI_NOP_SO_CMT"].ToString()) + "</inv:ApplicantID>" + Environment.NewLine;
                    return_TNCNlist += "<inv:ApplicantIdPlace>" + ConvertXMLData(_Row["NGUOI_NOP_NOI_CAP"].ToString()) + "</inv:ApplicantIdPlace>" + Environment.NewLine;
                    // The date is written as dd/MM/yyyy with quoted slashes, so the culture's date
                    // separator is not used. When the stored value cannot be parsed as a date, the
                    // whole element is left out.
                    if (DateTime.TryParse(Common.CheckNullString(_Row["NGUOI_TAO_NGAY_CAP"]), out dtTemp))
                    {
                        return_TNCNlist += "<inv:ApplicantIdIssuedOn>" + dtTemp.ToString("dd'/'MM'/'yyyy") + "</inv:ApplicantIdIssuedOn>" + Environment.NewLine;
                    }

                    return_TNCNlist += "<inv:Income>" + ConvertXMLData(_Row["KHOAN_THU_NHAP"].ToString()) + "</inv:Income>" + Environment.NewLine;
                    if (DateTime.TryParse(Common.CheckNullString(_Row["NGAY_TINH_THU_NHAP"]), out dtTemp))
                    {
                        return_TNCNlist += "<inv:IncomeDate>" + dtTemp.ToString("dd'/'MM'/'yyyy") + "</inv:IncomeDate>" + Environment.NewLine;
                    }
                    return_TNCNlist += "<inv:MonthlyIncomes>" + ConvertXMLData(_Row["THU_NHAP_THANG"].ToString()) + "</inv:MonthlyIncomes>" + Environment.NewLine;
                    return_TNCNlist += "<inv:YearlyIncomes>" + ConvertXMLData(_Row["THU_NHAP_NAM"].ToString()) + "</inv:YearlyIncomes>" + Environment.NewLine;
                    // Amounts are written with en-US "G" formatting, so 1234.5 is always "1234.5"
                    // with a dot whatever the thread culture. Nulls and unparseable values are
                    // written as 0.
                    return_TNCNlist += "<inv:TotalTaxableIncomes>" + CheckNullNumber(_Row["TONG_TN_CHIU_THUE"]).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:TotalTaxableIncomes>" + Environment.NewLine;
                    return_TNCNlist += "<inv:TotalAssessableIncomes>" + CheckNullNumber(_Row["TONG_TN_TINH_THUE"]).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:TotalAssessableIncomes>" + Environment.NewLine;
                    return_TNCNlist += "<inv:TotalTaxAbatement>" + CheckNullNumber(_Row["TONG_THUE_KHAU_TRU"]).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:TotalTaxAbatement>" + Environment.NewLine;
                    return_TNCNlist += "<inv:TotalTaxableIncomes1>" + CheckNullNumber(_Row["TONG_TN_CHIU_THUE_1PT"]).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:TotalTaxableIncomes1>" + Environment.NewLine;
                    return_TNCNlist += "<inv:TotalAssessableIncomes1>" + CheckNullNumber(_Row["TONG_TN_TINH_THUE_1PT"]).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:TotalAssessableIncomes1>" + Environment.NewLine;
                    return_TNCNlist += "<inv:TotalTaxAbatement1>" + CheckNullNumber(_Row["TONG_THUE_KHAU_TRU_1PT"]).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:TotalTaxAbatement1>" + Environment.NewLine;
                    return_TNCNlist += "<inv:TotalForeignCurTaxIncomes>" + CheckNullNumber(_Row["TONG_TN_CHIU_THUE_NT"]).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:TotalForeignCurTaxIncomes>" + Environment.NewLine;
                    return_TNCNlist += "<inv:TotalForeignCurAssessableIncomes>" + CheckNullNumber(_Row["TONG_TN_TINH_THUE_NT"]).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:TotalForeignCurAssessableIncomes>" + Environment.NewLine;
                    return_TNCNlist += "<inv:TotalForeignCurTaxAbatement>" + CheckNullNumber(_Row["TONG_THUE_KHAU_TRU_NT"]).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:TotalForeignCurTaxAbatement>" + Environment.NewLine;
                    return_TNCNlist += "<inv:OthersTotalTaxIncomes>" + CheckNullNumber(_Row["TONG_TN_CHIU_THUE_KHAC"]).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:OthersTotalTaxIncomes>" + Environment.NewLine;
                    return_TNCNlist += "<inv:OthersTotalAssessableIncomes>" + CheckNullNumber(_Row["TONG_TN_TINH_THUE_KHAC"]).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:OthersTotalAssessableIncomes>" + Environment.NewLine;
                    return_TNCNlist += "<inv:OthersTotalTaxAbatement>" + CheckNullNumber(_Row["TONG_THUE_KHAU_TRU_KHAC"]).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:OthersTotalTaxAbatement>" + Environment.NewLine;
                    // The three 3PT elements appear only when their column is not null or empty,
                    // are written as absolute values, and add no line break after them. A row
                    // without these columns throws ArgumentException.
                    if (!string.IsNullOrEmpty(_Row["TONG_THUE_KHAU_TRU_3PT"].ToString()))
                    {
                        return_TNCNlist += "<inv:TotalTaxAbatement3>" + Math.Abs(CheckNullNumber(_Row["TONG_THUE_KHAU_TRU_3PT"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:TotalTaxAbatement3>";
                    }
                    if (!string.IsNullOrEmpty(_Row["TONG_TN_TINH_THUE_3PT"].ToString()))
                    {
                        return_TNCNlist += "<inv:TotalAssessableIncomes3>" + Math.Abs(CheckNullNumber(_Row["TONG_TN_TINH_THUE_3PT"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:TotalAssessableIncomes3>";
                    }
                    if (!string.IsNullOrEmpty(_Row["TONG_TN_CHIU_THUE_3PT"].ToString()))
                    {
                        return_TNCNlist += "<inv:TotalTaxableIncomes3>" + Math.Abs(CheckNullNumber(_Row["TONG_TN_CHIU_THUE_3PT"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:TotalTaxableIncomes3>";
                    }
                    // Unlike the amounts above, this value is formatted with the current culture.
                    return_TNCNlist += "<inv:IsBussiness>" + Common.CheckNullNumber(_Row["LA_KINH_DOANH"]).ToString() + "</inv:IsBussiness>" + Environment.NewLine;

                    return_TNCNlist += "</inv:incomes>";
                }
                #endregion

                return return_TNCNlist;
            }
            catch (Exception ex)
            {
                // The error object is filled in and the exception is rethrown. The caller gets
                // both the message text and the original exception.
                error = MsgLib.LoiXuatHoaDon;
                error.Description = ex.Message;
                throw;
            }
            finally
            {
                connection.Close();
            }

        }

        /// <summary>
        /// Get hinh thuc thanh toan
        /// </summary>
        /// <param name="_Row"></param>
        /// <returns></returns>
        public static string GetHinhThucThanhToan(DataRow _Row)
        {
            string rs = "";
            // The payment-method name column wins. The HINH_THUC_TT value is used only when the
            // name is empty.
            string sHINH_THUC_TT = _Row["TEN_HINHTHUCTT"].ToString();
            if (string.IsNullOrEmpty(sHINH_THUC_TT))
                sHINH_THUC_TT = _Row["HINH_THUC_TT"].ToString();
            // Each comparison is the whole text lower-cased with the current culture, without
            // trimming. "tiền mặt" gives "1" and "tm/ck" gives "3", but "Tiền mặt " with a
            // trailing space matches nothing.
            if (sHINH_THUC_TT.ToLower() == "Tiền mặt".ToLower())
                rs = "1";
            else if (sHINH_THUC_TT.ToLower() == "Chuyển khoản".ToLower())
                rs = "2";
            else if (sHINH_THUC_TT.ToLower() == "Tiền mặt/Chuyển khoản".ToLower() || sHINH_THUC_TT.ToLower() == "TM/CK".ToLower())
                rs = "3";
            else if (sHINH_THUC_TT.ToLower() == "Đối trừ công nợ".ToLower() || sHINH_THUC_TT.ToLower() == "Bù trừ công nợ".ToLower())
                rs = "4";
            else if (sHINH_THUC_TT.ToLower() == "Không thu tiền".ToLower())
                rs = "5";
            // Any text not listed above, including an empty one, returns an empty string rather
            // than a code.
            return rs;
        }
        #endregion
    }
}
