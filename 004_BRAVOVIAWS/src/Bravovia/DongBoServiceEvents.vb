Option Strict Off
Option Explicit On

Namespace BRAVOVIA
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub ChotCaCompletedEventHandler(ByVal sender As Object, ByVal e As ChotCaCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ChotCaCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw return values of the ChotCa call. Result only ever reads element 0, so any
        ''' further elements are ignored.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Declared Friend, so only code in this assembly can build one; a handler receives it
        ''' already filled. Error, Cancelled and UserState are fixed here and cannot change later.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Passing exception and cancelled to the base is what later lets
            ' RaiseExceptionIfNecessary refuse to hand out Result. A non-Nothing exception marks
            ' the call as failed even when results also holds data.
            MyBase.New(exception, cancelled, userState)
            ' Stores the same array object the creator passed in. An element replaced in that
            ' array after construction is what Result will return.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As ChotCaResponse
            Get
                ' Checks Error before Cancelled. A stored exception is rethrown wrapped in a
                ' TargetInvocationException, with the original in InnerException. A cancelled call
                ' with no error throws InvalidOperationException. Handlers should test e.Error and
                ' e.Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                ' Throws NullReferenceException if results is Nothing, IndexOutOfRangeException if
                ' it is empty, and InvalidCastException if element 0 is some other type. A Nothing
                ' element is returned as Nothing.
                Return CType(Me.results(0),ChotCaResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub ChotCaVFSCompletedEventHandler(ByVal sender As Object, ByVal e As ChotCaVFSCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ChotCaVFSCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' One-slot layout like the ChotCa arguments: element 0 carries the ChotCaVFSResponse, and
        ''' nothing else in the array is consulted.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' userState is passed through to the base unchanged. It is how a handler tells apart
        ''' several ChotCaVFS calls that are in flight at once.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As ChotCaVFSResponse
            Get
                ' The check runs on every read of Result, not once. A failed call throws each time
                ' Result is touched, including when a debugger evaluates it.
                Me.RaiseExceptionIfNecessary
                ' Example: results = {r, x} yields r, and x is never looked at. results = {} fails
                ' with IndexOutOfRangeException before any cast is attempted.
                Return CType(Me.results(0),ChotCaVFSResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub DongBoBillCompletedEventHandler(ByVal sender As Object, ByVal e As DongBoBillCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DongBoBillCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 is expected to be a DongBoBillResponse. The same response type is shared by
        ''' the Bill, Bill_VFS, ClearBill_VFS, Bill_Update and Bill_Delete argument classes below.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' The constructor only forwards and stores its arguments. It performs no checks, so a
        ''' Nothing or empty results array is accepted here and fails only when Result is read.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DongBoBillResponse
            Get
                ' With cancelled = True and exception = Nothing, this line throws
                ' InvalidOperationException. With both set, the TargetInvocationException for the
                ' error wins, because Error is tested first.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),DongBoBillResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub BillCompletedEventHandler(ByVal sender As Object, ByVal e As BillCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class BillCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The layout matches DongBoBillCompletedEventArgs, and the result type is the same
        ''' DongBoBillResponse. Only the event and delegate types tell a Bill completion apart from
        ''' a DongBoBill completion.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Base construction runs before results is assigned. The base state is therefore complete
        ''' before this class stores anything.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DongBoBillResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' The cast is a reference conversion, so the returned object is the very instance
                ' held in results(0), not a copy.
                Return CType(Me.results(0),DongBoBillResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub Bill_VFSCompletedEventHandler(ByVal sender As Object, ByVal e As Bill_VFSCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class Bill_VFSCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the Bill_VFS return values. Element 0 must be a DongBoBillResponse or Nothing for
        ''' Result to succeed.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Nothing in this class writes results again after this line. Result always sees this
            ' same array reference.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DongBoBillResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' An element of any other type, for example a String, fails here with
                ' InvalidCastException rather than at construction.
                Return CType(Me.results(0),DongBoBillResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub ClearBill_VFSCompletedEventHandler(ByVal sender As Object, ByVal e As ClearBill_VFSCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ClearBill_VFSCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same single-result storage as the other bill operations. The ClearBill_VFS result is
        ''' also typed DongBoBillResponse.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' exception normally carries whatever stopped the call. When it is Nothing and cancelled
        ''' is False, Result returns the stored element.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DongBoBillResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Reached only when Error is Nothing and Cancelled is False. Both conditions are
                ' enforced by the line above.
                Return CType(Me.results(0),DongBoBillResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub Bill_UpdateCompletedEventHandler(ByVal sender As Object, ByVal e As Bill_UpdateCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class Bill_UpdateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 holds the Bill_Update outcome as a DongBoBillResponse.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Cancelled is taken as given. This class does not derive it from the contents of
            ' results.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DongBoBillResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns Nothing if element 0 is Nothing. Callers must still null-check the
                ' response after a successful read.
                Return CType(Me.results(0),DongBoBillResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub Bill_DeleteCompletedEventHandler(ByVal sender As Object, ByVal e As Bill_DeleteCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class Bill_DeleteCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 holds the Bill_Delete outcome. It is the sixth argument class in this file
        ''' that exposes DongBoBillResponse.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DongBoBillResponse
            Get
                ' A failed delete surfaces here as a TargetInvocationException; the underlying
                ' error is in InnerException.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),DongBoBillResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub LogPhanQuyenCompletedEventHandler(ByVal sender As Object, ByVal e As LogPhanQuyenCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class LogPhanQuyenCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the LogPhanQuyen return values. Result reads only the first one, as a
        ''' LogPhanQuyenResponse.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' All four parameters map one-to-one onto state: three go to the base and one stays in
        ''' this class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As LogPhanQuyenResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' The conversion target is LogPhanQuyenResponse; an element of any other type
                ' raises InvalidCastException.
                Return CType(Me.results(0),LogPhanQuyenResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub LogPhienBanCompletedEventHandler(ByVal sender As Object, ByVal e As LogPhienBanCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class LogPhienBanCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same one-slot storage as the other argument classes, typed here as LogPhienBanResponse.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As LogPhienBanResponse
            Get
                ' Guards Result the same way as every class in this file. Once an error or
                ' cancellation is recorded, there is no path that returns the stored value.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),LogPhienBanResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub GetFileCloudCompletedEventHandler(ByVal sender As Object, ByVal e As GetFileCloudCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetFileCloudCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The GetFileCloud completion exposes a GetFileHoaDonResponse rather than a type named
        ''' after the operation. Element 0 must be of that type.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As GetFileHoaDonResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Example: results(0) holding a GetFileHoaDonResponse instance returns that
                ' instance; holding Nothing returns Nothing.
                Return CType(Me.results(0),GetFileHoaDonResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub DangKyChiNhanhCompletedEventHandler(ByVal sender As Object, ByVal e As DangKyChiNhanhCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DangKyChiNhanhCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The DangKyChiNhanh completion carries a DongBoChiNhanhResponse in element 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DongBoChiNhanhResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' The target type is DongBoChiNhanhResponse, which differs from the operation
                ' name. Code reading Result must expect that type.
                Return CType(Me.results(0),DongBoChiNhanhResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub ChoPhepSuDungPhanMemCompletedEventHandler(ByVal sender As Object, ByVal e As ChoPhepSuDungPhanMemCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ChoPhepSuDungPhanMemCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Unlike most classes here, element 0 is read as a Decimal value, not a response object.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Decimal
            Get
                Me.RaiseExceptionIfNecessary
                ' Under Option Strict Off this is a runtime numeric conversion, not a plain cast.
                ' A boxed Decimal 12.5 gives 12.5, another boxed numeric is widened or narrowed, a
                ' numeric String is parsed, and Nothing gives 0. So a missing value is
                ' indistinguishable from a real zero.
                Return CType(Me.results(0),Decimal)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub LayThongTinChiNhanhCompletedEventHandler(ByVal sender As Object, ByVal e As LayThongTinChiNhanhCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class LayThongTinChiNhanhCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 holds a ThongTinChiNhanhResponse. LayThongTinDongBoBill further down exposes
        ''' the same type.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Error passed here is what a handler sees in e.Error. Reading Result instead rethrows
            ' it wrapped.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As ThongTinChiNhanhResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Throws InvalidCastException when element 0 is not a ThongTinChiNhanhResponse.
                Return CType(Me.results(0),ThongTinChiNhanhResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub LayThongTinDonHangCompletedEventHandler(ByVal sender As Object, ByVal e As LayThongTinDonHangCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class LayThongTinDonHangCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the LayThongTinDonHang return values; only the first is surfaced, as a
        ''' ThongTinDonHangResponse.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As ThongTinDonHangResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' The element comes back as the same instance stored in the array.
                Return CType(Me.results(0),ThongTinDonHangResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub LayThongTinDanhMucCompletedEventHandler(ByVal sender As Object, ByVal e As LayThongTinDanhMucCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class LayThongTinDanhMucCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 is read as a ThongTinDanhMucResponse; other elements are ignored.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As ThongTinDanhMucResponse
            Get
                ' The cancellation check only matters when no error was stored. An error always
                ' takes precedence.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),ThongTinDanhMucResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub LayTongTinKhachHangCompletedEventHandler(ByVal sender As Object, ByVal e As LayTongTinKhachHangCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class LayTongTinKhachHangCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The LayTongTinKhachHang completion carries a KhachHangResponse in element 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As KhachHangResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Reading with a one-element array {k} returns k; with {} it throws
                ' IndexOutOfRangeException.
                Return CType(Me.results(0),KhachHangResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub LayThongTinDongBoBillCompletedEventHandler(ByVal sender As Object, ByVal e As LayThongTinDongBoBillCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class LayThongTinDongBoBillCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The LayThongTinDongBoBill completion reuses ThongTinChiNhanhResponse as its result type,
        ''' the same as LayThongTinChiNhanh.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As ThongTinChiNhanhResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Code shared between the two handlers can accept either args class, because
                ' Result has the same type in both.
                Return CType(Me.results(0),ThongTinChiNhanhResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub LayThongTinPhatHanhCompletedEventHandler(ByVal sender As Object, ByVal e As LayThongTinPhatHanhCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class LayThongTinPhatHanhCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 holds a PhatHanhResponse. LayThongTinTaiKhoan below exposes the same type.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As PhatHanhResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Fails with InvalidCastException for any element that is not a PhatHanhResponse.
                Return CType(Me.results(0),PhatHanhResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub SaveFileCloudCompletedEventHandler(ByVal sender As Object, ByVal e As SaveFileCloudCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SaveFileCloudCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The SaveFileCloud completion is typed as clsResponseBase, the same as
        ''' BaoCaoTinhHinhXuatHoaDon.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As clsResponseBase
            Get
                Me.RaiseExceptionIfNecessary
                ' An instance of a class derived from clsResponseBase also passes this reference
                ' cast and is returned unchanged as that instance.
                Return CType(Me.results(0),clsResponseBase)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub LayThongTinTaiKhoanCompletedEventHandler(ByVal sender As Object, ByVal e As LayThongTinTaiKhoanCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class LayThongTinTaiKhoanCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The LayThongTinTaiKhoan completion shares PhatHanhResponse with LayThongTinPhatHanh.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As PhatHanhResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' A handler gets the stored object only after both the error check and the
                ' cancellation check pass.
                Return CType(Me.results(0),PhatHanhResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub LayThongTinHeThongCompletedEventHandler(ByVal sender As Object, ByVal e As LayThongTinHeThongCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class LayThongTinHeThongCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 is read as a String, not a response object.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' The conversion goes through the runtime string conversion. Nothing stays
                ' Nothing, a String is returned as is, and a boxed number such as 42 becomes "42"
                ' instead of failing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub GuiSMSCompletedEventHandler(ByVal sender As Object, ByVal e As GuiSMSCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GuiSMSCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The GuiSMS completion carries an SmsResponse in element 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As SmsResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the stored SmsResponse, or Nothing if that is what element 0 holds.
                Return CType(Me.results(0),SmsResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub SendEmailCompletedEventHandler(ByVal sender As Object, ByVal e As SendEmailCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SendEmailCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The SendEmail completion carries an EmailResponse in element 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As EmailResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' A mismatched element type is only detected here, when Result is read, not at
                ' construction.
                Return CType(Me.results(0),EmailResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub BaoCaoTinhHinhXuatHoaDonCompletedEventHandler(ByVal sender As Object, ByVal e As BaoCaoTinhHinhXuatHoaDonCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class BaoCaoTinhHinhXuatHoaDonCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 holds the BaoCaoTinhHinhXuatHoaDon outcome, typed as the shared
        ''' clsResponseBase.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As clsResponseBase
            Get
                Me.RaiseExceptionIfNecessary
                ' Fails with InvalidCastException if element 0 does not derive from
                ' clsResponseBase.
                Return CType(Me.results(0),clsResponseBase)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub SignServerCompletedEventHandler(ByVal sender As Object, ByVal e As SignServerCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SignServerCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The SignServer completion is read as a String from element 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' String conversion, as in the LayThongTinHeThong arguments. A Nothing element
                ' yields Nothing rather than an empty string.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub GetRangeSignCompletedEventHandler(ByVal sender As Object, ByVal e As GetRangeSignCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetRangeSignCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 holds a System.Data.DataSet, the only framework type returned by any class in
        ''' this file.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' The cast hands back the DataSet instance itself. Changes a handler makes to its
                ' tables are made on the object still held in results.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub DongBoThongTinHoaDonCompletedEventHandler(ByVal sender As Object, ByVal e As DongBoThongTinHoaDonCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DongBoThongTinHoaDonCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The DongBoThongTinHoaDon completion carries a DongBoHoaDonResponse in element 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DongBoHoaDonResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Throws InvalidCastException for any other element type; a Nothing element
                ' returns Nothing.
                Return CType(Me.results(0),DongBoHoaDonResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub CheckViewAndLockHoaDonCompletedEventHandler(ByVal sender As Object, ByVal e As CheckViewAndLockHoaDonCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CheckViewAndLockHoaDonCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 holds a StatusViewClient. UnlockViewHoaDon below exposes the same type.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As StatusViewClient
            Get
                Me.RaiseExceptionIfNecessary
                ' The StatusViewClient is returned only for a call that neither failed nor was
                ' cancelled.
                Return CType(Me.results(0),StatusViewClient)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub UnlockViewHoaDonCompletedEventHandler(ByVal sender As Object, ByVal e As UnlockViewHoaDonCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class UnlockViewHoaDonCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The last argument class in this file, again with a single stored value typed
        ''' StatusViewClient.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' As with every class here, this field is written only by the constructor. That makes
            ' the args object effectively read-only once it reaches a handler.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As StatusViewClient
            Get
                Me.RaiseExceptionIfNecessary
                ' A handler shared with CheckViewAndLockHoaDon can treat both Result values alike,
                ' since they have the same type.
                Return CType(Me.results(0),StatusViewClient)
            End Get
        End Property
    End Class
    
End Namespace
