Option Explicit On
Option Strict On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports System.Web
Imports System.Net.Http.Formatting
Imports System.Net.Http
Imports System.Net.Http.Headers

''' <summary>
''' Serializes as a "request" root with "header" and "body" children. The XmlIgnore wrapper
''' properties below let callers set nested values directly without those values appearing twice in
''' the XML.
''' </summary>
<System.Xml.Serialization.XmlRootAttribute("request")>
Public Class PayzoneRequest
    <XmlElement("header")>
    Public payzoneHeader As PayzoneHeader
    <XmlElement("body")>
    Public payzoneBody As PayzoneBody
    ''' <summary>
    ''' Header and body are created up front, and the body creates its ValidatePark, so the wrapper
    ''' properties never dereference Nothing on a new instance.
    ''' </summary>
    Public Sub New()
        payzoneHeader = New PayzoneHeader
        payzoneBody = New PayzoneBody
    End Sub

    ''' <summary>
    ''' RequestId and ProductId write into the header, while PlateNumber, Barcode and ClientId write
    ''' into the body's validate-park element.
    ''' </summary>
    <XmlIgnore()>
    Public Property RequestId As String
        Get
            Return payzoneHeader.RequestId
        End Get
        Set(value As String)
            Me.payzoneHeader.RequestId = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property PlateNumber As String
        Get
            Return Me.payzoneBody.validatePark.numberPlate
        End Get
        Set(value As String)
            Me.payzoneBody.validatePark.numberPlate = value
        End Set
    End Property
    <XmlIgnore()>
    Public Property Barcode As String
        Get
            Return Me.payzoneBody.validatePark.barcode
        End Get
        Set(value As String)
            Me.payzoneBody.validatePark.barcode = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property ProductId As String
        Get
            Return Me.payzoneHeader.ProductId
        End Get
        Set(value As String)
            Me.payzoneHeader.ProductId = value
        End Set
    End Property
    ''' <summary>
    ''' ClientId is serialized inside the body's parktag_validatepark element, not in the header
    ''' beside productId.
    ''' </summary>
    <XmlIgnore()>
    Public Property ClientId As String
        Get
            Return Me.payzoneBody.validatePark.clientId
        End Get
        Set(value As String)
            Me.payzoneBody.validatePark.clientId = value
        End Set
    End Property
End Class

Public Class PayzoneHeader
    ''' <summary>
    ''' EncodeParkingRequest sets neither posId nor requestType, so the field defaults "1234" and
    ''' "125" are what get serialized.
    ''' </summary>
    Private _posId As String = "1234"
    <System.Xml.Serialization.XmlElementAttribute("posId")>
    Public Property PosId As String
        Get
            Return Me._posId
        End Get
        Set(ByVal value As String)
            Me._posId = value
        End Set
    End Property

    Private _requestId As String
    <System.Xml.Serialization.XmlElementAttribute("requestId")>
    Public Property RequestId As String
        Get
            Return Me._requestId
        End Get
        Set(ByVal value As String)
            Me._requestId = value
        End Set
    End Property

    Private _requestType As String = "125"
    <System.Xml.Serialization.XmlElementAttribute("requestType")>
    Public Property RequestType As String
        Get
            Return Me._requestType
        End Get
        Set(ByVal value As String)
            Me._requestType = value
        End Set
    End Property

    Private _productId As String
    <System.Xml.Serialization.XmlElementAttribute("productId")>
    Public Property ProductId As String
        Get
            Return Me._productId
        End Get
        Set(ByVal value As String)
            Me._productId = value
        End Set
    End Property
End Class


''' <summary>
''' Serializes its single child as "parktag_validatepark". The constructor fills it so
''' PayzoneRequest's wrappers can write to it at once.
''' </summary>
Public Class PayzoneBody
    <XmlElement("parktag_validatepark")>
    Public validatePark As ValidatePark

    Public Sub New()
        validatePark = New ValidatePark
    End Sub

End Class
