Imports System.Threading
Imports System.Web.Services.Protocols
Imports BRAVOVIA_WS
Imports BRAVOVIA_WS.Bravovia.DongBo

''' <summary>
''' Each test points a proxy at a SoapListener that returns one canned reply and keeps the request.
''' This lets the test check both the envelope sent and the result parsed.
''' </summary>
Public Class ProxyTests

    ''' <summary>
    ''' The AuthenticationValue set here travels as the Authentication SOAP header checked in the
    ''' first test.
    ''' </summary>
    Private Shared Function CreateService(ByVal url As String) As DONG_BO_WEBSITE.DongBoService
        Dim service As New DONG_BO_WEBSITE.DongBoService()
        service.Url = url
        service.AuthenticationValue = New Authentication With {.userName = "user1", .password = "pass1"}
        Return service
    End Function

    <Fact>
    Public Sub DongBoBienBan_SendsHeaderAndRequestInTheServiceNamespaceAndReadsTheResponse()
        Using server As New SoapListener("<DongBoBienBanResponse xmlns=""http://vendor.example/inv/""><DongBoBienBanResult><TransactionStatus>1</TransactionStatus><DongBoReferenceId>REF-1</DongBoReferenceId><MsgError><Code>E01</Code><Description>sai</Description></MsgError></DongBoBienBanResult></DongBoBienBanResponse>")
            Dim bienBan As New DataSet("BienBan")
            bienBan.Tables.Add("DHOADON_BIENBAN").Columns.Add("SO_BIEN_BAN")
            bienBan.Tables(0).Rows.Add("BB-7")
            ' The DataSet has one table with one row "BB-7". The test only checks that this text
            ' appears inside the BienBan element, not its layout.
            Dim request As New DongBoBienBanRequest With {.TransactionId = "T-1", .MaSoThue = "0100000000", .BienBan = bienBan}

            Dim res = CreateService(server.Url).DongBoBienBan(request)

            Dim inv = SoapListener.Inv
            ' Both the header and the body request element, named dongBo, must sit in the Inv
            ' namespace.
            Dim auth = server.Request.Root.Element(SoapListener.Soap + "Header").Element(inv + "Authentication")
            Assert.Equal("user1", auth.Element(inv + "userName").Value)
            Assert.Equal("pass1", auth.Element(inv + "password").Value)
            Dim dongBo = server.Request.Root.Element(SoapListener.Soap + "Body").Element(inv + "DongBoBienBan").Element(inv + "dongBo")
            Assert.Equal("T-1", dongBo.Element(inv + "TransactionId").Value)
            Assert.Equal("0100000000", dongBo.Element(inv + "MaSoThue").Value)
            Assert.Contains("BB-7", dongBo.Element(inv + "BienBan").Value)
            ' The SOAPAction header value includes its surrounding double quotes.
            Assert.Equal("""http://vendor.example/inv/DongBoBienBan""", server.SoapAction)
            Assert.Equal(1, res.TransactionStatus)
            Assert.Equal("REF-1", res.DongBoReferenceId)
            ' MsgError is read even though TransactionStatus is 1.
            Assert.Equal("E01", res.MsgError.Code)
        End Using
    End Sub

    <Fact>
    Public Sub DongBoThongTinFileDinhKem_SendsTheFileAsBase64AndReadsTheBooleanResult()
        Using server As New SoapListener("<DongBoThongTinFileDinhKemResponse xmlns=""http://vendor.example/inv/""><DongBoThongTinFileDinhKemResult>true</DongBoThongTinFileDinhKemResult></DongBoThongTinFileDinhKemResponse>")
            ' The bytes 1, 2, 255 must travel as base64. Tracing 00000001 00000010 11111111 in
            ' 6-bit groups gives "AQL/".
            Dim ok = CreateService(server.Url).DongBoThongTinFileDinhKem("G-1", New Byte() {1, 2, 255}, "a.pdf", "PDF", "files", "admin")

            Dim call1 = server.Request.Root.Element(SoapListener.Soap + "Body").Element(SoapListener.Inv + "DongBoThongTinFileDinhKem")
            Assert.Equal(Convert.ToBase64String(New Byte() {1, 2, 255}), call1.Element(SoapListener.Inv + "filebyte").Value)
            Assert.Equal("G-1", call1.Element(SoapListener.Inv + "guid_dhoadon").Value)
            Assert.Equal("admin", call1.Element(SoapListener.Inv + "nguoitao").Value)
            Assert.True(ok)
        End Using
    End Sub

    <Fact>
    Public Sub AFaultFromTheServiceIsThrownAsSoapException()
        ' The second argument sets HTTP status 500. The proxy must then raise a SoapException
        ' whose message carries the faultstring.
        Using server As New SoapListener("<soap:Fault><faultcode>soap:Server</faultcode><faultstring>Loi may chu</faultstring></soap:Fault>", 500)
            Dim ex = Assert.ThrowsAny(Of SoapException)(Sub() CreateService(server.Url).DongBoThanhToan("G-2"))
            Assert.Contains("Loi may chu", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub ChotCaAsync_RaisesItsCompletedEventWithTheResult()
        ' The response wrapper sits in a different namespace from its child elements, which are in
        ' Inv. The BRAVOVIA proxy must read that mix.
        Using server As New SoapListener("<ChotCaResponse xmlns=""http://invoice-sync.example/inv/""><ChotCaResult><TransactionStatus xmlns=""http://vendor.example/inv/"">1</TransactionStatus><ChotCaReference xmlns=""http://vendor.example/inv/"">CA-9</ChotCaReference></ChotCaResult></ChotCaResponse>")
            Dim service As New BRAVOVIA.DongBoService()
            service.Url = server.Url
            service.AuthenticationValue = New BRAVOVIA.Authentication With {.userName = "user1", .password = "pass1"}
            Dim result As BRAVOVIA.ChotCaCompletedEventArgs = Nothing
            ' The handler stores the event arguments before setting the event, so result is filled
            ' once WaitOne returns true.
            Dim done As New ManualResetEvent(False)
            AddHandler service.ChotCaCompleted, Sub(sender, e)
                                                    result = e
                                                    done.Set()
                                                End Sub

            service.ChotCaAsync(New BRAVOVIA.ChotCaRequest With {.TransactionId = "T-3"})

            Assert.True(done.WaitOne(20000))
            Assert.Null(result.Error)
            Assert.Equal("CA-9", result.Result.ChotCaReference)
            ' The request wrapper is found by position rather than by name because it is not in
            ' the Inv namespace. Only the fields inside dongBo are in Inv.
            Dim dongBo = server.Request.Root.Element(SoapListener.Soap + "Body").Elements().Single().Elements().Single()
            Assert.Equal("T-3", dongBo.Element(SoapListener.Inv + "TransactionId").Value)
        End Using
    End Sub
End Class
