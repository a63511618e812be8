Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading.Tasks
Imports Newtonsoft.Json
Imports System.Web

Partial Public Class GoParkitClient
    Inherits ParkingSystemClient

    Public Sub New(application As HttpApplicationState, errorHandler As IErrorHandler)
        MyBase.New(application, errorHandler)
    End Sub

    Public Overrides Async Function CheckVehicleAsync(request As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)
        Dim apiResponse As ParkingPaymentResponse
        Dim client As HttpClient
        Dim loginRequest As GetLoginRequest
        Dim sessionGuid As String

        ' The client and both credentials come from application state that ReadConfig must have
        ' filled first; a missing entry gives Nothing here.
        client = DirectCast(application("GoParkitClient"), HttpClient)

        loginRequest = New GetLoginRequest()
        loginRequest.emailAddress = DirectCast(application("GoParkitUserName"), String)
        loginRequest.password = DirectCast(application("GoParkitPassword"), String)
        ' If the request already has a session id, the login call is skipped. Otherwise
        ' Authenticate supplies one, and it is written back onto the request so later use of the
        ' same request object can reuse it.
        sessionGuid = request.GoParkitSessionId

        If String.IsNullOrWhiteSpace(sessionGuid) Then
            sessionGuid = Await Authenticate(client, loginRequest)
            If Not String.IsNullOrWhiteSpace(sessionGuid) Then
                request.GoParkitSessionId = sessionGuid
            Else
                ' An empty or whitespace session id from Authenticate ends the check here with
                ' APIError and a message naming the account email; the search is never called.
                apiResponse = New ParkingPaymentResponse
                apiResponse.response_code = ParkByTextResponseCodes.APIError
                apiResponse.response_message = "Failure in Authenticating with GoParkitClient " & loginRequest.emailAddress
                Return apiResponse
            End If
        End If

        errorHandler.BuildLogString("Invoking the GoParkit API with reg number: " & request.RegNumber)
        ' The Using block times only the search call; disposal at End Using, or at the early
        ' Return inside it, ends the timing.
        Using New StopWatchLogger("GoParkit API", errorHandler)

            ' Any non-Nothing result is returned unchanged. Nothing falls through to the generic
            ' APIError response built below.
            Dim checkResponse As ParkingPaymentResponse = Await SearchParkingTicket(request.RegNumber)
            If checkResponse IsNot Nothing Then
                Return checkResponse
            End If
        End Using

        errorHandler.BuildLogString("No response from API")
        apiResponse = New ParkingPaymentResponse
        apiResponse.response_code = ParkByTextResponseCodes.APIError
        apiResponse.response_message = "Error contacting payment API."
        Return apiResponse
    End Function


    Public Shared Sub ReadConfig(application As System.Web.HttpApplicationState, configReader As System.Configuration.AppSettingsReader)
        Dim url As String
        ' The url is read once and used both for the stored setting and for the single HttpClient
        ' built here, which every later request then shares through application state.
        url = CStr(configReader.GetValue("GoParkitUrl", GetType(String)))
        application("GoParkitUrl") = url
        application("GoParkitUserName") = CStr(configReader.GetValue("GoParkitUserName", GetType(String)))
        application("GoParkitPassword") = CStr(configReader.GetValue("GoParkitPassword", GetType(String)))
        application("GoParkitClient") = CreateClient(url)
    End Sub


    ''' <summary>
    ''' Each ticket item becomes one inner list of five SqlParameters in a fixed order: plate,
    ''' expiry, start, zone, tariff. An empty items list gives an empty outer list.
    ''' </summary>
    Protected Function MapResponse(items As List(Of Item)) As List(Of List(Of SqlParameter))
        Dim responseList As List(Of List(Of SqlParameter))
        Dim sublist As List(Of SqlParameter)
        Dim calculatedExpiry As Date

        responseList = New List(Of List(Of SqlParameter))
        For Each ticketItem As Item In items

            sublist = New List(Of SqlParameter)

            sublist.Add(AddSqlParameter("@nvPlateNumber", SqlDbType.NVarChar, ticketItem.car.registrationNumber))

            ' Expiry is the start plus duration minutes. For example, a utcStart of 10:00 with
            ' duration 90 gives 11:30, before local conversion.
            calculatedExpiry = DateAdd(DateInterval.Minute, ticketItem.duration, ticketItem.utcStart)

            ' ToLocalTime treats a Kind of Utc or Unspecified as UTC and leaves a Local value
            ' unchanged, so the result depends on how utcStart was deserialized.
            calculatedExpiry = calculatedExpiry.ToLocalTime()

            sublist.Add(AddSqlParameter("@nvExpiryTime", SqlDbType.DateTime, calculatedExpiry))

            ' Start is converted the same way, so the stored start and expiry share the server's
            ' local zone.
            sublist.Add(AddSqlParameter("@nvStartTime", SqlDbType.DateTime, ticketItem.utcStart.ToLocalTime()))

            sublist.Add(AddSqlParameter("@nvZoneName", SqlDbType.NVarChar, ticketItem.zone))

            sublist.Add(AddSqlParameter("@nvTariff", SqlDbType.NVarChar, ticketItem.ticketType))

            responseList.Add(sublist)

        Next

        Return responseList

    End Function

    Private Shared Function CreateClient(url As String) As HttpClient
        Dim client As New HttpClient()
        ' New Uri throws for a Nothing or malformed url, so a bad GoParkitUrl setting fails inside
        ' ReadConfig rather than on the first request.
        client.BaseAddress = New Uri(url)
        client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
        Return client
    End Function

End Class
