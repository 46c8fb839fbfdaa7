' Replacement for the outside COM class Msxml2.XMLHTTP, which can't be had here: the members that
' EVTARO.Util's frmSendError calls through CreateObject("Msxml2.XMLHTTP"). Open, setRequestHeader
' and send make one synchronous HTTP request with .NET's HttpWebRequest, which goes through the
' machine's proxy setting (http_proxy under Mono); responseText is the body of the reply, whatever
' its status. A request that gets no reply throws, as the COM class does.
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text

<ProgId("Msxml2.XMLHTTP")>
Public Class XMLHTTP

    Private _request As HttpWebRequest
    Private _responseText As String = ""

    ' The request is always made synchronously, whatever async asks.
    Public Sub Open(ByVal method As String, ByVal url As String, Optional ByVal async As Boolean = True)
        _request = CType(WebRequest.Create(url), HttpWebRequest)
        _request.Method = method
        _responseText = ""
    End Sub

    Public Sub setRequestHeader(ByVal header As String, ByVal value As String)
        If String.Equals(header, "Content-Type", StringComparison.OrdinalIgnoreCase) Then
            _request.ContentType = value
        Else
            _request.Headers(header) = value
        End If
    End Sub

    Public Sub send(Optional ByVal body As String = Nothing)
        If body IsNot Nothing Then
            Dim data As Byte() = Encoding.UTF8.GetBytes(body)
            Using stream As Stream = _request.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using
        End If
        Dim response As WebResponse
        Try
            response = _request.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            response = ex.Response
        End Try
        Using response
            Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                _responseText = reader.ReadToEnd()
            End Using
        End Using
    End Sub

    Public ReadOnly Property responseText As String
        Get
            Return _responseText
        End Get
    End Property

End Class
