' Defines the XML-serializable data types exchanged with a SOAP web service in one XML namespace,
' together with the argument classes that carry the results of asynchronous calls. An
' Authentication object travels as a SOAP header. Requests derive from clsRequestBase and
' responses from clsResponseBase, and each base lists its subclasses with XmlInclude so
' XmlSerializer can read and write them by xsi:type. Every read-write property simply gets or sets
' its backing field with no checks, and element names come from property names, so renaming a
' property changes the message format. Each CompletedEventArgs class keeps the results array given
' to its Friend constructor; when Result is read, it rethrows any stored error or cancellation
' before casting the first element to the call's return type.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Bravovia.DongBo
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://vendor.example/inv/", IsNullable:=false)>  _
    Partial Public Class Authentication
        Inherits System.Web.Services.Protocols.SoapHeader
        
        ''' <summary>
        ''' Backing field for userName. The property has no XmlElement attribute, so XmlSerializer
        ''' names the header's child element after the property, and its lower-case spelling is part
        ''' of the wire format.
        ''' </summary>
        Private userNameField As String
        
        ''' <summary>
        ''' Backing field for password. The value is stored and serialized exactly as given, as the
        ''' text of a child element of the header; this class applies no transformation to it.
        ''' </summary>
        Private passwordField As String
        
        ''' <summary>
        ''' Holds any XML attributes on the header element that map to no other member.
        ''' XmlSerializer fills it when reading and writes its entries back when writing, and it
        ''' stays Nothing when there are none.
        ''' </summary>
        Private anyAttrField() As System.Xml.XmlAttribute
        
        '''<remarks/>
        Public Property userName() As String
            Get
                Return Me.userNameField
            End Get
            Set
                ' Stores the value with no validation. Under XmlSerializer defaults a Nothing
                ' string member is left out of the header entirely, while an empty string still
                ' writes an empty element.
                Me.userNameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                ' Returns the stored array itself, so a caller that edits the returned array
                ' changes what the header will serialize next.
                Return Me.anyAttrField
            End Get
            Set
                ' Assigning replaces the whole attribute set at once, and assigning Nothing drops
                ' every extra attribute from the next serialized header.
                Me.anyAttrField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")>  _
    Partial Public Class MsgError
        
        ''' <summary>
        ''' Code is kept as text rather than a number, so a value such as 01 round-trips with its
        ''' leading zero, and callers that test it must compare strings.
        ''' </summary>
        Private codeField As String
        
        ''' <summary>
        ''' Message and Description are independent strings; nothing here fills one from the other,
        ''' so either can be Nothing while the other is set.
        ''' </summary>
        Private messageField As String
        
        Private descriptionField As String
        
        '''<remarks/>
        Public Property Code() As String
            Get
                Return Me.codeField
            End Get
            Set
                Me.codeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Description() As String
            Get
                Return Me.descriptionField
            End Get
            Set
                Me.descriptionField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(DongBoHoaDon_KhachHangDaXemResponse)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(DongBoHoaDon_KhachHangKyResponse)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(DongBoHoaDonResponse)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(EmailResponse)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SmsResponse)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(KhachHangResponse)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(DongBoChiNhanhResponse)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(DongBoBillResponse))>  _
    Partial Public Class clsResponseBase
        
        ''' <summary>
        ''' The four identifying fields at the top are repeated in clsRequestBase, but the two bases
        ''' share no type, so values must be copied field by field between a request and its
        ''' response. The XmlInclude list above must name every response subclass sent through this
        ''' base type, or XmlSerializer rejects that subclass at run time.
        ''' </summary>
        Private maSoThueField As String
        
        Private maChiNhanhField As String
        
        Private dBVersionField As String
        
        ''' <summary>
        ''' TransactionId is a string whose format is whatever the sender supplies; this class
        ''' neither creates nor checks it.
        ''' </summary>
        Private transactionIdField As String
        
        ''' <summary>
        ''' TransactionStatus is an Integer value type, so it is always written and reads back as 0
        ''' when the element is absent. A status of 0 therefore looks the same as a missing one.
        ''' </summary>
        Private transactionStatusField As Integer
        
        ''' <summary>
        ''' Msg is the error slot common to every response type. Several subclasses add their own
        ''' MsgError property as well; the two are separate fields, so setting one leaves the other
        ''' untouched.
        ''' </summary>
        Private msgField As MsgError
        
        '''<remarks/>
        Public Property MaSoThue() As String
            Get
                Return Me.maSoThueField
            End Get
            Set
                Me.maSoThueField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property MaChiNhanh() As String
            Get
                Return Me.maChiNhanhField
            End Get
            Set
                Me.maChiNhanhField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property DBVersion() As String
            Get
                Return Me.dBVersionField
            End Get
            Set
                Me.dBVersionField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property TransactionId() As String
            Get
                Return Me.transactionIdField
            End Get
            Set
                Me.transactionIdField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property TransactionStatus() As Integer
            Get
                Return Me.transactionStatusField
            End Get
            Set
                Me.transactionStatusField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Msg() As MsgError
            Get
                Return Me.msgField
            End Get
            Set
                ' Stores the reference given, so one MsgError object attached to several responses
                ' shows any later change in each of them.
                Me.msgField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")>  _
    Partial Public Class DongBoHoaDon_KhachHangDaXemResponse
        Inherits clsResponseBase
        
        ''' <summary>
        ''' DongBoHoaDon_KhachHangDaXemResponse and DongBoHoaDon_KhachHangKyResponse each declare
        ''' GUID_DHOADON, ContentHD, DongBoReferenceId, SoBG, IsPDF and MsgError separately. Neither
        ''' can stand in for the other, even though the members match.
        ''' </summary>
        Private gUID_DHOADONField As String
        
        ''' <summary>
        ''' ContentHD is carried as one string, and any structure inside it is opaque to these
        ''' types.
        ''' </summary>
        Private contentHDField As String
        
        ''' <summary>
        ''' DongBoReferenceId is declared per class rather than on clsResponseBase, so it cannot be
        ''' read through a base-typed reference.
        ''' </summary>
        Private dongBoReferenceIdField As String
        
        ''' <summary>
        ''' SoBG is an Integer, so it defaults to 0 and is serialized even when never set.
        ''' </summary>
        Private soBGField As Integer
        
        ''' <summary>
        ''' IsPDF defaults to False, so a response missing this element reads back the same as one
        ''' that says false.
        ''' </summary>
        Private isPDFField As Boolean
        
        ''' <summary>
        ''' IS_VIEW_CLIENT is the only member this type has beyond DongBoHoaDon_KhachHangKyResponse.
        ''' It is an Integer rather than a Boolean, so values other than 0 and 1 pass through
        ''' unchanged.
        ''' </summary>
        Private iS_VIEW_CLIENTField As Integer
        
        ''' <summary>
        ''' This MsgError sits beside the inherited Msg. Both are of type MsgError and both are
        ''' serialized, so one response can carry two distinct error objects, and readers must check
        ''' each.
        ''' </summary>
        Private msgErrorField As MsgError
        
        '''<remarks/>
        Public Property GUID_DHOADON() As String
            Get
                Return Me.gUID_DHOADONField
            End Get
            Set
                Me.gUID_DHOADONField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ContentHD() As String
            Get
                Return Me.contentHDField
            End Get
            Set
                Me.contentHDField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property DongBoReferenceId() As String
            Get
                Return Me.dongBoReferenceIdField
            End Get
            Set
                Me.dongBoReferenceIdField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property SoBG() As Integer
            Get
                Return Me.soBGField
            End Get
            Set
                Me.soBGField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IsPDF() As Boolean
            Get
                Return Me.isPDFField
            End Get
            Set
                Me.isPDFField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IS_VIEW_CLIENT() As Integer
            Get
                Return Me.iS_VIEW_CLIENTField
            End Get
            Set
                Me.iS_VIEW_CLIENTField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set
                Me.msgErrorField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")>  _
    Partial Public Class DongBoHoaDon_KhachHangKyResponse
        Inherits clsResponseBase
        
        ''' <summary>
        ''' Same members as the DaXem variant except IS_VIEW_CLIENT. It is a separate type so
        ''' XmlSerializer maps it by its own xsi:type name.
        ''' </summary>
        Private gUID_DHOADONField As String
        
        Private contentHDField As String
        
        Private dongBoReferenceIdField As String
        
        Private soBGField As Integer
        
        Private isPDFField As Boolean
        
        Private msgErrorField As MsgError
        
        '''<remarks/>
        Public Property GUID_DHOADON() As String
            Get
                Return Me.gUID_DHOADONField
            End Get
            Set
                Me.gUID_DHOADONField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ContentHD() As String
            Get
                Return Me.contentHDField
            End Get
            Set
                Me.contentHDField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property DongBoReferenceId() As String
            Get
                Return Me.dongBoReferenceIdField
            End Get
            Set
                Me.dongBoReferenceIdField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property SoBG() As Integer
            Get
                Return Me.soBGField
            End Get
            Set
                Me.soBGField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IsPDF() As Boolean
            Get
                Return Me.isPDFField
            End Get
            Set
                Me.isPDFField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set
                Me.msgErrorField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")>  _
    Partial Public Class DongBoHoaDonResponse
        Inherits clsResponseBase
        
        ''' <summary>
        ''' DongBoHoaDonResponse adds only a reference id and its own error slot to the base fields.
        ''' Several different completed-call argument classes below return this same type.
        ''' </summary>
        Private dongBoReferenceIdField As String
        
        Private msgErrorField As MsgError
        
        '''<remarks/>
        Public Property DongBoReferenceId() As String
            Get
                Return Me.dongBoReferenceIdField
            End Get
            Set
                Me.dongBoReferenceIdField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set
                Me.msgErrorField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")>  _
    Partial Public Class EmailResponse
        Inherits clsResponseBase
        
        ''' <summary>
        ''' TrangThai is a plain string status. EmailResponse and SmsResponse have identical shapes
        ''' but remain distinct types, so each call's result keeps its own XML type name.
        ''' </summary>
        Private trangThaiField As String
        
        '''<remarks/>
        Public Property TrangThai() As String
            Get
                Return Me.trangThaiField
            End Get
            Set
                Me.trangThaiField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")>  _
    Partial Public Class SmsResponse
        Inherits clsResponseBase
        
        Private trangThaiField As String
        
        '''<remarks/>
        Public Property TrangThai() As String
            Get
                Return Me.trangThaiField
            End Get
            Set
                Me.trangThaiField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")>  _
    Partial Public Class KhachHangResponse
        Inherits clsResponseBase
        
        ''' <summary>
        ''' KhachHangResponse extends the base with six independent string members plus its own
        ''' MsgError, and any of the six may be Nothing.
        ''' </summary>
        Private maKhachHangField As String
        
        ''' <summary>
        ''' MaSoThueKhachHang is separate from the inherited MaSoThue, so a response carries both
        ''' values and nothing here requires them to match.
        ''' </summary>
        Private maSoThueKhachHangField As String
        
        Private tenDonViField As String
        
        Private diaChiField As String
        
        Private nguoiMuaHangField As String
        
        ''' <summary>
        ''' TrangThai here is a string, matching EmailResponse and DongBoChiNhanhResponse, not the
        ''' Integer TransactionStatus of the base.
        ''' </summary>
        Private trangThaiField As String
        
        Private msgErrorField As MsgError
        
        '''<remarks/>
        Public Property MaKhachHang() As String
            Get
                Return Me.maKhachHangField
            End Get
            Set
                Me.maKhachHangField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property MaSoThueKhachHang() As String
            Get
                Return Me.maSoThueKhachHangField
            End Get
            Set
                Me.maSoThueKhachHangField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property TenDonVi() As String
            Get
                Return Me.tenDonViField
            End Get
            Set
                Me.tenDonViField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property DiaChi() As String
            Get
                Return Me.diaChiField
            End Get
            Set
                Me.diaChiField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property NguoiMuaHang() As String
            Get
                Return Me.nguoiMuaHangField
            End Get
            Set
                Me.nguoiMuaHangField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property TrangThai() As String
            Get
                Return Me.trangThaiField
            End Get
            Set
                Me.trangThaiField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set
                Me.msgErrorField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")>  _
    Partial Public Class DongBoChiNhanhResponse
        Inherits clsResponseBase
        
        ''' <summary>
        ''' DongBoChiNhanhResponse adds only a status string and its own MsgError to the base
        ''' fields.
        ''' </summary>
        Private trangThaiField As String
        
        Private msgErrorField As MsgError
        
        '''<remarks/>
        Public Property TrangThai() As String
            Get
                Return Me.trangThaiField
            End Get
            Set
                Me.trangThaiField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set
                Me.msgErrorField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")>  _
    Partial Public Class DongBoBillResponse
        Inherits clsResponseBase
        
        ''' <summary>
        ''' DongBoBillReference is the only result field specific to this type. Its name differs
        ''' from the DongBoReferenceId used by other responses, so shared handling code cannot read
        ''' both through one property.
        ''' </summary>
        Private dongBoBillReferenceField As String
        
        Private msgErrorField As MsgError
        
        '''<remarks/>
        Public Property DongBoBillReference() As String
            Get
                Return Me.dongBoBillReferenceField
            End Get
            Set
                Me.dongBoBillReferenceField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property MsgError() As MsgError
            Get
                Return Me.msgErrorField
            End Get
            Set
                Me.msgErrorField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(DongBoBienBanRequest)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(DongBoHoaDonRequest)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SendEmailRequest)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SmsRequest)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(DongBoBillRequest))>  _
    Partial Public Class clsRequestBase
        
        ''' <summary>
        ''' clsRequestBase mirrors the four identifying fields of clsResponseBase but has no status
        ''' or error members. Its XmlInclude list follows the same rule: a request subclass left off
        ''' it fails when serialized through this base type.
        ''' </summary>
        Private maSoThueField As String
        
        Private maChiNhanhField As String
        
        Private dBVersionField As String
        
        Private transactionIdField As String
        
        '''<remarks/>
        Public Property MaSoThue() As String
            Get
                Return Me.maSoThueField
            End Get
            Set
                Me.maSoThueField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property MaChiNhanh() As String
            Get
                Return Me.maChiNhanhField
            End Get
            Set
                Me.maChiNhanhField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property DBVersion() As String
            Get
                Return Me.dBVersionField
            End Get
            Set
                Me.dBVersionField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property TransactionId() As String
            Get
                Return Me.transactionIdField
            End Get
            Set
                Me.transactionIdField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")>  _
    Partial Public Class DongBoBienBanRequest
        Inherits clsRequestBase
        
        ''' <summary>
        ''' BienBan travels as a whole DataSet, which XmlSerializer writes through the DataSet's own
        ''' XML support, so its tables and schema go inside this element. A Nothing value omits the
        ''' element.
        ''' </summary>
        Private bienBanField As DataSet
        
        '''<remarks/>
        Public Property BienBan() As DataSet
            Get
                Return Me.bienBanField
            End Get
            Set
                Me.bienBanField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")>  _
    Partial Public Class DongBoHoaDonRequest
        Inherits clsRequestBase
        
        ''' <summary>
        ''' DongBoHoaDonRequest sends three separate DataSets, each serialized on its own, so no
        ''' DataRelation can link rows across them.
        ''' </summary>
        Private dataHoaDonField As DataSet
        
        ''' <summary>
        ''' DataFile and DataCT may be Nothing independently of DataHoaDon; nothing in this class
        ''' requires all three to be set.
        ''' </summary>
        Private dataFileField As DataSet
        
        Private dataCTField As DataSet
        
        '''<remarks/>
        Public Property DataHoaDon() As DataSet
            Get
                Return Me.dataHoaDonField
            End Get
            Set
                Me.dataHoaDonField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property DataFile() As DataSet
            Get
                Return Me.dataFileField
            End Get
            Set
                Me.dataFileField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property DataCT() As DataSet
            Get
                Return Me.dataCTField
            End Get
            Set
                Me.dataCTField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")>  _
    Partial Public Class SendEmailRequest
        Inherits clsRequestBase
        
        ''' <summary>
        ''' Recipient address and body are plain strings; this class performs no format check on
        ''' either.
        ''' </summary>
        Private emailNguoiNhanField As String
        
        Private noiDungField As String
        
        '''<remarks/>
        Public Property EmailNguoiNhan() As String
            Get
                Return Me.emailNguoiNhanField
            End Get
            Set
                Me.emailNguoiNhanField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property NoiDung() As String
            Get
                Return Me.noiDungField
            End Get
            Set
                Me.noiDungField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")>  _
    Partial Public Class SmsRequest
        Inherits clsRequestBase
        
        ''' <summary>
        ''' SmsRequest shares the NoiDung name with SendEmailRequest only; the two are separate
        ''' fields on unrelated subclasses of clsRequestBase.
        ''' </summary>
        Private soDienThoaiNhanField As String
        
        Private noiDungField As String
        
        '''<remarks/>
        Public Property SoDienThoaiNhan() As String
            Get
                Return Me.soDienThoaiNhanField
            End Get
            Set
                Me.soDienThoaiNhanField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property NoiDung() As String
            Get
                Return Me.noiDungField
            End Get
            Set
                Me.noiDungField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://vendor.example/inv/")>  _
    Partial Public Class DongBoBillRequest
        Inherits clsRequestBase
        
        ''' <summary>
        ''' DongBoBillRequest reuses the DataHoaDon name from DongBoHoaDonRequest but declares its
        ''' own field, so a value set on one request type is not visible on the other.
        ''' </summary>
        Private dataHoaDonField As DataSet
        
        Private dataHangHoaField As DataSet
        
        '''<remarks/>
        Public Property DataHoaDon() As DataSet
            Get
                Return Me.dataHoaDonField
            End Get
            Set
                Me.dataHoaDonField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property DataHangHoa() As DataSet
            Get
                Return Me.dataHangHoaField
            End Get
            Set
                Me.dataHangHoaField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DongBoBillCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the finished call's return values as passed to the constructor. Result reads only
        ''' element 0.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in the same assembly creates these arguments. It keeps the given
        ''' array reference directly, so later changes to that array would show through Result.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base stores Error, Cancelled and UserState, which RaiseExceptionIfNecessary
            ' consults on every read of Result.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DongBoBillResponse
            Get
                ' Runs before any cast. It throws TargetInvocationException wrapping Error when
                ' the call failed, otherwise InvalidOperationException when it was cancelled, so
                ' Result never hands back a value from a failed or cancelled call.
                Me.RaiseExceptionIfNecessary
                ' CType from Object to a class acts as a reference cast: a DongBoBillResponse
                ' passes through, Nothing gives Nothing, and any other type throws
                ' InvalidCastException. A Nothing results array throws NullReferenceException, and
                ' an empty one throws IndexOutOfRangeException.
                Return CType(Me.results(0),DongBoBillResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DangKyChiNhanhCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DongBoChiNhanhResponse
            Get
                ' Same guard as in every other argument class here; it repeats on each read of
                ' Result, not just the first.
                Me.RaiseExceptionIfNecessary
                ' DangKyChiNhanh results are read as DongBoChiNhanhResponse. The argument class
                ' name and the response type name differ, so check here when matching a call to
                ' its result type.
                Return CType(Me.results(0),DongBoChiNhanhResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class LayTongTinKhachHangCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As KhachHangResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' A result of any other response subclass would fail this cast, even though all of
                ' them share clsResponseBase.
                Return CType(Me.results(0),KhachHangResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class LayThongTinHeThongCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' This result is a String. CType to String goes through Visual Basic's runtime
                ' conversion: Nothing stays Nothing, and a primitive such as the Integer 5 becomes
                ' the text 5 instead of failing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GuiSMSCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As SmsResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' SmsResponse and EmailResponse have the same members, yet swapping them here
                ' would still throw, because CType checks the actual runtime type, not the shape.
                Return CType(Me.results(0),SmsResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SendEmailCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As EmailResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),EmailResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DongBoThongTinHoaDonCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DongBoHoaDonResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' DongBoThongTinHoaDon returns DongBoHoaDonResponse, as do DongBoTemplateXSLT,
                ' DongBoBienBan and DongBoBienBanTemplate. Code receiving these results must tell
                ' the calls apart by the argument class, not the result type.
                Return CType(Me.results(0),DongBoHoaDonResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DongBoThongTinFileDinhKemCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Boolean result: CType from Object unboxes a stored Boolean, and Visual Basic
                ' converts Nothing to False, so a missing value reads as False instead of
                ' throwing.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DongBoHoaDonKhachHangKyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DongBoHoaDon_KhachHangKyResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns DongBoHoaDon_KhachHangKyResponse; DongBoThanhToanCompletedEventArgs
                ' returns this same type.
                Return CType(Me.results(0),DongBoHoaDon_KhachHangKyResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DongBoHoaDonKhachHangDaXemCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DongBoHoaDon_KhachHangDaXemResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' This is the only argument class whose result exposes IS_VIEW_CLIENT.
                Return CType(Me.results(0),DongBoHoaDon_KhachHangDaXemResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DongBoTemplateXSLTCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DongBoHoaDonResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Nothing is cached: each read of Result repeats both the guard and the cast on
                ' results(0).
                Return CType(Me.results(0),DongBoHoaDonResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DongBoThanhToanCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DongBoHoaDon_KhachHangKyResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' DongBoThanhToan reuses DongBoHoaDon_KhachHangKyResponse, so its result exposes
                ' exactly the members of the DongBoHoaDonKhachHangKy call's result.
                Return CType(Me.results(0),DongBoHoaDon_KhachHangKyResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DongBoBienBanCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DongBoHoaDonResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' DongBoBienBan results come back as DongBoHoaDonResponse, not as a type of their
                ' own, so only DongBoReferenceId and the error slots are available beyond the base
                ' fields.
                Return CType(Me.results(0),DongBoHoaDonResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DongBoBienBanTemplateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DongBoHoaDonResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' DongBoBienBanTemplate also returns DongBoHoaDonResponse; adding a member to that
                ' type changes what all four calls that return it expose.
                Return CType(Me.results(0),DongBoHoaDonResponse)
            End Get
        End Property
    End Class
    
End Namespace
