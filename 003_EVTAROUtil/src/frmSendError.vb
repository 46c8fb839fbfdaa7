' Collects a contact name, phone, email and the user's description of an error, then posts an XML
' report to a fixed HTTP listener. The report also carries company details read from the XML
' config file, the technical error text and the base64 contents of a local log file. The caller
' sets Key_ErrorDescription before the form loads; Load copies it into the technical textbox,
' hides objForm and prefills the contact fields from the registry. The send button checks the
' required fields, writes the contact fields back to the registry, advances ProgressBar1 and calls
' SendError, which builds and checks the XML, hands it to SendMessage for a synchronous POST and
' reports the outcome in a message box. ProgressBar1 is shared: the button handler moves it to 60
' and SendMessage carries it to 100.
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Security

Public Class frmSendError

    ''' <summary>
    ''' Endpoint that SendMessage posts every report to, so changing it redirects both SendError and
    ''' sendError1.
    ''' </summary>
    Private Const cmsSOAPListener As String = "http://errors.example/ServiceError/ServiceError.asp"
    ''' <summary>
    ''' sendError1 builds the log path from this name under AppStartupPath, but SendError writes the
    ''' same file name literally inside its XML string, so a rename has to be made in both places.
    ''' </summary>
    Private Const LogFile As String = "EcusErr.log"
    ''' <summary>
    ''' Must be assigned by the opener before the form is shown, because Load copies it into
    ''' txtErrTechnical only once; sendError1 sends this field, while SendError sends the textbox.
    ''' </summary>
    Public Key_ErrorDescription As String = String.Empty

    ''' <summary>
    ''' When set and not yet disposed, Load hides this form so the report window takes its place on
    ''' screen.
    ''' </summary>
    Public WithEvents objForm As frmErrHandle

    ''' <summary>
    ''' Every registry, config-file and message-box call in this form goes through this instance,
    ''' which the form creates for itself.
    ''' </summary>
    Private myApp As New clsMyApp

    ''' <summary>
    ''' Win32 virtual-key codes for Alt and Print Screen and the key-up flag, in the form
    ''' keybd_event takes them.
    ''' </summary>
    Private Const VK_MENU As Integer = 18
    Private Const VK_SNAPSHOT As Integer = 44
    Private Const KEYEVENTF_KEYUP As Integer = 2

    Private Declare Sub keybd_event Lib "user32" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Long, ByVal dwExtraInfo As Long)

    Private Sub cmdDong_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDong.Click
        Me.Close()
    End Sub

#Region "Send mo ta loi va man hinh that bai"

    Private Sub frmSendError_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
    End Sub

    Private Sub frmSendError_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Me.objForm Is Nothing AndAlso Not Me.objForm.IsDisposed Then Me.objForm.Visible = False
        txtErrTechnical.Text = Key_ErrorDescription

        ' Each lookup falls back to an empty string, so the first report shows blank fields and
        ' later ones show what cmdGuiLoi_Click last stored.
        txtNguoiLienHe.Text = myApp.RegReadRegistry(myApp.Reg_Key_Hive, myApp.Reg_Key_SendError, "NguoiLienHe", "")
        txtDienThoai.Text = myApp.RegReadRegistry(myApp.Reg_Key_Hive, myApp.Reg_Key_SendError, "DienThoai", "")
        txtEmail.Text = myApp.RegReadRegistry(myApp.Reg_Key_Hive, myApp.Reg_Key_SendError, "Email", "")
    End Sub

    Private Sub cmdGuiLoi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGuiLoi.Click
        Dim I As Integer = 0

        ' Checking stops at the first empty field and focuses it. Only an exactly empty string
        ' fails, so a field of spaces passes, and Email is not required.
        If Not CheckEmptyTextbox(txtNguoiLienHe, "Bạn phải nhập người liên hệ", Nothing, 0) Then Return
        If Not CheckEmptyTextbox(txtDienThoai, "Bạn phải nhập điện thoại người liên hệ", Nothing, 0) Then Return
        If Not CheckEmptyTextbox(txtErrComment, "Bạn phải nhập nội dung mô tả thao tác lỗi", Nothing, 0) Then Return

        Try
            ' The contact fields are stored before anything is sent, so they are kept for the next
            ' report even when the send fails.
            myApp.RegWriteRegistry(myApp.Reg_Key_Hive, _
                                   myApp.Reg_Key_SendError, _
                                   "NguoiLienHe", _
                                   txtNguoiLienHe.Text)

            myApp.RegWriteRegistry(myApp.Reg_Key_Hive, _
                                   myApp.Reg_Key_SendError, _
                                   "DienThoai", _
                                   txtDienThoai.Text)

            myApp.RegWriteRegistry(myApp.Reg_Key_Hive, _
                                   myApp.Reg_Key_SendError, _
                                   "Email", _
                                   txtEmail.Text)


            ' Five 200 ms steps move the bar from 10 to 60 on the UI thread; Refresh forces a
            ' repaint because the message loop cannot run during the sleeps.
            ProgressBar1.Visible = True
            ProgressBar1.Value = 10
            For I = 1 To 5
                Thread.Sleep(200)
                ProgressBar1.Value = ProgressBar1.Value + 10
                Me.Refresh()
            Next I

            ' SendError catches its own exceptions, so the Catch below mainly covers the registry
            ' writes and the progress steps.
            Call SendError()


        Catch ex As Exception
            ' Inside a Catch the Err object is set from the caught exception, so Err.Description
            ' carries its message here.
            myApp.MsgBox("Có lỗi khi gửi thông tin " & vbNewLine & Err.Description, 0, False, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same report through the XmlDocument API, where InnerText escapes markup by
    ''' itself. It also attaches error.rar and, when present, a server-side file, and it sends
    ''' Key_ErrorDescription rather than the textbox text.
    ''' </summary>
    Private Sub sendError1()
        Try
            Dim MaHQ, TenHQ As String
            Dim MaDN As String
            Dim DiaChiDNGC As String
            Dim TenDN As String
            Dim DTFaxDNGC As String
            Dim Email As String
            Dim DT_NLH As String
            Dim NguoiLH As String
            Dim ProductionKey As String
            Dim LastUpdate, startDate, strxmlMota, strxmlThongTin As String
            Dim xmlDOM_DN As XmlDocument = New XmlDocument

            ' The config file is created when absent so that Load does not throw; after the reads
            ' below, the document is saved back to the same path.
            myApp.createFileConfigIfNotExists(False)
            xmlDOM_DN.Load(myApp.AppStartupPath & "\" & myApp.CONFIG_FILE)

            MaHQ = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_Haiquan & "MaHQ")
            TenHQ = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_Haiquan & "TenHQ")
            MaDN = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_UserInfo & "Key_MADN")
            TenDN = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_UserInfo & "Key_TenDN")
            DiaChiDNGC = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_UserInfo & "DiaChiDNGC")
            DTFaxDNGC = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_UserInfo & "DTFAXDNGC")
            Email = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_UserInfo & "EMail")

            DT_NLH = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_UserInfo & "DT_NLH")
            NguoiLH = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_UserInfo & "NguoiLH")
            ProductionKey = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_Key & "ProductKey")
            xmlDOM_DN.Save(myApp.AppStartupPath & "\" & myApp.CONFIG_FILE)


            LastUpdate = myApp.glbLastUpdate
            startDate = ""


            'Thong tin MaDN, TenDN, DiaChi, DienThoai/Fax, Email,  
            strxmlThongTin = ""
            ' Plain-text summary with <BR> separators, used both as the start of strxmlMota and as
            ' the text of thongTinDoanhNghiep.
            strxmlThongTin &= "SanPham:" & myApp.APP_NAME & "<BR>" & vbNewLine
            strxmlThongTin &= "Version:" & myApp.glbVersion & "<BR>" & vbNewLine
            strxmlThongTin &= "lastUpdate:" & LastUpdate & "<BR>" & vbNewLine
            strxmlThongTin &= "dateStartUse:" & startDate & "<BR>" & vbNewLine
            strxmlThongTin &= "maHQ:" & MaHQ & "<BR>" & vbNewLine
            strxmlThongTin &= "tenHQ:" & TenHQ & "<BR>" & vbNewLine
            strxmlThongTin &= "MaDN:" & MaDN & "<BR>" & vbNewLine
            strxmlThongTin &= "TenDN:" & TenDN & "<BR>" & vbNewLine
            strxmlThongTin &= "DiaChi:" & DiaChiDNGC & "<BR>" & vbNewLine
            strxmlThongTin &= "DienThoaiFax:" & DTFaxDNGC & "<BR>" & vbNewLine
            strxmlThongTin &= "Email:" & Email & "<BR>" & vbNewLine

            strxmlThongTin &= "NguoiLH:" & NguoiLH & "<BR>" & vbNewLine
            strxmlThongTin &= "DT_NLH:" & DT_NLH & "<BR>" & vbNewLine

            strxmlThongTin &= "ProductionKey:" & ProductionKey & "<BR>" & vbNewLine


            strxmlMota = strxmlThongTin
            strxmlMota &= "====================KHACH HANG MO TA LOI ====================<BR>"
            strxmlMota &= txtErrComment.Text
            strxmlMota &= "<BR>====================Technical error====================<BR>"
            strxmlMota &= Err.Description


            ' SoftwareName, Version, thông tin doanh nghiệp, mô tả lỗi

            'Tạo cấu trúc XML DOM để gửi đến server
            Dim xmlDom_error As XmlDocument = New XmlDocument
            Dim xmlDeclap, xmlItem As XmlNode
            Dim root As XmlElement
            Dim strxmlRespone As String
            Dim element As XmlElement

            ' InsertBefore with a null reference node appends, so on this empty document the
            ' declaration becomes the first node.
            xmlDeclap = xmlDom_error.CreateProcessingInstruction("xml", "version='1.0'")
            xmlDeclap = xmlDom_error.InsertBefore(xmlDeclap, xmlDom_error.ChildNodes.Item(0))

            root = xmlDom_error.CreateElement("root")
            root.SetAttribute("xmlns:dt", "urn:schemas-microsoft-com:datatypes")

            'Thong tin App
            xmlItem = xmlDom_error.CreateElement("app")
            xmlItem.InnerText = myApp.APP_NAME
            root.AppendChild(xmlItem)

            xmlItem = xmlDom_error.CreateElement("version")
            xmlItem.InnerText = myApp.glbVersion
            root.AppendChild(xmlItem)

            xmlItem = xmlDom_error.CreateElement("lastUpdate")
            xmlItem.InnerText = LastUpdate
            root.AppendChild(xmlItem)

            xmlItem = xmlDom_error.CreateElement("dateStartUse")
            xmlItem.InnerText = startDate
            root.AppendChild(xmlItem)

            xmlItem = xmlDom_error.CreateElement("maDoanhNghiep")
            xmlItem.InnerText = MaDN
            root.AppendChild(xmlItem)

            xmlItem = xmlDom_error.CreateElement("maHQ")
            xmlItem.InnerText = MaHQ
            root.AppendChild(xmlItem)

            xmlItem = xmlDom_error.CreateElement("tenHQ")
            xmlItem.InnerText = TenHQ
            root.AppendChild(xmlItem)

            'Thong tin doanh nghiep
            xmlItem = xmlDom_error.CreateElement("thongTinDoanhNghiep")
            ' Setting InnerText first and then appending children leaves thongTinDoanhNghiep with
            ' mixed content: the summary text followed by one element per company field.
            xmlItem.InnerText = strxmlThongTin
            root.AppendChild(xmlItem)

            element = xmlDom_error.CreateElement("maDN")
            element.InnerText = MaDN
            xmlItem.AppendChild(element)

            element = xmlDom_error.CreateElement("tenDN")
            element.InnerText = TenDN
            xmlItem.AppendChild(element)

            element = xmlDom_error.CreateElement("diaChi")
            element.InnerText = DiaChiDNGC
            xmlItem.AppendChild(element)

            element = xmlDom_error.CreateElement("dienThoaiFax")
            element.InnerText = DTFaxDNGC
            xmlItem.AppendChild(element)

            element = xmlDom_error.CreateElement("email")
            element.InnerText = Email
            xmlItem.AppendChild(element)


            element = xmlDom_error.CreateElement("nguoiLH")
            element.InnerText = NguoiLH
            xmlItem.AppendChild(element)

            element = xmlDom_error.CreateElement("DT_NLH")
            element.InnerText = DT_NLH
            xmlItem.AppendChild(element)

            element = xmlDom_error.CreateElement("productionKey")
            element.InnerText = ProductionKey
            xmlItem.AppendChild(element)


            'Thong tin mo ta loi
            xmlItem = xmlDom_error.CreateElement("moTaLoi")
            xmlItem.InnerText = "Nguoi lien he: <B>" & txtNguoiLienHe.Text & "</B><BR>" & _
                                     "Dien thoai: <B>" & txtDienThoai.Text & "</B><BR>" & _
                                     "Email: <B>" & txtEmail.Text & "</B>" & _
                                     "<BR>====================KHACH HANG MO TA LOI ====================<BR>" & _
                                      txtErrComment.Text

            root.AppendChild(xmlItem)

            'Cac thong tin gui kem
            xmlItem = xmlDom_error.CreateElement("errorDescription")
            xmlItem.InnerText = Key_ErrorDescription
            root.AppendChild(xmlItem)

            'Canh bao loi cua he thong Ecus5/I-Customs
            xmlItem = xmlDom_error.CreateElement("logFile")
            xmlItem.InnerText = LogFile
            root.AppendChild(xmlItem)

            xmlItem = xmlDom_error.CreateElement("logFileData", "dt:dt='bin.base64'")
            root.AppendChild(xmlItem)
            element = xmlItem
            ' ReadFileAsByteArray throws when the log file does not exist, which abandons the
            ' whole report through the outer Catch.
            xmlItem.InnerText = Convert.ToBase64String(ReadFileAsByteArray(myApp.AppStartupPath & "\" & LogFile))

            'Ban demo loi
            xmlItem = xmlDom_error.CreateElement("errorFile")
            xmlItem.InnerText = "error.rar"
            root.AppendChild(xmlItem)

            xmlItem = xmlDom_error.CreateElement("errorFileData ", "dt:dt='bin.base64'")
            root.AppendChild(xmlItem)
            element = xmlItem
            xmlItem.InnerText = Convert.ToBase64String(ReadFileAsByteArray(myApp.AppStartupPath & "\error.rar"))

            'Nội dung lỗi được record từ server
            If FileIO.FileSystem.FileExists(myApp.AppStartupPath & "\Tempts\Error.HTML") Then
                xmlItem = xmlDom_error.CreateElement("logFileServer")
                xmlItem.InnerText = "Error.HTML"
                root.AppendChild(xmlItem)

                xmlItem = xmlDom_error.CreateElement("logFileServerData")
                root.AppendChild(xmlItem)
                element = xmlItem
                xmlItem.InnerText = Convert.ToBase64String(ReadBinData(myApp.AppStartupPath & "\source.xml"))
            End If


            ' Gui cau truc co dang message XML cho Web Service
            xmlDom_error.AppendChild(root)
            ' Root is attached only after all its children are built; SendMessage then serialises
            ' the whole document through OuterXml.
            strxmlRespone = SendMessage(xmlDom_error)
            ProgressBar1.Visible = False
            If strxmlRespone <> "" Then
                ' A reply that is not well-formed XML throws here and lands in the Catch, so the
                ' thank-you message appears only for a parseable reply.
                xmlDom_error.LoadXml(strxmlRespone)
                myApp.MsgBox("Đã gửi xong, cám ơn bạn đã gửi thông tin lỗi đến nhà cung cấp ", 0, False, 0)
            Else
                myApp.MsgBox("sendError1 Có lỗi khi gửi thông tin lỗi", 0, False, 0)
            End If


        Catch ex As Exception
            myApp.MsgBox("sendError2 Có lỗi khi gửi thông tin lỗi" & vbNewLine & Err.Description, 0, False, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Report builder used by the send button. It reads the same config values as sendError1 but
    ''' writes the message as one string and attaches only the log file. The wait cursor is set on
    ''' entry and restored in Finally.
    ''' </summary>
    Private Sub SendError()
        'Gui loi dang xml data
        Try
            MyMouseBusy(Me)
            Dim MaDN As String
            Dim TenDN As String
            Dim DiaChiDNGC As String
            Dim DTFaxDNGC As String
            Dim Email As String

            Dim DT_NLH As String
            Dim NguoiLH As String
            Dim ProductionKey As String

            Dim LastUpdate, startDate, Xml_Data As String
            Dim xmlDOM_DN As New Xml.XmlDocument
            Dim xmlDOM_SVData As Xml.XmlDocument

            myApp.createFileConfigIfNotExists(False)
            xmlDOM_DN.Load(myApp.AppStartupPath & "\" & myApp.CONFIG_FILE)

            Dim MaHQ, TenHQ As String
            MaHQ = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_Haiquan & "MaHQ")
            TenHQ = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_Haiquan & "TenHQ")

            MaDN = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_UserInfo & "Key_MADN")
            TenDN = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_UserInfo & "Key_TenDN")
            DiaChiDNGC = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_UserInfo & "DiaChiDNGC")
            DTFaxDNGC = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_UserInfo & "DTFAXDNGC")
            Email = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_UserInfo & "EMail")

            DT_NLH = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_UserInfo & "DT_NLH")
            NguoiLH = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_UserInfo & "NguoiLH")
            ProductionKey = myApp.readFormFileConfig(xmlDOM_DN, myApp.CONFIG_NODE_Key & "ProductKey")
            ' Saving rewrites the config file with the document as loaded, including anything
            ' createFileConfigIfNotExists had just created.
            xmlDOM_DN.Save(myApp.AppStartupPath & "\" & myApp.CONFIG_FILE)

            LastUpdate = myApp.glbLastUpdate
            startDate = ""

            xmlDOM_SVData = New Xml.XmlDocument

            ' Each value from config or the textboxes passes through SecurityElement.Escape, which
            ' turns &, <, >, quotes and apostrophes into entities; for example a company name A&B
            ' becomes A&amp;B. The <BR> and <B> markers are written as &lt;BR&gt; so that after
            ' parsing they are text, not elements. APP_NAME and glbVersion go in unescaped, TenHQ
            ' is passed through ConvertFontUnicode2TCVN first, and errorFileData carries a fixed
            ' base64 value with no file read.
            Xml_Data = "<root xmlns:dt='urn:schemas-microsoft-com:datatypes'>" & _
            "<app>" & myApp.APP_NAME & "</app>" & _
            "<version>" & myApp.glbVersion & "</version>" & _
            "  <lastUpdate>" & SecurityElement.Escape(LastUpdate) & "</lastUpdate>" & _
            "<dateStartUse></dateStartUse>" & _
            "<maDoanhNghiep>" & SecurityElement.Escape(MaDN) & "</maDoanhNghiep>" & _
            " <maHQ>" & SecurityElement.Escape(MaHQ) & "</maHQ>" & _
            "<tenHQ>" & SecurityElement.Escape(myApp.ConvertFontUnicode2TCVN(TenHQ)) & "</tenHQ>" & _
            "<thongTinDoanhNghiep>" & _
            "SanPham:" & myApp.APP_NAME & "&lt;BR&gt;" & _
            "Version:" & myApp.glbVersion & "&lt;BR&gt;" & _
            "lastUpdate:" & SecurityElement.Escape(LastUpdate) & "&lt;BR&gt;" & _
            "dateStartUse:" & startDate & "&lt;BR&gt;" & _
            "maHQ:" & SecurityElement.Escape(MaHQ) & "&lt;BR&gt;" & _
            "tenHQ:" & SecurityElement.Escape(myApp.ConvertFontUnicode2TCVN(TenHQ)) & "&lt;BR&gt;" & _
            "MaDN:" & SecurityElement.Escape(MaDN) & "&lt;BR&gt;" & _
            "TenDN:" & SecurityElement.Escape(TenDN) & "&lt;BR&gt;" & _
            "DiaChi:" & SecurityElement.Escape(DiaChiDNGC) & "&lt;BR&gt;" & _
             "DienThoaiFax:" & SecurityElement.Escape(DTFaxDNGC) & "&lt;BR&gt;" & _
            "Email:" & SecurityElement.Escape(Email) & "&lt;BR&gt;" & _
            "NguoiLH:" & SecurityElement.Escape(NguoiLH) & "&lt;BR&gt;" & _
            "DT_NLH:" & SecurityElement.Escape(DT_NLH) & "&lt;BR&gt;" & _
                        "ProductionKey:" & SecurityElement.Escape(ProductionKey) & "&lt;BR&gt;" & _
            "<maDN>" & SecurityElement.Escape(MaDN) & "</maDN>" & _
            "<tenDN>" & SecurityElement.Escape(TenDN) & "</tenDN>" & _
            "<diaChi>" & SecurityElement.Escape(DiaChiDNGC) & "</diaChi>" & _
            "<dienThoaiFax>" & SecurityElement.Escape(DTFaxDNGC) & "</dienThoaiFax>" & _
            "<email>" & SecurityElement.Escape(Email) & "</email>" & _
            "<nguoiLH>" & SecurityElement.Escape(NguoiLH) & "</nguoiLH>" & _
            "<DT_NLH>" & SecurityElement.Escape(DT_NLH) & "</DT_NLH>" & _
                        "<productionKey>" & SecurityElement.Escape(ProductionKey) & "</productionKey>" & _
                        "</thongTinDoanhNghiep>" & _
                          "<moTaLoi>Nguoi lien he: &lt;B&gt;" & SecurityElement.Escape(txtNguoiLienHe.Text) & "&lt;/B&gt;&lt;BR&gt;" & _
                                     "Dien thoai: &lt;B&gt;" & SecurityElement.Escape(txtDienThoai.Text) & "&lt;/B&gt;&lt;BR&gt;" & _
                                     "Email: &lt;B&gt; " & SecurityElement.Escape(txtEmail.Text) & "&lt;/B&gt;&lt;BR&gt;" & _
                                     "====================KHACH HANG MO TA LOI ====================&lt;BR&gt;" & _
                                      SecurityElement.Escape(txtErrComment.Text) & "</moTaLoi>" & _
            "<errorDescription>" & SecurityElement.Escape(txtErrTechnical.Text) & "</errorDescription>" & _
            "<logFile>EcusErr.log</logFile> " & _
            "<logFileData dt:dt='bin.base64'> " & Convert.ToBase64String(ReadBinData(myApp.AppStartupPath & "\EcusErr.log")) & " </logFileData> " & _
            "<errorFile>error.rar</errorFile>" & _
            "<errorFileData dt:dt='bin.base64'>AA==</errorFileData>" & _
            "</root>"

            ' An unescaped value, such as an & inside APP_NAME, makes this parse fail, so nothing
            ' is posted and the Catch reports it.
            xmlDOM_SVData.LoadXml(Xml_Data) ' verify valid XML, if it fails an error will be thrown

            Dim strRes As String
            strRes = SendMessage(xmlDOM_SVData)
            ProgressBar1.Visible = False
            ' A null or empty body counts as failure; a non-empty body must also parse as XML, or
            ' LoadXml throws into the Catch.
            If Not String.IsNullOrEmpty(strRes) Then
                xmlDOM_SVData.LoadXml(strRes)
                myApp.MsgBox("Đã gửi xong, cám ơn bạn đã gửi thông tin lỗi đến nhà cung cấp ", 0, False, 0)
            Else
                myApp.MsgBox("Có lỗi khi gửi thông tin lỗi", 0, False, 0)
            End If


        Catch ex As Exception
            Dim strMess As String = ""

            ' The match is case-sensitive: only a message containing lowercase "system" gets the
            ' connection-trouble text, and any other failure shows Err.Description and ex.Message.
            If ex.Message.Contains("system") Then
                strMess = "Hệ thống đang gặp sự cố kết nối tới máy chủ nhà cung cấp." & vbNewLine
                strMess &= "Bạn vui lòng liên hệ trực tiếp tới tổng đài 24/7 của chúng tôi để được trợ giúp."
            Else
                strMess = "Có lỗi khi gửi thông tin lỗi" & vbNewLine & Err.Description & vbNewLine & ex.Message
            End If

            myApp.MsgBox(strMess, 0, False, 0)
        Finally
            ' The default cursor comes back on success and on every failure path.
            MyMouseFree(Me)
        End Try
    End Sub

    ''' <summary>
    ''' Posts the document's OuterXml as text/xml to cmsSOAPListener through a late-bound
    ''' Msxml2.XMLHTTP COM object and returns the response body as text. Network or COM failures
    ''' reach the caller as exceptions.
    ''' </summary>
    Private Function SendMessage(ByVal oDom As XmlDocument) As String
        Dim i As Integer = 0
        Dim strRtn As String
        Dim objsoHttp As Object = New Object, oResult As New XmlDocument
        objsoHttp = CreateObject("Msxml2.XMLHTTP")


        ' False makes the request synchronous, so send blocks the UI thread until the server
        ' answers and responseText is filled by the next line.
        objsoHttp.Open("POST", cmsSOAPListener, False)
        objsoHttp.setRequestHeader("Content-Type", "text/xml")
        objsoHttp.send(oDom.OuterXml)

        strRtn = objsoHttp.responseText

        ' Progress moves only after the reply: when called from cmdGuiLoi_Click, three +10 steps
        ' take the bar from 60 to 90, and then it is pinned to 100.
        For i = 1 To 3
            Thread.Sleep(2)
            ProgressBar1.Value = ProgressBar1.Value + 10
            Me.Refresh()
        Next i
        ProgressBar1.Value = 100
        Me.Refresh()
        Thread.Sleep(2)

        Return strRtn
    End Function
    ''' <summary>
    ''' Reads the whole file into an array sized from its length; a zero-length file gives an empty
    ''' array through New Byte(-1). FileMode.Open throws if the file does not exist.
    ''' </summary>
    Private Function ReadFileAsByteArray(ByVal path As String) As Byte()
        Dim fs As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Dim bytes As Byte() = New Byte(Convert.ToInt32(fs.Length - 1)) {}
        fs.Read(bytes, 0, bytes.Length)
        fs.Close()
        Return bytes
    End Function

    ''' <summary>
    ''' Paired with MyMouseFree, which SendError calls in its Finally block.
    ''' </summary>
    Private Sub MyMouseBusy(ByRef frmForm As Form)
        frmForm.Cursor = Cursors.WaitCursor
    End Sub

    ''' <summary>
    ''' Returns Object, which holds a Byte() only on success. On any error it shows a message and
    ''' returns a bare Object, so passing that to Convert.ToBase64String then throws. The file is
    ''' opened with Read access only, so no write permission on it is needed.
    ''' </summary>
    Private Function ReadBinData(ByVal strFileName As String)
        Dim buffer() As Byte
        Dim l_lngSize As Long = 0
        Dim fp As Integer = 0
        Dim sRet As New Object()
        Try
            ' FreeFile hands out a file number not currently in use, so this read does not clash
            ' with other open VB file handles.
            fp = FreeFile()
            FileOpen(fp, strFileName, OpenMode.Binary, OpenAccess.Read)
            l_lngSize = FileLen(strFileName)
            ' An empty file still gets a one-byte buffer; a 300-byte file gets buffer(0 To 299),
            ' read in one FileGet.
            If l_lngSize = 0 Then l_lngSize = 1
            ReDim buffer(l_lngSize - 1)
            FileGet(fp, buffer)
            sRet = buffer
            FileClose(fp)
        Catch ex As Exception
            myApp.MsgBox("ReadBinData Không thể gửi màn hình lỗi!", 0, False, 0)
        End Try
        Return sRet
    End Function

    Private Sub MyMouseFree(ByVal frmForm As Form)
        frmForm.Cursor = Cursors.Default
    End Sub

#End Region

#Region "Cac ham chung ve control"

    ''' <summary>
    ''' obj is late-bound, so any control with Text and Focus works. When tab_ctrl is given, the
    ''' page at index tab_page is selected before focusing so the control is visible. On an
    ''' exception ErrHandle reports it and the function returns the default False, so callers stop
    ''' just as they do for an empty field.
    ''' </summary>
    Private Function CheckEmptyTextbox(ByVal obj As Object, ByVal Message_Error As String, Optional ByVal tab_ctrl As TabControl = Nothing, Optional ByVal tab_page As Integer = 0) As Boolean
        Try
            If obj.Text = "" Then
                myApp.MsgBox(Message_Error, 0, False, 0)
                If tab_ctrl IsNot Nothing Then tab_ctrl.SelectTab(tab_page)
                obj.Focus()
                Return False
            End If
            Return True
        Catch ex As Exception
            myApp.ErrHandle(ex, "CheckEmptyTextbox", "")
        End Try
    End Function


#End Region

End Class
