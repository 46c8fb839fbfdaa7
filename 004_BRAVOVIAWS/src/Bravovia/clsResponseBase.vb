' Defines the response payloads as XmlSerializer classes. clsResponseBase repeats the request
' identity strings and adds an Integer TransactionStatus and a MsgError in Msg; each subclass adds
' its own result fields. MsgError is a holder of three strings, used both by the base Msg and by
' an extra MsgError property that every subclass except EmailResponse, SmsResponse and
' PhatHanhResponse declares. The XmlInclude list lets a member typed as clsResponseBase carry any
' subclass through an xsi:type attribute. Accessors only store and return fields, so every status
' and error value is set by whoever builds the response.
Imports System.Xml.Serialization

Namespace BRAVOVIA
    ''' <summary>
    ''' All sixteen subclasses in this file are listed in XmlInclude. A new one must be added too,
    ''' or XmlSerializer refuses it with InvalidOperationException when it is written through a
    ''' clsResponseBase-typed member. MsgError is not listed because it does not derive from this
    ''' class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
  System.SerializableAttribute(), _
  System.Diagnostics.DebuggerStepThroughAttribute(), _
  System.ComponentModel.DesignerCategoryAttribute("code"), _
  Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/"), _
  Xml.Serialization.XmlIncludeAttribute(GetType(StatusViewClient)), _
  Xml.Serialization.XmlIncludeAttribute(GetType(DongBoHoaDonResponse)), _
  Xml.Serialization.XmlIncludeAttribute(GetType(EmailResponse)), _
  Xml.Serialization.XmlIncludeAttribute(GetType(SmsResponse)), _
  Xml.Serialization.XmlIncludeAttribute(GetType(PhatHanhResponse)), _
  Xml.Serialization.XmlIncludeAttribute(GetType(KhachHangResponse)), _
  Xml.Serialization.XmlIncludeAttribute(GetType(ThongTinDanhMucResponse)), _
  Xml.Serialization.XmlIncludeAttribute(GetType(ThongTinDonHangResponse)), _
  Xml.Serialization.XmlIncludeAttribute(GetType(ThongTinChiNhanhResponse)), _
  Xml.Serialization.XmlIncludeAttribute(GetType(DongBoChiNhanhResponse)), _
  Xml.Serialization.XmlIncludeAttribute(GetType(GetFileHoaDonResponse)), _
  Xml.Serialization.XmlIncludeAttribute(GetType(LogPhienBanResponse)), _
  Xml.Serialization.XmlIncludeAttribute(GetType(LogPhanQuyenResponse)), _
  Xml.Serialization.XmlIncludeAttribute(GetType(DongBoBillResponse)), _
  Xml.Serialization.XmlIncludeAttribute(GetType(ChotCaVFSResponse)), _
  Xml.Serialization.XmlIncludeAttribute(GetType(ChotCaResponse))> _
    Public Class clsResponseBase

        ''' <summary>
        ''' These first four fields repeat the members of clsRequestBase by name and type, but the
        ''' two classes are unrelated, so a change to one is not mirrored in the other.
        ''' </summary>
        Private maSoThueField As String

        Private maChiNhanhField As String

        Private dBVersionField As String

        Private transactionIdField As String

        ''' <summary>
        ''' An Integer with no Specified companion, so it is always written. A status that was never
        ''' set goes out as 0 and cannot be told apart from one deliberately set to 0. These classes
        ''' do not define what each value means.
        ''' </summary>
        Private transactionStatusField As Integer

        ''' <summary>
        ''' Msg is Nothing until it is assigned, and a Nothing value leaves the element out. Readers
        ''' must allow for it being absent before reading Code, Message or Description.
        ''' </summary>
        Private msgField As MsgError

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

        ''' <summary>
        ''' Not copied from the request automatically; to echo a request's TransactionId, the code
        ''' that builds the response has to assign it.
        ''' </summary>
        Public Property TransactionId() As String
            Get
                Return Me.transactionIdField
            End Get
            Set(ByVal value As String)
                Me.transactionIdField = value
            End Set
        End Property

        Public Property TransactionStatus() As Integer
            Get
                Return Me.transactionStatusField
            End Get
            Set(ByVal value As Integer)
                Me.transactionStatusField = value
            End Set
        End Property

        Public Property Msg() As MsgError
            Get
                Return Me.msgField
            End Get
            Set(ByVal value As MsgError)
                Me.msgField = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Has two error slots: Msg from clsResponseBase and its own MsgError. They are independent
    ''' fields written as separate elements, so setting one leaves the other Nothing, and a reader
    ''' that checks only one can miss an error set in the other.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
    System.SerializableAttribute(), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class StatusViewClient
        Inherits clsResponseBase

        Private gUID_DHOADONField As String
        ''' <summary>
        ''' IS_VIEW_CLIENT and IS_LOCK are Integers rather than Booleans, so any value passes
        ''' through, not just 0 and 1. Both are always written, as 0 when unset.
        ''' </summary>
        Private iS_VIEW_CLIENTField As Integer
        Private iS_LOCKField As Integer

        Private msgErrorField As MsgError

        ''' <summary>
        ''' A String rather than a Guid, so no format check happens and the text is returned exactly
        ''' as sent, including its letter case and any braces.
        ''' </summary>
        Public Property GUID_DHOADON() As String
            Get
                Return Me.gUID_DHOADONField
            End Get
            Set(ByVal value As String)
                Me.gUID_DHOADONField = value
            End Set
        End Property

        Public Property IS_VIEW_CLIENT() As Integer
            Get
                Return Me.iS_VIEW_CLIENTField
            End Get
            Set(ByVal value As Integer)
                Me.iS_VIEW_CLIENTField = value
            End Set
        End Property

        Public Property IS_LOCK() As Integer
            Get
                Return Me.iS_LOCKField
            End Get
            Set(ByVal value As Integer)
                Me.iS_LOCKField = value
            End Set
        End Property

        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set(ByVal value As MsgError)
                Me.msgErrorField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Returns a single reference string rather than the DataSets that DongBoHoaDonRequest sent.
    ''' Its extra MsgError sits alongside the inherited Msg, as in StatusViewClient.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class DongBoHoaDonResponse
        Inherits clsResponseBase


        Private dongBoReferenceIdField As String

        Private msgErrorField As MsgError

        Public Property DongBoReferenceId() As String
            Get
                Return Me.dongBoReferenceIdField
            End Get
            Set(ByVal value As String)
                Me.dongBoReferenceIdField = value
            End Set
        End Property

        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set(ByVal value As MsgError)
                Me.msgErrorField = value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' Declares TrangThai as a String but no MsgError of its own, so only the inherited Msg can
    ''' carry error details for this type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
    System.SerializableAttribute(), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class EmailResponse
        Inherits clsResponseBase

        Private trangThaiField As String

        Public Property TrangThai() As String
            Get
                Return Me.trangThaiField
            End Get
            Set(ByVal value As String)
                Me.trangThaiField = value
            End Set
        End Property


    End Class

    ''' <summary>
    ''' Identical in shape to EmailResponse; the two stay separate types, so the xsi:type on the
    ''' wire names which one was sent.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
        System.SerializableAttribute(), _
        System.Diagnostics.DebuggerStepThroughAttribute(), _
        System.ComponentModel.DesignerCategoryAttribute("code"), _
        Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class SmsResponse
        Inherits clsResponseBase

        Private trangThaiField As String

        Public Property TrangThai() As String
            Get
                Return Me.trangThaiField
            End Get
            Set(ByVal value As String)
                Me.trangThaiField = value
            End Set
        End Property


    End Class

    ''' <summary>
    ''' Returns a DataSet with its schema inline. Like EmailResponse and SmsResponse, it has no
    ''' MsgError of its own, only the inherited Msg.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
        System.SerializableAttribute(), _
        System.Diagnostics.DebuggerStepThroughAttribute(), _
        System.ComponentModel.DesignerCategoryAttribute("code"), _
        Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class PhatHanhResponse
        Inherits clsResponseBase

        Private danhSachMauHoaDonField As DataSet

        Public Property DanhSachMauHoaDon() As DataSet
            Get
                Return Me.danhSachMauHoaDonField
            End Get
            Set(ByVal value As DataSet)
                Me.danhSachMauHoaDonField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Returns one record as separate strings. MaSoThueKhachHang is a different field from the
    ''' inherited MaSoThue, so the two can hold different values in the same message.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
        System.SerializableAttribute(), _
        System.Diagnostics.DebuggerStepThroughAttribute(), _
        System.ComponentModel.DesignerCategoryAttribute("code"), _
        Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class KhachHangResponse
        Inherits clsResponseBase
        Private maKhachHangField As String
        Private maSoThueKhachHangField As String
        Private tenDonViField As String
        Private diaChiField As String
        Private nguoiMuaHangField As String
        Private trangThaiField As String
        Private msgErrorField As MsgError

        Public Property MaKhachHang() As String
            Get
                Return Me.maKhachHangField
            End Get
            Set(ByVal value As String)
                Me.maKhachHangField = value
            End Set
        End Property

        Public Property MaSoThueKhachHang() As String
            Get
                Return Me.maSoThueKhachHangField
            End Get
            Set(ByVal value As String)
                Me.maSoThueKhachHangField = value
            End Set
        End Property

        Public Property TenDonVi() As String
            Get
                Return Me.tenDonViField
            End Get
            Set(ByVal value As String)
                Me.tenDonViField = value
            End Set
        End Property

        Public Property DiaChi() As String
            Get
                Return Me.diaChiField
            End Get
            Set(ByVal value As String)
                Me.diaChiField = value
            End Set
        End Property

        Public Property NguoiMuaHang() As String
            Get
                Return Me.nguoiMuaHangField
            End Get
            Set(ByVal value As String)
                Me.nguoiMuaHangField = value
            End Set
        End Property

        Public Property TrangThai() As String
            Get
                Return Me.trangThaiField
            End Get
            Set(ByVal value As String)
                Me.trangThaiField = value
            End Set
        End Property

        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set(ByVal value As MsgError)
                Me.msgErrorField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Pairs a DataSet result with a TrangThai string and its own MsgError. A DataSet with no rows
    ''' still writes its schema, while Nothing omits the element, so a reader gets an empty DataSet
    ''' in the first case and Nothing in the second.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
        System.SerializableAttribute(), _
        System.Diagnostics.DebuggerStepThroughAttribute(), _
        System.ComponentModel.DesignerCategoryAttribute("code"), _
        Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class ThongTinDanhMucResponse
        Inherits clsResponseBase

        Private danhMucField As DataSet

        Private trangThaiField As String

        Private msgErrorField As MsgError

        Public Property DanhMuc() As DataSet
            Get
                Return Me.danhMucField
            End Get
            Set(ByVal value As DataSet)
                Me.danhMucField = value
            End Set
        End Property

        Public Property TrangThai() As String
            Get
                Return Me.trangThaiField
            End Get
            Set(ByVal value As String)
                Me.trangThaiField = value
            End Set
        End Property

        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set(ByVal value As MsgError)
                Me.msgErrorField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Same layout as ThongTinDanhMucResponse, with the DataSet exposed as DanhSachDonHang. The two
    ''' types share no parent beyond clsResponseBase and differ on the wire only by element name and
    ''' xsi:type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
        System.SerializableAttribute(), _
        System.Diagnostics.DebuggerStepThroughAttribute(), _
        System.ComponentModel.DesignerCategoryAttribute("code"), _
        Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class ThongTinDonHangResponse
        Inherits clsResponseBase

        Private danhSachDonHangField As DataSet

        Private trangThaiField As String

        Private msgErrorField As MsgError

        Public Property DanhSachDonHang() As DataSet
            Get
                Return Me.danhSachDonHangField
            End Get
            Set(ByVal value As DataSet)
                Me.danhSachDonHangField = value
            End Set
        End Property

        Public Property TrangThai() As String
            Get
                Return Me.trangThaiField
            End Get
            Set(ByVal value As String)
                Me.trangThaiField = value
            End Set
        End Property

        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set(ByVal value As MsgError)
                Me.msgErrorField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Same layout again, with the DataSet as DanhSachChiNhanh. The inherited MaChiNhanh is a
    ''' separate single value and is not derived from the rows of this DataSet.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
        System.SerializableAttribute(), _
        System.Diagnostics.DebuggerStepThroughAttribute(), _
        System.ComponentModel.DesignerCategoryAttribute("code"), _
        Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class ThongTinChiNhanhResponse
        Inherits clsResponseBase

        Private danhSachChiNhanhField As DataSet

        Private trangThaiField As String

        Private msgErrorField As MsgError

        Public Property DanhSachChiNhanh() As DataSet
            Get
                Return Me.danhSachChiNhanhField
            End Get
            Set(ByVal value As DataSet)
                Me.danhSachChiNhanhField = value
            End Set
        End Property

        Public Property TrangThai() As String
            Get
                Return Me.trangThaiField
            End Get
            Set(ByVal value As String)
                Me.trangThaiField = value
            End Set
        End Property

        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set(ByVal value As MsgError)
                Me.msgErrorField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Carries only a status string and the extra MsgError, with no result data of its own.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
        System.SerializableAttribute(), _
        System.Diagnostics.DebuggerStepThroughAttribute(), _
        System.ComponentModel.DesignerCategoryAttribute("code"), _
        Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class DongBoChiNhanhResponse
        Inherits clsResponseBase
        Private trangThaiField As String

        Private msgErrorField As MsgError

        Public Property TrangThai() As String
            Get
                Return Me.trangThaiField
            End Get
            Set(ByVal value As String)
                Me.trangThaiField = value
            End Set
        End Property

        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set(ByVal value As MsgError)
                Me.msgErrorField = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' The only response here that carries a DataTable rather than a DataSet. A DataTable is
    ''' written with its own schema, which needs a non-empty TableName, so serializing a table whose
    ''' TableName is empty fails; the table must be named before it is returned.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
        System.SerializableAttribute(), _
        System.Diagnostics.DebuggerStepThroughAttribute(), _
        System.ComponentModel.DesignerCategoryAttribute("code"), _
        Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class GetFileHoaDonResponse
        Inherits clsResponseBase

        Private danhSachHoaDonField As DataTable

        Private msgErrorField As MsgError

        Public Property DanhSachHoaDon() As DataTable
            Get
                Return Me.danhSachHoaDonField
            End Get
            Set(ByVal value As DataTable)
                Me.danhSachHoaDonField = value
            End Set
        End Property

        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set(ByVal value As MsgError)
                Me.msgErrorField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Its reference is exposed as LogPhanQuyenReference, the same name LogPhanQuyenResponse uses.
    ''' Inside a LogPhienBanResponse the element is therefore named LogPhanQuyenReference, and
    ''' renaming the property here alone changes what the other side must read.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
        System.SerializableAttribute(), _
        System.Diagnostics.DebuggerStepThroughAttribute(), _
        System.ComponentModel.DesignerCategoryAttribute("code"), _
        Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class LogPhienBanResponse
        Inherits clsResponseBase
        Private logPhanQuyenReferenceField As String

        Private msgErrorField As MsgError

        Public Property LogPhanQuyenReference() As String
            Get
                Return Me.logPhanQuyenReferenceField
            End Get
            Set(ByVal value As String)
                Me.logPhanQuyenReferenceField = value
            End Set
        End Property

        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set(ByVal value As MsgError)
                Me.msgErrorField = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Has the same members as LogPhienBanResponse; only the xsi:type on the wire tells them apart
    ''' when sent through a clsResponseBase-typed member.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
   System.SerializableAttribute(), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code"), _
   Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class LogPhanQuyenResponse
        Inherits clsResponseBase

        Private logPhanQuyenReferenceField As String

        Private msgErrorField As MsgError

        Public Property LogPhanQuyenReference() As String
            Get
                Return Me.logPhanQuyenReferenceField
            End Get
            Set(ByVal value As String)
                Me.logPhanQuyenReferenceField = value
            End Set
        End Property

        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set(ByVal value As MsgError)
                Me.msgErrorField = value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Returns a reference string like DongBoHoaDonResponse does, but under the element name
    ''' DongBoBillReference, so the two reference values are read from different elements.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class DongBoBillResponse
        Inherits clsResponseBase

        Private dongBoBillReferenceField As String

        Private msgErrorField As MsgError

        Public Property DongBoBillReference() As String
            Get
                Return Me.dongBoBillReferenceField
            End Get
            Set(ByVal value As String)
                Me.dongBoBillReferenceField = value
            End Set
        End Property

        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set(ByVal value As MsgError)
                Me.msgErrorField = value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Returns ChotCaVFSReference with its own MsgError; the inherited Msg still exists alongside
    ''' it as a separate element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
        System.SerializableAttribute(), _
        System.Diagnostics.DebuggerStepThroughAttribute(), _
        System.ComponentModel.DesignerCategoryAttribute("code"), _
        Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class ChotCaVFSResponse
        Inherits clsResponseBase

        Private chotCaVFSReferenceField As String

        Private msgErrorField As MsgError

        Public Property ChotCaVFSReference() As String
            Get
                Return Me.chotCaVFSReferenceField
            End Get
            Set(ByVal value As String)
                Me.chotCaVFSReferenceField = value
            End Set
        End Property

        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set(ByVal value As MsgError)
                Me.msgErrorField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Same shape as ChotCaVFSResponse, with the reference under the element name ChotCaReference.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
        System.SerializableAttribute(), _
        System.Diagnostics.DebuggerStepThroughAttribute(), _
        System.ComponentModel.DesignerCategoryAttribute("code"), _
        Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class ChotCaResponse
        Inherits clsResponseBase

        Private chotCaReferenceField As String

        Private msgErrorField As MsgError

        Public Property ChotCaReference() As String
            Get
                Return Me.chotCaReferenceField
            End Get
            Set(ByVal value As String)
                Me.chotCaReferenceField = value
            End Set
        End Property

        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set(ByVal value As MsgError)
                Me.msgErrorField = value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' A plain holder of three strings with no constructor logic, so a new instance has Code,
    ''' Message and Description all Nothing, and each Nothing string is omitted from the XML. Code
    ''' is a String rather than a number, so comparisons against it are textual: "01" and "1" are
    ''' different codes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0"), _
        System.SerializableAttribute(), _
        System.Diagnostics.DebuggerStepThroughAttribute(), _
        System.ComponentModel.DesignerCategoryAttribute("code"), _
        Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")> _
    Public Class MsgError

        Private codeField As String

        Private messageField As String

        Private descriptionField As String

        Public Property Code() As String
            Get
                Return Me.codeField
            End Get
            Set(ByVal value As String)
                Me.codeField = value
            End Set
        End Property

        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set(ByVal value As String)
                Me.messageField = value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return Me.descriptionField
            End Get
            Set(ByVal value As String)
                Me.descriptionField = value
            End Set
        End Property

    End Class
End Namespace
