Imports System.IO
Imports System.Net.Sockets
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Threading.Tasks
Imports System.Text
Imports System.Net
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web
Imports Newtonsoft.Json

Public Class PayZoneClient
    Inherits ParkingSystemClient

    Public Sub New(application As HttpApplicationState, errorHandler As IErrorHandler)
        MyBase.New(application, errorHandler)
    End Sub

    ''' <summary>
    ''' Flow: locate the server by UDP broadcast, serialize the request to XML, send it over TCP,
    ''' then deserialize the reply and map it. Exceptions from any step propagate to the caller;
    ''' none is turned into an APIError response here.
    ''' </summary>
    Public Overrides Async Function CheckVehicleAsync(request As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)
        Dim zoneRequest As String
        Dim zoneResponse As PayzoneResponse
        Dim responseXml As String
        Dim serverIp As System.Net.IPAddress

        ' FindRex blocks for up to ten seconds waiting for a reply and throws on timeout, so
        ' discovery runs on every check before any logging of the request.
        serverIp = FindRex(11110)

        errorHandler.BuildLogString("Invoking the Payzone API with reg number: " & request.RegNumber)
        Using New StopWatchLogger("Payzone API", errorHandler)

            zoneRequest = EncodeParkingRequest(request)

            ' The port is the Integer that ReadConfig stored. CInt turns a missing entry (Nothing)
            ' into 0.
            responseXml = Await SendRequestAsync(serverIp, CInt(application("PayzonePort")), zoneRequest)

            zoneResponse = DecodeParkingResponse(responseXml)
            ' Returning inside the Using disposes the StopWatchLogger after the mapping, so the
            ' timing covers the send, decode and map steps.
            Return MapResponse(zoneResponse)
        End Using

    End Function

    Private Function EncodeParkingRequest(parkRequest As ParkingCheckRequest) As String
        Dim zoneRequest As New PayzoneRequest()
        Dim ns As New System.Xml.Serialization.XmlSerializerNamespaces()

        zoneRequest.PlateNumber = parkRequest.RegNumber
        zoneRequest.Barcode = parkRequest.Barcode
        ' GenerateId gives a random 64-bit value, so the request id text can be negative, for
        ' example "-4123…".
        zoneRequest.RequestId = CStr(GenerateId())
        zoneRequest.ProductId = CStr(application("PayzoneProductId"))
        zoneRequest.ClientId = CStr(application("PayzoneClientId"))

        ' Registering an empty prefix with an empty namespace stops the serializer from adding the
        ' xmlns:xsi and xmlns:xsd attributes to the root element.
        ns.Add("", "")

        ' The extra types are passed so the serializer also knows the nested header, body and
        ' validate-park classes.
        Dim xs As New XmlSerializer(GetType(PayzoneRequest), New Type() {GetType(PayzoneHeader), GetType(PayzoneBody), GetType(ValidatePark)})
        Dim sww = New StringWriterUTF8()

        xs.Serialize(sww, zoneRequest, ns)

        ' A StringWriter's builder stays readable after Close, so the text is taken from it below.
        sww.Close()

        Dim xml As StringBuilder = sww.GetStringBuilder()
        ' Stripping the whitespace between tags removes the serializer's indentation line breaks,
        ' leaving the single newline that WriteLineAsync appends as the only one sent.
        Return RemoveSpaceBetweenElements(xml.ToString())


    End Function

    ''' <summary>
    ''' The XML is sent followed by a newline, then the reply is read until the remote side closes
    ''' the connection. If the server never closes, ReadToEndAsync never completes. StreamWriter on
    ''' a stream writes UTF-8 without a BOM.
    ''' </summary>
    Private Async Function SendRequestAsync(serverIp As IPAddress, port As Integer, requestXml As String) As Task(Of String)
        Using client As New Sockets.TcpClient()
            Await client.ConnectAsync(serverIp, port)
            Dim stream As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(stream)
            Dim str As String
            Dim writer As New StreamWriter(stream)
            Await writer.WriteLineAsync(requestXml)
            ' The flush is needed because StreamWriter buffers. Without it, the request could stay
            ' in memory while ReadToEndAsync waits.
            Await writer.FlushAsync()


            'Read Response
            str = Await reader.ReadToEndAsync()

            Return str
        End Using

    End Function


    ''' <summary>
    ''' XmlSerializer throws InvalidOperationException for an empty reply or one that does not match
    ''' PayzoneResponse, and that exception reaches CheckVehicleAsync's caller.
    ''' </summary>
    Private Function DecodeParkingResponse(response As String) As PayzoneResponse

        Dim zoneResponse As PayzoneResponse
        Dim xs As XmlSerializer = New XmlSerializer(GetType(PayzoneResponse), New Type() {GetType(ResponseHeader), GetType(ResponseBody), GetType(ResponseParkTag)})
        Dim sr As New StringReader(response)
        zoneResponse = DirectCast(xs.Deserialize(sr), PayzoneResponse)

        Return zoneResponse


    End Function


    ''' <summary>
    ''' Response code 0 maps to ParkingPaymentFound with one row, 312 or 316 to NoPaymentFound, and
    ''' every other code to APIError carrying the header's errorMessage.
    ''' </summary>
    Private Function MapResponse(response As PayzoneResponse) As ParkingPaymentResponse

        Dim expiryDate As DateTime
        Dim startDate As DateTime
        Dim ticket As ParkingPaymentResponse

        ticket = New ParkingPaymentResponse()

        If response.header.ResponseCode = 0 Then
            ticket.response_code = ParkByTextResponseCodes.ParkingPaymentFound
            ticket.responseList = New List(Of List(Of SqlParameter))

            Dim sublist As List(Of SqlParameter)

            sublist = New List(Of SqlParameter)
            ' Exactly one parameter list is built per reply, from the single parktag in the body,
            ' in the same order as GoParkitClient.MapResponse: plate, expiry, start, zone, tariff.
            sublist.Add(AddSqlParameter("@nvPlateNumber", SqlDbType.NVarChar, response.body.parktag.NumberPlate))

            ' Both times arrive as Unix timestamps and are converted by the shared base-class
            ' helper.
            expiryDate = ParkingSystemClient.UnixTimeStampToDateTime(response.body.parktag.Expirytime)
            startDate = ParkingSystemClient.UnixTimeStampToDateTime(response.body.parktag.StartTime)


            sublist.Add(AddSqlParameter("@nvExpiryTime", SqlDbType.DateTime, expiryDate))
            sublist.Add(AddSqlParameter("@nvStartTime", SqlDbType.DateTime, startDate))
            sublist.Add(AddSqlParameter("@nvZoneName", SqlDbType.NVarChar, response.body.parktag.ZoneName))
            ' The tariff is always the fixed value "N" rather than a value read from the reply.
            sublist.Add(AddSqlParameter("@nvTariff", SqlDbType.NVarChar, "N"))

            ticket.responseList.Add(sublist)

            errorHandler.BuildLogString("Payzone API returned data for '" & response.body.parktag.NumberPlate & "'")
        Else
            If response.header.ResponseCode = 312 Or response.header.ResponseCode = 316 Then
                ticket.response_code = ParkByTextResponseCodes.NoPaymentFound
                ticket.response_message = response.header.errorMessage
                errorHandler.BuildLogString("Payzone API: No payment found.")

            Else

                ticket.response_code = ParkByTextResponseCodes.APIError
                ticket.response_message = response.header.errorMessage
                errorHandler.BuildLogString("Error invoking the Payzone API: Status " & response.header.errorMessage)

            End If

        End If

        Return ticket

    End Function

    ''' <summary>
    ''' Whitespace is dropped only between a '&gt;' and the next non-whitespace character. For
    ''' example, "&lt;a&gt;\n  &lt;b&gt;" becomes "&lt;a&gt;&lt;b&gt;", and "&lt;a&gt; x
    ''' y&lt;/a&gt;" becomes "&lt;a&gt;x y&lt;/a&gt;": inner spaces in text survive and only the
    ''' leading run goes.
    ''' </summary>
    Private Function RemoveSpaceBetweenElements(xmlSource As String) As String

        Dim result As New StringBuilder()
        Dim IsContent As Boolean = False
        Dim ch As Char

        For index As Integer = 0 To xmlSource.Length - 1
            ch = xmlSource(index)
            If Not IsContent Then
                result.Append(ch)
            ElseIf Not Char.IsWhiteSpace(ch) Then
                IsContent = False
                result.Append(ch)
            End If
            If ch.Equals(">"c) Then
                IsContent = True
            End If
            If ch.Equals("<"c) Then
                If IsContent Then
                    result.Append(ch)
                End If
                IsContent = False
            End If
        Next

        Return result.ToString()

    End Function

    ''' <summary>
    ''' The first 8 bytes of a fresh GUID are read as an Int64, giving a random id with no ordering
    ''' between calls.
    ''' </summary>
    Private Function GenerateId() As Long
        Dim buffer As Byte() = Guid.NewGuid().ToByteArray
        Dim i As Long = BitConverter.ToInt64(buffer, 0)
        Return i
    End Function

    ''' <summary>
    ''' Settings are read once into application state. CInt on PayzonePort throws for non-numeric
    ''' text, so a bad port fails at configuration time. Entries are read back later under these
    ''' exact key strings.
    ''' </summary>
    Public Shared Sub ReadConfig(application As System.Web.HttpApplicationState, configReader As System.Configuration.AppSettingsReader)
        Dim url As String
        url = CStr(configReader.GetValue("PayzoneUrl", GetType(String)))
        application("PayzoneUrl") = url
        application("PayzoneUserName") = CStr(configReader.GetValue("PayzoneUserName", GetType(String)))
        application("PayzonePassWord") = CStr(configReader.GetValue("PayzonePassWord", GetType(String)))
        application("PayzoneClientName") = CStr(configReader.GetValue("PayzoneClientName", GetType(String)))
        application("PayZoneClient") = CreateClient(url)
        application("PayzonePort") = CInt(configReader.GetValue("PayzonePort", GetType(String)))
        application("PayzoneProductId") = CStr(configReader.GetValue("PayzoneProductId", GetType(String)))
        application("PayzoneClientId") = CStr(configReader.GetValue("PayzoneClientId", GetType(String)))

    End Sub

    ''' <summary>
    ''' Sends one ASCII broadcast to the configured broadcast address and returns the address of
    ''' whichever host answers first. The reply's content is ignored; only its sender is used.
    ''' </summary>
    Private Shared Function FindRex(broadcastPort As Integer) As IPAddress
        Using broadcastSocket As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            ' The Broadcast option must be set before SendTo, because sending to a broadcast
            ' address without it throws.
            broadcastSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
            broadcastSocket.ReceiveTimeout = 10000 'ten seconds

            ' The broadcast address is read straight from configuration here rather than from
            ' application state, and IPAddress.Parse throws if it is missing or malformed.
            Dim broadcastEP = New IPEndPoint(IPAddress.Parse(System.Configuration.ConfigurationManager.AppSettings("PayzoneBroadcastAddress")), broadcastPort)
            'send broadcast message
            Dim request As Byte() = System.Text.Encoding.ASCII.GetBytes("REX HELLO")
            broadcastSocket.SendTo(request, broadcastEP)

            'try to receive message from remote server
            Dim data As Byte() = New [Byte](1024) {}
            Dim sender1 = New IPEndPoint(IPAddress.Any, 0)
            Dim sender As EndPoint = sender1
            ' ReceiveFrom overwrites sender with the replying endpoint, or throws SocketException
            ' once the ten-second ReceiveTimeout passes.
            broadcastSocket.ReceiveFrom(data, sender)

            'get the senders IP and return it
            Return (DirectCast(sender, IPEndPoint)).Address
        End Using

    End Function

    ''' <summary>
    ''' The ServicePointManager settings are process-wide. They apply to every HttpClient and
    ''' WebRequest in the app domain, limiting the security protocol to TLS 1.2 and raising the
    ''' per-host connection limit.
    ''' </summary>
    Public Shared Function CreateClient(url As String) As HttpClient
        ServicePointManager.Expect100Continue = True
        ServicePointManager.DefaultConnectionLimit = 9999
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim client As New HttpClient()
        client.BaseAddress = New Uri(url)
        client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
        Return client
    End Function
End Class
