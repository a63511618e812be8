Imports System.IO
Imports System.Xml.Serialization

' GoParkit: one parking session of a SearchParkingTicket reply.
Public Class Item
    ''' <summary>
    ''' A session carries only utcStart and duration; no expiry field is given.
    ''' </summary>
    Public Property car As Car
    Public Property utcStart As Date
    Public Property duration As Integer
    Public Property zone As String
    Public Property ticketType As String
End Class

Public Class Car
    Public Property registrationNumber As String
End Class

Public Class RegisteredUser
End Class

' PayByText: one session of a responseCode=0 reply.
Public Class PayByTextResponse
    ''' <summary>
    ''' All times stay as strings here, so parsing them is left to the code that reads this class.
    ''' </summary>
    Public Property carReg As String
    Public Property fromDateTime As String
    Public Property toDateTime As String
    Public Property locationCode As String
End Class

' Payzone web API.
Public Class PayZoneAccessTokenResponse
    ''' <summary>
    ''' StatusCode is a field of the JSON body, separate from the HTTP status of the reply.
    ''' </summary>
    Public Property AccessToken As String
    Public Property StatusCode As Integer
End Class

Public Class AuthenticationRequest
    Public Property AuthenticationProvider As Integer
    Public Property AccessToken As String
End Class

Public Class TicketDetailResponse
    Public Property Tickets As List(Of Ticket)
End Class

Public Class Ticket
    Public Property RetLicencePlate As String
    Public Property StartTime As String
    Public Property ExpiryTime As String
    Public Property ZoneName As String
End Class

' Payzone REX: the body of a PayzoneRequest and the server's reply.
Public Class ValidatePark
    ''' <summary>
    ''' With no XmlElement attributes these public fields serialize under their own names, so their
    ''' spelling and case are part of the request.
    ''' </summary>
    Public numberPlate As String
    Public barcode As String
    Public clientId As String
End Class

''' <summary>
''' XmlSerializer rejects a document whose root is not &lt;response&gt; with
''' InvalidOperationException.
''' </summary>
<XmlRoot("response")>
Public Class PayzoneResponse
    <XmlElement("header")>
    Public header As ResponseHeader
    <XmlElement("body")>
    Public body As ResponseBody
End Class

Public Class ResponseHeader
    <XmlElement("responseCode")>
    Public ResponseCode As Integer
    <XmlElement("errorMessage")>
    Public errorMessage As String
End Class

Public Class ResponseBody
    ''' <summary>
    ''' When the reply has no parktag element this stays Nothing, so check ResponseCode before
    ''' reading it.
    ''' </summary>
    <XmlElement("parktag")>
    Public parktag As ResponseParkTag
End Class

''' <summary>
''' StartTime and Expirytime subtract to the session length in seconds, for example 5400 for ninety
''' minutes.
''' </summary>
Public Class ResponseParkTag
    <XmlElement("numberPlate")>
    Public NumberPlate As String
    ''' <summary>Unix seconds.</summary>
    <XmlElement("startTime")>
    Public StartTime As Long
    ''' <summary>Unix seconds.</summary>
    <XmlElement("expiryTime")>
    Public Expirytime As Long
    <XmlElement("zoneName")>
    Public ZoneName As String
End Class

''' <summary>A StringWriter whose XML declaration says UTF-8.</summary>
Public Class StringWriterUTF8
    Inherits StringWriter

    ''' <summary>
    ''' StringWriter reports UTF-16 by default, and an XmlWriter over it copies this Encoding into
    ''' the declaration; the text in memory is unchanged, and only the declared encoding says UTF-8.
    ''' </summary>
    Public Overrides ReadOnly Property Encoding As System.Text.Encoding
        Get
            Return System.Text.Encoding.UTF8
        End Get
    End Property
End Class
