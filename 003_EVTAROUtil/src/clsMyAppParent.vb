' Holds application-wide settings and handles as public fields of one class: Integer and String
' option values, several parallel sets of ADO.NET connection, adapter, command and builder
' objects, registry and XML node names, and fixed constants. Only the constructor runs code here.
' It fills the startup folder, the application name, the config file name, ten XML node paths, two
' registry hives and three registry section names, and assigns nothing else. The fields are
' instance members, so each New clsMyAppParent gets its own copy, and code that must see the same
' settings has to hold the same instance. The Const members are implicitly Shared. Importing
' System.IO.Path lets this file call Path members such as Combine without qualifying them.
Imports System.IO.Path
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Microsoft.Win32

Partial Public Class clsMyAppParent

    ''' <summary>
    ''' A Const is implicitly Shared, so it is read as clsMyAppParent.URL_UPDATE_DANHMUC without an
    ''' instance. Its value is compiled into every assembly that uses it, so changing it means
    ''' rebuilding those callers too.
    ''' </summary>
    Public Const URL_UPDATE_DANHMUC As String = "http://www.obvedex.vn/DanhMuc_EINVOICE/DanhMucFunction.asp"
    ''' <summary>
    ''' Object fields start as Nothing and, unlike blnIS_EVTARO, have no Boolean default. A
    ''' read before assignment must handle Nothing, and the same is true of CONFIG_FILE,
    ''' CONFIG_FILE_CUSTOMIZE and glbGioiHanSoLuongHoaDonXoaBCTTSD.
    ''' </summary>
    Public IS_EVTARO As Object
    ''' <summary>
    ''' A Long starts at 0, and the constructor does not set it, so a version check made before
    ''' something loads it compares against 0.
    ''' </summary>
    Public glbDBVersion As Long
    Public glbLastUpdate As String
    Public glbAppVersion As Integer
    Public glbLastUpdateService As String
    Public TEMPLATE_VERSION As String

    ''' <summary>
    ''' Nothing in this class links this Boolean to IS_EVTARO, so assigning one leaves the other
    ''' unchanged; this one reads False until set.
    ''' </summary>
    Public blnIS_EVTARO As Boolean

    Public glbUrlWebTraCuu As String
    Public glbThongTuSuDung As ThongTu
    ' Tuy bien
    Public Const glbDoiDeTiepTuc As Integer = 7   ' So giay se cho 
    ''' <summary>
    ''' Both stop flags start False and are plain fields with no locking. Any code that sets them
    ''' and any code that polls them must share this same instance.
    ''' </summary>
    Public isStop As Boolean
    Public isStopKhaiHangLoat As Boolean
    Public glbSqlConnectionString As String
    ''' <summary>
    ''' This flag is a String, not a Boolean or Integer, so tests on it are text comparisons and an
    ''' unset value is Nothing rather than False.
    ''' </summary>
    Public glbIsUsingService As String
    Public glbUrlService As String
    ''' <summary>
    ''' Holds a certificate object reference, which is Nothing until assigned. The constructor
    ''' leaves it unset, like the separate certificate field further down.
    ''' </summary>
    Public certDefault As System.Security.Cryptography.X509Certificates.X509Certificate2
    Public KEY_TYPE_DN As String
    ''' <summary>
    ''' Integer options like these start at 0. Until something loads them, any check for a nonzero
    ''' value finds the option off.
    ''' </summary>
    Public glbIsSuDungNgoaiTeVAT As Integer
    Public glbTypeHoaDonGTGT As Integer
    Public glbIsMauTiengAnh As Integer
    Public glbIsDNDuoc As Integer
    Public glbIsNullSoLuong As Integer
    Public glbIsNullSoLuong_Show As Integer
    Public glbIsMauEngViet As Integer
    Public glbIsNgoaiTe As Integer
    Public glbIsTuNhapSTT As Integer
    Public glbIsHienCotChietKhau As Integer
    Public glbIsHoaDonGTGTNhieuTS As Integer
    Public glbIsKhongTinhVAT As Integer
    Public glbXemTruocKhiIn As Integer
    Public glbPOST As Integer
    Public glbSendSMS As Integer
    Public glbSendEmail As Integer
    Public glbXuatTruocXacThucTruoc As Integer 'Xuat truoc Xac thuc Truoc
    Public glbTimeBlockBill As Integer 'Thoi gian cho Thread phat hanh sau khi da nhan duoc chi tiet hoa don qua SendEmail
    Public glbLapTruocXuatTruoc As Integer 'Lap truoc xuat truoc
    Public glbIsTinhChatDongHang As Integer
    Public glbTuDongTimKiem As Integer
    Public glbIsSoLeVAT As Integer
    Public glbIsDebug As Integer
    Public glbThemGhiChu As Integer
    Public Key_IMPORT_MAU_SO As String
    Public Key_IMPORT_KY_HIEU As String
    Public Key_IMPORT_MA_NT As String
    ''' <summary>
    ''' A Double starts at 0.0. Dividing by it before it is set gives Infinity or NaN instead of
    ''' throwing, so a wrong result can pass unnoticed.
    ''' </summary>
    Public Key_IMPORT_TYGIA As Double
    Public glbIsHienThiChonMauHoaDon As Integer
    Public glbAutoUploadHoaDon As Integer
    Public glbLogCapNhatPhienBan As Integer
    Public glbPhamViSuDung As Integer
    Public glbTaiKhoanTichHop As String
    Public glbSoBanInMaxBanGoc As Integer
    ''' <summary>
    ''' Unlike the Integer option fields around it, this one is a Double and can hold fractional
    ''' values.
    ''' </summary>
    Public glbIsPhanTramGiamThue As Double
    Public glbGhiLogDB As Integer
    Public glbThoiGianGhiLogDB As Integer
    Public glbHienThiCanhBaoHD As Integer
    Public glbTuDongIn As Integer
    Public gblIsHienThiThongBaoKhiKySo As Integer
    Public glbSuDungDonGiaSauThue As Integer
    Public glbHienThiTabThongTinKhac As Integer
    Public glbSuDungChotCa As Integer
    Public glbTuDongGuiMail As Integer
    Public glbTuDongHienThiCapNhat As Integer
    Public glbSaveThongTinKhachHangVaoDanhMuc As Integer
    Public glbDungChungDanhMucKhachHang_HangHoa As Integer
    Public glbKySoTapTrung As Integer
    Public glbTuDongGuiSMS As Integer
    Public glbGuiEmailTuEiv As Integer
    Public glbGuiEmailTuEVTARO As Integer
    Public glbEmailEVTAROHost As String
    Public glbEmailEVTAROPort As String
    Public glbEmailEVTAROUser As String
    Public glbEmailEVTAROPass As String
    Public glbEmailEVTAROAddress As String
    Public glbKhongDocBillKhongDong As Integer
    Public isUserFileFox As Integer
    Public glbIsDocTienBangTiengAnh As Integer
    Public glbIsNhapNhieuTienTe As Integer
    Public glbIsSuDungTienKhongTruChietKhau As Integer
    Public glbUserBRILEREL As Integer
    Public glbIsReadEngWithCents As Integer
    ''' <summary>
    ''' This timeout is a Long, while glbThoiGianTimeOut, glbTimeOutWCF and glbTimeOutWCFDefaule use
    ''' their own types. Each is a separate field, and setting one does not change the others.
    ''' </summary>
    Public glbTimeOut As Long

    'FTP
    Public glbCapSoHangLoat As Integer
    ''' <summary>
    ''' The FTP server, user and password are Strings that stay Nothing until loaded. Code that
    ''' builds a connection from them must handle that case.
    ''' </summary>
    Public glbFTPServer As String
    Public glbFTPUser As String
    Public glbFTPPassword As String
    Public glbFTPLinkServices As String

    ''' <summary>
    ''' The FTP port is an Integer, but glbEmailEVTAROPort and glbHost_Port are Strings. Those
    ''' must be parsed before use and can hold text that is not a number.
    ''' </summary>
    Public glbFTPPort As Integer
    Public glbPassiveMode As Integer
    Public glbBinaryMode As Integer
    Public glbHoaDonGTGT_MauSo As String
    Public glbHoaDonBanHang_MauSo As String
    Public glbGuiEMailTructiep As Integer
    Public glbHoaDonGTGT_KyHieu As String
    Public glbHoaDonBanHang_KyHieu As String
    Public glbIsNotChuyenDoi As Integer
    Public glbXuatHoaDonQuaNgay As Integer
    Public pathFileFox As String
    Public pathFileFoxNow As String
    Public glbNgayChotSoLieu As String

    Public glbSuDungImportExcelDangLuoi As Integer

    Public glbCheckChuKySo_DonVi As Integer
    Public glbCheckChuKySo_ChiNhanh As Integer
    Public glbCheckChuKySo_User As Integer

    Public glbSoLuongHoaDonTach As Integer
    Public glbNgayHoaDonGL As Integer

    'Webservice
    Public glbWsPath As String
    Public glbWSUserName As String
    Public glbWSPassword As String
    Public glbWsPath_VanPhong As String
    Public glbWSUserName_VanPhong As String
    Public glbWSPassword_VanPhong As String
    Public glbWsSynchronize As String
    ''' <summary>
    ''' These three Doubles start at 0.0. If they are used as a time window before being loaded,
    ''' start and stop are equal.
    ''' </summary>
    Public glbWsCycleTime As Double
    Public glbWsStartTime As Double
    Public glbWsStopTime As Double

    Public glbCipher_String As String

    Public glbFileInThongTinHDDPath As String
    Public glbThuMucBackUpHoaDon As String
    Public glbNumber_Row_Report As Integer

    Public glbIsDonViChuQuan As Integer
    Public glbIsInMauChu As String

    Public glbPathFolderPOS As String
    Public glbProcessesPOS As String
    Public glbIsCheckSignDate As Integer
    Public glbIsChiNhanh As Integer

    Public isConfirmExit As Boolean

    Public glbIsDaiLyInHoaDon As Integer
    Public glbIsDungChungHang As Integer
    Public glbIsNotInGachCheo As Integer
    ''' <summary>
    ''' Held as a Long, unlike the Integer option flags around it.
    ''' </summary>
    Public glbDaiLyBanVe As Long
    Public glbMaDaiLyVeMayBay As String
    Public glbWebServiceLayThongTinVe As String
    Public glbConnectionQuery As String
    Public glbFileType As String
    Public glbCong_Ky_VNACCS As String
    Public glbSign_Client As String
    Public glbSign_Server As String
    Public glbSign_Service As String
    Public glbSign_Service_Url As String

    Public TokenIsTrust As Boolean
    Public glbIsSignDigital_PH As String
    Public glbUrlWebServiceTichHop As String
    Public glbUrlUpdateTuDong As String
    Public glbKyHieuGuiBangKe As String
    Public glbPathBackupPos As String
    Public glbTHIET_LAP_IN_TGTT As Integer
    Public glbTHIET_LAP_IN_TGNT_TRU As Integer

    Public glbTHIET_LAP_IN_TGNT_CONG As Integer
    Public glbTHIET_LAP_IN_EXCEL As Integer
    Public glbIsAutoChuyenTiepMS_KH As Integer
    Public glbIsTRINH_KY As String
    Public glbCanhBaoNhapBoPhan As Integer


    Public glbIsBrisaNo As Integer
    Public glbIsSuDungHoaDonExtension As Integer
    Public glbIsSuDungDinhKemCTTrenHD As Integer
    Public TncnDiaDiem As String
    Public glbIsNhapTenHangNhieuDong As Integer
    Public glbIsInThongTinCN As Integer
    Public glbIsInBangKeDuoiHoaDon As Integer
    Public glbSoLuongHangTren1HoaDon As Integer
    Public glbNhapHanThanhToanTuDanhMuc As Integer
    Public glbTichHopHeThongNghiepVuKH As Integer
    Public glbCapNhatLaiSoHoaDonChoKH As Integer
    Public glbPelsanorHaNoi As Integer
    Public glbIsValvirixKing As Integer
    Public glbBackupHoaDonDiKem As Integer
    Public glbIsUserXSLT As Integer
    Public glbKySoUpdateHangLoat As Integer
    Public glbIsExcelNew As Integer
    Public glbSO_HOP_DONG_IN As String
    Public glbDonViCungCap As String
    Public glbNGAY_HOP_DONG_IN As String
    Public glbChangeDataAfterPOS As String
    Public Key_EVTARO As String
    Public glbWSPathObveDex As String
    Public glbWSChuoiBaoMatObveDex As String
    Public glSaoLuuObveDex As Integer
    Public glbSoLuongTVAN As Integer
    Public glbSoLuongHDOffline As Integer
    Public glbIsBienBanXSLT As Integer

    Public glbHDTrungSo As Integer
    Public glbHDTrungSoView As Integer
    Public glbHDTrungSoSign As Integer
    Public glbHDTrungSoSendEMail As Integer
    Public glbHDTrungSoPrint As Integer

    Public glbProxyAdd As String
    Public glbProxyUserName As String
    Public glbProxyPassword As String

    ''' <summary>
    ''' These three group names are Const text with Vietnamese diacritics compiled in, so the source
    ''' file must be saved in an encoding that keeps those characters. Any comparison against them
    ''' uses this exact Unicode text.
    ''' </summary>
    Public Const glbTenNhomQuanTri As String = "Nhóm người quản trị"
    Public Const glbTenNhomSuDung As String = "Nhóm người sử dụng"
    Public Const glbTenNhomChiXem As String = "Nhóm người chỉ xem"

    ''' <summary>
    ''' The ActionCode strings are not set by the constructor and read Nothing until other code
    ''' assigns them.
    ''' </summary>
    Public ActionCode_DANG_NHAP As String
    Public ActionCode_DANG_XUAT As String

    ' Hoa Don, khoi tao, phat hanh
    Public ActionCode_SUA_HD As String
    Public ActionCode_SUA_KHOI_TAO As String
    Public ActionCode_SUA_PHAT_HANH As String
    Public ActionCode_THEM_HD As String
    Public ActionCode_THEM_KHOI_TAO As String
    Public ActionCode_THEM_PHAT_HANH As String
    Public ActionCode_XOA_HD As String
    Public ActionCode_XOA_KHOI_TAO As String
    Public ActionCode_XOA_PHAT_HANH As String

    Public ActionCode_IN_HD As String
    Public ActionCode_XULY_HD As String
    Public ActionCode_COPY_HD As String

    Public glbKey_log As String
    Public KEY_MA_CN As String ' Chi nhanh
    Public KEY_TEN_CN As String
    Public KEY_TEN_DV_CHU_QUAN As String
    Public KEY_MA_DV_CHU_QUAN As String
    Public KEY_DIA_CHI_DV_CHU_QUAN As String
    Public Key_MADN As String
    Public Key_MADN_FORM As String
    Public Key_MADN_Cha As String
    Public Key_TENDN As String
    Public Key_TEN_NGUOI_DAI_DIENDN As String
    Public Key_CHU_TAI_KHOANDN As String
    Public Key_TEN_TAI_KHOANDN As String
    Public Key_TEN_NGAN_HANGDN As String
    Public Key_DIA_CHIDN As String
    Public Key_DIEN_THOAIDN As String
    Public Key_FAXDN As String
    Public Key_MA_CO_QUAN_THUE_DN As String
    Public Key_TEN_CO_QUAN_THUE_DN As String
    Public Key_TEN_NGUOI_LIEN_HE As String
    Public Key_DIEN_THOAI_NGUOI_LIEN_HE As String
    Public Key_EMAILDN As String
    Public Key_GHI_CHU_TT_DN As String
    Public glbIsKhuyenMai As Integer
    Public glbIS_MIEN_NAM As Integer
    Public glbIS_CHO_PHEP_GOP_BILL As Integer
    Public glbIS_CHO_PHEP_GOP_XUAT_BILL_DUOI_200K As Integer
    Public Key_LaDaiLy As String
    ''' <summary>
    ''' Each rounding setting is an Integer starting at 0. Each _KHAC field further down is a
    ''' separate field with the same base name, so setting one does not set its twin.
    ''' </summary>
    Public glbLamTron As Integer
    Public glbLamTronVND As Integer
    Public isHoiDeKiemTraHS As Boolean
    Public glbLAM_TRON_LUONG As Integer
    Public glbLAM_TRON_DGIAKB As Integer
    Public glbLAM_TRON_TRIGIA_KB As Integer

    Public glbLAM_TRON_DGIA_TT As Integer
    Public glbLAM_TRON_TRIGIA_TT As Integer
    Public glbLAM_TRON_DON_GIA_VND As Integer
    Public glbLAM_TRON_DON_GIA_NT As Integer
    Public glbLAM_TRON_THANH_TIEN_VND As Integer
    Public glbLAM_TRON_THANH_TIEN_NT As Integer

    Public glbLAM_TRON_CONG_TIEN_HANG_NT As Integer
    Public glbLAM_TRON_CONG_TIEN_HANG_VND As Integer
    Public glbLAM_TRON_TIEN_CHIET_KHAU_NT As Integer
    Public glbLAM_TRON_TIEN_CHIET_KHAU_VND As Integer

    Public glbLAM_TRON_TIEN_THUE_GTGT_NT As Integer
    Public glbLAM_TRON_TIEN_THUE_GTGT_VND As Integer
    Public glbLAM_TRON_TONG_THANH_TOAN_VND As Integer
    Public glbLAM_TRON_TONG_THANH_TOAN_NT As Integer
    Public glbLAM_TRON_TIEN_THUE_NT As Integer
    Public glbLAM_TRON_TIEN_THUE_VND As Integer
    Public glbLAM_TRON_CHIET_KHAU As Integer
    Public glbLAM_TRON_LUONG_KHAC As Integer

    Public glbLAM_TRON_DGIAKB_KHAC As Integer
    Public glbLAM_TRON_TRIGIA_KB_KHAC As Integer
    Public glbLAM_TRON_DGIA_TT_KHAC As Integer

    Public glbLAM_TRON_TRIGIA_TT_KHAC As Integer
    Public glbLAM_TRON_DON_GIA_VND_KHAC As Integer
    Public glbLAM_TRON_DON_GIA_NT_KHAC As Integer

    Public glbLAM_TRON_THANH_TIEN_VND_KHAC As Integer
    Public glbLAM_TRON_THANH_TIEN_NT_KHAC As Integer
    Public glbLAM_TRON_CONG_TIEN_HANG_NT_KHAC As Integer

    Public glbLAM_TRON_CONG_TIEN_HANG_VND_KHAC As Integer
    Public glbLAM_TRON_TIEN_CHIET_KHAU_NT_KHAC As Integer
    Public glbLAM_TRON_TIEN_CHIET_KHAU_VND_KHAC As Integer
    Public glbLAM_TRON_TONG_THANH_TOAN_VND_KHAC As Integer
    Public glbLAM_TRON_TONG_THANH_TOAN_NT_KHAC As Integer

    Public glbLAM_TRON_TIEN_THUE_NT_KHAC As Integer
    Public glbLAM_TRON_TIEN_THUE_VND_KHAC As Integer

    Public glbGiuLaiHoaDonKhongChonNgay As Integer
    Public glbHienThiLoaiHangGTGT As Integer
    Public glbSuDungKhachHangMacDinh As Integer
    Public glbSuDungHangHoaMacDinh As Integer
    Public glbInHoaDonPos As String
    Public isVersion As Long
    Public glbLAM_TRON_DINHMUC As Integer
    Public glbLAM_TRON_PHANBOPHI As Integer
    Public glbLAM_TRON_KHAC As Integer

    ''' <summary>
    ''' Both are RegistryHive enum values. The constructor sets this one to CurrentUser and the next
    ''' one to LocalMachine. Writing under LocalMachine normally needs elevated rights on Windows,
    ''' while CurrentUser does not.
    ''' </summary>
    Public Reg_Key_Hive As RegistryHive
    Public Reg_Key_LocalMachine As RegistryHive
    ''' <summary>
    ''' Of these registry section names, only Reg_Key_Login, Reg_Key_UserInfo and Reg_Key_SendError
    ''' are set by the constructor. The rest read Nothing until assigned.
    ''' </summary>
    Public Reg_Key_Haiquan As String
    Public Reg_Key_Login As String
    Public Reg_Key_UserInfo As String
    Public Reg_Key_Backup As String
    Public Reg_Key_DialUp As String
    Public Reg_Key_Proxy As String
    Public Reg_Key_Auto As String
    Public Reg_Key_ECUSVAR As String
    Public Reg_Key_NhapHang As String
    Public Reg_Key_SendError As String
    Public Reg_Key_Key As String
    Public Reg_Key_License As String

    'Default webservice
    Public glbWebServiceLogin As String
    Public glbWebServicePassword As String
    Public glbWebServiceHost As String
    Public glbWebServicePort As String
    Public glbWebServiceQueryString As String
    Public glbWebServicePresetId As String
    Public glbWebServiceIsUser As Long
    Public Key_KhoangThoiGianBackup As String
    Public Key_NhacNhoBackup As String

    Public certificate As System.Security.Cryptography.X509Certificates.X509Certificate2


    ''' <summary>
    ''' A Const can be built with &amp; and vbCrLf because both parts are constant at compile time.
    ''' The result is one string with a line break between its two sentences.
    ''' </summary>
    Public Const THONG_BAO_LUONG_XANH As String = "Tờ khai thuộc diện phải nộp thuế ngay, doanh nghiệp thực hiện in thông báo thuế và" & vbCrLf & _
                                                            "thực hiện nghĩa vụ thuế để lấy thông báo chấp nhận thông quan cho tờ khai"
    Public Const THONG_BAO_LUONG_VANG As String = "Tờ khai được phân luồng Vàng, bạn phải xuất trình bộ hồ sơ tờ khai với cơ quan Hải quan, thông báo thuế sẽ nhận được sau khi doanh nghiệp xuất trình bộ hồ sơ tờ khai"
    Public Const THONG_BAO_LUONG_DO As String = "Tờ khai được phân luồng Đỏ, bạn phải xuất trình bộ hồ sơ tờ khai với cơ quan Hải quan để nhận được thông báo thuế, và làm các bước tiếp theo trong quy trình thủ tục Hải quan điện tử"

    Public glbCHU_HOA As String

    ''' <summary>
    ''' The code and the message form a pair. The message's pattern describes 10 characters, or 10
    ''' characters, a hyphen and 3 more, and the message text ends with a trailing space.
    ''' </summary>
    Public Const LOI_SAI_MST_XAC_THUC_CODE As String = "EVTARO001"
    Public Const LOI_SAI_MST_XAC_THUC_MESSAGE As String = "Mã số thuế không đúng. Mã số thuế phải có dạng: xxxxxxxxxx hoặc xxxxxxxxxx-xxx "

    ''' <summary>
    ''' These fields use the abstract System.Data.Common base types, so a connection from any
    ''' ADO.NET provider, including the imported SqlClient, can be stored in them. glbType is a
    ''' DbType enum and reads DbType.AnsiString, whose value is 0, until assigned.
    ''' </summary>
    Public glbConn As DbConnection
    Public glbIsConnnected As Boolean
    Public glbDataAdapter As DbDataAdapter
    Public glbCommand As DbCommand
    Public glbBuilder As DbCommandBuilder
    Public glbType As DbType
    Public glbConn_DBnhaBe As DbConnection
    Public glbConn_diffence As DbConnection

    ''' <summary>
    ''' Each prefixed group below (diffence_, Misa_, Asia_, glb_SQL, Orther_, the K3 fields and
    ''' CRM_) repeats the connection, connected flag, adapter, command, builder and type shape.
    ''' Groups share no objects through this code, so opening or closing one connection leaves the
    ''' others as they were.
    ''' </summary>
    Public diffence_glbConn As DbConnection
    Public diffence_glbIsConnnected As Boolean
    Public diffence_glbDataAdapter As DbDataAdapter
    Public diffence_glbCommand As DbCommand
    Public diffence_glbBuilder As DbCommandBuilder
    Public diffence_glbSqlConnectionString As String
    Public diffence_glbType As DbType

    Public Misa_glbConn As DbConnection
    Public Misa_glbIsConnnected As Boolean
    Public Misa_glbDataAdapter As DbDataAdapter
    Public Misa_glbCommand As DbCommand
    Public Misa_glbBuilder As DbCommandBuilder
    Public Misa_glbType As DbType
    Public Misa_glbSqlConnectionString As String
    Public Misa_glbDatabaseName As String
    Public Misa_glbDatabaseUser As String
    Public Misa_glbDatabasePassword As String
    Public Misa_glbDatabaseServer As String

    Public MISA_KY_HIEU As String
    Public MISA_MAU_SO As String
    Public MISA_MA_HINHTHUCTT As String
    ''' <summary>
    ''' This field is a Long, not a Boolean, so a check on it compares numbers.
    ''' </summary>
    Public MISA_IS_SU_DUNG_THONG_TIN_DN As Long

    '-----22.07.2014: IMPORT HOA DON FAST-----
    Public FAST_KY_HIEU As String
    Public FAST_MAU_SO As String
    Public FAST_MA_HINHTHUCTT As String
    Public FAST_SERVICE_URL As String
    Public FAST_TEN_DONVI As String

    Public Asia_glbConn As DbConnection
    Public Asia_glbIsConnnected As Boolean
    Public Asia_glbDataAdapter As DbDataAdapter
    Public Asia_glbCommand As DbCommand
    Public Asia_glbBuilder As DbCommandBuilder
    Public Asia_glbType As DbType
    Public Asia_glbSqlConnectionString As String
    Public Asia_glbDatabaseName As String
    Public Asia_glbDatabaseUser As String
    Public Asia_glbDatabasePassword As String
    Public Asia_glbDatabaseServer As String

    ''' <summary>
    ''' Unlike CONFIG_NODE_Orther, this node name is not set by the constructor and stays Nothing.
    ''' </summary>
    Public CONFIG_NODE_Asia As String

    '---------------------------------------
    Public glb_SQLConn As DbConnection
    Public glb_SQLIsConnnected As Boolean
    Public glb_SQLDataAdapter As DbDataAdapter
    Public glb_SQLCommand As DbCommand
    Public glb_SQLBuilder As DbCommandBuilder
    Public glb_SQLType As DbType
    Public glb_SQLSqlConnectionString As String
    Public glb_SQLDatabaseName As String
    Public glb_SQLDatabaseUser As String
    Public glb_SQLDatabasePassword As String
    Public glb_SQLDatabaseServer As String

    '----------------
    Public Orther_glbConn As DbConnection
    Public Orther_glbIsConnnected As Boolean
    Public Orther_glbDataAdapter As DbDataAdapter
    Public Orther_glbCommand As DbCommand
    Public Orther_glbBuilder As DbCommandBuilder
    Public Orther_glbType As DbType
    Public Orther_glbSqlConnectionString As String
    Public Orther_glbDatabaseName As String
    Public Orther_glbDatabaseUser As String
    Public Orther_glbDatabasePassword As String
    Public Orther_glbDatabaseServer As String
    ''' <summary>
    ''' The constructor sets this to "Root/Orther/", the same form as the other node paths.
    ''' </summary>
    Public CONFIG_NODE_Orther As String

    '------------22.7.2015-----IMPORT_HOA_DON----
    Public Orther_LOAI_HOA_DON As String
    Public Orther_KY_HIEU As String
    Public Orther_MAU_SO As String
    Public Orther_MA_HINHTHUCTT As String
    Public Orther_MA_NT As String
    Public Asia_VERSION As String
    Public Asia_KY_HIEU As String
    Public Asia_MAU_SO As String
    Public Asia_MA_HINHTHUCTT As String

    Public glbConnK3 As DbConnection
    Public glbIsConnnectedK3 As Boolean
    Public glbDataAdapterK3 As DbDataAdapter
    Public glbCommandK3 As DbCommand
    Public glbBuilderK3 As DbCommandBuilder
    Public glbTypeK3 As DbType

    Public Key_LOCAL_IS_SERVER As String

    'EInvoice
    Public glbVersion As String
    Public glbVersionType As String
    ''' <summary>
    ''' These proxy settings are all Strings, including the port and the Is flags. A port must be
    ''' parsed before numeric use, and the flags compare as text.
    ''' </summary>
    Public gsIsProxy As String
    Public gsProxyAdd As String
    Public gsProxyPort As String
    Public gsProxyUser As String
    Public gsProxyPassWord As String
    Public gsIsProxyDomain As String

    Public CRM_glbDatabaseName As String
    Public CRM_glbDatabaseUser As String
    Public CRM_glbDatabasePassword As String
    Public CRM_glbDatabaseServer As String
    Public CRM_glbSqlConnectionString As String

    Public CRM_glbConn As DbConnection
    Public CRM_glbIsConnnected As Boolean
    Public CRM_glbDataAdapter As DbDataAdapter
    Public CRM_glbCommand As DbCommand
    Public CRM_glbBuilder As DbCommandBuilder
    Public CRM_glbType As DbType

    ' Thiet lap ket noi voi co so du lieu
    ' Cac bien thong tin

    Public glbUser As String
    Public glbUserID As String
    Public glbUserFullName As String
    Public glbPassword As String
    Public glbDatabaseName As String
    Public glbDatabaseUser As String
    Public glbDatabasePassword As String
    Public glbDatabaseServer As String
    Public glbSessionID As String
    Public gsUserLeve As String
    Public glbIsMauEngFull As Integer
    Public glbIsUserOSK As Integer

    Public glbHienThiComboboxBenMuaTenDV As Integer

    ''' <summary>
    ''' Starts at 0 until assigned, so a year read before loading is 0 and not a real year.
    ''' </summary>
    Public glbNamLamViec As Integer

    Public glbisCheckTon As Boolean
    Public glbIsUpdateField As Integer
    Public glbIsDBNullSoLuong As Integer
    Public glbTypeHoaDonBanHang As Integer

    Public glbIsMauInA5 As Integer
    Public glbIsHinhThucInPost As Integer
    Public glbSuDungThanhTienSauVAT As Integer
    Public glbIsInThongTinHD_CC As Integer
    Public glbSoHopDong_CC As String
    Public glbNgayKy_HD_CC As String
    Public glbShowListAfterPOS As Integer
    Public glbIsPhanQuyenSuDungHoaDon As Integer
    Public glbPheDuyetTruocKySo As Integer
    Public glbSuDungPhanQuyenRieng As Integer
    ''' <summary>
    ''' The decimal separator is kept as a String, so it can hold any text, including an empty
    ''' string or more than one character.
    ''' </summary>
    Public glbPhanNganCachThapPhan As String
    Public glbHinhThucThanhToanMacDinh As String
    Public glbIsChiNhanhSuDungMauServer As Integer

    Public glbUserK3 As String
    Public glbPasswordK3 As String
    Public glbDatabaseNameK3 As String
    Public glbDatabaseUserK3 As String
    Public glbDatabasePasswordK3 As String
    Public glbDatabaseServerK3 As String
    Public glbSessionIDK3 As String

    Public isAccess As Boolean


    '24.08.2015----------------------------
    Public glbDatabaseFile As String
    Public glbDatabaseUserAccess As String
    Public glbDatabasePasswordAccess As String

    Public glbQueueOrTT As String
    ' Duong lay IP may client
    Public glbIPServer As String
    Public glbIPServer_Webservice As String
    Public gsIsProxyDefault As String

    Public glbTuDongLayIP As String

    Public glbEmailAuto As String
    Public glbIsEmailAuto As String
    Public glbIsMobileAuto As String
    Public glbMobileAuto As String
    Public glbTimeIntervalAuto As String
    Public strSQL As String


    Public glbIsFontUnicodeTCVN3_FormTitle As Boolean
    Public glbIsFontUnicodeTCVN3_ToolTip As Boolean
    Public glbIsFontUnicode_FormTitle As Boolean
    Public glbIsFontUnicode_ToolTip As Boolean

    Public glbKiemTraKySoTruocXuatHD As Integer

    Public glbIsHTML As String
    Public glbGuiQuaOutLook As Integer
    Public glbGuiBanTheHien As Integer
    Public glbXuatHoaDonTuDong As String
    Public glbDongHoaDonSauKhiXuatSo As Integer
    Public glbXuatHangLoatPos As Integer
    Public glbCanhBaoHoaDonTon As Integer
    Public glbTuDongXuatHoaDonKhiNotify As Integer
    Public glbSuDungChucNangXemNhanhHoaDon As Integer
    Public glbSuDungChucNangGuiLaiHoaDon As Integer
    Public glbSuDungChucNangTuDongGuiBienBan As Integer
    Public glbMaHoaMkEmail As Integer
    Public glbLayDuLieuHeThongNghiepVu As Integer
    Public glbXuatHoaDonCoBangKe As Integer
    Public glbXuatHoaDonTruocNgayHienTai As Integer
    Public glbXuatHoaDonTuGiaodichCanLap As Integer
    Public glbIsKhongKiemTraMSTBenMua As Integer
    Public glbTuDongExportXML As Long
    Public glbKySoSauKhiXuatHoaDon As String
    Public glbInChuyenDoiKhiXuatHoaDon As Long
    Public glbUpdateCheckedMST As Long
    Public glbShowNotify As Long
    Public glbStatusUserUnique As Long
    Public glbDocSo4VND As String
    ''' <summary>
    ''' The constructor fills this from Application.StartupPath, the folder of the running
    ''' executable, at the moment the instance is created.
    ''' </summary>
    Public AppStartupPath As String
    Public DLLPath As String

    Public glbComputerName As String
    Public glbDateStartUse As String

    Public APP_NAME_CURR As String
    Public APP_NAME_OLD As String
    Public APP_NAME As String

    Public APP_NAME_KNET As String
    Public APP_NAME_K4NET As String
    Public FILE_NAME_AUTO_UPDATE_DEPLOY As String
    Public FILE_NAME_AUTO_UPDATE_LISTENER As String
    Public APP_NAME_K5NET As String
    Public APP_NAME_X5NET As String
    Public APP_NAME_G5NET As String
    Public APP_NAME_GCT5NET As String
    Public EXEName As String

    ''' <summary>
    ''' A Const, so the pattern text cannot be changed at run time.
    ''' </summary>
    Public Const MsgDateFormat As String = "YYYY-MM-DD HH:MM:SS"
    Public ProductKey As String

    Public glbIS_KHONG_GOP_CHI_TIET_BILL As Integer

    Public isShowHSList As String
    ''' <summary>
    ''' After New runs, CONFIG_FILE holds the String "config.xml" inside an Object, while
    ''' CONFIG_FILE_CUSTOMIZE is still Nothing.
    ''' </summary>
    Public CONFIG_FILE As Object
    Public CONFIG_FILE_CUSTOMIZE As Object

    ''' <summary>
    ''' Every node path the constructor sets starts with "Root/" and ends with "/". Appending a leaf
    ''' name gives a full path, for example "Root/Login/" &amp; "User" gives "Root/Login/User".
    ''' Login_AlteZa, VNACCS, Proxy, Auto, NhapHang, PARSEXML, BPXL, CONG_KY, MISA and FAST stay
    ''' Nothing until assigned.
    ''' </summary>
    Public CONFIG_NODE_Haiquan As String
    Public CONFIG_NODE_Login As String
    Public CONFIG_NODE_Login_CRM As String
    Public CONFIG_NODE_Login_AlteZa As String
    Public CONFIG_NODE_UserInfo As String
    Public CONFIG_NODE_Backup As String
    Public CONFIG_NODE_DialUp As String
    Public CONFIG_NODE_VNACCS As String
    Public CONFIG_NODE_Proxy As String
    Public CONFIG_NODE_Auto As String
    Public CONFIG_NODE_ECUSVAR As String
    Public CONFIG_NODE_NhapHang As String
    Public CONFIG_NODE_Key As String
    Public CONFIG_NODE_PARSEXML As String
    Public CONFIG_NODE_BPXL As String
    Public CONFIG_NODE_CONG_KY As String
    Public CONFIG_NODE_MISA As String
    Public CONFIG_NODE_FAST As String
    Public CONFIG_NODE_EINVOICE As String

    Public Key_MaHoa As String

    Public glbHelp_Full_Path As String
    Public glbHelp_Full_Path_Word As String
    Public glbTemplateXML_Path As String


    ''' <summary>
    ''' This is a Visual Basic Collection, whose indexes start at 1, not 0. It is Nothing until some
    ''' code creates it, because the constructor does not.
    ''' </summary>
    Public ArrForm As Collection


    '------------ Cac gia tri khac ----------------
    Public ATTACH_FILE_FILTER_PIC As String

    Public ATTACH_FILE_FILTER As String
    Public ATTACH_FILE_FILTER_EXCEL As String

    Public ATTACH_FILE_XML_FILTER As String
    Public ATTACH_FILE_REPORT_TEMPLATE As String
    Public ATTACH_FILE_ZIP_FILTER As String
    Public ATTACH_FILE_FILTER_ACCESS As String
    Public IsError_IPAddress As Boolean

    ' Can check Size trucoc khi Send Email 
    Public MaxTotalSize As Double
    Public IsToKhai_OK As Boolean
    Public glbKieuPhanBo As Integer

    Public ROW_HEIGHT_GRID As Integer
    Public ROW_HEIGHT_GRID3 As Integer
    Public FONT_FILE_BARCODE As String
    Public FONT_NAME_BARCODE As String

    Public glbIsConfirmSignDigital As Boolean

    Public glbIsUserPosMain As Integer
    Public glbIsSignDigital As String
    Public glbIsSignDigitalMsg As String
    Public Key_sign_OEM As String

    Public glbCertFileData As String

    Public glbDigital_Sign As String
    Public isENVOICEPOS As Boolean
    Public glbShowHuongDanToolTip As String
    Public glbDuongDanFilePOS As String
    Public glbDO_DAI_TEN_HANG As Long
    Public glbThoiGianKySo As Integer

    Public glbSoHoaDonKy As Integer
    Public glbThoiGianTimeOut As Integer
    Public glbTuDongBackUpXuatHoaDon As Long

    Public isMaximize As Boolean
    Public glbCHIEUDAI_MANHANHOADON As Integer
    Public glbGioiHanSoLuongHoaDonXoaBCTTSD As Object

    Public MaBaoMat As String
    Public Key_MA_HOA_GUI_TRINH_KY As String
    Public Key_FileCert_DN As String
    Public glbValidAscciText As Integer
    Public glbLoginMK_Dodai As Integer
    Public glbLoginMK_CountNext As Integer
    Public glbLoginMK_KytuDacbiet As Boolean
    Public glbLoginTK_Upper As Boolean
    Public glbLoginMK_DayChange As Integer
    Public glbLoginMK_LengPass As Integer
    Public glbChenhLechChotCa As Integer
    Public glbSend_TypeData As Long
    ''' <summary>
    ''' These row limits are fields, not Consts, so they can be changed at run time. They start at 0
    ''' until assigned.
    ''' </summary>
    Public MAX_ROW_HANG_TOKHAI As Long
    Public MAX_ROW_HANG_HOADON As Long
    Public MAX_ROW_HANG_MFR As Long
    Public MAX_ROW_HANG_ACH As Long
    Public MAX_ROW_HANG_RMR As Long
    Public gsIsNhapDMNPL_VN As Integer
    Public gsIsNhapDMNPL As Integer
    Public glbLamTronDinhMuc As Integer
    Public glLamTronDGTT As Integer
    Public gsHSQuyDoiM2 As Integer
    Public gbKey_TrangThai As String
    Public glbThoiHanThanhKhoan As Integer
    Public glbHDGC_ID As Long
    Public glbHDGC_TrangThai As Integer
    Public glbHDGC_SO_HD As String
    Public glbHDGC_SO_HD_HQ As String
    ''' <summary>
    ''' Date fields start at Date.MinValue, not Nothing, so an unset contract date looks like a real
    ''' Date value.
    ''' </summary>
    Public glbHDGC_NGAY_HD As Date
    Public glbHDGC_NGAY_HHHD As Date
    Public IsApDungGCV4 As Boolean
    Public glbHost_Mail As String
    Public glbServerMailName As String
    Public glbServerMailPass As String
    Public glbHost_Port As String
    Public glbDATABASE_PARTION As String
    Public MESSAGE_HOA_DON_DA_XUAT As String

    ''' <summary>
    ''' The four cursor codes are the distinct values 1 to 4. Code that branches on them depends on
    ''' these numbers staying unique.
    ''' </summary>
    Public Const Cursor_Read As Integer = 1
    Public Const Cursor_Insert As Integer = 2
    Public Const Cursor_Update As Integer = 3
    Public Const Cursor_Delete As Integer = 4

    Public Const Blue As Long = &H800000 'Xanh da tr?i
    Public Const White As Long = &HFFFFFF ' Tr?ng
    Public Const Black As Long = &H0 ' Den
    ''' <summary>
    ''' The literal &amp;H8000000F has no type character and does not fit a positive Integer, so it
    ''' is read as the Integer -2147483633. That value is then widened to Long, so Gray holds a
    ''' negative number, while the other colour constants here are positive.
    ''' </summary>
    Public Const Gray As Long = &H8000000F
    Public Const Yellow As Long = &HC0FFFF
    Public Const Blue_Yellow As Long = &HFFFF00
    Public Const Red As Long = &HC0

    ''' <summary>
    ''' Both paper sizes are Integer Consts, fixed at compile time for every instance.
    ''' </summary>
    Public Const PaperWidth As Integer = 12240 '- Trang in giay ngang khi in hoa don Gtri
    Public Const PaperHeight As Integer = 15840 '-Trang in giau doc khi in hoa don Gtri 33 * 720

    '-- diadiem_bill.fpt , in tu do
    Public glbTimeOutWCF As Long    '-- Time out su dung trong In Cac bao cao tu EVTAROService
    Public glbTimeOutWCFDefaule As Long    '-- Time out su dung trong In Cac bao cao tu EVTAROService
    'Xử lý DocSo ngoại tệ
    Public glbDocNgoaiTePhanLe As String
    Public glbDocNgoaiTePhanLeNT As String
    Public glbDocNgoaiTePhanChanNT As String
    Public glbDocPhanChanVND As String
    Public glbDocZeroVND As String
    'Xử lý cho phép lọc ra các sản phẩm tồn kho =0
    Public glbisUserZeroForThang As Long
    Public glbCHUOI_BAO_MAT As String
    Public glbMaxInvoiceTransaction As Long
    Public glbPRE_SYSTEMCODE As String
    Public EVTARO_SYSTEMCODE As String
    ''' <summary>
    ''' The four print-form codes are distinct one-letter strings. A stored code matches only the
    ''' exact letter.
    ''' </summary>
    Public Const HINH_THUC_IN_TU_IN As String = "T"
    Public Const HINH_THUC_IN_DAT_IN As String = "P"
    Public Const HINH_THUC_IN_DIEN_TU As String = "E"
    Public Const HINH_THUC_IN_XAC_THUC As String = "F"

    Public glbIsTuNhapSTTExcel As Integer
    ''' <summary>
    ''' This is the only Private field in the class, so only code inside clsMyAppParent can read or
    ''' replace this request object.
    ''' </summary>
    Private request As System.Net.WebRequest

    ''' <summary>
    ''' Names of the config file, its nodes (as CreateEinvoiceConfigFile writes them) and the
    ''' registry sections that the readers and writers take.
    ''' </summary>
    Public Sub New()
        ' Reading the startup folder here, before anything else, means later code can build paths
        ' from AppStartupPath instead of relying on the process's current directory.
        AppStartupPath = Application.StartupPath
        APP_NAME = "EINVOICE"
        ' Only a bare file name is stored. Opened as-is, it resolves against the current working
        ' directory. Path.Combine(AppStartupPath, CONFIG_FILE) ties it to the program folder
        ' instead, for example a startup folder of C:\App gives C:\App\config.xml.
        CONFIG_FILE = "config.xml"
        CONFIG_NODE_Backup = "Root/BackUp/"
        CONFIG_NODE_Login = "Root/Login/"
        CONFIG_NODE_Login_CRM = "Root/Login_CRM/"
        CONFIG_NODE_UserInfo = "Root/UserInfo/"
        CONFIG_NODE_Key = "Root/Key/"
        CONFIG_NODE_DialUp = "Root/DialUp/"
        CONFIG_NODE_ECUSVAR = "Root/ECUSVAR/"
        CONFIG_NODE_EINVOICE = "Root/EINVOICE/"
        CONFIG_NODE_Haiquan = "Root/HaiQuan/"
        CONFIG_NODE_Orther = "Root/Orther/"
        ' The registry readers take the hive from these fields, so per-user settings go to
        ' CurrentUser and machine-wide settings go to LocalMachine.
        Reg_Key_Hive = RegistryHive.CurrentUser
        Reg_Key_LocalMachine = RegistryHive.LocalMachine
        ' Only these three section names are set. Reg_Key_Haiquan, Reg_Key_Backup and the other
        ' Reg_Key_ fields stay Nothing after construction.
        Reg_Key_Login = "Login"
        Reg_Key_UserInfo = "UserInfo"
        Reg_Key_SendError = "SendError"
    End Sub
End Class
