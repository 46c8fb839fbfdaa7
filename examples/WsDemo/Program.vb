' Example: a caller of the BRAVOVIA_WS library. With the web host started (002_BRAVOVIAWebServiceDongBo/host/start),
' it calls one operation of each proxy at the address the library's settings give and prints what came back.
'   WsDemo.exe
Module Program

    Sub Main()
        Dim website As New DONG_BO_WEBSITE.DongBoService()
        Console.WriteLine("{0} LayThongTinHeThong: {1}", website.Url, website.LayThongTinHeThong())

        Dim central As New BRAVOVIA.DongBoService()
        central.AuthenticationValue = New BRAVOVIA.Authentication With {.userName = "dongbo", .password = "dongbo"}
        Dim chotCa = central.ChotCa(New BRAVOVIA.ChotCaRequest With {.TransactionId = Guid.NewGuid().ToString(), .MaSoThue = "0100000001"})
        Console.WriteLine("{0} ChotCa: transaction {1}, status {2}", central.Url, chotCa.TransactionId, chotCa.TransactionStatus)

        Dim gateway As New SSDBConnection.SSDBConnection()
        Console.WriteLine("{0} SQLOpenConn: {1}", gateway.Url, gateway.SQLOpenConn())
    End Sub
End Module
