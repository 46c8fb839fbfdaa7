Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace SSDBConnection
    
    ''' <summary>
    ''' Acts as a SOAP client for a remote SSDBConnection web service. Each remote operation has a
    ''' blocking method that calls Invoke and casts the first result. It also has two Async
    ''' overloads that call InvokeAsync and report back through a matching Completed event. Async
    ''' completion for each operation goes through a SendOrPostCallback that is created on first
    ''' use; it repackages the InvokeCompletedEventArgs into that operation's own args type and
    ''' raises the event only when a handler is attached. The endpoint is read from application
    ''' settings at construction. The shadowed Url and UseDefaultCredentials properties and a
    ''' private flag then decide whether default credentials stay switched on when the endpoint
    ''' moves away from a local high port.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SSDBConnectionSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class SSDBConnection
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds the cached completion delegate for SQLOpenConn. It stays Nothing until the first
        ''' SQLOpenConnAsync call, which creates it once and reuses it afterwards. Each field below
        ''' follows the same pattern for its own operation, so every async call of one operation
        ''' passes the same delegate to InvokeAsync.
        ''' </summary>
        Private SQLOpenConnOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SQLOpenDataSetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SQLOpenDataTableOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SQLExecuteSQLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SQLUpdateDatasetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SQLExecuteScalarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SQLUpdateDatasetGetIDByGuidOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SQLUpdateDatasetGetIDOperationCompleted As System.Threading.SendOrPostCallback
        
        Private isCheckHoaDonOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateHDDT_XMLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateListHDDToHTMLOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Records whether UseDefaultCredentials was chosen by the caller or only switched on
        ''' automatically for a local endpoint. The Url setter drops default credentials only while
        ''' this is False, so an explicit choice by a caller is never overridden by a later URL
        ''' change.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Sets up the proxy from settings. It turns on default credentials automatically only when
        ''' the configured URL points to localhost on a port of 1024 or higher.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' This goes through the shadowed Url setter. MyBase.Url is still unset here, so
            ' IsLocalFileSystemWebService returns False for the old value and the setter only
            ' stores the URL.
            Me.Url = Global.BRAVOVIA_WS.My.MySettings.Default.BRAVOVIA_WS_SSDBConnection_SSDBConnection
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' This must come after the line above, because the shadowed UseDefaultCredentials
                ' setter has just set the flag to True. Resetting it marks the credentials as
                ' automatic, so a later move to a non-local URL can switch them off again.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint, the default credentials value is treated as explicit.
                ' Later Url changes will then never alter it unless the caller does so.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Wraps the base Url so that changing the endpoint can also undo credentials that were
        ''' only switched on because the old endpoint was local.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes to MyBase rather than Me so that the explicit flag stays False.
                    ' A later switch back to a local URL does not turn the credentials on again;
                    ' only the constructor does that.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new URL is assigned after the check, because the check needs the old value
                ' in MyBase.Url to compare with.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Wraps the base property so that any assignment from outside counts as an explicit choice
        ''' and stops the Url setter from changing it later.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Once this is set to True by a caller, the flag is never reset, because only the
                ' constructor writes False.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Each event below is raised from the matching On...OperationCompleted callback after an
        ''' Async call finishes, fails or is cancelled. The callback receives the result, error,
        ''' cancelled state and userState of that one call.
        ''' </summary>
        Public Event SQLOpenConnCompleted As SQLOpenConnCompletedEventHandler
        
        Public Event SQLOpenDataSetCompleted As SQLOpenDataSetCompletedEventHandler
        
        Public Event SQLOpenDataTableCompleted As SQLOpenDataTableCompletedEventHandler
        
        Public Event SQLExecuteSQLCompleted As SQLExecuteSQLCompletedEventHandler
        
        Public Event SQLUpdateDatasetCompleted As SQLUpdateDatasetCompletedEventHandler
        
        Public Event SQLExecuteScalarCompleted As SQLExecuteScalarCompletedEventHandler
        
        Public Event SQLUpdateDatasetGetIDByGuidCompleted As SQLUpdateDatasetGetIDByGuidCompletedEventHandler
        
        Public Event SQLUpdateDatasetGetIDCompleted As SQLUpdateDatasetGetIDCompletedEventHandler
        
        Public Event isCheckHoaDonCompleted As isCheckHoaDonCompletedEventHandler
        
        Public Event CreateHDDT_XMLCompleted As CreateHDDT_XMLCompletedEventHandler
        
        Public Event CreateListHDDToHTMLCompleted As CreateListHDDToHTMLCompletedEventHandler
        
        ''' <summary>
        ''' Blocks until the service replies. A SOAP fault or transport error comes back from Invoke
        ''' as an exception instead of a False result.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SQLOpenConn", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SQLOpenConn() As Boolean
            ' New Object(-1) {} is a zero-length array, because this operation sends no
            ' parameters.
            Dim results() As Object = Me.Invoke("SQLOpenConn", New Object(-1) {})
            ' With Option Strict Off, a Nothing result converts to False here instead of raising
            ' an error.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState. Completion handlers then cannot tell this call apart from
        ''' other calls started the same way, and CancelAsync(Nothing) is the way to address it.
        ''' </summary>
        Public Overloads Sub SQLOpenConnAsync()
            Me.SQLOpenConnAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns at once. The outcome arrives only through the SQLOpenConnCompleted event, so a
        ''' handler must be attached before calling if the result matters.
        ''' </summary>
        Public Overloads Sub SQLOpenConnAsync(ByVal userState As Object)
            ' The completion delegate is created once per proxy instance and reused on every later
            ' call.
            If (Me.SQLOpenConnOperationCompleted Is Nothing) Then
                Me.SQLOpenConnOperationCompleted = AddressOf Me.OnSQLOpenConnOperationCompleted
            End If
            ' The operation name and the empty argument array must match the synchronous method,
            ' so both paths send the same SOAP request.
            Me.InvokeAsync("SQLOpenConn", New Object(-1) {}, Me.SQLOpenConnOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when the base class finishes an async SQLOpenConn call. arg is the
        ''' InvokeCompletedEventArgs built by InvokeAsync.
        ''' </summary>
        Private Sub OnSQLOpenConnOperationCompleted(ByVal arg As Object)
            ' SQLOpenConnCompletedEvent is the hidden backing field of the event. When no handler
            ' is attached, the result is dropped without building an args object.
            If (Not (Me.SQLOpenConnCompletedEvent) Is Nothing) Then
                ' This cast holds because this method is only handed to InvokeAsync as its
                ' completion callback.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed on unchanged. A failed or
                ' cancelled call still raises the event, and the handler has to check Error and
                ' Cancelled before it uses the result.
                RaiseEvent SQLOpenConnCompleted(Me, New SQLOpenConnCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends strSQL, strTableName and iv as wrapped literal SOAP elements. The XmlElement
        ''' attribute puts the iv bytes into the message as base64 text.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SQLOpenDataSet", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SQLOpenDataSet(ByVal strSQL As String, ByVal strTableName As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal iv() As Byte) As System.Data.DataSet
            ' The argument order in this array must match the parameter order of the SOAP method,
            ' because Invoke maps array positions to message elements.
            Dim results() As Object = Me.Invoke("SQLOpenDataSet", New Object() {strSQL, strTableName, iv})
            ' A Nothing reply is returned as Nothing, not as an empty DataSet, so callers must
            ' test for it.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' Sends the same request as SQLOpenDataSet, with Nothing as userState. The DataSet is
        ''' delivered through SQLOpenDataSetCompleted.
        ''' </summary>
        Public Overloads Sub SQLOpenDataSetAsync(ByVal strSQL As String, ByVal strTableName As String, ByVal iv() As Byte)
            Me.SQLOpenDataSetAsync(strSQL, strTableName, iv, Nothing)
        End Sub
        
        Public Overloads Sub SQLOpenDataSetAsync(ByVal strSQL As String, ByVal strTableName As String, ByVal iv() As Byte, ByVal userState As Object)
            If (Me.SQLOpenDataSetOperationCompleted Is Nothing) Then
                Me.SQLOpenDataSetOperationCompleted = AddressOf Me.OnSQLOpenDataSetOperationCompleted
            End If
            ' The argument array here must match the one in SQLOpenDataSet, or the async and
            ' blocking calls would send different requests.
            Me.InvokeAsync("SQLOpenDataSet", New Object() {strSQL, strTableName, iv}, Me.SQLOpenDataSetOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises SQLOpenDataSetCompleted with the full outcome of the call, including any error or
        ''' cancellation, and only when a handler is attached.
        ''' </summary>
        Private Sub OnSQLOpenDataSetOperationCompleted(ByVal arg As Object)
            If (Not (Me.SQLOpenDataSetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SQLOpenDataSetCompleted(Me, New SQLOpenDataSetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes the same inputs as SQLOpenDataSet but returns a single DataTable, which is
        ''' deserialized from the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SQLOpenDataTable", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SQLOpenDataTable(ByVal strSQL As String, ByVal strTableName As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal iv() As Byte) As System.Data.DataTable
            Dim results() As Object = Me.Invoke("SQLOpenDataTable", New Object() {strSQL, strTableName, iv})
            ' As with the DataSet call, an empty reply gives Nothing.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        ''' <summary>
        ''' Returns at once. The DataTable arrives later through SQLOpenDataTableCompleted.
        ''' </summary>
        Public Overloads Sub SQLOpenDataTableAsync(ByVal strSQL As String, ByVal strTableName As String, ByVal iv() As Byte)
            Me.SQLOpenDataTableAsync(strSQL, strTableName, iv, Nothing)
        End Sub
        
        Public Overloads Sub SQLOpenDataTableAsync(ByVal strSQL As String, ByVal strTableName As String, ByVal iv() As Byte, ByVal userState As Object)
            If (Me.SQLOpenDataTableOperationCompleted Is Nothing) Then
                Me.SQLOpenDataTableOperationCompleted = AddressOf Me.OnSQLOpenDataTableOperationCompleted
            End If
            ' Reuses the delegate that was created once for this operation, so repeated calls do
            ' not create new callbacks.
            Me.InvokeAsync("SQLOpenDataTable", New Object() {strSQL, strTableName, iv}, Me.SQLOpenDataTableOperationCompleted, userState)
        End Sub
        
        Private Sub OnSQLOpenDataTableOperationCompleted(ByVal arg As Object)
            If (Not (Me.SQLOpenDataTableCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SQLOpenDataTableCompleted(Me, New SQLOpenDataTableCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends strSQL and the base64-encoded iv, and returns the Integer the service sends back.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SQLExecuteSQL", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SQLExecuteSQL(ByVal strSQL As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal iv() As Byte) As Integer
            Dim results() As Object = Me.Invoke("SQLExecuteSQL", New Object() {strSQL, iv})
            ' A Nothing result converts to 0 under Option Strict Off, so a 0 here does not by
            ' itself show that a value was returned.
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SQLExecuteSQLAsync(ByVal strSQL As String, ByVal iv() As Byte)
            Me.SQLExecuteSQLAsync(strSQL, iv, Nothing)
        End Sub
        
        ''' <summary>
        ''' Routes the outcome to SQLExecuteSQLCompleted, which is raised only when a handler is
        ''' attached.
        ''' </summary>
        Public Overloads Sub SQLExecuteSQLAsync(ByVal strSQL As String, ByVal iv() As Byte, ByVal userState As Object)
            If (Me.SQLExecuteSQLOperationCompleted Is Nothing) Then
                Me.SQLExecuteSQLOperationCompleted = AddressOf Me.OnSQLExecuteSQLOperationCompleted
            End If
            Me.InvokeAsync("SQLExecuteSQL", New Object() {strSQL, iv}, Me.SQLExecuteSQLOperationCompleted, userState)
        End Sub
        
        Private Sub OnSQLExecuteSQLOperationCompleted(ByVal arg As Object)
            If (Not (Me.SQLExecuteSQLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SQLExecuteSQLCompleted(Me, New SQLExecuteSQLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a whole DataSet together with strSQL and strTableName. The DataSet is serialized
        ''' into the request body, so every table and row it holds goes over the wire.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SQLUpdateDataset", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SQLUpdateDataset(ByVal strSQL As String, ByVal strTableName As String, ByVal dsData As System.Data.DataSet, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal iv() As Byte) As Integer
            ' dsData is passed in the third position, matching the parameter order of the SOAP
            ' method.
            Dim results() As Object = Me.Invoke("SQLUpdateDataset", New Object() {strSQL, strTableName, dsData, iv})
            ' As with SQLExecuteSQL, a Nothing reply becomes 0.
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SQLUpdateDatasetAsync(ByVal strSQL As String, ByVal strTableName As String, ByVal dsData As System.Data.DataSet, ByVal iv() As Byte)
            Me.SQLUpdateDatasetAsync(strSQL, strTableName, dsData, iv, Nothing)
        End Sub
        
        ''' <summary>
        ''' The DataSet is placed in the request when this call is made, and the Integer result
        ''' comes back through SQLUpdateDatasetCompleted.
        ''' </summary>
        Public Overloads Sub SQLUpdateDatasetAsync(ByVal strSQL As String, ByVal strTableName As String, ByVal dsData As System.Data.DataSet, ByVal iv() As Byte, ByVal userState As Object)
            If (Me.SQLUpdateDatasetOperationCompleted Is Nothing) Then
                Me.SQLUpdateDatasetOperationCompleted = AddressOf Me.OnSQLUpdateDatasetOperationCompleted
            End If
            Me.InvokeAsync("SQLUpdateDataset", New Object() {strSQL, strTableName, dsData, iv}, Me.SQLUpdateDatasetOperationCompleted, userState)
        End Sub
        
        Private Sub OnSQLUpdateDatasetOperationCompleted(ByVal arg As Object)
            If (Not (Me.SQLUpdateDatasetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SQLUpdateDatasetCompleted(Me, New SQLUpdateDatasetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike the other calls, the result is not cast. The caller gets whatever object the
        ''' reply deserializes to, which may be Nothing.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SQLExecuteScalar", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SQLExecuteScalar(ByVal strSQL As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal iv() As Byte) As Object
            Dim results() As Object = Me.Invoke("SQLExecuteScalar", New Object() {strSQL, iv})
            ' results(0) is returned as it is, so the caller is responsible for converting it to
            ' the expected type.
            Return results(0)
        End Function
        
        Public Overloads Sub SQLExecuteScalarAsync(ByVal strSQL As String, ByVal iv() As Byte)
            Me.SQLExecuteScalarAsync(strSQL, iv, Nothing)
        End Sub
        
        ''' <summary>
        ''' The handler of SQLExecuteScalarCompleted receives the same untyped value that the
        ''' blocking call would have returned.
        ''' </summary>
        Public Overloads Sub SQLExecuteScalarAsync(ByVal strSQL As String, ByVal iv() As Byte, ByVal userState As Object)
            If (Me.SQLExecuteScalarOperationCompleted Is Nothing) Then
                Me.SQLExecuteScalarOperationCompleted = AddressOf Me.OnSQLExecuteScalarOperationCompleted
            End If
            Me.InvokeAsync("SQLExecuteScalar", New Object() {strSQL, iv}, Me.SQLExecuteScalarOperationCompleted, userState)
        End Sub
        
        Private Sub OnSQLExecuteScalarOperationCompleted(ByVal arg As Object)
            If (Not (Me.SQLExecuteScalarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SQLExecuteScalarCompleted(Me, New SQLExecuteScalarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Has the same signature and argument layout as SQLUpdateDataset. Only the SOAP action and
        ''' the operation name sent to Invoke differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SQLUpdateDatasetGetIDByGuid", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SQLUpdateDatasetGetIDByGuid(ByVal strSQL As String, ByVal strTableName As String, ByVal dsData As System.Data.DataSet, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal iv() As Byte) As Integer
            ' The operation name string must match the SOAP action above, or the request reaches a
            ' different server method.
            Dim results() As Object = Me.Invoke("SQLUpdateDatasetGetIDByGuid", New Object() {strSQL, strTableName, dsData, iv})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SQLUpdateDatasetGetIDByGuidAsync(ByVal strSQL As String, ByVal strTableName As String, ByVal dsData As System.Data.DataSet, ByVal iv() As Byte)
            Me.SQLUpdateDatasetGetIDByGuidAsync(strSQL, strTableName, dsData, iv, Nothing)
        End Sub
        
        ''' <summary>
        ''' Completes through SQLUpdateDatasetGetIDByGuidCompleted, using a completion delegate that
        ''' is kept separate from the other update calls.
        ''' </summary>
        Public Overloads Sub SQLUpdateDatasetGetIDByGuidAsync(ByVal strSQL As String, ByVal strTableName As String, ByVal dsData As System.Data.DataSet, ByVal iv() As Byte, ByVal userState As Object)
            If (Me.SQLUpdateDatasetGetIDByGuidOperationCompleted Is Nothing) Then
                Me.SQLUpdateDatasetGetIDByGuidOperationCompleted = AddressOf Me.OnSQLUpdateDatasetGetIDByGuidOperationCompleted
            End If
            Me.InvokeAsync("SQLUpdateDatasetGetIDByGuid", New Object() {strSQL, strTableName, dsData, iv}, Me.SQLUpdateDatasetGetIDByGuidOperationCompleted, userState)
        End Sub
        
        Private Sub OnSQLUpdateDatasetGetIDByGuidOperationCompleted(ByVal arg As Object)
            If (Not (Me.SQLUpdateDatasetGetIDByGuidCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SQLUpdateDatasetGetIDByGuidCompleted(Me, New SQLUpdateDatasetGetIDByGuidCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Also mirrors SQLUpdateDataset and differs only in the operation name. A Nothing reply
        ''' converts to 0 here as well.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SQLUpdateDatasetGetID", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SQLUpdateDatasetGetID(ByVal strSQL As String, ByVal strTableName As String, ByVal dsData As System.Data.DataSet, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal iv() As Byte) As Integer
            Dim results() As Object = Me.Invoke("SQLUpdateDatasetGetID", New Object() {strSQL, strTableName, dsData, iv})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SQLUpdateDatasetGetIDAsync(ByVal strSQL As String, ByVal strTableName As String, ByVal dsData As System.Data.DataSet, ByVal iv() As Byte)
            Me.SQLUpdateDatasetGetIDAsync(strSQL, strTableName, dsData, iv, Nothing)
        End Sub
        
        ''' <summary>
        ''' Keeps its own completion delegate and event, so handlers of the other update operations
        ''' are not raised for this call.
        ''' </summary>
        Public Overloads Sub SQLUpdateDatasetGetIDAsync(ByVal strSQL As String, ByVal strTableName As String, ByVal dsData As System.Data.DataSet, ByVal iv() As Byte, ByVal userState As Object)
            If (Me.SQLUpdateDatasetGetIDOperationCompleted Is Nothing) Then
                Me.SQLUpdateDatasetGetIDOperationCompleted = AddressOf Me.OnSQLUpdateDatasetGetIDOperationCompleted
            End If
            Me.InvokeAsync("SQLUpdateDatasetGetID", New Object() {strSQL, strTableName, dsData, iv}, Me.SQLUpdateDatasetGetIDOperationCompleted, userState)
        End Sub
        
        Private Sub OnSQLUpdateDatasetGetIDOperationCompleted(ByVal arg As Object)
            If (Not (Me.SQLUpdateDatasetGetIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SQLUpdateDatasetGetIDCompleted(Me, New SQLUpdateDatasetGetIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a Long and four strings and expects a Boolean back. The Long is serialized as a
        ''' 64-bit integer element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/isCheckHoaDon", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function isCheckHoaDon(ByVal HoaDonID As Long, ByVal sLOAI_HOA_DON As String, ByVal sKY_HIEU As String, ByVal sMAU_SO As String, ByVal Key_MADN As String) As Boolean
            ' The array order follows the parameter list, with HoaDonID first and Key_MADN last.
            Dim results() As Object = Me.Invoke("isCheckHoaDon", New Object() {HoaDonID, sLOAI_HOA_DON, sKY_HIEU, sMAU_SO, Key_MADN})
            ' A Nothing reply becomes False, the same result as a real negative answer.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub isCheckHoaDonAsync(ByVal HoaDonID As Long, ByVal sLOAI_HOA_DON As String, ByVal sKY_HIEU As String, ByVal sMAU_SO As String, ByVal Key_MADN As String)
            Me.isCheckHoaDonAsync(HoaDonID, sLOAI_HOA_DON, sKY_HIEU, sMAU_SO, Key_MADN, Nothing)
        End Sub
        
        ''' <summary>
        ''' Forwards all five values unchanged. The Boolean outcome arrives through
        ''' isCheckHoaDonCompleted.
        ''' </summary>
        Public Overloads Sub isCheckHoaDonAsync(ByVal HoaDonID As Long, ByVal sLOAI_HOA_DON As String, ByVal sKY_HIEU As String, ByVal sMAU_SO As String, ByVal Key_MADN As String, ByVal userState As Object)
            If (Me.isCheckHoaDonOperationCompleted Is Nothing) Then
                Me.isCheckHoaDonOperationCompleted = AddressOf Me.OnisCheckHoaDonOperationCompleted
            End If
            Me.InvokeAsync("isCheckHoaDon", New Object() {HoaDonID, sLOAI_HOA_DON, sKY_HIEU, sMAU_SO, Key_MADN}, Me.isCheckHoaDonOperationCompleted, userState)
        End Sub
        
        Private Sub OnisCheckHoaDonOperationCompleted(ByVal arg As Object)
            If (Not (Me.isCheckHoaDonCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent isCheckHoaDonCompleted(Me, New isCheckHoaDonCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends dHoadonId as a string, an Integer and a URL string, and returns the string from
        ''' the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CreateHDDT_XML", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CreateHDDT_XML(ByVal dHoadonId As String, ByVal glbIsSuDungNgoaiTeVAT As Integer, ByVal glbUrlWebTraCuu As String) As String
            Dim results() As Object = Me.Invoke("CreateHDDT_XML", New Object() {dHoadonId, glbIsSuDungNgoaiTeVAT, glbUrlWebTraCuu})
            ' CType on a Nothing reply gives Nothing, not an empty string.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CreateHDDT_XMLAsync(ByVal dHoadonId As String, ByVal glbIsSuDungNgoaiTeVAT As Integer, ByVal glbUrlWebTraCuu As String)
            Me.CreateHDDT_XMLAsync(dHoadonId, glbIsSuDungNgoaiTeVAT, glbUrlWebTraCuu, Nothing)
        End Sub
        
        ''' <summary>
        ''' The string result is delivered through CreateHDDT_XMLCompleted once the call finishes.
        ''' </summary>
        Public Overloads Sub CreateHDDT_XMLAsync(ByVal dHoadonId As String, ByVal glbIsSuDungNgoaiTeVAT As Integer, ByVal glbUrlWebTraCuu As String, ByVal userState As Object)
            If (Me.CreateHDDT_XMLOperationCompleted Is Nothing) Then
                Me.CreateHDDT_XMLOperationCompleted = AddressOf Me.OnCreateHDDT_XMLOperationCompleted
            End If
            Me.InvokeAsync("CreateHDDT_XML", New Object() {dHoadonId, glbIsSuDungNgoaiTeVAT, glbUrlWebTraCuu}, Me.CreateHDDT_XMLOperationCompleted, userState)
        End Sub
        
        Private Sub OnCreateHDDT_XMLOperationCompleted(ByVal arg As Object)
            If (Not (Me.CreateHDDT_XMLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CreateHDDT_XMLCompleted(Me, New CreateHDDT_XMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a string array together with several flags, an Integer, a URL and a path string,
        ''' nine arguments in all. Every one of them has to be listed in the argument array in this
        ''' order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CreateListHDDToHTML", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CreateListHDDToHTML(ByVal lstGUID_HOADON() As String, ByVal isChuyenDoi As Boolean, ByVal isHTML As Boolean, ByVal IsSuDungQRCode As Boolean, ByVal InBangKeDuoiHoaDonHTML As Boolean, ByVal SoLuongHangTren1HD As Integer, ByVal glbIsSuDungNgoaiTeVAT As Integer, ByVal glbUrlWebTraCuu As String, ByVal path As String) As String
            ' lstGUID_HOADON is serialized as a repeated element sequence. An empty array sends no
            ' items, and the reply still comes back as one string.
            Dim results() As Object = Me.Invoke("CreateListHDDToHTML", New Object() {lstGUID_HOADON, isChuyenDoi, isHTML, IsSuDungQRCode, InBangKeDuoiHoaDonHTML, SoLuongHangTren1HD, glbIsSuDungNgoaiTeVAT, glbUrlWebTraCuu, path})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CreateListHDDToHTMLAsync(ByVal lstGUID_HOADON() As String, ByVal isChuyenDoi As Boolean, ByVal isHTML As Boolean, ByVal IsSuDungQRCode As Boolean, ByVal InBangKeDuoiHoaDonHTML As Boolean, ByVal SoLuongHangTren1HD As Integer, ByVal glbIsSuDungNgoaiTeVAT As Integer, ByVal glbUrlWebTraCuu As String, ByVal path As String)
            Me.CreateListHDDToHTMLAsync(lstGUID_HOADON, isChuyenDoi, isHTML, IsSuDungQRCode, InBangKeDuoiHoaDonHTML, SoLuongHangTren1HD, glbIsSuDungNgoaiTeVAT, glbUrlWebTraCuu, path, Nothing)
        End Sub
        
        ''' <summary>
        ''' Carries the same nine arguments as the blocking call, plus userState, which is handed
        ''' back in CreateListHDDToHTMLCompletedEventArgs.
        ''' </summary>
        Public Overloads Sub CreateListHDDToHTMLAsync(ByVal lstGUID_HOADON() As String, ByVal isChuyenDoi As Boolean, ByVal isHTML As Boolean, ByVal IsSuDungQRCode As Boolean, ByVal InBangKeDuoiHoaDonHTML As Boolean, ByVal SoLuongHangTren1HD As Integer, ByVal glbIsSuDungNgoaiTeVAT As Integer, ByVal glbUrlWebTraCuu As String, ByVal path As String, ByVal userState As Object)
            If (Me.CreateListHDDToHTMLOperationCompleted Is Nothing) Then
                Me.CreateListHDDToHTMLOperationCompleted = AddressOf Me.OnCreateListHDDToHTMLOperationCompleted
            End If
            Me.InvokeAsync("CreateListHDDToHTML", New Object() {lstGUID_HOADON, isChuyenDoi, isHTML, IsSuDungQRCode, InBangKeDuoiHoaDonHTML, SoLuongHangTren1HD, glbIsSuDungNgoaiTeVAT, glbUrlWebTraCuu, path}, Me.CreateListHDDToHTMLOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises CreateListHDDToHTMLCompleted only when a handler is attached, repackaging the
        ''' base class outcome into the operation's own args type.
        ''' </summary>
        Private Sub OnCreateListHDDToHTMLOperationCompleted(ByVal arg As Object)
            If (Not (Me.CreateListHDDToHTMLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CreateListHDDToHTMLCompleted(Me, New CreateListHDDToHTMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Passes the cancellation to the base class, which matches the pending call by its
        ''' userState. A call that is actually cancelled still reaches its completion callback,
        ''' where Cancelled is reported to the handler.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether a URL points to the local machine on a non-privileged port. Both the
        ''' constructor and the Url setter use this check.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A Nothing URL returns False here, so the constructor can check the old base URL
            ' before one has been assigned.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A malformed or relative URL makes the Uri constructor throw, and the exception then
            ' escapes from the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
