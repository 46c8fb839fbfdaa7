Imports System.Data.SqlTypes
Imports System.Decimal
Imports System.Math

Partial Public Class clsMyAppParent

#Region "Load Dữ Liệu"

    ''' <summary>
    ''' Fills the shared settings from three sources: company parameters, the user's registry keys
    ''' and the local config file. Later assignments can replace earlier ones, so keep the existing
    ''' order when adding lines. Calling it again reloads every value and clears certDefault.
    ''' </summary>
    Public Sub LoadMyAppConfig()

        ' Each CheckNumber read turns a missing, DBNull or non-numeric parameter into 0, so an
        ' unset flag reads as 0. For example, "1" gives 1, while "" and "abc" both give 0.
        glbGuiQuaOutLook = CheckNumber(GetSYSPARA_String_ByDN("SU_DUNG_OUTLOOK"))
        ' Unlike its neighbours, this value comes from GetSetHLU under APP_NAME and
        ' Reg_Key_UserInfo rather than from a company parameter. CheckNullNumber still maps empty
        ' or non-numeric text to 0.
        glbGuiBanTheHien = CheckNullNumber(GetSetHLU(APP_NAME, Reg_Key_UserInfo, "GUI_BAN_THE_HIEN", ""))

        ' CheckNullString turns Nothing or DBNull into an empty string, and the test below then
        ' replaces it.
        Key_LOCAL_IS_SERVER = CheckNullString(GetSetHLU(APP_NAME, Reg_Key_UserInfo, "Key_LOCAL_IS_SERVER", ""))
        ' An empty registry value is stored as "0", so this key is never left empty after loading.
        If Key_LOCAL_IS_SERVER = "" Then
            Key_LOCAL_IS_SERVER = "0"
        End If

        ' CheckNumber and CheckNullNumber both give 0 for Nothing, DBNull and non-numeric text.
        ' Swapping one for the other in this method does not change what an unset parameter
        ' becomes.
        glbNhapHanThanhToanTuDanhMuc = CheckNumber(GetSYSPARA_String_ByDN("NHAP_HAN_THANH_TOAN_TU_DANH_MUC"))
        glbSuDungKhachHangMacDinh = CheckNumber(GetSYSPARA_String_ByDN("SU_DUNG_KHACH_HANG_MAC_DINH"))
        glbSuDungHangHoaMacDinh = CheckNumber(GetSYSPARA_String_ByDN("SU_DUNG_HANG_HOA_MAC_DINH"))

        glbIsDonViChuQuan = CheckNumber(GetSYSPARA_String_ByDN("ISDONVICHUQUAN"))
        ' The value read from ISNGOAITE here may be forced to 1 later by the company-type check
        ' near the end of the method.
        glbIsNgoaiTe = CheckNumber(GetSYSPARA_String_ByDN("ISNGOAITE"))

        ' ISDUOC is read here and can likewise be forced to 1 later when KEY_TYPE_DN is "DUOC".
        glbIsDNDuoc = CheckNumber(GetSYSPARA_String_ByDN("ISDUOC"))

        glbIsNullSoLuong = CheckNumber(GetSYSPARA_String_ByDN("ISNULLSOLUONG"))
        glbIsNullSoLuong_Show = CheckNumber(GetSYSPARA_String_ByDN("ISNULLSOLUONG_SHOW"))


        ' The flag is filled from the ISXANGDAU parameter, whose key differs from the variable
        ' name, so trace it by that key.
        glbIsKhongTinhVAT = CheckNumber(GetSYSPARA_String_ByDN("ISXANGDAU"))

        glbIsSuDungNgoaiTeVAT = CheckNumber(GetSYSPARA_String_ByDN("ISSUDUNGNGOAITEVAT"))

        ' The value read here does not last past this call, because glbIsSoLeVAT is set to 0
        ' further down.
        glbIsSoLeVAT = CheckNumber(GetSYSPARA_String_ByDN("ISSOLEVAT"))
        glbIsMauTiengAnh = CheckNumber(GetSYSPARA_String_ByDN("ISMAUTIENGANH"))
        glbLogCapNhatPhienBan = CheckNumber(GetSYSPARA_String_ByDN("LOG_CAP_NHAT_PHIEN_BAN"))

        glbKiemTraKySoTruocXuatHD = CheckNumber(GetSYSPARA_String_ByDN("KIEM_TRA_KY_SO_TRUOC_XUAT_HOA_DON"))
        glbIsTinhChatDongHang = CheckNumber(GetSYSPARA_String_ByDN("ISTINHCHATDONGHANG"))
        glbIsMauInA5 = CheckNumber(GetSYSPARA_String_ByDN("ISMAUINA5"))
        glbIsHienCotChietKhau = CheckNumber(GetSYSPARA_String_ByDN("ISHIENCOTCHIETKHAU"))
        glbIsDungChungHang = CheckNumber(GetSYSPARA_String_ByDN("IS_DUNG_CHUNG_HANG"))
        ' Text settings use CheckNullString, so a missing EIV_VERSION_TYPE gives an empty string
        ' rather than Nothing.
        glbVersionType = CheckNullString(GetSYSPARA_String_ByDN("EIV_VERSION_TYPE"))
        gblIsHienThiThongBaoKhiKySo = CheckNumber(GetSYSPARA_String_ByDN("IS_HIEN_THI_THONG_BAO_KY_SO"))
        ' No default is applied to this length. An empty or non-numeric parameter stays 0, unlike
        ' the item count and timeout further down.
        glbDO_DAI_TEN_HANG = CheckNumber(GetSYSPARA_String_ByDN("DO_DAI_TEN_HANG"))
        glbPathBackupPos = CheckNullString(GetSYSPARA_String_ByDN("PATH_BACKUP_POS"))

        glbFileInThongTinHDDPath = CheckNullString(GetSYSPARA_String_ByDN("InThongTinHDDienTuPath"))

        glbHinhThucThanhToanMacDinh = CheckNullString(GetSYSPARA_String_ByDN("HINH_THUC_THANH_TOAN_MAC_DINH"))

        glbTuDongBackUpXuatHoaDon = CheckNumber(GetSYSPARA_String_ByDN("TU_DONG_BACKUP_XUAT_HOA_DON"))
        glbXuatHoaDonTruocNgayHienTai = CheckNumber(GetSYSPARA_String_ByDN("XUAT_HOA_DON_TRUOC_NGAY_HIEN_TAI"))

        glbIsValvirixKing = CheckNumber(GetSYSPARA_String_ByDN("IS_VALVIRIX_KING"))
        glbThuMucBackUpHoaDon = CheckNullString(GetSYSPARA_String_ByDN("THU_MUC_BACKUP_HOA_DON"))
        glbGiuLaiHoaDonKhongChonNgay = CheckNumber(GetSYSPARA_String_ByDN("GiuLaiHoaDonKhongChonNgay"))
        glbIS_MIEN_NAM = CheckNumber(GetSYSPARA_String_ByDN("IS_MIEN_NAM"))
        glbIS_CHO_PHEP_GOP_BILL = CheckNumber(GetSYSPARA_String_ByDN("CHO_PHEP_GOP_BILL"))
        glbIS_CHO_PHEP_GOP_XUAT_BILL_DUOI_200K = CheckNumber(GetSYSPARA_String_ByDN("CHO_PHEP_GOP_XUAT_BILL_DUOI_200K"))

        glbSuDungThanhTienSauVAT = CheckNumber(GetSYSPARA_String_ByDN("SU_DUNG_THANH_TIEN_SAU_THUE"))

        ' CheckNullNumber follows the current culture's decimal separator, so text such as "1,5"
        ' may convert differently on another machine.
        glbSuDungChotCa = CheckNullNumber(GetSYSPARA_String_ByDN("SU_DUNG_CHOT_CA"))
        glbPathFolderPOS = CheckNullString(GetSYSPARA_String_ByDN("PATH_FOLDER_POS"))
        glbIsTuNhapSTT = CheckNumber(GetSYSPARA_String_ByDN("IS_TU_NHAP_STT"))
        glbIsNotInGachCheo = CheckNumber(GetSYSPARA_String_ByDN("IS_NOT_GACH_CHEO"))
        glbIsInMauChu = CheckNumber(GetSYSPARA_String_ByDN("IS_IN_MAU_CHU"))
        glbIsHTML = CheckNumber(GetSYSPARA_String_ByDN("ISHTML"))
        glbIsAutoChuyenTiepMS_KH = CheckNumber(GetSYSPARA_String_ByDN("IS_Auto_Chuyen_MS_KH"))
        glbIsHinhThucInPost = CheckNumber(GetSYSPARA_String_ByDN("IS_HINH_THUC_IN_POS"))

        glbXuatTruocXacThucTruoc = CheckNumber(GetSYSPARA_String_ByDN("XUAT_TRUOC_XAC_THUC_TRUOC"))
        glbShowListAfterPOS = CheckNumber(GetSYSPARA_String_ByDN("SHOW_LIST_BILL_AFTER_POS"))
        glbIsUserPosMain = CheckNumber(GetSYSPARA_String_ByDN("IS_POS_MAIN"))

        ' This process list is kept as text; a missing parameter gives an empty string.
        glbProcessesPOS = CheckNullString(GetSYSPARA_String_ByDN("PROCESSES_POS"))

        glbIsUserOSK = CheckNullNumber(GetSYSPARA_String_ByDN("USE_OSK_POS"))

        glbTuDongGuiMail = CheckNullNumber(GetSYSPARA_String_ByDN("TU_DONG_GUI_MAIL"))
        glbTuDongGuiSMS = CheckNullNumber(GetSYSPARA_String_ByDN("TU_DONG_GUI_SMS"))

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '' Nhóm Ben mua.
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        glbGuiEmailTuEiv = CheckNullNumber(GetSYSPARA_String_ByDN("GUI_EMAIL_TU_EIV"))
        glbHienThiComboboxBenMuaTenDV = CheckNullNumber(GetSYSPARA_String_ByDN("HienThiComboboxBenMuaTenDV"))

        glbIsChiNhanhSuDungMauServer = CheckNullNumber(GetSYSPARA_String_ByDN("CHI_NHANH_SU_DUNG_MAU_SERVER"))

        glbIsNotChuyenDoi = CheckNullNumber(GetSYSPARA_String_ByDN("IS_NOT_CHUYEN_DOI"))

        glbBackupHoaDonDiKem = CheckNullNumber(GetSYSPARA_String_ByDN("SAO_LUU_HOA_DON_DIEN_TU"))

        glbSuDungDonGiaSauThue = CheckNullNumber(GetSYSPARA_String_ByDN("IS_SU_DUNG_DON_GIA_SAU_THUE"))

        glbHienThiTabThongTinKhac = CheckNullNumber(GetSYSPARA_String_ByDN("HIEN_THI_TAB_THONG_TIN_KHAC"))

        glbTuDongHienThiCapNhat = CheckNullNumber(GetSYSPARA_String_ByDN("IS_TU_DONG_HIEN_THI_CAP_NHAT"))


        glbIsSuDungHoaDonExtension = CheckNullNumber(GetSYSPARA_String_ByDN("SU_DUNG_HOA_DON_EXT"))
        glbIsNhapTenHangNhieuDong = CheckNullNumber(GetSYSPARA_String_ByDN("NHAP_TEN_HANG_NHIEU_DONG"))
        glbIsUserXSLT = CheckNullNumber(GetSYSPARA_String_ByDN("IsUserXSLT"))

        glbKhongDocBillKhongDong = CheckNullNumber(GetSYSPARA_String_ByDN("KhongDocBill0Dong"))

        glbSuDungImportExcelDangLuoi = CheckNullNumber(GetSYSPARA_String_ByDN("IMPORT_EXCEL_DANG_LUOI"))
        glbIsSuDungDinhKemCTTrenHD = CheckNullNumber(GetSYSPARA_String_ByDN("SU_DUNG_DINH_KEM_CT_HD"))

        ' SO_LUONG_HOA_DON_TACH has no fallback, so an unset value stays 0.
        glbSoLuongHoaDonTach = CheckNullNumber(GetSYSPARA_String_ByDN("SO_LUONG_HOA_DON_TACH"))

        glbIsDocTienBangTiengAnh = CheckNullNumber(GetSYSPARA_String_ByDN("ISDOCTIENBANGTIENGANH"))
        glbCapNhatLaiSoHoaDonChoKH = CheckNullNumber(GetSYSPARA_String_ByDN("CapNhatLaiSoHoaDonChoKH"))
        glbTichHopHeThongNghiepVuKH = CheckNullNumber(GetSYSPARA_String_ByDN("TichHopHeThongNghiepVuKH"))
        glbIsNhapNhieuTienTe = CheckNullNumber(GetSYSPARA_String_ByDN("IsNhapNhieuTienTe"))
        glbIsSuDungTienKhongTruChietKhau = CheckNullNumber(GetSYSPARA_String_ByDN("IsSuDungTienKhongTruChietKhau"))
        glbIsInThongTinCN = CheckNullNumber(GetSYSPARA_String_ByDN("SU_DUNG_IN_THONG_TIN_CN"))
        ' Nothing and DBNull become "" first, so the comparison below catches missing and empty
        ' values alike.
        glbPhanNganCachThapPhan = CheckNullString(GetSYSPARA_String_ByDN("PHAN_NGAN_CACH_THAP_PHAN"))
        ' An empty separator falls back to a comma, so formatting code never gets an empty
        ' separator string.
        If (glbPhanNganCachThapPhan = "") Then
            glbPhanNganCachThapPhan = ","
        End If

        ' The key equals the variable's own name. An unset value stays 0, with no fallback, unlike
        ' glbThoiGianTimeOut.
        glbThoiGianKySo = CheckNullNumber(GetSYSPARA_String_ByDN("glbThoiGianKySo"))
        glbUserBRILEREL = CheckNullNumber(GetSYSPARA_String_ByDN("UserBRILEREL"))

        glbIsReadEngWithCents = CheckNullNumber(GetSYSPARA_String_ByDN("IS_READ_ENG_WITH_CENTS"))

        ' A missing key gives 0 here, which is replaced with 60 a few lines later, so the read
        ' must stay above that check.
        glbThoiGianTimeOut = CheckNullNumber(GetSYSPARA_String_ByDN("glbThoiGianTimeOut"))

        glbIsInBangKeDuoiHoaDon = CheckNullNumber(GetSYSPARA_String_ByDN("IN_BANG_KE_DUOI_HOA_DON"))
        ' The read must come before the zero check below. Placing the check first would let the
        ' raw 0 through.
        glbSoLuongHangTren1HoaDon = CheckNullNumber(GetSYSPARA_String_ByDN("SO_LUONG_HANG_TREN_HOA_DON"))
        glbPelsanorHaNoi = CheckNullNumber(GetSYSPARA_String_ByDN("PopEyesHN"))

        ' A stored 0 counts as unset, so this setting can never end up 0. Both a missing value and
        ' "0" give 3 items per invoice.
        If glbSoLuongHangTren1HoaDon = 0 Then
            glbSoLuongHangTren1HoaDon = 3
        End If

        ' As above, 0 means unset. A missing or "0" timeout becomes 60, while "30" stays 30.
        If glbThoiGianTimeOut = 0 Then
            glbThoiGianTimeOut = 60
        End If

        glbCanhBaoNhapBoPhan = CheckNullNumber(GetSYSPARA_String_ByDN("CANH_BAO_BO_PHAN"))
        glbSoHoaDonKy = CheckNullNumber(GetSYSPARA_String_ByDN("glbSoHoaDonKy"))

        glbKyHieuGuiBangKe = CheckNumber(GetSYSPARA_String_ByDN("KY_HIEU_GUI_BANG_KE"))
        glbXuatHoaDonQuaNgay = CheckNumber(GetSYSPARA_String_ByDN("XUAT_HOA_DON_QUA_NGAY"))
        glbThemGhiChu = CheckNumber(GetSYSPARA_String_ByDN("IS_THEM_GHI_CHU"))
        glbTuDongExportXML = CheckNumber(GetSYSPARA_String_ByDN("IS_TU_DONG_EXPORT_XML"))
        glbAutoUploadHoaDon = CheckNumber(GetSYSPARA_String_ByDN("AUTO_UPLOAD_HOADON"))
        glbTypeHoaDonGTGT = CheckNumber(GetSYSPARA_String_ByDN("TYPEHOADONGTGT"))
        glbInChuyenDoiKhiXuatHoaDon = CheckNumber(GetSYSPARA_String_ByDN("IN_HOA_DON_CHUYEN_DOI"))
        glbKySoSauKhiXuatHoaDon = CheckNumber(GetSYSPARA_String_ByDN("KY_SO_SAU_KHI_XUAT_HOA_DON"))
        glbUpdateCheckedMST = CheckNumber(GetSYSPARA_String_ByDN("UPDATE_CHECK_MST"))

        glbDaiLyBanVe = CheckNumber(GetSYSPARA_String_ByDN("IS_DAI_LY_VE_MAY_BAY"))
        glbMaDaiLyVeMayBay = CheckNullString(GetSYSPARA_String_ByDN("MA_DAI_LY_VE_MAY_BAY"))
        glbWebServiceLayThongTinVe = CheckNullString(GetSYSPARA_String_ByDN("SERVICE_LAY_VE"))

        ' The GHI_LOG_DB flag and THOI_GIAN_GHI_LOG_DB both go through CheckNumber, so each
        ' missing value gives 0.
        glbGhiLogDB = CheckNumber(GetSYSPARA_String_ByDN("GHI_LOG_DB"))
        glbNgayChotSoLieu = CheckNullString(GetSYSPARA_String_ByDN("NGAY_CHOT_SO_LIEU"))
        glbThoiGianGhiLogDB = CheckNumber(GetSYSPARA_String_ByDN("THOI_GIAN_GHI_LOG_DB"))


        ' URL settings are kept as text, and a missing parameter leaves an empty string, not
        ' Nothing.
        glbUrlWebServiceTichHop = CheckNullString(GetSYSPARA_String_ByDN("URL_SERVICE_TICH_HOP"))
        glbUrlWebTraCuu = CheckNullString(GetSYSPARA_String_ByDN("URL_WEB_TRA_CUU"))
        glbUrlUpdateTuDong = CheckNullString(GetSYSPARA_String_ByDN("URL_UPDATE_TU_DONG"))

        ' Read with CheckNullNumberInt, unlike the CheckNumber and CheckNullNumber reads around
        ' it. Keep the same helper if this flag's type is changed.
        glbIsKhongKiemTraMSTBenMua = CheckNullNumberInt(GetSYSPARA_String_ByDN("KHONG_KIEM_TRA_MST_BEN_MUA"))

        glbFileType = CheckNullString(GetSYSPARA_String_ByDN("FILE_TYPE"))

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '' HIEN_THI_CANH_BAO
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        glbHienThiCanhBaoHD = CheckNullNumber(GetSYSPARA_String_ByDN("HIEN_THI_CANH_BAO"))

        glbTuDongIn = CheckNullNumber(GetSYSPARA_String_ByDN("TU_DONG_IN"))
        glbIS_KHONG_GOP_CHI_TIET_BILL = CheckNullNumber(GetSYSPARA_String_ByDN("IS_KHONG_GOP_CHI_TIET_BILL"))

        ' Both path settings are copied as text; a missing parameter becomes "".
        pathFileFox = CheckNullString(GetSYSPARA_String_ByDN("pathFileFox"))
        pathFileFoxNow = CheckNullString(GetSYSPARA_String_ByDN("pathFileFoxNow"))

        ' DBNull, Nothing or an empty value gives "cents". Any other text, even a single space, is
        ' kept, because only the empty string is tested.
        glbDocNgoaiTePhanLe = CheckNullValueSetDefault(GetSYSPARA_String_ByDN("DOC_NGOAI_TE_PHAN_LE"), "cents")
        ' The same rule applies, with "cent" as the fallback when DOC_NGOAI_TE_PHAN_LE_NT is
        ' missing or empty.
        glbDocNgoaiTePhanLeNT = CheckNullValueSetDefault(GetSYSPARA_String_ByDN("DOC_NGOAI_TE_PHAN_LE_NT"), "cent")
        glbDocNgoaiTePhanChanNT = CheckNullValueSetDefault(GetSYSPARA_String_ByDN("DOC_NGOAI_TE_PHAN_CHAN_NT"), "dollar")

        glbTimeBlockBill = CheckNullNumber(GetSYSPARA_String_ByDN("TimeBlockBill"))

        glbXuatHoaDonCoBangKe = CheckNullNumber(GetSYSPARA_String_ByDN("XUAT_HOA_DON_CO_BANG_KE"))
        glbDocPhanChanVND = CheckNullValueSetDefault(GetSYSPARA_String_ByDN("DOC_PHAN_CHAN_VND"), "dong")
        ' The fallback "linh " ends with a space, and that space is part of the stored value.
        glbDocZeroVND = CheckNullValueSetDefault(GetSYSPARA_String_ByDN("DOC_ZERO_VND"), "linh ")

        ' The fallbacks here are passed as text. CheckNullValueSetDefault returns a string, so an
        ' unset BIENBANXSLT gives "0" and ISCHECKSIGNDATE gives "1".
        glbIsBienBanXSLT = CheckNullValueSetDefault(GetSYSPARA_String_ByDN("BIENBANXSLT"), "0")
        glbIsCheckSignDate = CheckNullValueSetDefault(GetSYSPARA_String_ByDN("ISCHECKSIGNDATE"), "1")

        isUserFileFox = CheckNullNumber(GetSYSPARA_String_ByDN("isUserFileFox"))


        ' PheDuyetTruocKySo is read with CheckNumber, so it is 0 unless the parameter holds
        ' numeric text.
        glbPheDuyetTruocKySo = CheckNumber(GetSYSPARA_String_ByDN("PheDuyetTruocKySo"))

        ' This comes from the user's own setting rather than the company parameter. An empty value
        ' is treated as "0" before conversion.
        glbGuiEMailTructiep = CheckNullNumberInt(CheckNullValueSetDefault(GetSYSPARA_User_Setting("EMAIL_IS_SU_DUNG"), "0"))

        ' CheckNullNumberInt rounds half to even, so "1.5" gives 2 and "0.5" gives 0. Text outside
        ' the Integer range also gives 0.
        glbNgayHoaDonGL = CheckNullNumberInt(GetSYSPARA_String_ByDN("IS_EDITDATE_HDGL"))
        glbHienThiLoaiHangGTGT = CheckNullNumber(GetSYSPARA_String_ByDN("LOAI_HANG_GTGT"))

        ' The integer 1 becomes the fallback text "1", which CheckNumber turns back into 1. This
        ' flag therefore defaults to 1, while the _Chinhanh flag on the next line defaults to 0.
        glbCheckChuKySo_DonVi = CheckNumber(CheckNullValueSetDefault(GetSYSPARA_String_ByDN("CheckChuKySo_DonVi"), 1))
        glbCheckChuKySo_ChiNhanh = CheckNumber(CheckNullValueSetDefault(GetSYSPARA_String_ByDN("CheckChuKySo_Chinhanh"), 0))

        ' CheckNullSetEmpty replaces only DBNull with "". Every other value, including Nothing, is
        ' passed through as returned.
        glbConnectionQuery = CheckNullSetEmpty(GetSYSPARA_String_ByDN("CONNECTION_QUERY"))

        ' Stored as read from the registry, with no null check or default, unlike the numeric keys
        ' that follow.
        glbWsPath = GetSetHLU(APP_NAME, Reg_Key_UserInfo, "Key_Webservice", "")


        Dim CycleTime As String = GetSetHLU(APP_NAME, Reg_Key_UserInfo, "Key_CycleTime", "")
        ' Only non-empty registry text is converted. Empty text sets 0 directly, and the same rule
        ' applies to the start and stop times below.
        If CycleTime <> "" Then
            ' For example, "15" gives 15, while non-empty non-numeric text such as "abc" still
            ' ends as 0 through CheckNullNumber.
            glbWsCycleTime = CheckNullNumber(CycleTime)
        Else
            glbWsCycleTime = 0
        End If


        Dim StartTime As String = GetSetHLU(APP_NAME, Reg_Key_UserInfo, "Key_StartTime", "")
        If StartTime <> "" Then
            glbWsStartTime = CheckNullNumber(StartTime)
        Else
            glbWsStartTime = 0
        End If


        Dim StopTime As String = GetSetHLU(APP_NAME, Reg_Key_UserInfo, "Key_StopTime", "")
        If StopTime <> "" Then
            glbWsStopTime = CheckNullNumber(StopTime)
        Else
            glbWsStopTime = 0
        End If


        ' Also kept as raw registry text, so an absent key leaves whatever GetSetHLU returns for
        ' the "" default.
        glbWsSynchronize = GetSetHLU(APP_NAME, Reg_Key_UserInfo, "Key_Synchronize", "")


        ' TYPEHOADONBANHANG is read in the same way as TYPEHOADONGTGT above; a missing value gives
        ' 0.
        glbTypeHoaDonBanHang = CheckNumber(GetSYSPARA_String_ByDN("TYPEHOADONBANHANG"))

        glbSoHopDong_CC = CheckNullSetEmpty(GetSYSPARA_String_ByDN("SO_HOP_DONG_CC"))
        glbNgayKy_HD_CC = CheckNullSetEmpty(GetSYSPARA_String_ByDN("NGAY_KY_HD_CC"))
        glbIsInThongTinHD_CC = CheckNumber(GetSYSPARA_String_ByDN("IS_IN_TT_HD_CC"))

        ' This resets the flag read from ISSOLEVAT above, so callers always see 0 once this method
        ' returns, whatever the parameter holds.
        glbIsSoLeVAT = 0

        ' The HDTRUNGSO settings use CheckNullNumberInt, so fractional text is rounded half to
        ' even and a missing key gives 0.
        glbHDTrungSo = CheckNullNumberInt(GetSYSPARA_String_ByDN("HDTRUNGSO"))

        glbHDTrungSoView = CheckNullNumberInt(GetSYSPARA_String_ByDN("HDTRUNGSO_VIEW"))

        glbHDTrungSoSign = CheckNullNumberInt(GetSYSPARA_String_ByDN("HDTRUNGSO_SIGN"))

        glbHDTrungSoSendEMail = CheckNullNumberInt(GetSYSPARA_String_ByDN("HDTRUNGSO_EMAIL"))

        glbHDTrungSoPrint = CheckNullNumberInt(GetSYSPARA_String_ByDN("HDTRUNGSO_PRINT"))

        glbSoLuongTVAN = CheckNullNumberInt(GetSYSPARA_String_ByDN("SO_LUONG_GUI_TVAN"))

        ' The raw text is kept in a local so the test below can tell an empty parameter apart from
        ' "0", since both convert to 0.
        Dim strNumHDOffline As String = GetSYSPARA_String_ByDN("SO_LUONG_HD_OFFLINE")

        glbSoLuongHDOffline = CheckNullNumberInt(strNumHDOffline)

        ' An empty SO_LUONG_HD_OFFLINE gives a limit of 10. Any other text keeps the parsed count,
        ' so "0" stays 0 and "25" gives 25. strNumHDOffline must not be Nothing here, because
        ' Equals is called on it. IIf evaluates both branches before choosing one.
        glbSoLuongHDOffline = IIf(strNumHDOffline.Equals(""), 10, glbSoLuongHDOffline)

        glbWSChuoiBaoMatObveDex = CheckNullSetEmpty(GetSYSPARA_String_ByDN("ChuoiBaoMatObveDex"))

        ' Another Integer read: "1" gives 1, and a missing key gives 0.
        glSaoLuuObveDex = CheckNullNumberInt(GetSYSPARA_String_ByDN("IS_SU_DUNG_SAO_LUU_OBVEDEX"))

        Key_EVTARO = CheckNullString(GetSYSPARA_String_ByDN("KEY_EVTARO"))

        ' The proxy settings are kept as text, and each missing one becomes an empty string.
        glbProxyAdd = CheckNullString(GetSYSPARA_String_ByDN("ProxyAdd"))
        glbProxyUserName = CheckNullString(GetSYSPARA_String_ByDN("ProxyUserName"))
        glbProxyPassword = CheckNullString(GetSYSPARA_String_ByDN("ProxyPassword"))
        glbWSPathObveDex = CheckNullString(GetSYSPARA_String_ByDN("Url_Cloud"))

        ' Company type comes after the ISNGOAITE and ISDUOC reads so it can only switch those
        ' flags on. If this block moved above them, the parameter values would overwrite the
        ' override.
        If KEY_TYPE_DN = "XK" Then
            glbIsNgoaiTe = 1
        End If

        ' Both company-type checks test the same KEY_TYPE_DN value as separate Ifs, so at most one
        ' of them can apply.
        If KEY_TYPE_DN = "DUOC" Then
            glbIsDNDuoc = 1
        End If

        ' These three owning-unit values are kept as returned, with no null or empty check.
        KEY_MA_DV_CHU_QUAN = GetSYSPARA_String_ByDN("KEY_MA_DV_CHU_QUAN")

        KEY_TEN_DV_CHU_QUAN = GetSYSPARA_String_ByDN("KEY_TEN_DV_CHU_QUAN")

        KEY_DIA_CHI_DV_CHU_QUAN = GetSYSPARA_String_ByDN("KEY_DIA_CHI_DV_CHU_QUAN")


        '      ****Config Node ECUSVAR ****
        If readNodeFileConfig(CONFIG_NODE_ECUSVAR & "IsHoaDonGTGTNhieuTS") = "" Then
            ' A missing node makes readFormFileConfig return Nothing, which = treats as equal to
            ' "". A load failure returns "". Both cases therefore take this default branch.
            glbIsHoaDonGTGTNhieuTS = 0
        Else
            ' readNodeFileConfig runs a second time here and loads the file again. For example,
            ' "1" gives 1, and non-numeric text gives 0.
            glbIsHoaDonGTGTNhieuTS = CheckNumber(readNodeFileConfig(CONFIG_NODE_ECUSVAR & "IsHoaDonGTGTNhieuTS"))
        End If


        '********************USER XEM TRUOC KHI IN
        If readNodeFileConfig(CONFIG_NODE_ECUSVAR & "XEM_TRUOC_KHI_IN") = "" Then
            ' Each config-file setting below follows the same pattern: an absent or empty node
            ' gives the fallback, and otherwise the node is read again and converted.
            glbXemTruocKhiIn = 0
        Else
            glbXemTruocKhiIn = CheckNumber(readNodeFileConfig(CONFIG_NODE_ECUSVAR & "XEM_TRUOC_KHI_IN"))

        End If


        'Node bat Tu Dong Tim Kiem
        If readNodeFileConfig(CONFIG_NODE_ECUSVAR & "TU_DONG_TIM_KIEM") = "" Then
            ' Unlike its neighbours, this node falls back to 1. The setting stays 1 unless the
            ' node holds "0" or other text that converts to 0.
            glbTuDongTimKiem = 1
        Else
            glbTuDongTimKiem = CheckNumber(readNodeFileConfig(CONFIG_NODE_ECUSVAR & "TU_DONG_TIM_KIEM"))

        End If

        'Node Show Notify
        If readNodeFileConfig(CONFIG_NODE_ECUSVAR & "SHOW_NOTIFY") = "" Then
            ' An absent SHOW_NOTIFY node gives 0 here.
            glbShowNotify = 0
        Else
            glbShowNotify = CheckNumber(readNodeFileConfig(CONFIG_NODE_ECUSVAR & "SHOW_NOTIFY"))
        End If

        'Node Chon_Mau_Hoa_Don_Import
        If readNodeFileConfig(CONFIG_NODE_ECUSVAR & "Chon_Mau_Hoa_Don_Import") = "" Then
            glbIsHienThiChonMauHoaDon = 0
        Else
            glbIsHienThiChonMauHoaDon = CheckNumber(readNodeFileConfig(CONFIG_NODE_ECUSVAR & "Chon_Mau_Hoa_Don_Import"))
        End If

        'Node Show Notify
        If readNodeFileConfig(CONFIG_NODE_ECUSVAR & "SHOW_NOTIFY") = "" Then
            ' This repeats the SHOW_NOTIFY read above with the same key and fallback, so
            ' glbShowNotify ends with the same value as after the first block.
            glbShowNotify = 0
        Else
            glbShowNotify = CheckNumber(readNodeFileConfig(CONFIG_NODE_ECUSVAR & "SHOW_NOTIFY"))
        End If


        'Chay Debug
        If readNodeFileConfig(CONFIG_NODE_ECUSVAR & "glbIsDebug") = "" Then
            ' glbIsDebug stays 0 unless the config file holds a numeric value under this node.
            glbIsDebug = 0
        Else
            glbIsDebug = CheckNumber(readNodeFileConfig(CONFIG_NODE_ECUSVAR & "glbIsDebug"))
        End If

        '********************XUAT_HOA_DON_TU_DONG
        If readNodeFileConfig(CONFIG_NODE_ECUSVAR & "XUAT_HOA_DON_TU_DONG") = "" Then
            ' XUAT_HOA_DON_TU_DONG also falls back to 0 when the node is absent or empty.
            glbXuatHoaDonTuDong = 0
        Else
            glbXuatHoaDonTuDong = CheckNumber(readNodeFileConfig(CONFIG_NODE_ECUSVAR & "XUAT_HOA_DON_TU_DONG"))

        End If

        '******************** Tu Dong xuat hoa don khi notify
        If readNodeFileConfig(CONFIG_NODE_ECUSVAR & "TU_DONG_XUAT_HD_NOTIFY") = "" Then
            ' The same rule holds for TU_DONG_XUAT_HD_NOTIFY: an absent or empty node gives 0.
            glbTuDongXuatHoaDonKhiNotify = 0
        Else
            glbTuDongXuatHoaDonKhiNotify = CheckNumber(readNodeFileConfig(CONFIG_NODE_ECUSVAR & "TU_DONG_XUAT_HD_NOTIFY"))

        End If

        ' This company-parameter read comes after the config-file block but uses none of its
        ' results. It is the last setting assigned before certDefault is cleared.
        glbIsTuNhapSTTExcel = CheckNumber(GetSYSPARA_String_ByDN("IS_TU_NHAP_STT_AUTO_EXCEL"))

        ' No certificate is selected when loading ends, so any later signing step has to set one
        ' again.
        certDefault = Nothing


    End Sub

#End Region

End Class
