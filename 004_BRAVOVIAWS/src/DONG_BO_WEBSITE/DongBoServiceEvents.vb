Option Strict Off
Option Explicit On

Namespace DONG_BO_WEBSITE
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub DongBoBillCompletedEventHandler(ByVal sender As Object, ByVal e As DongBoBillCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub DangKyChiNhanhCompletedEventHandler(ByVal sender As Object, ByVal e As DangKyChiNhanhCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub LayTongTinKhachHangCompletedEventHandler(ByVal sender As Object, ByVal e As LayTongTinKhachHangCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub LayThongTinHeThongCompletedEventHandler(ByVal sender As Object, ByVal e As LayThongTinHeThongCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub GuiSMSCompletedEventHandler(ByVal sender As Object, ByVal e As GuiSMSCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub SendEmailCompletedEventHandler(ByVal sender As Object, ByVal e As SendEmailCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub DongBoThongTinHoaDonCompletedEventHandler(ByVal sender As Object, ByVal e As DongBoThongTinHoaDonCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub DongBoHoaDonKhachHangKyCompletedEventHandler(ByVal sender As Object, ByVal e As DongBoHoaDonKhachHangKyCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub DongBoHoaDonKhachHangDaXemCompletedEventHandler(ByVal sender As Object, ByVal e As DongBoHoaDonKhachHangDaXemCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub DongBoTemplateXSLTCompletedEventHandler(ByVal sender As Object, ByVal e As DongBoTemplateXSLTCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub DongBoThanhToanCompletedEventHandler(ByVal sender As Object, ByVal e As DongBoThanhToanCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub DongBoBienBanCompletedEventHandler(ByVal sender As Object, ByVal e As DongBoBienBanCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub DongBoBienBanTemplateCompletedEventHandler(ByVal sender As Object, ByVal e As DongBoBienBanTemplateCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub DongBoThongTinFileDinhKemCompletedEventHandler(ByVal sender As Object, ByVal e As DongBoThongTinFileDinhKemCompletedEventArgs)
    
End Namespace
