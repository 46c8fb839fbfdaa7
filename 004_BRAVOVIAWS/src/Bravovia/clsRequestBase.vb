' Defines the request payloads as XmlSerializer classes. clsRequestBase holds four identity
' strings, and each subclass adds its own fields. The XmlInclude list on the base lets a member
' typed as clsRequestBase carry any subclass: it is written with an xsi:type attribute naming the
' concrete class and is read back into that class. Every property just stores and returns its
' backing field with no validation, so any required-field or format checks belong to the code that
' builds or reads a request. Element names and order follow property names and declaration order,
' with base members first.
Imports System.Xml.Serialization

Namespace BRAVOVIA
    ''' <summary>
    ''' Every derived request in this file appears in the XmlInclude list. A new subclass must be
    ''' added here too, or XmlSerializer throws InvalidOperationException when an instance is
    ''' written through a clsRequestBase-typed member. The Serializable, DebuggerStepThrough and
    ''' DesignerCategory attributes repeat on each class below with the same effect: runtime
    ''' serialization is allowed, the debugger steps over these accessors, and design tools open the
    ''' file as code.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0")> _
    <System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/"), _
     Xml.Serialization.XmlIncludeAttribute(GetType(DongBoHoaDonRequest)), _
     Xml.Serialization.XmlIncludeAttribute(GetType(BaoCaoTinhHinhXuatHoaDonRequest)), _
     Xml.Serialization.XmlIncludeAttribute(GetType(SendEmailRequest)), _
     Xml.Serialization.XmlIncludeAttribute(GetType(SmsRequest)), _
     Xml.Serialization.XmlIncludeAttribute(GetType(DongBoTaiKhoan)), _
     Xml.Serialization.XmlIncludeAttribute(GetType(SaveHoaDonCloud)), _
     Xml.Serialization.XmlIncludeAttribute(GetType(PhatHanhRequest)), _
     Xml.Serialization.XmlIncludeAttribute(GetType(PhienBanRequest)), _
     Xml.Serialization.XmlIncludeAttribute(GetType(PhanQuyenRequest)), _
     Xml.Serialization.XmlIncludeAttribute(GetType(DongBoBillRequest)), _
     Xml.Serialization.XmlIncludeAttribute(GetType(ChotCaVFSRequest)), _
     Xml.Serialization.XmlIncludeAttribute(GetType(ChotCaRequest))> _
    Public Class clsRequestBase
        ''' <summary>
        ''' A Nothing string in any of these four fields is left out of the XML instead of being
        ''' sent as an empty element. A missing element reads back as Nothing.
        ''' </summary>
        Private maSoThueField As String

        Private maChiNhanhField As String

        Private dBVersionField As String

        ''' <summary>
        ''' TransactionId has the same name and type as the field on clsResponseBase. Nothing in
        ''' these classes fills, generates or copies it, so any pairing of a request with its
        ''' response through this value is up to the code that builds them.
        ''' </summary>
        Private transactionIdField As String

        Public Property MaSoThue() As String
            Get
                Return Me.maSoThueField
            End Get
            Set(ByVal value As String)
                Me.maSoThueField = value
            End Set
        End Property

        Public Property MaChiNhanh() As String
            Get
                Return Me.maChiNhanhField
            End Get
            Set(ByVal value As String)
                Me.maChiNhanhField = value
            End Set
        End Property

        Public Property DBVersion() As String
            Get
                Return Me.dBVersionField
            End Get
            Set(ByVal value As String)
                Me.dBVersionField = value
            End Set
        End Property

        Public Property TransactionId() As String
            Get
                Return Me.transactionIdField
            End Get
            Set(ByVal value As String)
                Me.transactionIdField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Carries two DataSet payloads. DataSet implements IXmlSerializable, so each property is
    ''' written as an inline schema followed by a diffgram of its rows, which keeps column types and
    ''' row states. The schema travels with every message, and a Nothing DataSet leaves its element
    ''' out.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class DongBoHoaDonRequest
        Inherits clsRequestBase
        ''' <summary>
        ''' DataHoaDon and DataHangHoa are independent fields; nothing here links rows in one to
        ''' rows in the other, and either may be Nothing on its own.
        ''' </summary>
        Private dataHoaDonField As DataSet
        Private dataHangHoaField As DataSet

        Public Property DataHoaDon() As DataSet
            Get
                Return Me.dataHoaDonField
            End Get
            Set(ByVal value As DataSet)
                Me.dataHoaDonField = value
            End Set
        End Property

        Public Property DataHangHoa() As DataSet
            Get
                Return Me.dataHangHoaField
            End Get
            Set(ByVal value As DataSet)
                Me.dataHangHoaField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Mixes strings with value-typed fields. The Date and Decimal members have no Specified
    ''' companion and are not nullable, so XmlSerializer always writes them. An unset Ngay goes out
    ''' as DateTime.MinValue (0001-01-01T00:00:00), and every unset count or total goes out as 0,
    ''' which the receiver cannot tell apart from a real zero.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class BaoCaoTinhHinhXuatHoaDonRequest
        Inherits clsRequestBase

        Private tenChiNhanhField As String

        Private mauSoField As String

        Private kyHieuField As String

        ''' <summary>
        ''' TuSo and DenSo are strings, so nothing here checks that one comes before the other.
        ''' Because no number parsing happens, leading zeros such as those in 0000010 survive the
        ''' round trip unchanged.
        ''' </summary>
        Private tuSoField As String

        Private denSoField As String

        ''' <summary>
        ''' Written in xs:dateTime form, where the value's Kind decides the suffix: a Utc value ends
        ''' in Z, a Local value carries the sender's offset, and an Unspecified value carries none.
        ''' </summary>
        Private ngayField As Date

        ''' <summary>
        ''' The counts are Decimal rather than Integer, so a fractional value such as 12.5 is
        ''' accepted. Decimal is written in invariant form with a dot separator whatever the
        ''' machine's locale.
        ''' </summary>
        Private soLuongHDXuatField As Decimal

        Private soLuongHDSuDungField As Decimal

        Private soLuongHDHoaDonXoaField As Decimal

        Private soLuongHDHoaDonHuyField As Decimal

        Private soLuongHoaDonChuaKySoField As Decimal

        ''' <summary>
        ''' Decimal keeps the exact value, so an amount such as 1234567.89 round-trips with no
        ''' binary rounding, as Double would risk.
        ''' </summary>
        Private tongTienThanhToanField As Decimal

        Public Property TenChiNhanh() As String
            Get
                Return Me.tenChiNhanhField
            End Get
            Set(ByVal value As String)
                Me.tenChiNhanhField = value
            End Set
        End Property

        Public Property MauSo() As String
            Get
                Return Me.mauSoField
            End Get
            Set(ByVal value As String)
                Me.mauSoField = value
            End Set
        End Property

        Public Property KyHieu() As String
            Get
                Return Me.kyHieuField
            End Get
            Set(ByVal value As String)
                Me.kyHieuField = value
            End Set
        End Property

        Public Property TuSo() As String
            Get
                Return Me.tuSoField
            End Get
            Set(ByVal value As String)
                Me.tuSoField = value
            End Set
        End Property

        Public Property DenSo() As String
            Get
                Return Me.denSoField
            End Get
            Set(ByVal value As String)
                Me.denSoField = value
            End Set
        End Property

        Public Property Ngay() As Date
            Get
                Return Me.ngayField
            End Get
            Set(ByVal value As Date)
                Me.ngayField = value
            End Set
        End Property

        Public Property SoLuongHDXuat() As Decimal
            Get
                Return Me.soLuongHDXuatField
            End Get
            Set(ByVal value As Decimal)
                Me.soLuongHDXuatField = value
            End Set
        End Property

        Public Property SoLuongHDSuDung() As Decimal
            Get
                Return Me.soLuongHDSuDungField
            End Get
            Set(ByVal value As Decimal)
                Me.soLuongHDSuDungField = value
            End Set
        End Property

        Public Property SoLuongHDHoaDonXoa() As Decimal
            Get
                Return Me.soLuongHDHoaDonXoaField
            End Get
            Set(ByVal value As Decimal)
                Me.soLuongHDHoaDonXoaField = value
            End Set
        End Property

        Public Property SoLuongHDHoaDonHuy() As Decimal
            Get
                Return Me.soLuongHDHoaDonHuyField
            End Get
            Set(ByVal value As Decimal)
                Me.soLuongHDHoaDonHuyField = value
            End Set
        End Property

        Public Property SoLuongHoaDonChuaKySo() As Decimal
            Get
                Return Me.soLuongHoaDonChuaKySoField
            End Get
            Set(ByVal value As Decimal)
                Me.soLuongHoaDonChuaKySoField = value
            End Set
        End Property

        Public Property TongTienThanhToan() As Decimal
            Get
                Return Me.tongTienThanhToanField
            End Get
            Set(ByVal value As Decimal)
                Me.tongTienThanhToanField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Carries only a recipient and a body beyond the identity fields. EmailNguoiNhan is one string
    ''' with no format check, so whether several addresses may be packed into it is left to the
    ''' receiver.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class SendEmailRequest
        Inherits clsRequestBase

        Private emailNguoiNhanField As String

        ''' <summary>
        ''' Characters such as &lt; and &amp; in NoiDung are escaped on writing and restored on
        ''' reading, so HTML content arrives as the same text.
        ''' </summary>
        Private noiDungField As String

        Public Property EmailNguoiNhan() As String
            Get
                Return Me.emailNguoiNhanField
            End Get
            Set(ByVal value As String)
                Me.emailNguoiNhanField = value
            End Set
        End Property

        Public Property NoiDung() As String
            Get
                Return Me.noiDungField
            End Get
            Set(ByVal value As String)
                Me.noiDungField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Same shape as SendEmailRequest, with a phone number in place of the e-mail address.
    ''' SoDienThoaiNhan is a string, so leading zeros and a leading plus sign are kept exactly.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class SmsRequest
        Inherits clsRequestBase
        Private soDienThoaiNhanField As String
        Private noiDungField As String

        Public Property SoDienThoaiNhan() As String
            Get
                Return Me.soDienThoaiNhanField
            End Get
            Set(ByVal value As String)
                Me.soDienThoaiNhanField = value
            End Set
        End Property

        Public Property NoiDung() As String
            Get
                Return Me.noiDungField
            End Get
            Set(ByVal value As String)
                Me.noiDungField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Declares no members of its own, so on the wire it is just the four identity elements. The
    ''' xsi:type naming this class is the only thing that distinguishes it from ChotCaRequest or a
    ''' bare clsRequestBase when sent through a base-typed member.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class DongBoTaiKhoan
        Inherits clsRequestBase
    End Class


    ''' <summary>
    ''' Carries file content as text in NoiDung, together with a name, a type string and Nam.
    ''' Nothing here encodes or decodes NoiDung, so whatever text form the caller chooses is passed
    ''' through unchanged.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class SaveHoaDonCloud
        Inherits clsRequestBase
        ''' <summary>
        ''' Nam is a String rather than a number, so its format is whatever the caller sends.
        ''' </summary>
        Private namField As String
        Private noiDungField As String
        Private tenFileField As String
        Private fileTypeField As String
        ''' <summary>
        ''' IsXML is written as the XML literal true or false and is always present; a missing
        ''' element reads back as False.
        ''' </summary>
        Private isXMLField As Boolean

        Public Property Nam() As String
            Get
                Return Me.namField
            End Get
            Set(ByVal value As String)
                Me.namField = value
            End Set
        End Property

        Public Property NoiDung() As String
            Get
                Return Me.noiDungField
            End Get
            Set(ByVal value As String)
                Me.noiDungField = value
            End Set
        End Property

        Public Property TenFile() As String
            Get
                Return Me.tenFileField
            End Get
            Set(ByVal value As String)
                Me.tenFileField = value
            End Set
        End Property

        Public Property FileType() As String
            Get
                Return Me.fileTypeField
            End Get
            Set(ByVal value As String)
                Me.fileTypeField = value
            End Set
        End Property

        Public Property IsXML() As Boolean
            Get
                Return Me.isXMLField
            End Get
            Set(ByVal value As Boolean)
                Me.isXMLField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Carries the same KyHieu and MauSo pair of strings that BaoCaoTinhHinhXuatHoaDonRequest
    ''' carries, with no other fields.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class PhatHanhRequest
        Inherits clsRequestBase
        Private kyHieuField As String
        Private mauSoField As String
        Public Property KyHieu() As String
            Get
                Return Me.kyHieuField
            End Get
            Set(ByVal value As String)
                Me.kyHieuField = value
            End Set
        End Property
        Public Property MauSo() As String
            Get
                Return Me.mauSoField
            End Get
            Set(ByVal value As String)
                Me.mauSoField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Property names are used as they stand, including TenChiNanh and VersionCient. XmlSerializer
    ''' takes element names from them, so renaming either changes the element the other side must
    ''' send or expect. NgayCapNhat is always written, as DateTime.MinValue when unset.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class PhienBanRequest
        Inherits clsRequestBase
        Private tenDonViField As String
        Private tenChiNanhField As String
        Private tenMayField As String
        ''' <summary>
        ''' The version and IP address are plain strings; nothing here reads them from the machine,
        ''' so they hold whatever the caller assigned.
        ''' </summary>
        Private versionCientField As String
        Private ipClientField As String
        Private ngayCapNhatField As Date

        Public Property TenDonVi() As String
            Get
                Return Me.tenDonViField
            End Get
            Set(ByVal value As String)
                Me.tenDonViField = value
            End Set
        End Property

        Public Property TenChiNanh() As String
            Get
                Return Me.tenChiNanhField
            End Get
            Set(ByVal value As String)
                Me.tenChiNanhField = value
            End Set
        End Property

        Public Property TenMay() As String
            Get
                Return Me.tenMayField
            End Get
            Set(ByVal value As String)
                Me.tenMayField = value
            End Set
        End Property

        Public Property VersionCient() As String
            Get
                Return Me.versionCientField
            End Get
            Set(ByVal value As String)
                Me.versionCientField = value
            End Set
        End Property

        Public Property IpClient() As String
            Get
                Return Me.ipClientField
            End Get
            Set(ByVal value As String)
                Me.ipClientField = value
            End Set
        End Property

        Public Property NgayCapNhat() As Date
            Get
                Return Me.ngayCapNhatField
            End Get
            Set(ByVal value As Date)
                Me.ngayCapNhatField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Shares TenDonVi, TenChiNanh and NgayCapNhat with PhienBanRequest, but the two classes have
    ''' no common parent beyond clsRequestBase. A change to one is therefore not reflected in the
    ''' other.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class PhanQuyenRequest
        Inherits clsRequestBase
        Private tenDonViField As String
        Private tenChiNanhField As String
        ''' <summary>
        ''' UserName here is a payload field of the request and is separate from
        ''' Authentication.userName, which travels in the SOAP header.
        ''' </summary>
        Private userNameField As String
        Private ghiChuField As String
        Private ngayCapNhatField As Date

        Public Property TenDonVi() As String
            Get
                Return Me.tenDonViField
            End Get
            Set(ByVal value As String)
                Me.tenDonViField = value
            End Set
        End Property

        Public Property TenChiNanh() As String
            Get
                Return Me.tenChiNanhField
            End Get
            Set(ByVal value As String)
                Me.tenChiNanhField = value
            End Set
        End Property

        Public Property UserName() As String
            Get
                Return Me.userNameField
            End Get
            Set(ByVal value As String)
                Me.userNameField = value
            End Set
        End Property

        Public Property GhiChu() As String
            Get
                Return Me.ghiChuField
            End Get
            Set(ByVal value As String)
                Me.ghiChuField = value
            End Set
        End Property

        Public Property NgayCapNhat() As Date
            Get
                Return Me.ngayCapNhatField
            End Get
            Set(ByVal value As Date)
                Me.ngayCapNhatField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Has the same two DataSet members as DongBoHoaDonRequest but is a distinct type. When sent
    ''' through a base-typed member, the xsi:type written on the wire is what separates the two
    ''' payloads.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class DongBoBillRequest
        Inherits clsRequestBase
        Private dataHoaDonField As DataSet
        Private dataHangHoaField As DataSet

        Public Property DataHoaDon() As DataSet
            Get
                Return Me.dataHoaDonField
            End Get
            Set(ByVal value As DataSet)
                Me.dataHoaDonField = value
            End Set
        End Property

        Public Property DataHangHoa() As DataSet
            Get
                Return Me.dataHangHoaField
            End Get
            Set(ByVal value As DataSet)
                Me.dataHangHoaField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Wraps a single DataSet. As with the other DataSet members, its schema travels inline with
    ''' the rows, and Nothing leaves the element out.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class ChotCaVFSRequest
        Inherits clsRequestBase
        Private dataChotCaField As DataSet

        Public Property DataChotCa() As DataSet
            Get
                Return Me.dataChotCaField
            End Get
            Set(ByVal value As DataSet)
                Me.dataChotCaField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Shift-closing request of ChotCa. It carries only the identity fields of clsRequestBase.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class ChotCaRequest
        Inherits clsRequestBase
    End Class
End Namespace
