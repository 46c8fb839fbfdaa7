' Carries a user name and password as a SOAP header. Because the class derives from SoapHeader, a
' web service method or proxy can bind an instance to the header element, and XmlSerializer maps
' each public property to a child element.
Imports System.Xml.Serialization
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace BRAVOVIA
    <XmlRoot(Namespace:="http://vendor.example/inv/", IsNullable:=False)> _
    <XmlType(Namespace:="http://vendor.example/inv/")> _
    <System.SerializableAttribute()> _
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3062.0")> _
    <System.Diagnostics.DebuggerStepThroughAttribute()> _
    <System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class Authentication
        Inherits SoapHeader
        Private userNameField As String
        Private passwordField As String
        Private anyAttrField() As System.Xml.XmlAttribute

        Public Property userName() As String
            Get
                Return Me.userNameField
            End Get
            Set(ByVal value As String)
                Me.userNameField = value
            End Set
        End Property

        Public Property password() As String
            Get
                Return Me.passwordField
            End Get
            Set(ByVal value As String)
                Me.passwordField = value
            End Set
        End Property

        ''' <summary>
        ''' On reading, XmlAnyAttribute collects every attribute on the header element that no
        ''' property claims. On writing, it emits them again, so extra attributes survive a round
        ''' trip.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(ByVal value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class
End Namespace
