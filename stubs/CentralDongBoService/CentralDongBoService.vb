' Stand-in of the central sync server (outside the repository) that 004's BRAVOVIA.DongBoService
' proxy calls: the same 30 operations, SOAP actions and XML types, served by the web host
' (002_BRAVOVIAWebServiceDongBo/host/start). It keeps nothing and sends nothing on: each operation
' answers plainly from the request it was given (its identity fields and transaction id back, the
' rows it received counted as the reference). Licence and signing questions are refused.

<WebService([Namespace]:="http://invoice-sync.example/inv/"),
 WebServiceBinding(Name:="DongBoServiceSoap", [Namespace]:="http://invoice-sync.example/inv/")>
Public Class DongBoService
    Inherits System.Web.Services.WebService

    Public AuthenticationValue As Authentication

    ''' <summary>A reply of type T carrying the request's identity fields and transaction id.</summary>
    Private Shared Function Reply(Of T As {clsResponseBase, New})(ByVal request As clsRequestBase) As T
        Dim r As New T()
        If request IsNot Nothing Then
            r.MaSoThue = request.MaSoThue
            r.MaChiNhanh = request.MaChiNhanh
            r.DBVersion = request.DBVersion
            r.TransactionId = request.TransactionId
        End If
        r.TransactionStatus = 1
        Return r
    End Function

    Private Shared Function Branch(ByVal maSoThue As String, ByVal maChiNhanh As String) As clsRequestBase
        Return New clsRequestBase With {.MaSoThue = maSoThue, .MaChiNhanh = maChiNhanh}
    End Function

    ''' <summary>The number of rows the given data sets hold, as text.</summary>
    Private Shared Function CountRows(ByVal ParamArray sets() As DataSet) As String
        Return sets.Where(Function(ds) ds IsNot Nothing).Sum(Function(ds) ds.Tables.Cast(Of DataTable)().Sum(Function(t) t.Rows.Count)).ToString()
    End Function

    Private Shared Function BillReply(ByVal dongBo As DongBoBillRequest) As DongBoBillResponse
        Dim r = Reply(Of DongBoBillResponse)(dongBo)
        r.DongBoBillReference = CountRows(dongBo.DataHoaDon, dongBo.DataHangHoa)
        Return r
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function ChotCa(ByVal dongBo As ChotCaRequest) As ChotCaResponse
        Dim r = Reply(Of ChotCaResponse)(dongBo)
        r.ChotCaReference = dongBo.TransactionId
        Return r
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function ChotCaVFS(ByVal dongBo As ChotCaVFSRequest) As ChotCaVFSResponse
        Dim r = Reply(Of ChotCaVFSResponse)(dongBo)
        r.ChotCaVFSReference = CountRows(dongBo.DataChotCa)
        Return r
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function DongBoBill(ByVal dongBo As DongBoBillRequest) As DongBoBillResponse
        Return BillReply(dongBo)
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function Bill(ByVal dongBo As DongBoBillRequest) As DongBoBillResponse
        Return BillReply(dongBo)
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function Bill_VFS(ByVal dongBo As DongBoBillRequest) As DongBoBillResponse
        Return BillReply(dongBo)
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function ClearBill_VFS(ByVal dongBo As DongBoBillRequest, ByVal str As String, ByVal mst As String, ByVal ma_cn As String, ByVal ngay As String) As DongBoBillResponse
        Dim r = BillReply(If(dongBo, New DongBoBillRequest()))
        r.MaSoThue = mst
        r.MaChiNhanh = ma_cn
        Return r
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function Bill_Update(ByVal dongBo As DongBoBillRequest) As DongBoBillResponse
        Return BillReply(dongBo)
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function Bill_Delete(ByVal dongBo As DongBoBillRequest) As DongBoBillResponse
        Return BillReply(dongBo)
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function LogPhanQuyen(ByVal dongBo As PhanQuyenRequest) As LogPhanQuyenResponse
        Dim r = Reply(Of LogPhanQuyenResponse)(dongBo)
        r.LogPhanQuyenReference = dongBo.TransactionId
        Return r
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function LogPhienBan(ByVal dongBo As PhienBanRequest) As LogPhienBanResponse
        Dim r = Reply(Of LogPhienBanResponse)(dongBo)
        r.LogPhanQuyenReference = dongBo.TransactionId
        Return r
    End Function

    ''' <summary>No cloud store stands here: the list of the given year's files is empty.</summary>
    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function GetFileCloud(ByVal MaSoThue As String, ByVal Nam As String, ByVal MauSo As String, ByVal KyHieu As String) As GetFileHoaDonResponse
        Dim r = Reply(Of GetFileHoaDonResponse)(Branch(MaSoThue, Nothing))
        r.DanhSachHoaDon = New DataTable("HoaDon_" & Nam)
        Return r
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function DangKyChiNhanh(ByVal maChiNhanh As String, ByVal tenChiNhanh As String, ByVal maSoThue As String, ByVal diaChi As String, ByVal soDienThoai As String, ByVal soFax As String) As DongBoChiNhanhResponse
        Return Reply(Of DongBoChiNhanhResponse)(Branch(maSoThue, maChiNhanh))
    End Function

    ''' <summary>A licence question: the stand-in always refuses (0).</summary>
    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function ChoPhepSuDungPhanMem(ByVal MST As String, ByVal MA_CN As String) As Decimal
        Return 0
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function LayThongTinChiNhanh(ByVal maChiNhanh As String, ByVal maSoThue As String) As ThongTinChiNhanhResponse
        Return Reply(Of ThongTinChiNhanhResponse)(Branch(maSoThue, maChiNhanh))
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function LayThongTinDonHang(ByVal maCN As String, ByVal [date] As String) As ThongTinDonHangResponse
        Return Reply(Of ThongTinDonHangResponse)(Branch(Nothing, maCN))
    End Function

    ''' <summary>The named list, empty: the stand-in holds no lists.</summary>
    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function LayThongTinDanhMuc(ByVal tenBangDanhMuc As String, ByVal maChiNhanh As String, ByVal maSoThue As String) As ThongTinDanhMucResponse
        Dim r = Reply(Of ThongTinDanhMucResponse)(Branch(maSoThue, maChiNhanh))
        r.DanhMuc = New DataSet()
        r.DanhMuc.Tables.Add(tenBangDanhMuc)
        Return r
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function LayTongTinKhachHang(ByVal maSoThue As String) As KhachHangResponse
        Dim r = Reply(Of KhachHangResponse)(Branch(maSoThue, Nothing))
        r.MaSoThueKhachHang = maSoThue
        Return r
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function LayThongTinDongBoBill(ByVal maSoThue As String, ByVal maChiNhanh As String, ByVal Ngay As Date, ByVal soBill As String) As ThongTinChiNhanhResponse
        Return Reply(Of ThongTinChiNhanhResponse)(Branch(maSoThue, maChiNhanh))
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function LayThongTinPhatHanh(ByVal request As PhatHanhRequest) As PhatHanhResponse
        Return Reply(Of PhatHanhResponse)(request)
    End Function

    ''' <summary>Takes the files and keeps none; the status counts the files received.</summary>
    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function SaveFileCloud(ByVal request() As SaveHoaDonCloud) As clsResponseBase
        Dim r = Reply(Of clsResponseBase)(If(request, {}).FirstOrDefault())
        r.TransactionStatus = If(request, {}).Length
        Return r
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function LayThongTinTaiKhoan(ByVal request As DongBoTaiKhoan) As PhatHanhResponse
        Return Reply(Of PhatHanhResponse)(request)
    End Function

    ''' <summary>The server's system information: the machine it runs on.</summary>
    <WebMethod()>
    Public Function LayThongTinHeThong() As String
        Return Environment.MachineName
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function GuiSMS(ByVal dongBo As SmsRequest) As SmsResponse
        Return Reply(Of SmsResponse)(dongBo)
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function SendEmail(ByVal dongBo As SendEmailRequest) As EmailResponse
        Return Reply(Of EmailResponse)(dongBo)
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function BaoCaoTinhHinhXuatHoaDon(ByVal dongBo As BaoCaoTinhHinhXuatHoaDonRequest) As clsResponseBase
        Return Reply(Of clsResponseBase)(dongBo)
    End Function

    ''' <summary>No signing service stands here: it signs nothing and returns "".</summary>
    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function SignServer(ByVal Data As String, ByVal mst As String, ByVal isUpdate As Boolean) As String
        Return ""
    End Function

    ''' <summary>No signing range is held for anyone: an empty data set.</summary>
    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function GetRangeSign(ByVal token As Integer, ByVal mst As String) As DataSet
        Return New DataSet(mst)
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function DongBoThongTinHoaDon(ByVal dongBo As DongBoHoaDonRequest) As DongBoHoaDonResponse
        Dim r = Reply(Of DongBoHoaDonResponse)(dongBo)
        r.DongBoReferenceId = CountRows(dongBo.DataHoaDon, dongBo.DataHangHoa)
        Return r
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function CheckViewAndLockHoaDon(ByVal GUID_DHOADON As String) As StatusViewClient
        Dim r = Reply(Of StatusViewClient)(Nothing)
        r.GUID_DHOADON = GUID_DHOADON
        r.IS_LOCK = 1
        Return r
    End Function

    <WebMethod(), SoapHeader("AuthenticationValue")>
    Public Function UnlockViewHoaDon(ByVal GUID_DHOADON As String) As StatusViewClient
        Dim r = Reply(Of StatusViewClient)(Nothing)
        r.GUID_DHOADON = GUID_DHOADON
        r.IS_LOCK = 0
        Return r
    End Function
End Class
