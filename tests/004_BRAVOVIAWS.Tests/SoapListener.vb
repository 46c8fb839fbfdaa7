Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading.Tasks

''' <summary>
''' A loopback HTTP listener that takes one SOAP call, keeps its envelope and answers with the given
''' SOAP body (or a fault with status 500).
''' </summary>
Friend Class SoapListener
    Implements IDisposable

    ''' <summary>
    ''' Soap is the SOAP 1.1 envelope namespace, used to find Header and Body.
    ''' </summary>
    Public Shared ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    ''' <summary>
    ''' Inv is the namespace in which the tests look up request elements.
    ''' </summary>
    Public Shared ReadOnly Inv As XNamespace = "http://vendor.example/inv/"

    Private ReadOnly listener As New HttpListener()
    Private ReadOnly worker As Task
    Public ReadOnly Url As String
    ''' <summary>
    ''' The worker thread sets Request and SoapAction before it writes the reply. They are therefore
    ''' set once the proxy call has returned.
    ''' </summary>
    Public Request As XDocument
    Public SoapAction As String

    ''' <summary>
    ''' The listener takes a free loopback port and serves the whole port. Url adds "/Service.asmx"
    ''' under that prefix.
    ''' </summary>
    Public Sub New(ByVal responseBody As String, Optional ByVal status As Integer = 200)
        Dim port = TestSupport.Loopback.FreePort()
        Url = "http://127.0.0.1:" & port & "/Service.asmx"
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        ' GetContext is called once, so the listener answers a single request. A second call to
        ' the same instance gets no reply.
        worker = Task.Run(Sub()
                              Dim ctx = listener.GetContext()
                              Using reader As New StreamReader(ctx.Request.InputStream)
                                  Request = XDocument.Parse(reader.ReadToEnd())
                              End Using
                              SoapAction = ctx.Request.Headers("SOAPAction")
                              ' The given body is wrapped in a SOAP envelope. The status is sent
                              ' unchanged, 200 by default or 500 for faults.
                              Dim bytes = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & responseBody & "</soap:Body></soap:Envelope>")
                              ctx.Response.StatusCode = status
                              ctx.Response.ContentType = "text/xml; charset=utf-8"
                              ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                              ctx.Response.Close()
                          End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener frees the port.
        listener.Close()
    End Sub
End Class
