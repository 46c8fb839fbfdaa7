Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace DONG_BO_WEBSITE
    
    ''' <summary>
    ''' Every call sends the AuthenticationValue header except LayThongTinHeThong. Sync methods
    ''' block and raise SOAP faults or transport errors as exceptions. The Async methods return at
    ''' once and report through the matching Completed event.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="DongBoServiceSoap", [Namespace]:="http://vendor.example/inv/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(clsResponseBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(clsRequestBase))>  _
    Public Class DongBoService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' This field backs AuthenticationValue. The methods marked with
        ''' SoapHeaderAttribute("AuthenticationValue") send its current value as a SOAP header, so
        ''' set it before calling them.
        ''' </summary>
        Private authenticationValueField As Authentication
        
        ''' <summary>
        ''' Each operation has one of these fourteen callback fields. A field stays Nothing until
        ''' its operation's first async call, then holds a delegate bound to this client instance,
        ''' and every later async call of that operation on this instance passes the same delegate
        ''' to InvokeAsync.
        ''' </summary>
        Private DongBoBillOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DangKyChiNhanhOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LayTongTinKhachHangOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LayThongTinHeThongOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GuiSMSOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SendEmailOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DongBoThongTinHoaDonOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DongBoHoaDonKhachHangKyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DongBoHoaDonKhachHangDaXemOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DongBoTemplateXSLTOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DongBoThanhToanOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DongBoBienBanOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DongBoBienBanTemplateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DongBoThongTinFileDinhKemOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This flag is True once UseDefaultCredentials has been chosen outside the constructor's
        ''' local-endpoint case. The Url setter reads it.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' When the Url setter runs from here, useDefaultCredentialsSetExplicitly still has its
        ''' default value False. The setter's test therefore depends only on the URL the base class
        ''' starts with and on the settings value being assigned.
        ''' </summary>
        Public Sub New()
            ' The base constructor runs first, as VB requires, so the Url and
            ' UseDefaultCredentials assignments below act on an initialised
            ' SoapHttpClientProtocol.
            MyBase.New
            ' The endpoint comes from application settings, and this assignment goes through the
            ' overloaded Url property, not straight to the base class.
            Me.Url = My.MySettings.Default.BRAVOVIA_WS_DONG_BO_WEBSITE_DongBoService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' This must come after the assignment above. Assigning through
                ' Me.UseDefaultCredentials sets the flag to True, and resetting it here marks the
                ' default credentials as chosen by the constructor, so a later Url change may
                ' still drop them.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the flag is set at once, so later Url changes never
                ' touch UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' The protocol finds this member by the string given to each SoapHeaderAttribute. If the
        ''' property is renamed without changing all those attributes, every call that carries the
        ''' header stops working.
        ''' </summary>
        Public Property AuthenticationValue() As Authentication
            Get
                Return Me.authenticationValueField
            End Get
            Set
                ' The setter stores the value with no check. One stored value serves every
                ' header-carrying method, so assigning it between calls changes the header of each
                ' later call made from this client.
                Me.authenticationValueField = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is declared Overloads, not Overrides. Code that sets Url through a variable typed
        ''' as SoapHttpClientProtocol or WebClientProtocol reaches MyBase.Url directly and skips the
        ''' credentials logic below.
        ''' </summary>
        Public Overloads Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are cleared only when the old URL was local, the caller
                ' never set UseDefaultCredentials, and the new URL is not local. The old URL is
                ' read from MyBase.Url, so this test must run before the assignment below.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Like Url, this shadows the base property instead of overriding it. A write through a
        ''' base-typed reference changes the credentials without setting
        ''' useDefaultCredentialsSetExplicitly, so a later Url change may still clear them.
        ''' </summary>
        Public Overloads Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any explicit assignment, True or False, pins the caller's choice so that Url
                ' changes stop overriding it.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Each Completed event is raised once per async call of its operation, with the userState
        ''' that the call was given.
        ''' </summary>
        Public Event DongBoBillCompleted As DongBoBillCompletedEventHandler
        
        Public Event DangKyChiNhanhCompleted As DangKyChiNhanhCompletedEventHandler
        
        Public Event LayTongTinKhachHangCompleted As LayTongTinKhachHangCompletedEventHandler
        
        Public Event LayThongTinHeThongCompleted As LayThongTinHeThongCompletedEventHandler
        
        Public Event GuiSMSCompleted As GuiSMSCompletedEventHandler
        
        Public Event SendEmailCompleted As SendEmailCompletedEventHandler
        
        Public Event DongBoThongTinHoaDonCompleted As DongBoThongTinHoaDonCompletedEventHandler
        
        Public Event DongBoHoaDonKhachHangKyCompleted As DongBoHoaDonKhachHangKyCompletedEventHandler
        
        Public Event DongBoHoaDonKhachHangDaXemCompleted As DongBoHoaDonKhachHangDaXemCompletedEventHandler
        
        Public Event DongBoTemplateXSLTCompleted As DongBoTemplateXSLTCompletedEventHandler
        
        Public Event DongBoThanhToanCompleted As DongBoThanhToanCompletedEventHandler
        
        Public Event DongBoBienBanCompleted As DongBoBienBanCompletedEventHandler
        
        Public Event DongBoBienBanTemplateCompleted As DongBoBienBanTemplateCompletedEventHandler
        
        Public Event DongBoThongTinFileDinhKemCompleted As DongBoThongTinFileDinhKemCompletedEventHandler
        
        ''' <summary>
        ''' The SOAP action, request namespace and response namespace in this attribute must match
        ''' what the service expects. The string passed to Invoke must equal this method's name,
        ''' because the protocol looks up these attributes and the header binding by that name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://vendor.example/inv/DongBoBill", RequestNamespace:="http://vendor.example/inv/", ResponseNamespace:="http://vendor.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DongBoBill(ByVal dongBo As DongBoBillRequest) As DongBoBillResponse
            ' Arguments are matched to this method's parameters by position. With wrapped literal
            ' style the parameter names become the request element names, so renaming or
            ' reordering parameters changes the message on the wire.
            Dim results() As Object = Me.Invoke("DongBoBill", New Object() {dongBo})
            ' results(0) holds the deserialized return element, and this operation has no out
            ' parameters, so index 0 is the only entry used. CType of Nothing to a class type
            ' gives Nothing, so callers should test the response before reading its members.
            Return CType(results(0),DongBoBillResponse)
        End Function
        
        ''' <summary>
        ''' This overload passes Nothing as userState, so its completion cannot be told apart from
        ''' other stateless calls in the event args or singled out by CancelAsync.
        ''' </summary>
        Public Overloads Sub DongBoBillAsync(ByVal dongBo As DongBoBillRequest)
            Me.DongBoBillAsync(dongBo, Nothing)
        End Sub
        
        ''' <summary>
        ''' All work for the async form happens in this overload. The one-argument overload only
        ''' forwards here, so any change to the request array must be made here only.
        ''' </summary>
        Public Overloads Sub DongBoBillAsync(ByVal dongBo As DongBoBillRequest, ByVal userState As Object)
            ' The callback delegate is created on the first async call and reused afterwards, so
            ' repeated calls do not allocate a new one.
            If (Me.DongBoBillOperationCompleted Is Nothing) Then
                Me.DongBoBillOperationCompleted = AddressOf Me.OnDongBoBillOperationCompleted
            End If
            ' If another call is still pending with the same non-Nothing userState, InvokeAsync
            ' throws ArgumentException. Use a distinct state object for each concurrent call.
            Me.InvokeAsync("DongBoBill", New Object() {dongBo}, Me.DongBoBillOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' The completion is posted back through the synchronization context captured when the call
        ''' started. A call started on the Windows Forms UI thread therefore completes on that
        ''' thread.
        ''' </summary>
        Private Sub OnDongBoBillOperationCompleted(ByVal arg As Object)
            ' With no handler attached, the result and any error of the call are dropped silently.
            ' Attach the handler before starting the call.
            If (Not (Me.DongBoBillCompletedEvent) Is Nothing) Then
                ' InvokeAsync hands the callback an InvokeCompletedEventArgs as a plain Object,
                ' hence the cast. The raw Results array goes to DongBoBillCompletedEventArgs,
                ' which receives the return value only through that array.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error and Cancelled are passed through unchanged, so a failed call
                ' shows up in Error rather than as a thrown exception.
                RaiseEvent DongBoBillCompleted(Me, New DongBoBillCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This operation takes six separate string parameters instead of one request object. With
        ''' wrapped style, each parameter becomes a child element named after it under a wrapper
        ''' element named DangKyChiNhanh.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://vendor.example/inv/DangKyChiNhanh", RequestNamespace:="http://vendor.example/inv/", ResponseNamespace:="http://vendor.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DangKyChiNhanh(ByVal maChiNhanh As String, ByVal tenChiNhanh As String, ByVal maSoThue As String, ByVal diaChi As String, ByVal soDienThoai As String, ByVal soFax As String) As DongBoChiNhanhResponse
            ' The array order must match the six parameters of the signature. All six are strings
            ' and the compiler cannot catch a swap, so a mix-up would only reach the service as
            ' wrong field values.
            Dim results() As Object = Me.Invoke("DangKyChiNhanh", New Object() {maChiNhanh, tenChiNhanh, maSoThue, diaChi, soDienThoai, soFax})
            Return CType(results(0),DongBoChiNhanhResponse)
        End Function
        
        ''' <summary>
        ''' This forwards the six values in the same order with Nothing as userState. The order here
        ''' must mirror the seven-argument overload, since every argument has the same type.
        ''' </summary>
        Public Overloads Sub DangKyChiNhanhAsync(ByVal maChiNhanh As String, ByVal tenChiNhanh As String, ByVal maSoThue As String, ByVal diaChi As String, ByVal soDienThoai As String, ByVal soFax As String)
            Me.DangKyChiNhanhAsync(maChiNhanh, tenChiNhanh, maSoThue, diaChi, soDienThoai, soFax, Nothing)
        End Sub
        
        Public Overloads Sub DangKyChiNhanhAsync(ByVal maChiNhanh As String, ByVal tenChiNhanh As String, ByVal maSoThue As String, ByVal diaChi As String, ByVal soDienThoai As String, ByVal soFax As String, ByVal userState As Object)
            If (Me.DangKyChiNhanhOperationCompleted Is Nothing) Then
                Me.DangKyChiNhanhOperationCompleted = AddressOf Me.OnDangKyChiNhanhOperationCompleted
            End If
            ' This array must keep exactly the order used in DangKyChiNhanh. The sync and async
            ' forms build the same request, and a difference between them would send fields under
            ' the wrong element names only on one path.
            Me.InvokeAsync("DangKyChiNhanh", New Object() {maChiNhanh, tenChiNhanh, maSoThue, diaChi, soDienThoai, soFax}, Me.DangKyChiNhanhOperationCompleted, userState)
        End Sub
        
        Private Sub OnDangKyChiNhanhOperationCompleted(ByVal arg As Object)
            ' This follows the same shape as OnDongBoBillOperationCompleted. Without a
            ' DangKyChiNhanhCompleted handler, the result is discarded.
            If (Not (Me.DangKyChiNhanhCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DangKyChiNhanhCompleted(Me, New DangKyChiNhanhCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This operation takes a single string, sent as a child element named maSoThue under the
        ''' LayTongTinKhachHang wrapper. DangKyChiNhanh uses the same parameter name and therefore
        ''' the same element name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://vendor.example/inv/LayTongTinKhachHang", RequestNamespace:="http://vendor.example/inv/", ResponseNamespace:="http://vendor.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LayTongTinKhachHang(ByVal maSoThue As String) As KhachHangResponse
            Dim results() As Object = Me.Invoke("LayTongTinKhachHang", New Object() {maSoThue})
            ' A missing result element reaches the caller as Nothing, as with the other
            ' class-typed responses.
            Return CType(results(0),KhachHangResponse)
        End Function
        
        Public Overloads Sub LayTongTinKhachHangAsync(ByVal maSoThue As String)
            Me.LayTongTinKhachHangAsync(maSoThue, Nothing)
        End Sub
        
        Public Overloads Sub LayTongTinKhachHangAsync(ByVal maSoThue As String, ByVal userState As Object)
            If (Me.LayTongTinKhachHangOperationCompleted Is Nothing) Then
                Me.LayTongTinKhachHangOperationCompleted = AddressOf Me.OnLayTongTinKhachHangOperationCompleted
            End If
            ' This is the only place the async request for this operation is built. Its argument
            ' array must match the sync method's single-element array.
            Me.InvokeAsync("LayTongTinKhachHang", New Object() {maSoThue}, Me.LayTongTinKhachHangOperationCompleted, userState)
        End Sub
        
        Private Sub OnLayTongTinKhachHangOperationCompleted(ByVal arg As Object)
            If (Not (Me.LayTongTinKhachHangCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LayTongTinKhachHangCompleted(Me, New LayTongTinKhachHangCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This operation alone lacks SoapHeaderAttribute, so it is the only call here that does
        ''' not depend on AuthenticationValue being set. Its sync and async forms therefore both
        ''' work on a client with no header value assigned yet.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://vendor.example/inv/LayThongTinHeThong", RequestNamespace:="http://vendor.example/inv/", ResponseNamespace:="http://vendor.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LayThongTinHeThong() As String
            ' New Object(-1) {} is a zero-length array, so the request carries no parameters. This
            ' method has no SoapHeaderAttribute, so AuthenticationValue is not sent with it.
            Dim results() As Object = Me.Invoke("LayThongTinHeThong", New Object(-1) {})
            ' CType of Nothing to String gives Nothing, so an empty result reaches the caller as
            ' Nothing rather than throwing.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub LayThongTinHeThongAsync()
            Me.LayThongTinHeThongAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' The async form also sends no header. InvokeAsync reads the attributes of the
        ''' LayThongTinHeThong method found by name, not those of this Sub.
        ''' </summary>
        Public Overloads Sub LayThongTinHeThongAsync(ByVal userState As Object)
            If (Me.LayThongTinHeThongOperationCompleted Is Nothing) Then
                Me.LayThongTinHeThongOperationCompleted = AddressOf Me.OnLayThongTinHeThongOperationCompleted
            End If
            ' The zero-length argument array matches the parameterless sync call. Adding a
            ' parameter to the service operation would require changing both arrays and both
            ' signatures.
            Me.InvokeAsync("LayThongTinHeThong", New Object(-1) {}, Me.LayThongTinHeThongOperationCompleted, userState)
        End Sub
        
        Private Sub OnLayThongTinHeThongOperationCompleted(ByVal arg As Object)
            ' Without a LayThongTinHeThongCompleted handler, the returned string is discarded.
            If (Not (Me.LayThongTinHeThongCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LayThongTinHeThongCompleted(Me, New LayThongTinHeThongCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The parameter is named dongBo here, as in several other operations. Because the
        ''' parameter name becomes the element name, the request carries an element called dongBo
        ''' whatever its type, here SmsRequest.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://vendor.example/inv/GuiSMS", RequestNamespace:="http://vendor.example/inv/", ResponseNamespace:="http://vendor.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GuiSMS(ByVal dongBo As SmsRequest) As SmsResponse
            Dim results() As Object = Me.Invoke("GuiSMS", New Object() {dongBo})
            Return CType(results(0),SmsResponse)
        End Function
        
        Public Overloads Sub GuiSMSAsync(ByVal dongBo As SmsRequest)
            Me.GuiSMSAsync(dongBo, Nothing)
        End Sub
        
        Public Overloads Sub GuiSMSAsync(ByVal dongBo As SmsRequest, ByVal userState As Object)
            If (Me.GuiSMSOperationCompleted Is Nothing) Then
                Me.GuiSMSOperationCompleted = AddressOf Me.OnGuiSMSOperationCompleted
            End If
            ' The argument array matches GuiSMS, so the sync and async paths send the same
            ' message.
            Me.InvokeAsync("GuiSMS", New Object() {dongBo}, Me.GuiSMSOperationCompleted, userState)
        End Sub
        
        Private Sub OnGuiSMSOperationCompleted(ByVal arg As Object)
            ' This raises GuiSMSCompleted only when a handler is attached. Any error from the SMS
            ' call then arrives in the event args, not as an exception.
            If (Not (Me.GuiSMSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GuiSMSCompleted(Me, New GuiSMSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This operation's request type is SendEmailRequest and its response type is
        ''' EmailResponse. The parameter element is again named dongBo.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://vendor.example/inv/SendEmail", RequestNamespace:="http://vendor.example/inv/", ResponseNamespace:="http://vendor.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SendEmail(ByVal dongBo As SendEmailRequest) As EmailResponse
            Dim results() As Object = Me.Invoke("SendEmail", New Object() {dongBo})
            Return CType(results(0),EmailResponse)
        End Function
        
        Public Overloads Sub SendEmailAsync(ByVal dongBo As SendEmailRequest)
            Me.SendEmailAsync(dongBo, Nothing)
        End Sub
        
        Public Overloads Sub SendEmailAsync(ByVal dongBo As SendEmailRequest, ByVal userState As Object)
            If (Me.SendEmailOperationCompleted Is Nothing) Then
                Me.SendEmailOperationCompleted = AddressOf Me.OnSendEmailOperationCompleted
            End If
            ' The async request mirrors SendEmail. Only the operation name string and the callback
            ' tie it to the SendEmail attributes.
            Me.InvokeAsync("SendEmail", New Object() {dongBo}, Me.SendEmailOperationCompleted, userState)
        End Sub
        
        Private Sub OnSendEmailOperationCompleted(ByVal arg As Object)
            If (Not (Me.SendEmailCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SendEmailCompleted(Me, New SendEmailCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' DongBoThongTinHoaDon and DongBoTemplateXSLT take the same request type and return the
        ''' same response type. Only the SOAP action and operation name tell them apart.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://vendor.example/inv/DongBoThongTinHoaDon", RequestNamespace:="http://vendor.example/inv/", ResponseNamespace:="http://vendor.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DongBoThongTinHoaDon(ByVal dongBo As DongBoHoaDonRequest) As DongBoHoaDonResponse
            ' The operation name string passed to Invoke decides which method attributes are used.
            ' If this line is copied into a new method and the string is not changed, the request
            ' goes out with the other operation's action.
            Dim results() As Object = Me.Invoke("DongBoThongTinHoaDon", New Object() {dongBo})
            Return CType(results(0),DongBoHoaDonResponse)
        End Function
        
        Public Overloads Sub DongBoThongTinHoaDonAsync(ByVal dongBo As DongBoHoaDonRequest)
            Me.DongBoThongTinHoaDonAsync(dongBo, Nothing)
        End Sub
        
        Public Overloads Sub DongBoThongTinHoaDonAsync(ByVal dongBo As DongBoHoaDonRequest, ByVal userState As Object)
            If (Me.DongBoThongTinHoaDonOperationCompleted Is Nothing) Then
                Me.DongBoThongTinHoaDonOperationCompleted = AddressOf Me.OnDongBoThongTinHoaDonOperationCompleted
            End If
            ' The callback field used here is specific to DongBoThongTinHoaDon. That keeps its
            ' completions apart from DongBoTemplateXSLT, which shares the same request and
            ' response types.
            Me.InvokeAsync("DongBoThongTinHoaDon", New Object() {dongBo}, Me.DongBoThongTinHoaDonOperationCompleted, userState)
        End Sub
        
        Private Sub OnDongBoThongTinHoaDonOperationCompleted(ByVal arg As Object)
            If (Not (Me.DongBoThongTinHoaDonCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DongBoThongTinHoaDonCompleted(Me, New DongBoThongTinHoaDonCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://vendor.example/inv/DongBoHoaDonKhachHangKy", RequestNamespace:="http://vendor.example/inv/", ResponseNamespace:="http://vendor.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DongBoHoaDonKhachHangKy(ByVal GUID_DHOADON As String) As DongBoHoaDon_KhachHangKyResponse
            ' The parameter name GUID_DHOADON, with its upper-case spelling, becomes the element
            ' name on the wire. DongBoThongTinFileDinhKem uses guid_dhoadon in lower case, so the
            ' two produce different element names.
            Dim results() As Object = Me.Invoke("DongBoHoaDonKhachHangKy", New Object() {GUID_DHOADON})
            Return CType(results(0),DongBoHoaDon_KhachHangKyResponse)
        End Function
        
        Public Overloads Sub DongBoHoaDonKhachHangKyAsync(ByVal GUID_DHOADON As String)
            Me.DongBoHoaDonKhachHangKyAsync(GUID_DHOADON, Nothing)
        End Sub
        
        Public Overloads Sub DongBoHoaDonKhachHangKyAsync(ByVal GUID_DHOADON As String, ByVal userState As Object)
            If (Me.DongBoHoaDonKhachHangKyOperationCompleted Is Nothing) Then
                Me.DongBoHoaDonKhachHangKyOperationCompleted = AddressOf Me.OnDongBoHoaDonKhachHangKyOperationCompleted
            End If
            ' This is the same single-string pattern as the sync call. Changing the parameter name
            ' in only one of the two signatures would make the two paths send different element
            ' names.
            Me.InvokeAsync("DongBoHoaDonKhachHangKy", New Object() {GUID_DHOADON}, Me.DongBoHoaDonKhachHangKyOperationCompleted, userState)
        End Sub
        
        Private Sub OnDongBoHoaDonKhachHangKyOperationCompleted(ByVal arg As Object)
            If (Not (Me.DongBoHoaDonKhachHangKyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DongBoHoaDonKhachHangKyCompleted(Me, New DongBoHoaDonKhachHangKyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://vendor.example/inv/DongBoHoaDonKhachHangDaXem", RequestNamespace:="http://vendor.example/inv/", ResponseNamespace:="http://vendor.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DongBoHoaDonKhachHangDaXem(ByVal GUID_DHOADON As String) As DongBoHoaDon_KhachHangDaXemResponse
            ' This takes the same GUID_DHOADON string as DongBoHoaDonKhachHangKy but returns its
            ' own response type, DongBoHoaDon_KhachHangDaXemResponse.
            Dim results() As Object = Me.Invoke("DongBoHoaDonKhachHangDaXem", New Object() {GUID_DHOADON})
            Return CType(results(0),DongBoHoaDon_KhachHangDaXemResponse)
        End Function
        
        Public Overloads Sub DongBoHoaDonKhachHangDaXemAsync(ByVal GUID_DHOADON As String)
            Me.DongBoHoaDonKhachHangDaXemAsync(GUID_DHOADON, Nothing)
        End Sub
        
        Public Overloads Sub DongBoHoaDonKhachHangDaXemAsync(ByVal GUID_DHOADON As String, ByVal userState As Object)
            If (Me.DongBoHoaDonKhachHangDaXemOperationCompleted Is Nothing) Then
                Me.DongBoHoaDonKhachHangDaXemOperationCompleted = AddressOf Me.OnDongBoHoaDonKhachHangDaXemOperationCompleted
            End If
            ' The async request mirrors DongBoHoaDonKhachHangDaXem and completes through its own
            ' callback field and event.
            Me.InvokeAsync("DongBoHoaDonKhachHangDaXem", New Object() {GUID_DHOADON}, Me.DongBoHoaDonKhachHangDaXemOperationCompleted, userState)
        End Sub
        
        Private Sub OnDongBoHoaDonKhachHangDaXemOperationCompleted(ByVal arg As Object)
            If (Not (Me.DongBoHoaDonKhachHangDaXemCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DongBoHoaDonKhachHangDaXemCompleted(Me, New DongBoHoaDonKhachHangDaXemCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This call uses DongBoHoaDonRequest and DongBoHoaDonResponse, the same types as
        ''' DongBoThongTinHoaDon, so the invoice and template calls cannot be told apart by type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://vendor.example/inv/DongBoTemplateXSLT", RequestNamespace:="http://vendor.example/inv/", ResponseNamespace:="http://vendor.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DongBoTemplateXSLT(ByVal dongBo As DongBoHoaDonRequest) As DongBoHoaDonResponse
            ' Only the name "DongBoTemplateXSLT" passed here routes the call to this operation's
            ' SOAP action. The argument and result types give no way to tell it apart.
            Dim results() As Object = Me.Invoke("DongBoTemplateXSLT", New Object() {dongBo})
            Return CType(results(0),DongBoHoaDonResponse)
        End Function
        
        Public Overloads Sub DongBoTemplateXSLTAsync(ByVal dongBo As DongBoHoaDonRequest)
            Me.DongBoTemplateXSLTAsync(dongBo, Nothing)
        End Sub
        
        Public Overloads Sub DongBoTemplateXSLTAsync(ByVal dongBo As DongBoHoaDonRequest, ByVal userState As Object)
            If (Me.DongBoTemplateXSLTOperationCompleted Is Nothing) Then
                Me.DongBoTemplateXSLTOperationCompleted = AddressOf Me.OnDongBoTemplateXSLTOperationCompleted
            End If
            ' The distinct callback and DongBoTemplateXSLTCompleted event are the only way an
            ' async caller can tell this completion from a DongBoThongTinHoaDon one.
            Me.InvokeAsync("DongBoTemplateXSLT", New Object() {dongBo}, Me.DongBoTemplateXSLTOperationCompleted, userState)
        End Sub
        
        Private Sub OnDongBoTemplateXSLTOperationCompleted(ByVal arg As Object)
            If (Not (Me.DongBoTemplateXSLTCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DongBoTemplateXSLTCompleted(Me, New DongBoTemplateXSLTCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This call returns DongBoHoaDon_KhachHangKyResponse, the same type as
        ''' DongBoHoaDonKhachHangKy, so code that handles both responses cannot rely on the type to
        ''' tell them apart.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://vendor.example/inv/DongBoThanhToan", RequestNamespace:="http://vendor.example/inv/", ResponseNamespace:="http://vendor.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DongBoThanhToan(ByVal GUID_DHOADON As String) As DongBoHoaDon_KhachHangKyResponse
            ' This is the third operation here that takes a single GUID_DHOADON string, after
            ' DongBoHoaDonKhachHangKy and DongBoHoaDonKhachHangDaXem.
            Dim results() As Object = Me.Invoke("DongBoThanhToan", New Object() {GUID_DHOADON})
            Return CType(results(0),DongBoHoaDon_KhachHangKyResponse)
        End Function
        
        Public Overloads Sub DongBoThanhToanAsync(ByVal GUID_DHOADON As String)
            Me.DongBoThanhToanAsync(GUID_DHOADON, Nothing)
        End Sub
        
        Public Overloads Sub DongBoThanhToanAsync(ByVal GUID_DHOADON As String, ByVal userState As Object)
            If (Me.DongBoThanhToanOperationCompleted Is Nothing) Then
                Me.DongBoThanhToanOperationCompleted = AddressOf Me.OnDongBoThanhToanOperationCompleted
            End If
            ' This call completes through DongBoThanhToanCompleted, separate from
            ' DongBoHoaDonKhachHangKyCompleted, even though both carry the same response type.
            Me.InvokeAsync("DongBoThanhToan", New Object() {GUID_DHOADON}, Me.DongBoThanhToanOperationCompleted, userState)
        End Sub
        
        Private Sub OnDongBoThanhToanOperationCompleted(ByVal arg As Object)
            If (Not (Me.DongBoThanhToanCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DongBoThanhToanCompleted(Me, New DongBoThanhToanCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://vendor.example/inv/DongBoBienBan", RequestNamespace:="http://vendor.example/inv/", ResponseNamespace:="http://vendor.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DongBoBienBan(ByVal dongBo As DongBoBienBanRequest) As DongBoHoaDonResponse
            ' DongBoHoaDonResponse is returned by four operations: DongBoThongTinHoaDon,
            ' DongBoTemplateXSLT, this one and DongBoBienBanTemplate. Code that handles it cannot
            ' infer the operation from the type.
            Dim results() As Object = Me.Invoke("DongBoBienBan", New Object() {dongBo})
            Return CType(results(0),DongBoHoaDonResponse)
        End Function
        
        Public Overloads Sub DongBoBienBanAsync(ByVal dongBo As DongBoBienBanRequest)
            Me.DongBoBienBanAsync(dongBo, Nothing)
        End Sub
        
        Public Overloads Sub DongBoBienBanAsync(ByVal dongBo As DongBoBienBanRequest, ByVal userState As Object)
            If (Me.DongBoBienBanOperationCompleted Is Nothing) Then
                Me.DongBoBienBanOperationCompleted = AddressOf Me.OnDongBoBienBanOperationCompleted
            End If
            ' The async request mirrors DongBoBienBan and completes through its own callback field
            ' and event.
            Me.InvokeAsync("DongBoBienBan", New Object() {dongBo}, Me.DongBoBienBanOperationCompleted, userState)
        End Sub
        
        Private Sub OnDongBoBienBanOperationCompleted(ByVal arg As Object)
            If (Not (Me.DongBoBienBanCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DongBoBienBanCompleted(Me, New DongBoBienBanCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://vendor.example/inv/DongBoBienBanTemplate", RequestNamespace:="http://vendor.example/inv/", ResponseNamespace:="http://vendor.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DongBoBienBanTemplate(ByVal dongBo As DongBoBienBanRequest) As DongBoHoaDonResponse
            ' This takes the same DongBoBienBanRequest and returns the same DongBoHoaDonResponse
            ' as DongBoBienBan. Only the operation name passed to Invoke selects the other SOAP
            ' action.
            Dim results() As Object = Me.Invoke("DongBoBienBanTemplate", New Object() {dongBo})
            Return CType(results(0),DongBoHoaDonResponse)
        End Function
        
        Public Overloads Sub DongBoBienBanTemplateAsync(ByVal dongBo As DongBoBienBanRequest)
            Me.DongBoBienBanTemplateAsync(dongBo, Nothing)
        End Sub
        
        Public Overloads Sub DongBoBienBanTemplateAsync(ByVal dongBo As DongBoBienBanRequest, ByVal userState As Object)
            If (Me.DongBoBienBanTemplateOperationCompleted Is Nothing) Then
                Me.DongBoBienBanTemplateOperationCompleted = AddressOf Me.OnDongBoBienBanTemplateOperationCompleted
            End If
            ' This async form completes through DongBoBienBanTemplateCompleted, which is the only
            ' way to tell its completion from one of DongBoBienBan.
            Me.InvokeAsync("DongBoBienBanTemplate", New Object() {dongBo}, Me.DongBoBienBanTemplateOperationCompleted, userState)
        End Sub
        
        Private Sub OnDongBoBienBanTemplateOperationCompleted(ByVal arg As Object)
            If (Not (Me.DongBoBienBanTemplateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DongBoBienBanTemplateCompleted(Me, New DongBoBienBanTemplateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' DataType base64Binary sends filebyte as base64 text inside the XML, so the encoded field
        ''' is about four thirds of the file size. For example, a 3,000-byte file becomes 4,000
        ''' characters. The whole file is held in memory as one array for the call.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://vendor.example/inv/DongBoThongTinFileDinhKem", RequestNamespace:="http://vendor.example/inv/", ResponseNamespace:="http://vendor.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DongBoThongTinFileDinhKem(ByVal guid_dhoadon As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal filebyte() As Byte, ByVal filename As String, ByVal loai As String, ByVal duongdan As String, ByVal nguoitao As String) As Boolean
            ' The array order must match the signature: a string, then the byte array, then four
            ' strings. Swapping any of the four trailing strings compiles and is only visible as
            ' wrong values at the service.
            Dim results() As Object = Me.Invoke("DongBoThongTinFileDinhKem", New Object() {guid_dhoadon, filebyte, filename, loai, duongdan, nguoitao})
            ' Invoke has already turned a SOAP fault into an exception before this line, so a
            ' False result here is a value the service sent back.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub DongBoThongTinFileDinhKemAsync(ByVal guid_dhoadon As String, ByVal filebyte() As Byte, ByVal filename As String, ByVal loai As String, ByVal duongdan As String, ByVal nguoitao As String)
            Me.DongBoThongTinFileDinhKemAsync(guid_dhoadon, filebyte, filename, loai, duongdan, nguoitao, Nothing)
        End Sub
        
        ''' <summary>
        ''' The byte array and five strings go into the array in the same order as in the sync
        ''' method. Both paths must stay aligned because they build the same request.
        ''' </summary>
        Public Overloads Sub DongBoThongTinFileDinhKemAsync(ByVal guid_dhoadon As String, ByVal filebyte() As Byte, ByVal filename As String, ByVal loai As String, ByVal duongdan As String, ByVal nguoitao As String, ByVal userState As Object)
            If (Me.DongBoThongTinFileDinhKemOperationCompleted Is Nothing) Then
                Me.DongBoThongTinFileDinhKemOperationCompleted = AddressOf Me.OnDongBoThongTinFileDinhKemOperationCompleted
            End If
            Me.InvokeAsync("DongBoThongTinFileDinhKem", New Object() {guid_dhoadon, filebyte, filename, loai, duongdan, nguoitao}, Me.DongBoThongTinFileDinhKemOperationCompleted, userState)
        End Sub
        
        Private Sub OnDongBoThongTinFileDinhKemOperationCompleted(ByVal arg As Object)
            ' Without a DongBoThongTinFileDinhKemCompleted handler, the Boolean result and any
            ' error of the upload are discarded.
            If (Not (Me.DongBoThongTinFileDinhKemCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DongBoThongTinFileDinhKemCompleted(Me, New DongBoThongTinFileDinhKemCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This cancels the pending call started with this userState. A call can only be singled
        ''' out here if it was started with its own userState.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' This only forwards to the base class. Because it is declared Shadows, a call through
            ' a base-typed reference reaches the base method directly with the same effect.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' The empty test compares references, so only Nothing and the String.Empty instance
            ' itself return early. Any other string reaches New Uri, which throws
            ' UriFormatException on a relative or malformed value.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                ' A missing URL counts as not local, so the constructor and the Url setter treat
                ' it as a remote endpoint.
                Return false
            End If
            ' Port comes from the URL if it is written there, and otherwise from the scheme's
            ' default, for example 80 for http and 443 for https. Both of those defaults fall
            ' below 1024.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Both conditions must hold, and the host comparison ignores case, so LOCALHOST and
            ' localHost match alike.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
