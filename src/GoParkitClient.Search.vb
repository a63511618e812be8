' Looks up parking payments for a vehicle registration through the GoParkit JSON API and turns the
' outcome into a ParkingPaymentResponse. The HttpClient, the login details and the session token
' all come from shared application state. SearchParkingTicket gets a token from Authenticate when
' none is stored, then posts a search that carries it. Found items are converted by MapResponse,
' an empty item list becomes NoPaymentFound, and HTTP failures or exceptions become APIError with
' a message.
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports System.Net.Http
Imports System.Net.Http.Headers

Imports System.Web
Imports System.Data.SqlClient
Imports System.Threading.Tasks

Partial Public Class GoParkitClient

    ''' <summary>
    ''' API problems come back as response codes in the result rather than as exceptions.
    ''' </summary>
    Private Async Function SearchParkingTicket(RegistrationNumber As String) As Task(Of ParkingPaymentResponse)

        Dim sessionToken As String = application("GoParkitSessionToken")
        Dim client As HttpClient = application("GoParkitClient")
        Dim response As HttpResponseMessage
        Dim gpResponse As New ParkingPaymentResponse

        ' The session token is kept in application state and shared by all requests, so login only
        ' happens when none is stored; a refused search drops it, so the next request logs in again.
        If String.IsNullOrEmpty(sessionToken) Then
            Dim authReq As New GetLoginRequest()
            authReq.emailAddress = application("GoParkitUserName")
            authReq.password = application("GoParkitPassword")

            ' A login exception returns at once with the message prefixed "Login failure: " and,
            ' unlike search errors, is not passed to errorHandler.
            Try
                sessionToken = Await Authenticate(client, authReq)
                application("GoParkitSessionToken") = sessionToken
            Catch ex As Exception
                ' login failures handled here
                gpResponse.response_code = ParkByTextResponseCodes.APIError
                gpResponse.response_message = "Login failure: " & ex.Message
                Return gpResponse
            End Try
        End If

        Dim request As New SearchParkingTicketRequest()
        ' The search is not limited to valid tickets and asks for one day of history.
        request.basedOnExpiry = False
        request.validTicketsOnly = False
        request.numDaysHistory = 1
        request.registrationNumber = RegistrationNumber
        request.sessionGuid = sessionToken
        Dim searchResponse As SearchParkingTicketResponse = Nothing

        Try
            response = Await client.PostAsJsonAsync("/api/json/reply/SearchParkingTicket", request)
            If response.IsSuccessStatusCode Then

                searchResponse = Await response.Content.ReadAsAsync(Of SearchParkingTicketResponse)()
                ' If the reply has no items collection, this line throws and the Catch below
                ' reports APIError.
                If searchResponse.items.Count > 0 Then
                    gpResponse.response_code = ParkByTextResponseCodes.ParkingPaymentFound
                    gpResponse.responseList = MapResponse(searchResponse.items)
                Else
                    gpResponse.responseList = Nothing
                    gpResponse.response_code = ParkByTextResponseCodes.NoPaymentFound
                End If

            Else
                errorHandler.BuildLogString("Error invoking the GoParkit API: Status " & response.StatusCode.ToString())
                errorHandler.ProcessError("GoParkit", Nothing, Nothing)
                application("GoParkitSessionToken") = Nothing

                gpResponse.response_code = ParkByTextResponseCodes.APIError
                gpResponse.response_message = response.ReasonPhrase
            End If

        Catch ex As Exception

            ' The Catch path keeps the stored token, so only a non-success HTTP status forces a
            ' fresh login.
            errorHandler.BuildLogString("Error invoking the GoParkit API: " & ex.Message)
            errorHandler.ProcessError("GoParkit", Nothing, Nothing)

            gpResponse.response_code = ParkByTextResponseCodes.APIError
            gpResponse.response_message = ex.Message
        End Try

        Return gpResponse

    End Function

    ''' <summary>
    ''' Posts the credentials to GetLogin and returns the sessionGuid from the reply. Exceptions
    ''' reach the caller, which catches them.
    ''' </summary>
    Public Shared Async Function Authenticate(ByVal client As HttpClient, ByVal authReq As GetLoginRequest) As Task(Of String)

        Dim response As HttpResponseMessage = client.PostAsJsonAsync("/api/json/reply/GetLogin", authReq).Result
        If response.IsSuccessStatusCode Then

            Dim authResponse As GetLoginResponse = Await response.Content.ReadAsAsync(Of GetLoginResponse)()
            Return authResponse.sessionGuid

        End If

        ' A refused login yields an empty string instead of an exception. The caller stores it,
        ' and the next call treats it as missing and logs in again.
        Return String.Empty

    End Function

End Class
