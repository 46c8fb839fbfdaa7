Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace BRAVOVIA
    
    ''' <summary>
    ''' Client for the DongBoService SOAP binding. Every operation comes as a blocking method, two
    ''' Async overloads and a private completion handler that raises the matching Completed event.
    ''' The XmlInclude makes clsRequestBase known to the XML serializer when it builds the mappings
    ''' for these operations.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="DongBoServiceSoap", [Namespace]:="http://invoice-sync.example/inv/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(clsRequestBase))>  _
    Public Class DongBoService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Backs AuthenticationValue. Nothing in this class fills it in, so it stays Nothing until
        ''' the caller assigns it.
        ''' </summary>
        Private authenticationValueField As Authentication
        
        ''' <summary>
        ''' Each completion delegate is created by its Async method on first use and then reused.
        ''' Each one forwards to the On...OperationCompleted handler of the same operation.
        ''' </summary>
        Private ChotCaOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Like every callback field here, this stays Nothing until the matching two-argument Async
        ''' method first runs. The blocking ChotCaVFS call never reads or sets it.
        ''' </summary>
        Private ChotCaVFSOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' DongBoBill, Bill, Bill_VFS, ClearBill_VFS, Bill_Update and Bill_Delete all return
        ''' DongBoBillResponse, yet each keeps its own callback field. A completion is therefore
        ''' routed to the event of the operation that started it, never chosen by the payload type.
        ''' </summary>
        Private DongBoBillOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Bill shares its request and response types with DongBoBill, so only this field and the
        ''' action string keep the two completions apart.
        ''' </summary>
        Private BillOperationCompleted As System.Threading.SendOrPostCallback
        
        Private Bill_VFSOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Serves the one bill operation that sends four strings along with the request object. Its
        ''' argument array therefore has five elements instead of one.
        ''' </summary>
        Private ClearBill_VFSOperationCompleted As System.Threading.SendOrPostCallback
        
        Private Bill_UpdateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private Bill_DeleteOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LogPhanQuyenOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LogPhienBanOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetFileCloud and SaveFileCloud each keep their own callback even though the operations
        ''' are named alike. The two also take and return unrelated types.
        ''' </summary>
        Private GetFileCloudOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DangKyChiNhanhOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ChoPhepSuDungPhanMemOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LayThongTinChiNhanhOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LayThongTinDonHangOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LayThongTinDanhMucOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LayTongTinKhachHangOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LayThongTinDongBoBillOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LayThongTinPhatHanhOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveFileCloudOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LayThongTinTaiKhoanOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Callback for the only operation that carries no SOAP header. It is set up the same way
        ''' as the others.
        ''' </summary>
        Private LayThongTinHeThongOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GuiSMSOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SendEmailOperationCompleted As System.Threading.SendOrPostCallback
        
        Private BaoCaoTinhHinhXuatHoaDonOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SignServerOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetRangeSignOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DongBoThongTinHoaDonOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckViewAndLockHoaDonOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Last of the callback fields. Adding an operation means adding a field like these, a
        ''' matching event, the blocking method, both Async overloads and the handler, all spelled
        ''' consistently.
        ''' </summary>
        Private UnlockViewHoaDonOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the credentials count as decided, either by the caller through
        ''' UseDefaultCredentials or by the constructor for a non-local URL. The Url setter resets
        ''' credentials only while this is False.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Takes its address from the application settings and does nothing else. No request is
        ''' sent and AuthenticationValue stays Nothing, so the object can be built before any header
        ''' is known.
        ''' </summary>
        Public Sub New()
            ' The base constructor must run first, because the shadowed Url setter called next
            ' reads MyBase.Url and may write MyBase.UseDefaultCredentials.
            MyBase.New
            ' The assignment runs through the shadowed Url setter. A settings value that is not an
            ' absolute URI makes the constructor throw, because the check below parses it with
            ' System.Uri.
            Me.Url = Global.BRAVOVIA_WS.My.MySettings.Default.BRAVOVIA_WS_BRAVOVIA_DongBoService
            ' Default credentials are switched on automatically only for a localhost URL on port
            ' 1024 or higher. Every other address leaves them at the base class setting.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowed UseDefaultCredentials setter, which sets
                ' useDefaultCredentialsSetExplicitly to True. That is why the next statement puts
                ' it back to False and must stay after this one. Reversing the two would leave the
                ' flag True, and a later move to a remote URL would keep the local credentials.
                Me.UseDefaultCredentials = true
                ' Left False so that a later move to a non-local URL may switch the credentials
                ' back off.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Marked explicit for any non-local address, so the Url setter never changes
                ' credentials the caller did not ask to change.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Sent as a SOAP header with every operation except LayThongTinHeThong. Assign it before
        ''' the first call that needs it.
        ''' </summary>
        Public Property AuthenticationValue() As Authentication
            Get
                ' Returns the stored object itself rather than a copy. A caller that changes
                ' fields on the returned Authentication therefore changes what later
                ' header-carrying calls send, without assigning the property again.
                Return Me.authenticationValueField
            End Get
            Set
                ' Nothing is checked here; any value, Nothing included, is stored as given. The
                ' SoapHeader attributes read this property by name when each call builds its
                ' message.
                Me.authenticationValueField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base Url so that moving from a local test host to another server drops the
        ''' default credentials the constructor switched on. Shadows is not virtual, so code holding
        ''' this object through a SoapHttpClientProtocol reference calls the base property and skips
        ''' this logic.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                ' Reads the same storage as the base property, so both routes report one address.
                ' Only assignment behaves differently between the shadowed and the base property.
                Return MyBase.Url
            End Get
            Set
                ' The credentials are switched off only when all three hold: the current URL is a
                ' localhost address on port 1024 or higher, nobody has assigned
                ' UseDefaultCredentials, and the new URL is not local. Moving from a localhost URL
                ' on port 8080 to a remote host turns default credentials off. Moving between two
                ' localhost ports leaves them on. Because AndAlso short-circuits, the new value is
                ' parsed only when the current URL is local and the flag is still False, so only
                ' then can a malformed value throw before anything is assigned.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This sets MyBase directly rather than the shadowed property, so the
                    ' automatic change does not count as an explicit choice and
                    ' useDefaultCredentialsSetExplicitly stays False.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The base URL is assigned last because the checks above read the old address from
                ' MyBase.Url. Assigning it first would make the old and new values look the same.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property only to record that the caller made a choice, which the Url
        ''' setter then respects.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                ' Reads the base value directly. The getter does not consult
                ' useDefaultCredentialsSetExplicitly, so it reports the current setting whether
                ' the constructor, the Url setter or a caller produced it.
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Any assignment marks the choice as explicit, even one that repeats the current
                ' value. From then on, changing Url never alters the credentials.
                MyBase.UseDefaultCredentials = value
                ' Apart from the constructor, nothing sets this flag back to False. After one
                ' assignment through this property, the Url setter leaves credentials alone for
                ' the rest of the object's life.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Each Completed event is raised only for calls started through the matching Async method,
        ''' never for the blocking ones.
        ''' </summary>
        Public Event ChotCaCompleted As ChotCaCompletedEventHandler
        
        ''' <summary>
        ''' Raised from OnChotCaVFSOperationCompleted. Attaching a handler after a ChotCaVFSAsync
        ''' call has started still works, because the handler checks for listeners only when the
        ''' call completes.
        ''' </summary>
        Public Event ChotCaVFSCompleted As ChotCaVFSCompletedEventHandler
        
        Public Event DongBoBillCompleted As DongBoBillCompletedEventHandler
        
        ''' <summary>
        ''' BillCompleted and DongBoBillCompleted carry the same response type but fire for
        ''' different operations. Subscribe to the one matching the Async method actually called.
        ''' </summary>
        Public Event BillCompleted As BillCompletedEventHandler
        
        Public Event Bill_VFSCompleted As Bill_VFSCompletedEventHandler
        
        ''' <summary>
        ''' The only bill event whose operation sends extra string arguments. Its handler sees the
        ''' same four parts of the completion as every other event: result array, error, cancelled
        ''' flag and userState.
        ''' </summary>
        Public Event ClearBill_VFSCompleted As ClearBill_VFSCompletedEventHandler
        
        Public Event Bill_UpdateCompleted As Bill_UpdateCompletedEventHandler
        
        Public Event Bill_DeleteCompleted As Bill_DeleteCompletedEventHandler
        
        ''' <summary>
        ''' LogPhanQuyenCompleted and LogPhienBanCompleted are separate events even though both
        ''' operations take a single request object. Each reports only its own calls.
        ''' </summary>
        Public Event LogPhanQuyenCompleted As LogPhanQuyenCompletedEventHandler
        
        Public Event LogPhienBanCompleted As LogPhienBanCompletedEventHandler
        
        ''' <summary>
        ''' GetFileCloudCompleted fires for calls started by GetFileCloudAsync. SaveFileCloudAsync
        ''' reports through SaveFileCloudCompleted.
        ''' </summary>
        Public Event GetFileCloudCompleted As GetFileCloudCompletedEventHandler
        
        Public Event DangKyChiNhanhCompleted As DangKyChiNhanhCompletedEventHandler
        
        ''' <summary>
        ''' The only event whose operation returns a Decimal rather than an object or a string.
        ''' </summary>
        Public Event ChoPhepSuDungPhanMemCompleted As ChoPhepSuDungPhanMemCompletedEventHandler
        
        Public Event LayThongTinChiNhanhCompleted As LayThongTinChiNhanhCompletedEventHandler
        
        Public Event LayThongTinDonHangCompleted As LayThongTinDonHangCompletedEventHandler
        
        Public Event LayThongTinDanhMucCompleted As LayThongTinDanhMucCompletedEventHandler
        
        Public Event LayTongTinKhachHangCompleted As LayTongTinKhachHangCompletedEventHandler
        
        ''' <summary>
        ''' LayThongTinDongBoBillCompleted fires for a call whose response type matches
        ''' LayThongTinChiNhanh's. The two events stay separate even so.
        ''' </summary>
        Public Event LayThongTinDongBoBillCompleted As LayThongTinDongBoBillCompletedEventHandler
        
        Public Event LayThongTinPhatHanhCompleted As LayThongTinPhatHanhCompletedEventHandler
        
        Public Event SaveFileCloudCompleted As SaveFileCloudCompletedEventHandler
        
        Public Event LayThongTinTaiKhoanCompleted As LayThongTinTaiKhoanCompletedEventHandler
        
        ''' <summary>
        ''' Fires for the header-less operation. Its handler can run even when AuthenticationValue
        ''' was never assigned.
        ''' </summary>
        Public Event LayThongTinHeThongCompleted As LayThongTinHeThongCompletedEventHandler
        
        Public Event GuiSMSCompleted As GuiSMSCompletedEventHandler
        
        Public Event SendEmailCompleted As SendEmailCompletedEventHandler
        
        Public Event BaoCaoTinhHinhXuatHoaDonCompleted As BaoCaoTinhHinhXuatHoaDonCompletedEventHandler
        
        ''' <summary>
        ''' SignServerCompleted and GetRangeSignCompleted belong to operations that take plain
        ''' values instead of request objects.
        ''' </summary>
        Public Event SignServerCompleted As SignServerCompletedEventHandler
        
        Public Event GetRangeSignCompleted As GetRangeSignCompletedEventHandler
        
        Public Event DongBoThongTinHoaDonCompleted As DongBoThongTinHoaDonCompletedEventHandler
        
        ''' <summary>
        ''' CheckViewAndLockHoaDonCompleted and UnlockViewHoaDonCompleted come from operations with
        ''' identical signatures. Attach each handler to the event of the call it should follow.
        ''' </summary>
        Public Event CheckViewAndLockHoaDonCompleted As CheckViewAndLockHoaDonCompletedEventHandler
        
        ''' <summary>
        ''' Last event. Each event here is declared with its own handler type, so handlers for
        ''' different operations are not interchangeable at compile time.
        ''' </summary>
        Public Event UnlockViewHoaDonCompleted As UnlockViewHoaDonCompletedEventHandler
        
        ''' <summary>
        ''' The header attribute names the AuthenticationValue property by string, so renaming that
        ''' property breaks every header-carrying operation at run time, not at compile time. The
        ''' action and namespaces must match the server's binding exactly. With Literal use and
        ''' Wrapped style, the parameters travel as child elements of one element named after the
        ''' operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/ChotCa", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ChotCa(ByVal dongBo As ChotCaRequest) As ChotCaResponse
            ' Invoke finds the operation's metadata by this method name, so the string must match
            ' the name of the enclosing method. The argument array must follow the method's
            ' parameter order. Element 0 of the results is the return value. A SOAP fault is
            ' thrown here as an exception rather than returned as Nothing.
            Dim results() As Object = Me.Invoke("ChotCa", New Object() {dongBo})
            ' If results(0) is Nothing, the cast yields Nothing instead of throwing. Callers
            ' should check the response before reading its members.
            Return CType(results(0),ChotCaResponse)
        End Function
        
        ''' <summary>
        ''' Starts the call with no userState, so the completed event cannot tell this call apart
        ''' from another concurrent call to the same operation.
        ''' </summary>
        Public Overloads Sub ChotCaAsync(ByVal dongBo As ChotCaRequest)
            ' Only a pass-through. Everything about starting the call lives in the two-argument
            ' overload, so any change belongs there.
            Me.ChotCaAsync(dongBo, Nothing)
        End Sub
        
        ''' <summary>
        ''' The callback delegate is created on the first asynchronous call and reused for every
        ''' later one. userState comes back in the completed event and is the key CancelAsync uses,
        ''' so give each concurrent call that may be cancelled its own value.
        ''' </summary>
        Public Overloads Sub ChotCaAsync(ByVal dongBo As ChotCaRequest, ByVal userState As Object)
            ' Checking for Nothing keeps one delegate per client object, so repeated calls do not
            ' allocate a new delegate each time.
            If (Me.ChotCaOperationCompleted Is Nothing) Then
                ' The delegate is bound to Me. The base class calls the handler on this same
                ' client instance, which is how the handler can reach its own event field.
                Me.ChotCaOperationCompleted = AddressOf Me.OnChotCaOperationCompleted
            End If
            ' Returns as soon as the call is queued. The result, or any fault, arrives later
            ' through OnChotCaOperationCompleted. The argument array holds a reference to the
            ' caller's dongBo object itself, not a copy of its contents.
            Me.InvokeAsync("ChotCa", New Object() {dongBo}, Me.ChotCaOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when the asynchronous call ends, whether it succeeded, failed or was cancelled.
        ''' With no handler attached, the result is discarded and nothing is raised. Failures arrive
        ''' in invokeArgs.Error instead of being thrown.
        ''' </summary>
        Private Sub OnChotCaOperationCompleted(ByVal arg As Object)
            ' ChotCaCompletedEvent is the backing field Visual Basic creates for the
            ' ChotCaCompleted event. It is Nothing while no handler is attached, and every
            ' On...OperationCompleted handler below checks its own event the same way.
            If (Not (Me.ChotCaCompletedEvent) Is Nothing) Then
                ' The base class passes an InvokeCompletedEventArgs typed as Object. This cast
                ' recovers it so its four parts can be copied into the operation's own argument
                ' type.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The whole Results array is passed, not just element 0. Handlers should test
                ' Error and Cancelled before using any result, because a failed or cancelled call
                ' has no meaningful response.
                RaiseEvent ChotCaCompleted(Me, New ChotCaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same shape as ChotCa but with its own request, response and action. The server tells the
        ''' two apart only by the action and the wrapper element name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/ChotCaVFS", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ChotCaVFS(ByVal dongBo As ChotCaVFSRequest) As ChotCaVFSResponse
            ' A fault from the server reaches the caller as an exception here, the same as with
            ' ChotCa.
            Dim results() As Object = Me.Invoke("ChotCaVFS", New Object() {dongBo})
            Return CType(results(0),ChotCaVFSResponse)
        End Function
        
        Public Overloads Sub ChotCaVFSAsync(ByVal dongBo As ChotCaVFSRequest)
            Me.ChotCaVFSAsync(dongBo, Nothing)
        End Sub
        
        Public Overloads Sub ChotCaVFSAsync(ByVal dongBo As ChotCaVFSRequest, ByVal userState As Object)
            If (Me.ChotCaVFSOperationCompleted Is Nothing) Then
                Me.ChotCaVFSOperationCompleted = AddressOf Me.OnChotCaVFSOperationCompleted
            End If
            Me.InvokeAsync("ChotCaVFS", New Object() {dongBo}, Me.ChotCaVFSOperationCompleted, userState)
        End Sub
        
        Private Sub OnChotCaVFSOperationCompleted(ByVal arg As Object)
            If (Not (Me.ChotCaVFSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raised only when ChotCaVFSCompleted has at least one handler attached. Otherwise
                ' the completion is dropped without any trace.
                RaiseEvent ChotCaVFSCompleted(Me, New ChotCaVFSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The parameter name dongBo becomes the name of the child element inside the wrapper.
        ''' Renaming the parameter changes the message the server receives, even though every caller
        ''' still compiles.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/DongBoBill", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DongBoBill(ByVal dongBo As DongBoBillRequest) As DongBoBillResponse
            Dim results() As Object = Me.Invoke("DongBoBill", New Object() {dongBo})
            ' The cast to DongBoBillResponse is the same one used by the five other bill
            ' operations that share this response type.
            Return CType(results(0),DongBoBillResponse)
        End Function
        
        Public Overloads Sub DongBoBillAsync(ByVal dongBo As DongBoBillRequest)
            Me.DongBoBillAsync(dongBo, Nothing)
        End Sub
        
        Public Overloads Sub DongBoBillAsync(ByVal dongBo As DongBoBillRequest, ByVal userState As Object)
            If (Me.DongBoBillOperationCompleted Is Nothing) Then
                Me.DongBoBillOperationCompleted = AddressOf Me.OnDongBoBillOperationCompleted
            End If
            ' The action string here and the one in the blocking DongBoBill must stay the same as
            ' the method name, because InvokeAsync finds its metadata through that string as well.
            Me.InvokeAsync("DongBoBill", New Object() {dongBo}, Me.DongBoBillOperationCompleted, userState)
        End Sub
        
        Private Sub OnDongBoBillOperationCompleted(ByVal arg As Object)
            If (Not (Me.DongBoBillCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DongBoBillCompleted(Me, New DongBoBillCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same argument and result types as DongBoBill, differing only in action and wrapper name.
        ''' Calling the wrong one of these compiles cleanly but reaches a different server
        ''' operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/Bill", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Bill(ByVal dongBo As DongBoBillRequest) As DongBoBillResponse
            ' The server sees a different wrapper element than for DongBoBill, even though dongBo
            ' is serialized the same way.
            Dim results() As Object = Me.Invoke("Bill", New Object() {dongBo})
            Return CType(results(0),DongBoBillResponse)
        End Function
        
        Public Overloads Sub BillAsync(ByVal dongBo As DongBoBillRequest)
            Me.BillAsync(dongBo, Nothing)
        End Sub
        
        Public Overloads Sub BillAsync(ByVal dongBo As DongBoBillRequest, ByVal userState As Object)
            If (Me.BillOperationCompleted Is Nothing) Then
                Me.BillOperationCompleted = AddressOf Me.OnBillOperationCompleted
            End If
            Me.InvokeAsync("Bill", New Object() {dongBo}, Me.BillOperationCompleted, userState)
        End Sub
        
        Private Sub OnBillOperationCompleted(ByVal arg As Object)
            If (Not (Me.BillCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent BillCompleted(Me, New BillCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same types again, with its own action. Like Bill, the difference between this method and
        ''' its siblings is visible only in the attributes and the Invoke string.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/Bill_VFS", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Bill_VFS(ByVal dongBo As DongBoBillRequest) As DongBoBillResponse
            Dim results() As Object = Me.Invoke("Bill_VFS", New Object() {dongBo})
            Return CType(results(0),DongBoBillResponse)
        End Function
        
        Public Overloads Sub Bill_VFSAsync(ByVal dongBo As DongBoBillRequest)
            Me.Bill_VFSAsync(dongBo, Nothing)
        End Sub
        
        Public Overloads Sub Bill_VFSAsync(ByVal dongBo As DongBoBillRequest, ByVal userState As Object)
            If (Me.Bill_VFSOperationCompleted Is Nothing) Then
                Me.Bill_VFSOperationCompleted = AddressOf Me.OnBill_VFSOperationCompleted
            End If
            ' Two concurrent Bill_VFSAsync calls without userState both complete through
            ' Bill_VFSCompleted, with nothing to tell their results apart.
            Me.InvokeAsync("Bill_VFS", New Object() {dongBo}, Me.Bill_VFSOperationCompleted, userState)
        End Sub
        
        Private Sub OnBill_VFSOperationCompleted(ByVal arg As Object)
            If (Not (Me.Bill_VFSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Bill_VFSCompleted(Me, New Bill_VFSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The only bill operation with extra parameters. The four strings after dongBo travel as
        ''' sibling elements named after the parameters.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/ClearBill_VFS", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ClearBill_VFS(ByVal dongBo As DongBoBillRequest, ByVal str As String, ByVal mst As String, ByVal ma_cn As String, ByVal ngay As String) As DongBoBillResponse
            ' Array order must be dongBo, str, mst, ma_cn, ngay, as in the signature. All four
            ' strings share one type, so swapping two compiles and quietly sends values under the
            ' wrong element names. ngay is a String, so its text goes out exactly as the caller
            ' formats it.
            Dim results() As Object = Me.Invoke("ClearBill_VFS", New Object() {dongBo, str, mst, ma_cn, ngay})
            Return CType(results(0),DongBoBillResponse)
        End Function
        
        Public Overloads Sub ClearBill_VFSAsync(ByVal dongBo As DongBoBillRequest, ByVal str As String, ByVal mst As String, ByVal ma_cn As String, ByVal ngay As String)
            ' The five operation arguments are forwarded unchanged and userState is Nothing.
            Me.ClearBill_VFSAsync(dongBo, str, mst, ma_cn, ngay, Nothing)
        End Sub
        
        Public Overloads Sub ClearBill_VFSAsync(ByVal dongBo As DongBoBillRequest, ByVal str As String, ByVal mst As String, ByVal ma_cn As String, ByVal ngay As String, ByVal userState As Object)
            If (Me.ClearBill_VFSOperationCompleted Is Nothing) Then
                Me.ClearBill_VFSOperationCompleted = AddressOf Me.OnClearBill_VFSOperationCompleted
            End If
            ' The same five-element order is repeated here. Any change to the parameters has to be
            ' made in the blocking method, both Async overloads and both argument arrays.
            Me.InvokeAsync("ClearBill_VFS", New Object() {dongBo, str, mst, ma_cn, ngay}, Me.ClearBill_VFSOperationCompleted, userState)
        End Sub
        
        Private Sub OnClearBill_VFSOperationCompleted(ByVal arg As Object)
            If (Not (Me.ClearBill_VFSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ClearBill_VFSCompleted(Me, New ClearBill_VFSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes and returns the same types as Bill. Only the action and the wrapper element
        ''' differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/Bill_Update", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Bill_Update(ByVal dongBo As DongBoBillRequest) As DongBoBillResponse
            Dim results() As Object = Me.Invoke("Bill_Update", New Object() {dongBo})
            Return CType(results(0),DongBoBillResponse)
        End Function
        
        Public Overloads Sub Bill_UpdateAsync(ByVal dongBo As DongBoBillRequest)
            Me.Bill_UpdateAsync(dongBo, Nothing)
        End Sub
        
        Public Overloads Sub Bill_UpdateAsync(ByVal dongBo As DongBoBillRequest, ByVal userState As Object)
            If (Me.Bill_UpdateOperationCompleted Is Nothing) Then
                Me.Bill_UpdateOperationCompleted = AddressOf Me.OnBill_UpdateOperationCompleted
            End If
            Me.InvokeAsync("Bill_Update", New Object() {dongBo}, Me.Bill_UpdateOperationCompleted, userState)
        End Sub
        
        Private Sub OnBill_UpdateOperationCompleted(ByVal arg As Object)
            If (Not (Me.Bill_UpdateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Bill_UpdateCompleted(Me, New Bill_UpdateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same types again. Whatever makes this call differ from Bill_Update or Bill lies in the
        ''' server operation the action selects, not in anything this client sends differently.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/Bill_Delete", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Bill_Delete(ByVal dongBo As DongBoBillRequest) As DongBoBillResponse
            Dim results() As Object = Me.Invoke("Bill_Delete", New Object() {dongBo})
            Return CType(results(0),DongBoBillResponse)
        End Function
        
        Public Overloads Sub Bill_DeleteAsync(ByVal dongBo As DongBoBillRequest)
            Me.Bill_DeleteAsync(dongBo, Nothing)
        End Sub
        
        Public Overloads Sub Bill_DeleteAsync(ByVal dongBo As DongBoBillRequest, ByVal userState As Object)
            If (Me.Bill_DeleteOperationCompleted Is Nothing) Then
                Me.Bill_DeleteOperationCompleted = AddressOf Me.OnBill_DeleteOperationCompleted
            End If
            ' As with every Async method here, a fault surfaces only in the completed event's
            ' Error, never as an exception from this call.
            Me.InvokeAsync("Bill_Delete", New Object() {dongBo}, Me.Bill_DeleteOperationCompleted, userState)
        End Sub
        
        Private Sub OnBill_DeleteOperationCompleted(ByVal arg As Object)
            If (Not (Me.Bill_DeleteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Bill_DeleteCompleted(Me, New Bill_DeleteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Request type PhanQuyenRequest pairs with LogPhanQuyenResponse. The request and response
        ''' type names do not follow one pattern, so check both when changing the signature.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/LogPhanQuyen", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LogPhanQuyen(ByVal dongBo As PhanQuyenRequest) As LogPhanQuyenResponse
            Dim results() As Object = Me.Invoke("LogPhanQuyen", New Object() {dongBo})
            ' A missing response element makes this return Nothing rather than throw.
            Return CType(results(0),LogPhanQuyenResponse)
        End Function
        
        Public Overloads Sub LogPhanQuyenAsync(ByVal dongBo As PhanQuyenRequest)
            Me.LogPhanQuyenAsync(dongBo, Nothing)
        End Sub
        
        Public Overloads Sub LogPhanQuyenAsync(ByVal dongBo As PhanQuyenRequest, ByVal userState As Object)
            If (Me.LogPhanQuyenOperationCompleted Is Nothing) Then
                Me.LogPhanQuyenOperationCompleted = AddressOf Me.OnLogPhanQuyenOperationCompleted
            End If
            Me.InvokeAsync("LogPhanQuyen", New Object() {dongBo}, Me.LogPhanQuyenOperationCompleted, userState)
        End Sub
        
        Private Sub OnLogPhanQuyenOperationCompleted(ByVal arg As Object)
            If (Not (Me.LogPhanQuyenCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LogPhanQuyenCompleted(Me, New LogPhanQuyenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Single request object, same pattern as LogPhanQuyen but with its own types and action.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/LogPhienBan", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LogPhienBan(ByVal dongBo As PhienBanRequest) As LogPhienBanResponse
            Dim results() As Object = Me.Invoke("LogPhienBan", New Object() {dongBo})
            Return CType(results(0),LogPhienBanResponse)
        End Function
        
        Public Overloads Sub LogPhienBanAsync(ByVal dongBo As PhienBanRequest)
            Me.LogPhienBanAsync(dongBo, Nothing)
        End Sub
        
        Public Overloads Sub LogPhienBanAsync(ByVal dongBo As PhienBanRequest, ByVal userState As Object)
            If (Me.LogPhienBanOperationCompleted Is Nothing) Then
                Me.LogPhienBanOperationCompleted = AddressOf Me.OnLogPhienBanOperationCompleted
            End If
            Me.InvokeAsync("LogPhienBan", New Object() {dongBo}, Me.LogPhienBanOperationCompleted, userState)
        End Sub
        
        Private Sub OnLogPhienBanOperationCompleted(ByVal arg As Object)
            If (Not (Me.LogPhienBanCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LogPhienBanCompleted(Me, New LogPhienBanCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes four plain strings instead of a request object. Each becomes a child element named
        ''' after its parameter, capitalized as written: MaSoThue, Nam, MauSo, KyHieu.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/GetFileCloud", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetFileCloud(ByVal MaSoThue As String, ByVal Nam As String, ByVal MauSo As String, ByVal KyHieu As String) As GetFileHoaDonResponse
            ' Order in the array must follow the signature. Nam is a String here, so any
            ' numeric-looking value is sent exactly as the caller writes it.
            Dim results() As Object = Me.Invoke("GetFileCloud", New Object() {MaSoThue, Nam, MauSo, KyHieu})
            Return CType(results(0),GetFileHoaDonResponse)
        End Function
        
        Public Overloads Sub GetFileCloudAsync(ByVal MaSoThue As String, ByVal Nam As String, ByVal MauSo As String, ByVal KyHieu As String)
            Me.GetFileCloudAsync(MaSoThue, Nam, MauSo, KyHieu, Nothing)
        End Sub
        
        Public Overloads Sub GetFileCloudAsync(ByVal MaSoThue As String, ByVal Nam As String, ByVal MauSo As String, ByVal KyHieu As String, ByVal userState As Object)
            If (Me.GetFileCloudOperationCompleted Is Nothing) Then
                Me.GetFileCloudOperationCompleted = AddressOf Me.OnGetFileCloudOperationCompleted
            End If
            ' The four strings are repeated in the same order for the asynchronous call.
            Me.InvokeAsync("GetFileCloud", New Object() {MaSoThue, Nam, MauSo, KyHieu}, Me.GetFileCloudOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetFileCloudOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetFileCloudCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetFileCloudCompleted(Me, New GetFileCloudCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Six string parameters. Each is sent as its own element, in the order listed.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/DangKyChiNhanh", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DangKyChiNhanh(ByVal maChiNhanh As String, ByVal tenChiNhanh As String, ByVal maSoThue As String, ByVal diaChi As String, ByVal soDienThoai As String, ByVal soFax As String) As DongBoChiNhanhResponse
            ' With six arguments of one type, a swapped pair compiles without warning. Keep this
            ' array and the one in the Async overload in exactly this order.
            Dim results() As Object = Me.Invoke("DangKyChiNhanh", New Object() {maChiNhanh, tenChiNhanh, maSoThue, diaChi, soDienThoai, soFax})
            Return CType(results(0),DongBoChiNhanhResponse)
        End Function
        
        Public Overloads Sub DangKyChiNhanhAsync(ByVal maChiNhanh As String, ByVal tenChiNhanh As String, ByVal maSoThue As String, ByVal diaChi As String, ByVal soDienThoai As String, ByVal soFax As String)
            Me.DangKyChiNhanhAsync(maChiNhanh, tenChiNhanh, maSoThue, diaChi, soDienThoai, soFax, Nothing)
        End Sub
        
        Public Overloads Sub DangKyChiNhanhAsync(ByVal maChiNhanh As String, ByVal tenChiNhanh As String, ByVal maSoThue As String, ByVal diaChi As String, ByVal soDienThoai As String, ByVal soFax As String, ByVal userState As Object)
            If (Me.DangKyChiNhanhOperationCompleted Is Nothing) Then
                Me.DangKyChiNhanhOperationCompleted = AddressOf Me.OnDangKyChiNhanhOperationCompleted
            End If
            ' The second copy of the six-element array. It must stay in step with the blocking
            ' call above.
            Me.InvokeAsync("DangKyChiNhanh", New Object() {maChiNhanh, tenChiNhanh, maSoThue, diaChi, soDienThoai, soFax}, Me.DangKyChiNhanhOperationCompleted, userState)
        End Sub
        
        Private Sub OnDangKyChiNhanhOperationCompleted(ByVal arg As Object)
            If (Not (Me.DangKyChiNhanhCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DangKyChiNhanhCompleted(Me, New DangKyChiNhanhCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns a bare Decimal rather than a response object, so there is no status field to
        ''' inspect. Failures come back only as exceptions.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/ChoPhepSuDungPhanMem", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ChoPhepSuDungPhanMem(ByVal MST As String, ByVal MA_CN As String) As Decimal
            Dim results() As Object = Me.Invoke("ChoPhepSuDungPhanMem", New Object() {MST, MA_CN})
            ' The result is Object, and CType converts it to Decimal. Under Option Strict Off, a
            ' Nothing value converts to 0, which cannot be told apart from a real zero.
            Return CType(results(0),Decimal)
        End Function
        
        Public Overloads Sub ChoPhepSuDungPhanMemAsync(ByVal MST As String, ByVal MA_CN As String)
            Me.ChoPhepSuDungPhanMemAsync(MST, MA_CN, Nothing)
        End Sub
        
        Public Overloads Sub ChoPhepSuDungPhanMemAsync(ByVal MST As String, ByVal MA_CN As String, ByVal userState As Object)
            If (Me.ChoPhepSuDungPhanMemOperationCompleted Is Nothing) Then
                Me.ChoPhepSuDungPhanMemOperationCompleted = AddressOf Me.OnChoPhepSuDungPhanMemOperationCompleted
            End If
            Me.InvokeAsync("ChoPhepSuDungPhanMem", New Object() {MST, MA_CN}, Me.ChoPhepSuDungPhanMemOperationCompleted, userState)
        End Sub
        
        Private Sub OnChoPhepSuDungPhanMemOperationCompleted(ByVal arg As Object)
            If (Not (Me.ChoPhepSuDungPhanMemCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ChoPhepSuDungPhanMemCompleted(Me, New ChoPhepSuDungPhanMemCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Parameter order is maChiNhanh then maSoThue. LayThongTinDongBoBill takes maSoThue first
        ''' and LayThongTinDanhMuc puts maChiNhanh second, so copying a call between them needs
        ''' care.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/LayThongTinChiNhanh", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LayThongTinChiNhanh(ByVal maChiNhanh As String, ByVal maSoThue As String) As ThongTinChiNhanhResponse
            ' Only two arguments, both strings. The order here fixes the order of the elements in
            ' the wrapper.
            Dim results() As Object = Me.Invoke("LayThongTinChiNhanh", New Object() {maChiNhanh, maSoThue})
            Return CType(results(0),ThongTinChiNhanhResponse)
        End Function
        
        Public Overloads Sub LayThongTinChiNhanhAsync(ByVal maChiNhanh As String, ByVal maSoThue As String)
            Me.LayThongTinChiNhanhAsync(maChiNhanh, maSoThue, Nothing)
        End Sub
        
        Public Overloads Sub LayThongTinChiNhanhAsync(ByVal maChiNhanh As String, ByVal maSoThue As String, ByVal userState As Object)
            If (Me.LayThongTinChiNhanhOperationCompleted Is Nothing) Then
                Me.LayThongTinChiNhanhOperationCompleted = AddressOf Me.OnLayThongTinChiNhanhOperationCompleted
            End If
            Me.InvokeAsync("LayThongTinChiNhanh", New Object() {maChiNhanh, maSoThue}, Me.LayThongTinChiNhanhOperationCompleted, userState)
        End Sub
        
        Private Sub OnLayThongTinChiNhanhOperationCompleted(ByVal arg As Object)
            If (Not (Me.LayThongTinChiNhanhCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LayThongTinChiNhanhCompleted(Me, New LayThongTinChiNhanhCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The brackets around date only let the keyword Date serve as a parameter name. On the
        ''' wire the element is still named date.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/LayThongTinDonHang", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LayThongTinDonHang(ByVal maCN As String, ByVal [date] As String) As ThongTinDonHangResponse
            ' [date] is a String, not a Date, so no date formatting happens in this class.
            ' Whatever text the caller passes is sent.
            Dim results() As Object = Me.Invoke("LayThongTinDonHang", New Object() {maCN, [date]})
            Return CType(results(0),ThongTinDonHangResponse)
        End Function
        
        Public Overloads Sub LayThongTinDonHangAsync(ByVal maCN As String, ByVal [date] As String)
            Me.LayThongTinDonHangAsync(maCN, [date], Nothing)
        End Sub
        
        Public Overloads Sub LayThongTinDonHangAsync(ByVal maCN As String, ByVal [date] As String, ByVal userState As Object)
            If (Me.LayThongTinDonHangOperationCompleted Is Nothing) Then
                Me.LayThongTinDonHangOperationCompleted = AddressOf Me.OnLayThongTinDonHangOperationCompleted
            End If
            Me.InvokeAsync("LayThongTinDonHang", New Object() {maCN, [date]}, Me.LayThongTinDonHangOperationCompleted, userState)
        End Sub
        
        Private Sub OnLayThongTinDonHangOperationCompleted(ByVal arg As Object)
            If (Not (Me.LayThongTinDonHangCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LayThongTinDonHangCompleted(Me, New LayThongTinDonHangCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Three strings, with tenBangDanhMuc first. Its value is sent as is, and the server
        ''' decides what it accepts.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/LayThongTinDanhMuc", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LayThongTinDanhMuc(ByVal tenBangDanhMuc As String, ByVal maChiNhanh As String, ByVal maSoThue As String) As ThongTinDanhMucResponse
            ' The argument order must match the signature: tenBangDanhMuc, maChiNhanh, maSoThue.
            Dim results() As Object = Me.Invoke("LayThongTinDanhMuc", New Object() {tenBangDanhMuc, maChiNhanh, maSoThue})
            Return CType(results(0),ThongTinDanhMucResponse)
        End Function
        
        Public Overloads Sub LayThongTinDanhMucAsync(ByVal tenBangDanhMuc As String, ByVal maChiNhanh As String, ByVal maSoThue As String)
            Me.LayThongTinDanhMucAsync(tenBangDanhMuc, maChiNhanh, maSoThue, Nothing)
        End Sub
        
        Public Overloads Sub LayThongTinDanhMucAsync(ByVal tenBangDanhMuc As String, ByVal maChiNhanh As String, ByVal maSoThue As String, ByVal userState As Object)
            If (Me.LayThongTinDanhMucOperationCompleted Is Nothing) Then
                Me.LayThongTinDanhMucOperationCompleted = AddressOf Me.OnLayThongTinDanhMucOperationCompleted
            End If
            Me.InvokeAsync("LayThongTinDanhMuc", New Object() {tenBangDanhMuc, maChiNhanh, maSoThue}, Me.LayThongTinDanhMucOperationCompleted, userState)
        End Sub
        
        Private Sub OnLayThongTinDanhMucOperationCompleted(ByVal arg As Object)
            If (Not (Me.LayThongTinDanhMucCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LayThongTinDanhMucCompleted(Me, New LayThongTinDanhMucCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The action and the method name share the spelling LayTongTinKhachHang. Because Invoke
        ''' matches by name, the method cannot be renamed without also changing the server-facing
        ''' action.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/LayTongTinKhachHang", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LayTongTinKhachHang(ByVal maSoThue As String) As KhachHangResponse
            ' The single string is sent as a maSoThue element inside the wrapper.
            Dim results() As Object = Me.Invoke("LayTongTinKhachHang", New Object() {maSoThue})
            Return CType(results(0),KhachHangResponse)
        End Function
        
        Public Overloads Sub LayTongTinKhachHangAsync(ByVal maSoThue As String)
            Me.LayTongTinKhachHangAsync(maSoThue, Nothing)
        End Sub
        
        Public Overloads Sub LayTongTinKhachHangAsync(ByVal maSoThue As String, ByVal userState As Object)
            If (Me.LayTongTinKhachHangOperationCompleted Is Nothing) Then
                Me.LayTongTinKhachHangOperationCompleted = AddressOf Me.OnLayTongTinKhachHangOperationCompleted
            End If
            Me.InvokeAsync("LayTongTinKhachHang", New Object() {maSoThue}, Me.LayTongTinKhachHangOperationCompleted, userState)
        End Sub
        
        Private Sub OnLayTongTinKhachHangOperationCompleted(ByVal arg As Object)
            If (Not (Me.LayTongTinKhachHangCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LayTongTinKhachHangCompleted(Me, New LayTongTinKhachHangCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns ThongTinChiNhanhResponse, the same type as LayThongTinChiNhanh, although the
        ''' action differs.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/LayThongTinDongBoBill", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LayThongTinDongBoBill(ByVal maSoThue As String, ByVal maChiNhanh As String, ByVal Ngay As Date, ByVal soBill As String) As ThongTinChiNhanhResponse
            ' Ngay is a Date. Boxing it into the Object array copies the value, and the XML
            ' serializer writes it as a date-time value, not as caller-formatted text as the
            ' String date parameters elsewhere are sent.
            Dim results() As Object = Me.Invoke("LayThongTinDongBoBill", New Object() {maSoThue, maChiNhanh, Ngay, soBill})
            Return CType(results(0),ThongTinChiNhanhResponse)
        End Function
        
        Public Overloads Sub LayThongTinDongBoBillAsync(ByVal maSoThue As String, ByVal maChiNhanh As String, ByVal Ngay As Date, ByVal soBill As String)
            Me.LayThongTinDongBoBillAsync(maSoThue, maChiNhanh, Ngay, soBill, Nothing)
        End Sub
        
        Public Overloads Sub LayThongTinDongBoBillAsync(ByVal maSoThue As String, ByVal maChiNhanh As String, ByVal Ngay As Date, ByVal soBill As String, ByVal userState As Object)
            If (Me.LayThongTinDongBoBillOperationCompleted Is Nothing) Then
                Me.LayThongTinDongBoBillOperationCompleted = AddressOf Me.OnLayThongTinDongBoBillOperationCompleted
            End If
            ' The Date is boxed here too, so changing the caller's variable after this call does
            ' not change what is sent.
            Me.InvokeAsync("LayThongTinDongBoBill", New Object() {maSoThue, maChiNhanh, Ngay, soBill}, Me.LayThongTinDongBoBillOperationCompleted, userState)
        End Sub
        
        Private Sub OnLayThongTinDongBoBillOperationCompleted(ByVal arg As Object)
            If (Not (Me.LayThongTinDongBoBillCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LayThongTinDongBoBillCompleted(Me, New LayThongTinDongBoBillCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The parameter is named request rather than dongBo, so the child element inside the
        ''' wrapper is request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/LayThongTinPhatHanh", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LayThongTinPhatHanh(ByVal request As PhatHanhRequest) As PhatHanhResponse
            Dim results() As Object = Me.Invoke("LayThongTinPhatHanh", New Object() {request})
            ' PhatHanhResponse is also the result type of LayThongTinTaiKhoan.
            Return CType(results(0),PhatHanhResponse)
        End Function
        
        Public Overloads Sub LayThongTinPhatHanhAsync(ByVal request As PhatHanhRequest)
            Me.LayThongTinPhatHanhAsync(request, Nothing)
        End Sub
        
        Public Overloads Sub LayThongTinPhatHanhAsync(ByVal request As PhatHanhRequest, ByVal userState As Object)
            If (Me.LayThongTinPhatHanhOperationCompleted Is Nothing) Then
                Me.LayThongTinPhatHanhOperationCompleted = AddressOf Me.OnLayThongTinPhatHanhOperationCompleted
            End If
            Me.InvokeAsync("LayThongTinPhatHanh", New Object() {request}, Me.LayThongTinPhatHanhOperationCompleted, userState)
        End Sub
        
        Private Sub OnLayThongTinPhatHanhOperationCompleted(ByVal arg As Object)
            If (Not (Me.LayThongTinPhatHanhCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LayThongTinPhatHanhCompleted(Me, New LayThongTinPhatHanhCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns clsResponseBase. That base type appears as a response here and in
        ''' BaoCaoTinhHinhXuatHoaDon, next to the clsRequestBase made known to the serializer on the
        ''' class.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/SaveFileCloud", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveFileCloud(ByVal request() As SaveHoaDonCloud) As clsResponseBase
            ' The array is wrapped as the single element of the argument list. Passed directly,
            ' array covariance would let request stand in for the whole argument list, so each
            ' SaveHoaDonCloud would be sent as a separate parameter.
            Dim results() As Object = Me.Invoke("SaveFileCloud", New Object() {request})
            ' Casts to clsResponseBase. If the response element is missing, this returns Nothing.
            Return CType(results(0),clsResponseBase)
        End Function
        
        ''' <summary>
        ''' The array is passed through unchanged. Whether it is empty or Nothing is left for the
        ''' serializer and the server to handle.
        ''' </summary>
        Public Overloads Sub SaveFileCloudAsync(ByVal request() As SaveHoaDonCloud)
            Me.SaveFileCloudAsync(request, Nothing)
        End Sub
        
        Public Overloads Sub SaveFileCloudAsync(ByVal request() As SaveHoaDonCloud, ByVal userState As Object)
            If (Me.SaveFileCloudOperationCompleted Is Nothing) Then
                Me.SaveFileCloudOperationCompleted = AddressOf Me.OnSaveFileCloudOperationCompleted
            End If
            ' The array is wrapped as one element here for the same reason as in the blocking
            ' SaveFileCloud call.
            Me.InvokeAsync("SaveFileCloud", New Object() {request}, Me.SaveFileCloudOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveFileCloudOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaveFileCloudCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SaveFileCloudCompleted(Me, New SaveFileCloudCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The request type is DongBoTaiKhoan while the response is PhatHanhResponse, shared with
        ''' LayThongTinPhatHanh.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/LayThongTinTaiKhoan", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LayThongTinTaiKhoan(ByVal request As DongBoTaiKhoan) As PhatHanhResponse
            Dim results() As Object = Me.Invoke("LayThongTinTaiKhoan", New Object() {request})
            ' Same cast as in LayThongTinPhatHanh, so code reading the result can treat both
            ' responses alike.
            Return CType(results(0),PhatHanhResponse)
        End Function
        
        Public Overloads Sub LayThongTinTaiKhoanAsync(ByVal request As DongBoTaiKhoan)
            Me.LayThongTinTaiKhoanAsync(request, Nothing)
        End Sub
        
        Public Overloads Sub LayThongTinTaiKhoanAsync(ByVal request As DongBoTaiKhoan, ByVal userState As Object)
            If (Me.LayThongTinTaiKhoanOperationCompleted Is Nothing) Then
                Me.LayThongTinTaiKhoanOperationCompleted = AddressOf Me.OnLayThongTinTaiKhoanOperationCompleted
            End If
            Me.InvokeAsync("LayThongTinTaiKhoan", New Object() {request}, Me.LayThongTinTaiKhoanOperationCompleted, userState)
        End Sub
        
        Private Sub OnLayThongTinTaiKhoanOperationCompleted(ByVal arg As Object)
            If (Not (Me.LayThongTinTaiKhoanCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LayThongTinTaiKhoanCompleted(Me, New LayThongTinTaiKhoanCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This operation has no SoapHeaderAttribute, so AuthenticationValue is never sent with it.
        ''' It can be called before the caller has assigned the header.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/LayThongTinHeThong", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LayThongTinHeThong() As String
            ' New Object(-1) {} is an empty argument list. Visual Basic array bounds give the
            ' upper index, so -1 means zero elements.
            Dim results() As Object = Me.Invoke("LayThongTinHeThong", New Object(-1) {})
            ' A missing or empty result gives Nothing through the cast, not an exception.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' With no operation arguments, this overload takes nothing at all and passes only Nothing
        ''' as userState.
        ''' </summary>
        Public Overloads Sub LayThongTinHeThongAsync()
            Me.LayThongTinHeThongAsync(Nothing)
        End Sub
        
        Public Overloads Sub LayThongTinHeThongAsync(ByVal userState As Object)
            If (Me.LayThongTinHeThongOperationCompleted Is Nothing) Then
                Me.LayThongTinHeThongOperationCompleted = AddressOf Me.OnLayThongTinHeThongOperationCompleted
            End If
            ' The empty argument list is repeated, and as in the blocking call no
            ' AuthenticationValue header goes out with it.
            Me.InvokeAsync("LayThongTinHeThong", New Object(-1) {}, Me.LayThongTinHeThongOperationCompleted, userState)
        End Sub
        
        Private Sub OnLayThongTinHeThongOperationCompleted(ByVal arg As Object)
            If (Not (Me.LayThongTinHeThongCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LayThongTinHeThongCompleted(Me, New LayThongTinHeThongCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' One SmsRequest in, one SmsResponse out, with the authentication header attached like the
        ''' other operations.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/GuiSMS", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GuiSMS(ByVal dongBo As SmsRequest) As SmsResponse
            Dim results() As Object = Me.Invoke("GuiSMS", New Object() {dongBo})
            ' A Nothing result comes back as Nothing.
            Return CType(results(0),SmsResponse)
        End Function
        
        Public Overloads Sub GuiSMSAsync(ByVal dongBo As SmsRequest)
            Me.GuiSMSAsync(dongBo, Nothing)
        End Sub
        
        Public Overloads Sub GuiSMSAsync(ByVal dongBo As SmsRequest, ByVal userState As Object)
            If (Me.GuiSMSOperationCompleted Is Nothing) Then
                Me.GuiSMSOperationCompleted = AddressOf Me.OnGuiSMSOperationCompleted
            End If
            Me.InvokeAsync("GuiSMS", New Object() {dongBo}, Me.GuiSMSOperationCompleted, userState)
        End Sub
        
        Private Sub OnGuiSMSOperationCompleted(ByVal arg As Object)
            If (Not (Me.GuiSMSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GuiSMSCompleted(Me, New GuiSMSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same single-request pattern as GuiSMS, with its own types and action.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/SendEmail", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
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
            Me.InvokeAsync("SendEmail", New Object() {dongBo}, Me.SendEmailOperationCompleted, userState)
        End Sub
        
        Private Sub OnSendEmailOperationCompleted(ByVal arg As Object)
            If (Not (Me.SendEmailCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SendEmailCompleted(Me, New SendEmailCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns clsResponseBase, the same result type as SaveFileCloud, though the request is a
        ''' single object rather than an array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/BaoCaoTinhHinhXuatHoaDon", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function BaoCaoTinhHinhXuatHoaDon(ByVal dongBo As BaoCaoTinhHinhXuatHoaDonRequest) As clsResponseBase
            Dim results() As Object = Me.Invoke("BaoCaoTinhHinhXuatHoaDon", New Object() {dongBo})
            ' Code that needs more than clsResponseBase exposes must cast the result itself. This
            ' method casts only to the base type.
            Return CType(results(0),clsResponseBase)
        End Function
        
        Public Overloads Sub BaoCaoTinhHinhXuatHoaDonAsync(ByVal dongBo As BaoCaoTinhHinhXuatHoaDonRequest)
            Me.BaoCaoTinhHinhXuatHoaDonAsync(dongBo, Nothing)
        End Sub
        
        Public Overloads Sub BaoCaoTinhHinhXuatHoaDonAsync(ByVal dongBo As BaoCaoTinhHinhXuatHoaDonRequest, ByVal userState As Object)
            If (Me.BaoCaoTinhHinhXuatHoaDonOperationCompleted Is Nothing) Then
                Me.BaoCaoTinhHinhXuatHoaDonOperationCompleted = AddressOf Me.OnBaoCaoTinhHinhXuatHoaDonOperationCompleted
            End If
            Me.InvokeAsync("BaoCaoTinhHinhXuatHoaDon", New Object() {dongBo}, Me.BaoCaoTinhHinhXuatHoaDonOperationCompleted, userState)
        End Sub
        
        Private Sub OnBaoCaoTinhHinhXuatHoaDonOperationCompleted(ByVal arg As Object)
            If (Not (Me.BaoCaoTinhHinhXuatHoaDonCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent BaoCaoTinhHinhXuatHoaDonCompleted(Me, New BaoCaoTinhHinhXuatHoaDonCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The three parameters are a string, a string and a Boolean, each sent as its own element.
        ''' The result is a plain String.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/SignServer", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SignServer(ByVal Data As String, ByVal mst As String, ByVal isUpdate As Boolean) As String
            ' isUpdate is boxed into the array, and the serializer writes it as an XML Boolean.
            ' Data is sent as given, with no encoding added here.
            Dim results() As Object = Me.Invoke("SignServer", New Object() {Data, mst, isUpdate})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub SignServerAsync(ByVal Data As String, ByVal mst As String, ByVal isUpdate As Boolean)
            Me.SignServerAsync(Data, mst, isUpdate, Nothing)
        End Sub
        
        Public Overloads Sub SignServerAsync(ByVal Data As String, ByVal mst As String, ByVal isUpdate As Boolean, ByVal userState As Object)
            If (Me.SignServerOperationCompleted Is Nothing) Then
                Me.SignServerOperationCompleted = AddressOf Me.OnSignServerOperationCompleted
            End If
            ' The same three values go into the asynchronous array in the same order.
            Me.InvokeAsync("SignServer", New Object() {Data, mst, isUpdate}, Me.SignServerOperationCompleted, userState)
        End Sub
        
        Private Sub OnSignServerOperationCompleted(ByVal arg As Object)
            If (Not (Me.SignServerCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SignServerCompleted(Me, New SignServerCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' token is an Integer and is sent as an XML integer element. The result is a DataSet
        ''' rather than a response object.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/GetRangeSign", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetRangeSign(ByVal token As Integer, ByVal mst As String) As System.Data.DataSet
            Dim results() As Object = Me.Invoke("GetRangeSign", New Object() {token, mst})
            ' The DataSet is rebuilt from the response XML. Its tables and columns are whatever
            ' the server sent, so code that reads it by table or column name depends on the
            ' server's schema.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetRangeSignAsync(ByVal token As Integer, ByVal mst As String)
            Me.GetRangeSignAsync(token, mst, Nothing)
        End Sub
        
        Public Overloads Sub GetRangeSignAsync(ByVal token As Integer, ByVal mst As String, ByVal userState As Object)
            If (Me.GetRangeSignOperationCompleted Is Nothing) Then
                Me.GetRangeSignOperationCompleted = AddressOf Me.OnGetRangeSignOperationCompleted
            End If
            ' Both arguments are boxed in signature order. Integer and String cannot be swapped by
            ' mistake, because the compiler checks the signature.
            Me.InvokeAsync("GetRangeSign", New Object() {token, mst}, Me.GetRangeSignOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetRangeSignOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetRangeSignCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetRangeSignCompleted(Me, New GetRangeSignCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Single DongBoHoaDonRequest in, DongBoHoaDonResponse out, following the same pattern as
        ''' the other single-request operations.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/DongBoThongTinHoaDon", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DongBoThongTinHoaDon(ByVal dongBo As DongBoHoaDonRequest) As DongBoHoaDonResponse
            Dim results() As Object = Me.Invoke("DongBoThongTinHoaDon", New Object() {dongBo})
            ' The cast yields Nothing if the response element is absent.
            Return CType(results(0),DongBoHoaDonResponse)
        End Function
        
        Public Overloads Sub DongBoThongTinHoaDonAsync(ByVal dongBo As DongBoHoaDonRequest)
            Me.DongBoThongTinHoaDonAsync(dongBo, Nothing)
        End Sub
        
        Public Overloads Sub DongBoThongTinHoaDonAsync(ByVal dongBo As DongBoHoaDonRequest, ByVal userState As Object)
            If (Me.DongBoThongTinHoaDonOperationCompleted Is Nothing) Then
                Me.DongBoThongTinHoaDonOperationCompleted = AddressOf Me.OnDongBoThongTinHoaDonOperationCompleted
            End If
            Me.InvokeAsync("DongBoThongTinHoaDon", New Object() {dongBo}, Me.DongBoThongTinHoaDonOperationCompleted, userState)
        End Sub
        
        Private Sub OnDongBoThongTinHoaDonOperationCompleted(ByVal arg As Object)
            If (Not (Me.DongBoThongTinHoaDonCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DongBoThongTinHoaDonCompleted(Me, New DongBoThongTinHoaDonCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes one String and returns StatusViewClient, exactly like UnlockViewHoaDon. Only the
        ''' action and wrapper element tell them apart, so calling the wrong one compiles.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/CheckViewAndLockHoaDon", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckViewAndLockHoaDon(ByVal GUID_DHOADON As String) As StatusViewClient
            ' GUID_DHOADON is a String and is sent as is. Nothing here checks that it looks like a
            ' GUID.
            Dim results() As Object = Me.Invoke("CheckViewAndLockHoaDon", New Object() {GUID_DHOADON})
            Return CType(results(0),StatusViewClient)
        End Function
        
        Public Overloads Sub CheckViewAndLockHoaDonAsync(ByVal GUID_DHOADON As String)
            Me.CheckViewAndLockHoaDonAsync(GUID_DHOADON, Nothing)
        End Sub
        
        Public Overloads Sub CheckViewAndLockHoaDonAsync(ByVal GUID_DHOADON As String, ByVal userState As Object)
            If (Me.CheckViewAndLockHoaDonOperationCompleted Is Nothing) Then
                Me.CheckViewAndLockHoaDonOperationCompleted = AddressOf Me.OnCheckViewAndLockHoaDonOperationCompleted
            End If
            ' As with the other operations, the completed event is the only place a fault from
            ' this call appears.
            Me.InvokeAsync("CheckViewAndLockHoaDon", New Object() {GUID_DHOADON}, Me.CheckViewAndLockHoaDonOperationCompleted, userState)
        End Sub
        
        Private Sub OnCheckViewAndLockHoaDonOperationCompleted(ByVal arg As Object)
            If (Not (Me.CheckViewAndLockHoaDonCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CheckViewAndLockHoaDonCompleted(Me, New CheckViewAndLockHoaDonCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same signature and result type as CheckViewAndLockHoaDon, with a different action.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://invoice-sync.example/inv/UnlockViewHoaDon", RequestNamespace:="http://invoice-sync.example/inv/", ResponseNamespace:="http://invoice-sync.example/inv/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UnlockViewHoaDon(ByVal GUID_DHOADON As String) As StatusViewClient
            ' Casts to StatusViewClient the same way as its counterpart, so both results can be
            ' handled by one piece of code.
            Dim results() As Object = Me.Invoke("UnlockViewHoaDon", New Object() {GUID_DHOADON})
            Return CType(results(0),StatusViewClient)
        End Function
        
        Public Overloads Sub UnlockViewHoaDonAsync(ByVal GUID_DHOADON As String)
            Me.UnlockViewHoaDonAsync(GUID_DHOADON, Nothing)
        End Sub
        
        Public Overloads Sub UnlockViewHoaDonAsync(ByVal GUID_DHOADON As String, ByVal userState As Object)
            If (Me.UnlockViewHoaDonOperationCompleted Is Nothing) Then
                Me.UnlockViewHoaDonOperationCompleted = AddressOf Me.OnUnlockViewHoaDonOperationCompleted
            End If
            ' Pass a distinct userState if this call may need to be cancelled on its own through
            ' CancelAsync.
            Me.InvokeAsync("UnlockViewHoaDon", New Object() {GUID_DHOADON}, Me.UnlockViewHoaDonOperationCompleted, userState)
        End Sub
        
        Private Sub OnUnlockViewHoaDonOperationCompleted(ByVal arg As Object)
            If (Not (Me.UnlockViewHoaDonCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UnlockViewHoaDonCompleted(Me, New UnlockViewHoaDonCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The base CancelAsync is Protected, and this makes it callable from outside. Only the
        ''' pending call started with the same userState is cancelled. Its completed event then
        ''' reports Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' This class keeps no list of pending calls of its own. The base class tracks them by
            ' userState, and this method only forwards to it.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Counts an address as a local test host only when its host equals localhost, ignoring
        ''' case, and its port is 1024 or above. A localhost address on port 8080 gives True. A
        ''' localhost address with no port uses 80 and gives False. A numeric loopback host fails
        ''' the name comparison, so it also gives False.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal serviceUrl As String) As Boolean
            ' A Nothing URL returns False before System.Uri is reached, so assigning Nothing to
            ' Url does not throw here.
            If ((serviceUrl Is Nothing)  _
                        OrElse (serviceUrl Is String.Empty)) Then
                Return false
            End If
            ' The System.Uri constructor throws UriFormatException for relative or malformed
            ' strings. Nothing here catches it, so it reaches whoever called the constructor or
            ' the Url setter.
            Dim wsUri As System.Uri = New System.Uri(serviceUrl)
            ' Port holds the explicit port or the scheme's default, so an http or https address
            ' written without a port gets 80 or 443 and is never local here.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                ' Both conditions must hold. A remote host on a high port, or localhost on a low
                ' port, falls through to the False below.
                Return true
            End If
            ' Every address that is not a localhost host on port 1024 or higher ends here, so the
            ' constructor and the Url setter treat it as non-local.
            Return false
        End Function
    End Class
    
End Namespace
