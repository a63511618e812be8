' Asks external parking-payment services whether a vehicle has a paid session and turns the answer
' into a ParkingPaymentResponse, whose responseList holds rows of SqlParameters.
' ParkingSystemClient holds the HttpApplicationState settings store and the error handler used by
' its subclasses, plus small helpers, and its own InvokeParkingSystem answers NoPaymentFound.
' ParkMagicClient posts an XML request through a shared HttpClient and can repeat the lookup with
' the barcode. PayZoneClient signs in, opens a session and then queries tickets over JSON, and it
' can also send a raw command over TCP. Failures in the request steps are logged through
' errorHandler and reported as APIError instead of being thrown.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Net.Http.Headers
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Base parking system client.
''' </summary>
''' <remarks>
''' This class provides the base functionality of a parking system.
''' </remarks>
Public Class ParkingSystemClient
    ''' <summary>
    ''' Application-wide key/value store. Subclasses read service URLs, credentials and a shared
    ''' HttpClient from it by key.
    ''' </summary>
    Protected application As HttpApplicationState
    Protected errorHandler As IErrorHandler

    Public Sub New(application As HttpApplicationState, errorHandler As IErrorHandler)
        Me.application = application
        Me.errorHandler = errorHandler
    End Sub

    ''' <summary>
    ''' InvokeParkingSystem is not Overridable, so this call binds to the base version here. The
    ''' subclasses' Overloads versions run only when they are called through the subclass type.
    ''' </summary>
    Public Overridable Function CheckVehicleAsync(request As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)
        Return InvokeParkingSystem(request, Nothing)
    End Function

    ''' <summary>
    ''' Builds one named, typed value for a result row. PayZone fills each row with these
    ''' parameters.
    ''' </summary>
    Public Function AddSqlParameter(name As String, type As SqlDbType, value As Object) As SqlParameter
        Dim parameter As New SqlParameter(name, type)
        parameter.Value = value
        Return parameter
    End Function

    ''' <summary>
    ''' Adds the seconds to the UTC epoch and then converts to the server's local zone. For example,
    ''' 86400 gives midnight UTC one day after the epoch, shifted by the local offset.
    ''' </summary>
    Public Shared Function UnixTimeStampToDateTime(seconds As Double) As DateTime
        Return New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(seconds).ToLocalTime()
    End Function

    ''' <summary>
    ''' Default answer for a system with no lookup: NoPaymentFound and an empty, non-null list.
    ''' Callers can iterate the list without a null check.
    ''' </summary>
    Public Async Function InvokeParkingSystem(permit As ParkingCheckRequest, apiClient As Net.Http.HttpClient) As Task(Of ParkingPaymentResponse)

        Dim response As New ParkingPaymentResponse
        response.response_code = ParkByTextResponseCodes.NoPaymentFound
        response.responseList = New List(Of List(Of SqlClient.SqlParameter))
        Return response

    End Function
End Class

''' <summary>
''' Parking Magic web interface.
''' </summary>
''' <remarks>
''' The client for the Parking Magic hosted web interface
''' </remarks>
Partial Public Class ParkMagicClient
    Inherits ParkingSystemClient

    ''' <summary>
    ''' Looks up the registration number first. A second lookup by barcode is made only when the
    ''' first finds no payment, doBarcodeCheck is set and a barcode exists. The barcode result then
    ''' replaces the first one, even if it is an error.
    ''' </summary>
    Public Overloads Async Function InvokeParkingSystem(permit As ParkingCheckRequest, apiClient As Net.Http.HttpClient) As Task(Of ParkingPaymentResponse)
        Dim Response As ParkingPaymentResponse = Await InvokeParkMagic(permit.RegNumber, permit)
        If Response.response_code = ParkByTextResponseCodes.NoPaymentFound And doBarcodeCheck Then
            If Not permit.Barcode Is Nothing Then Response = Await InvokeParkMagic(permit.Barcode, permit)
        End If
        Return Response
    End Function

    ''' <summary>
    ''' Sends one lookup for the given identifier, either a plate or a barcode, and maps any
    ''' transport failure to APIError.
    ''' </summary>
    Public Async Function InvokeParkMagic(regNumber As String, permit As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)
        ' The request is stored on the instance, so concurrent calls on one instance share this
        ' field.
        Me.parkingCheckRequest = permit
        ' Gets the client from application state as Object. If the key is missing, PostAsync fails
        ' inside the Try and the result becomes APIError.
        Dim httpClient As HttpClient = application("parkMagicClient")

        Dim Response As New ParkingPaymentResponse
        Try
            Dim requestMessage = EncodeRequest(regNumber, permit)
            ' Only the root element's XML is sent, as a UTF-8 body with the application/xml
            ' content type.
            Dim requestXMLString = New StringContent(requestMessage.DocumentElement.OuterXml, System.Text.Encoding.UTF8, "application/xml")

            ' Post the request to the Parking Magic system
            Dim responseMessage As HttpResponseMessage = Await httpClient.PostAsync("", requestXMLString)

            'Process the Parking Magic response message
            If responseMessage.IsSuccessStatusCode Then
                ' The body is read and parsed only for a success status.
                Dim responseString As String = Await responseMessage.Content.ReadAsStringAsync
                Response = ProcessResponse(responseString)
            Else
                ' For a non-success status, the reason phrase is kept as the message so the caller
                ' can show it.
                errorHandler.BuildLogString("Error invoking the ParkMagic API: Status " & responseMessage.StatusCode.ToString)
                errorHandler.ProcessError("ParkMagic", Nothing, Nothing)
                Response.response_code = ParkByTextResponseCodes.APIError
                Response.response_message = responseMessage.ReasonPhrase
            End If
        Catch ex As Exception
            errorHandler.BuildLogString("Error invoking the ParkMagic API: " & ex.ToString)
            errorHandler.ProcessError("ParkMagic", ex, Nothing)
            Response.response_code = ParkByTextResponseCodes.APIError
            Response.response_message = ex.Message
        End Try
        Return Response
    End Function
End Class

Partial Public Class PayZoneClient
    Inherits ParkingSystemClient

    ''' <summary>
    ''' Three calls in order: sign in for an access token, exchange it for a session token in the
    ''' pz-authorisation header, then query tickets with that header. A failed session step leaves
    ''' the APIError default with no message.
    ''' </summary>
    Public Overloads Async Function InvokeParkingSystem(permit As ParkingCheckRequest, apiClient As Net.Http.HttpClient) As Task(Of ParkingPaymentResponse)

        Dim response As New ParkingPaymentResponse
        ' Any step that fails without setting a code below is an error, not a paid session.
        response.response_code = ParkByTextResponseCodes.APIError
        Dim ticketDetail As TicketDetailResponse
        Dim payzoneUrl As String = application("PayzoneUrl")
        Dim clientName As String = ""

        ' A new client is made on each call, so the headers added below affect only this lookup.
        Dim client As HttpClient = CreateClient(payzoneUrl)
        client.DefaultRequestHeaders.Accept.Clear()
        client.DefaultRequestHeaders.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))

        ' These identity headers go on every request made by this client, including sign-in.
        client.DefaultRequestHeaders.Add("Pz-ApplicationName", "ParkingTagEnforcerWeb")
        client.DefaultRequestHeaders.Add("Pz-ApplicationKey", "<application-key>")

        Dim signinResponse As PayZoneAccessTokenResponse = Nothing
        Dim signinmessage As HttpResponseMessage
        Dim res As List(Of SqlClient.SqlParameter)

        ' Sign-in sends the user name and password from application state in the query string.
        Try
            'Sign in to obtain a session token
            signinmessage = Await client.GetAsync("Core/Users?UserName=" + application("PayzoneUserName") + "&Password=" + application("PayzonePassWord"))

            If signinmessage.IsSuccessStatusCode Then
                signinResponse = Await signinmessage.Content.ReadAsAsync(Of PayZoneAccessTokenResponse)()
                If Not signinResponse.AccessToken Is Nothing Then

                    Dim signOnData As New AuthenticationRequest
                    ' The session request carries the fixed provider value 1 together with the
                    ' access token from sign-in.
                    signOnData.AuthenticationProvider = 1
                    signOnData.AccessToken = signinResponse.AccessToken
                    Dim responseMessage = Await client.PostAsJsonAsync("Core/Sessions", signOnData)
                    ' The session counts only if the reply is successful and carries the
                    ' pz-authorisation header.
                    If responseMessage.IsSuccessStatusCode AndAlso responseMessage.Headers.Contains("pz-authorisation") Then

                        Dim sessionToken = responseMessage.Headers.GetValues("pz-authorisation").First()

                        client.DefaultRequestHeaders.Accept.Clear()
                        client.DefaultRequestHeaders.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))
                        client.DefaultRequestHeaders.Add("Pz-Authorisation", sessionToken)
                        ' A null RegNumber is sent as an empty plate. The plate is escaped, and
                        ' returnMultiple=False asks for a single ticket.
                        Dim ticketMessage As HttpResponseMessage = Await client.GetAsync("ParkingTag/Tickets?client=" + application("PayzoneClientName") + "&numberPlate=" + Uri.EscapeDataString(If(permit.RegNumber, "")) + "&returnMultiple=False")

                        ' The body is read before the status is checked. A body that cannot be
                        ' parsed throws and ends up as APIError.
                        ticketDetail = Await ticketMessage.Content.ReadAsAsync(Of TicketDetailResponse)()
                        If ticketMessage.IsSuccessStatusCode Then
                            ' Only the first ticket becomes a result row. Its tariff is always
                            ' recorded as "N".
                            If ticketDetail.Tickets.Count > 0 Then
                                response.response_code = ParkByTextResponseCodes.ParkingPaymentFound
                                response.responseList = New List(Of List(Of SqlClient.SqlParameter))
                                res = New List(Of SqlClient.SqlParameter)
                                res.Add(AddSqlParameter("@nvPlateNumber", SqlDbType.NVarChar, ticketDetail.Tickets.First.RetLicencePlate))
                                ' Parsing follows the server's culture. An unparseable time throws
                                ' and becomes APIError, even though a ticket was found.
                                Dim expireTime As DateTime = DateTime.Parse(ticketDetail.Tickets.First.ExpiryTime)
                                Dim startTime As DateTime = DateTime.Parse(ticketDetail.Tickets.First.StartTime)
                                res.Add(AddSqlParameter("@nvExpiryTime", SqlDbType.DateTime, expireTime))
                                res.Add(AddSqlParameter("@nvStartTime", SqlDbType.DateTime, startTime))
                                res.Add(AddSqlParameter("@nvZoneName", SqlDbType.NVarChar, ticketDetail.Tickets.First.ZoneName))
                                res.Add(AddSqlParameter("@nvTariff", SqlDbType.NVarChar, "N"))
                                response.responseList.Add(res)
                                errorHandler.BuildLogString("Payzone API returned data for '" & ticketDetail.Tickets.First.RetLicencePlate & "'")
                            Else
                                errorHandler.BuildLogString("Payzone API: No payment found.")
                                response.response_code = ParkByTextResponseCodes.NoPaymentFound
                                response.response_message = "Vehicle not found"
                            End If
                        End If
                    End If
                Else
                    ' Reached when sign-in succeeds but gives no access token. The reason phrase
                    ' comes from the HTTP reply.
                    errorHandler.BuildLogString("Error invoking the PayZone API: Status " & signinResponse.StatusCode.ToString)
                    errorHandler.ProcessError("PayZone", Nothing, Nothing)
                    response.response_code = ParkByTextResponseCodes.APIError
                    response.response_message = signinmessage.ReasonPhrase
                End If
            Else
                errorHandler.BuildLogString("Error invoking the PayZone API: Status " & signinmessage.StatusCode.ToString)
                errorHandler.ProcessError("PayZone", Nothing, Nothing)
                response.response_code = ParkByTextResponseCodes.APIError
                response.response_message = signinmessage.ReasonPhrase
            End If

        Catch ex As Exception
            errorHandler.BuildLogString("Error invoking the PayZone API: " & ex.Message)
            errorHandler.ProcessError("PayZone", Nothing, Nothing)
            response.response_code = ParkByTextResponseCodes.APIError
            response.response_message = ex.Message
        End Try
        ' Runs after the Try block, so the client is disposed both on success and after a handled
        ' failure.
        client.Dispose()
        Return response
    End Function

    ''' <summary>
    ''' Connects to the PayzoneServer app setting on the fixed port, sends one command and returns
    ''' whatever text comes back.
    ''' </summary>
    Public Async Function TelnetToPayzoneServer(Command As String) As Task(Of String)

        Dim Data As New StringBuilder
        'TELNET to the Payzone Server and retrieve the data
        Try

            Using ClientSocket As New System.Net.Sockets.TcpClient
                Await ClientSocket.ConnectAsync(System.Configuration.ConfigurationManager.AppSettings("PayzoneServer"), 35646)


                Dim NetStream As System.Net.Sockets.NetworkStream = ClientSocket.GetStream

                Dim Writer As New System.IO.StreamWriter(NetStream)
                Dim Reader As New System.IO.StreamReader(NetStream)
                Writer.AutoFlush = True

                ' The command ends with a null character. AutoFlush sends it at once.
                Await Writer.WriteAsync(Command & vbNullChar)

                ' Reads one character at a time until Peek reports no more buffered input.
                While Reader.Peek > -1
                    Data.Append(Convert.ToChar(Reader.Read))
                End While

                ClientSocket.Close()
            End Using

        Catch x As System.Exception
            ' Errors are only logged. The caller gets whatever text was read, which is empty if
            ' the connection failed.
            errorHandler.BuildLogString("Payzone Client Error: " & x.Message)
        End Try

        Return Data.ToString
    End Function

End Class
