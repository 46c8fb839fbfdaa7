Option Strict Off
Option Explicit On

Namespace SSDBConnection
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub SQLOpenConnCompletedEventHandler(ByVal sender As Object, ByVal e As SQLOpenConnCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SQLOpenConnCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the values unpacked from the finished web call; Result reads only element 0, and
        ''' any further elements are kept but never read here.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly can build these args; the exception and cancelled
        ''' values decide whether Result can be read at all, and userState lets a handler match the
        ''' result to the call that started it.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps the three values and exposes them as Error, Cancelled and
            ' UserState, which RaiseExceptionIfNecessary reads.
            MyBase.New(exception, cancelled, userState)
            ' Stores the array reference as given, so these args and the code that built them
            ' share one array.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' Runs before the array is touched: it throws a TargetInvocationException wrapping
                ' Error if the call failed, or InvalidOperationException if it was cancelled, so a
                ' handler should check Error and Cancelled first.
                Me.RaiseExceptionIfNecessary
                ' Late-bound conversion under Option Strict Off: a Nothing element gives False, a
                ' numeric 0 gives False and any other number True, and an empty or Nothing array
                ' fails with an index or null-reference error instead.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub SQLOpenDataSetCompletedEventHandler(ByVal sender As Object, ByVal e As SQLOpenDataSetCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SQLOpenDataSetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same layout as the other completed-event classes here; element 0 is expected to hold the
        ''' DataSet.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Takes the results array without checking its length or contents; problems show up only
        ''' when Result is read.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' Keep this check ahead of the cast so a failed or cancelled call reports its own
                ' error, not a cast or index error from the array.
                Me.RaiseExceptionIfNecessary
                ' Reference cast: a Nothing element gives Nothing, and an element of any other
                ' type throws InvalidCastException.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub SQLOpenDataTableCompletedEventHandler(ByVal sender As Object, ByVal e As SQLOpenDataTableCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SQLOpenDataTableCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 is expected to be the DataTable returned by the call.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Result depends on all four arguments, and none of them can change after construction.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Data.DataTable
            Get
                ' Every read of Result repeats this check, so reading it twice on a failed call
                ' throws twice.
                Me.RaiseExceptionIfNecessary
                ' A Nothing element comes back as Nothing rather than an empty table, so callers
                ' should test for it before using rows or columns.
                Return CType(Me.results(0),System.Data.DataTable)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub SQLExecuteSQLCompletedEventHandler(ByVal sender As Object, ByVal e As SQLExecuteSQLCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SQLExecuteSQLCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Only element 0 is used; Result converts it to Integer.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Takes the array as it is; a short array is only noticed when Result indexes it.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Integer
            Get
                ' On error or cancellation nothing below runs, so no default 0 is ever returned
                ' for a failed call.
                Me.RaiseExceptionIfNecessary
                ' VB conversion to Integer: a boxed 7 gives 7, a Nothing element gives 0, a string
                ' such as "12" is parsed to 12, and a value outside the Integer range raises
                ' OverflowException.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub SQLUpdateDatasetCompletedEventHandler(ByVal sender As Object, ByVal e As SQLUpdateDatasetCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SQLUpdateDatasetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 carries the Integer that Result converts.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Same construction as the other args classes; the base constructor must run first so the
        ''' error state is in place before Result can be read.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Integer
            Get
                ' Guards the conversion below; a cancelled call throws InvalidOperationException
                ' here.
                Me.RaiseExceptionIfNecessary
                ' A Nothing element converts to 0, which cannot be told apart from a real 0
                ' returned by the call.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub SQLExecuteScalarCompletedEventHandler(ByVal sender As Object, ByVal e As SQLExecuteScalarCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SQLExecuteScalarCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 is returned untyped by Result.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the array without copying its elements.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Object
            Get
                ' Throws on failure or cancellation even though the value below needs no
                ' conversion.
                Me.RaiseExceptionIfNecessary
                ' CType to Object changes nothing: any value, Nothing included, passes through
                ' unchanged, so callers must test its type and handle DBNull or Nothing
                ' themselves.
                Return CType(Me.results(0),Object)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub SQLUpdateDatasetGetIDByGuidCompletedEventHandler(ByVal sender As Object, ByVal e As SQLUpdateDatasetGetIDByGuidCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SQLUpdateDatasetGetIDByGuidCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 is converted to Integer by Result.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend constructor; the state cannot change after this point.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Integer
            Get
                ' Must precede the index into results so the real error surfaces.
                Me.RaiseExceptionIfNecessary
                ' Nothing gives 0; a numeric string is parsed, and text that is not a number
                ' throws InvalidCastException.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub SQLUpdateDatasetGetIDCompletedEventHandler(ByVal sender As Object, ByVal e As SQLUpdateDatasetGetIDCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SQLUpdateDatasetGetIDCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 holds the value that Result converts to Integer.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' The arguments are kept as given; nothing is checked here.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Integer
            Get
                ' Reading Result on a failed call throws; check Error first to avoid that.
                Me.RaiseExceptionIfNecessary
                ' Same Integer conversion as the other Integer results here: a boxed 3 gives 3,
                ' and Nothing gives 0.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub isCheckHoaDonCompletedEventHandler(ByVal sender As Object, ByVal e As isCheckHoaDonCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class isCheckHoaDonCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 holds the value Result turns into a Boolean.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Builds args whose Result can only be read when exception is Nothing and cancelled is
        ''' False.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' A failed call never reaches the conversion, so it is not reported as False.
                Me.RaiseExceptionIfNecessary
                ' Strings "True" and "False" convert as written; Nothing gives False, the same as
                ' a real False answer.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub CreateHDDT_XMLCompletedEventHandler(ByVal sender As Object, ByVal e As CreateHDDT_XMLCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CreateHDDT_XMLCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 is expected to hold the string returned by the call.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' No validation happens here; the array is only indexed when Result is read.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws for errors or cancellation before the string is read.
                Me.RaiseExceptionIfNecessary
                ' Nothing stays Nothing rather than becoming an empty string; a non-string element
                ' is converted to text, so a boxed 5 becomes "5".
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub CreateListHDDToHTMLCompletedEventHandler(ByVal sender As Object, ByVal e As CreateListHDDToHTMLCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CreateListHDDToHTMLCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 holds the text that Result returns.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Same four-argument construction as the other classes in this namespace.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Check Error and Cancelled before reading Result to avoid this throw.
                Me.RaiseExceptionIfNecessary
                ' A Nothing element gives Nothing; callers that need text should test for it
                ' before using the result.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
End Namespace
