' Stand-in for the vendor's error-report service (cmsSOAPListener of EVTARO.Util's frmSendError),
' which is outside and can't be reached here. The form's request reaches it as an HTTP proxy
' (http_proxy=http://127.0.0.1:PORT), so it takes a request for any address. It keeps each posted
' report XML and answers with an XML acknowledgment computed from it: the company code
' (maDoanhNghiep) and the length of the error description (moTaLoi). A body that is not XML gets
' status 400 and no body.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml

Public NotInheritable Class ErrorReportServer
    Implements IDisposable

    Private ReadOnly _listener As TcpListener
    Private ReadOnly _reports As New List(Of XmlDocument)

    Public Sub New(ByVal port As Integer)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        Dim worker As New Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    ''' <summary>The reports received so far, oldest first.</summary>
    Public ReadOnly Property Reports As XmlDocument()
        Get
            SyncLock _reports
                Return _reports.ToArray()
            End SyncLock
        End Get
    End Property

    Private Sub Serve()
        Do
            Dim client As TcpClient
            Try
                client = _listener.AcceptTcpClient()
            Catch ex As Exception
                Return
            End Try
            Using client
                Try
                    Answer(client.GetStream())
                Catch ex As IOException
                End Try
            End Using
        Loop
    End Sub

    Private Sub Answer(ByVal stream As NetworkStream)
        Dim head As New StringBuilder()
        Do While Not head.ToString().EndsWith(vbCrLf & vbCrLf)
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Return
            head.Append(ChrW(b))
        Loop
        If Regex.IsMatch(head.ToString(), "^Expect:\s*100-continue", RegexOptions.IgnoreCase Or RegexOptions.Multiline) Then
            Write(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
        End If
        Dim length As Match = Regex.Match(head.ToString(), "^Content-Length:\s*(\d+)", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        Dim body(If(length.Success, Integer.Parse(length.Groups(1).Value), 0) - 1) As Byte
        Dim read As Integer = 0
        Do While read < body.Length
            Dim n As Integer = stream.Read(body, read, body.Length - read)
            If n = 0 Then Return
            read += n
        Loop

        Dim status As String = "200 OK", reply As String = ""
        Try
            Dim report As New XmlDocument()
            report.LoadXml(Encoding.UTF8.GetString(body))
            SyncLock _reports
                _reports.Add(report)
            End SyncLock
            Dim maDoanhNghiep As String = Text(report, "maDoanhNghiep"), moTaLoi As String = Text(report, "moTaLoi")
            Console.WriteLine("report from " & maDoanhNghiep & ": " & moTaLoi)
            reply = "<?xml version=""1.0"" encoding=""utf-8""?><ketQua><trangThai>1</trangThai><maDoanhNghiep>" & SecurityElement.Escape(maDoanhNghiep) &
                    "</maDoanhNghiep><doDaiMoTaLoi>" & moTaLoi.Length & "</doDaiMoTaLoi></ketQua>"
        Catch ex As XmlException
            status = "400 Bad Request"
        End Try
        Dim data As Byte() = Encoding.UTF8.GetBytes(reply)
        Write(stream, "HTTP/1.1 " & status & vbCrLf & "Content-Type: text/xml; charset=utf-8" & vbCrLf &
              "Content-Length: " & data.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        stream.Write(data, 0, data.Length)
    End Sub

    Private Shared Function Text(ByVal report As XmlDocument, ByVal name As String) As String
        Dim node As XmlNode = report.SelectSingleNode("/root/" & name)
        Return If(node Is Nothing, "", node.InnerText)
    End Function

    Private Shared Sub Write(ByVal stream As NetworkStream, ByVal text As String)
        Dim data As Byte() = Encoding.ASCII.GetBytes(text)
        stream.Write(data, 0, data.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
    End Sub
End Class
