' Queries the PayByText HTTP service for a vehicle's parking payment and turns its reply into a
' ParkingPaymentResponse. ReadConfig must run first so that a shared HttpClient with its base
' address and the credentials sit in application state, which SearchParkingTicket reads on every
' call. The reply body starts with "responseCode=N, responseText=" text rather than pure JSON. For
' code 0 that prefix is stripped and the rest is read as a JSON list. Other codes are rewritten
' into a JSON object so their code and text can be read. Codes 1301 and 1101 become
' NoPaymentFound, and any other code becomes APIError.
Imports System.Collections.Generic
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports System.Net.Http
Imports System.Net.Http.Headers

Imports System.Web

Imports System.Data.SqlClient

Partial Public Class ParkByTextClient

    Inherits ParkingSystemClient

    Public Sub New(application As HttpApplicationState, errorHandler As IErrorHandler)
        MyBase.New(application, errorHandler)
    End Sub

    ''' <summary>
    ''' One HttpClient is built here and shared by every later search. AppSettingsReader.GetValue
    ''' throws when a key is missing, so every setting must exist.
    ''' </summary>
    Public Shared Sub ReadConfig(application As System.Web.HttpApplicationState, configReader As System.Configuration.AppSettingsReader)
        Dim client As New HttpClient()
        client.BaseAddress = New Uri(CStr(configReader.GetValue("PayByTextUrl", GetType(String))))
        application("PayByTextClient") = client
        application("PayByTextUserName") = CStr(configReader.GetValue("PayByTextUserName", GetType(String)))
        application("PayByTextPassWord") = CStr(configReader.GetValue("PayByTextPassWord", GetType(String)))
    End Sub

    Public Async Function SearchParkingTicket(ReqDetails As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)

        Dim client As HttpClient
        Dim response As HttpResponseMessage

        Dim PayByTextResponse As String
        Dim PayByTextResponseList As List(Of PayByTextResponse)

        Dim SqlParameters As List(Of SqlParameter)

        Dim JSONObject As JObject
        Dim Properties As List(Of JToken)

        Dim ResponseCode As Integer
        Dim ResponseMessage As String

        Dim FromDateTime, ToDateTime As DateTime

        Dim Response_Temp As New ParkingPaymentResponse

        Dim vehicleReg As String = ""
        client = application("PayByTextClient")
        ' The Accept header lives on the shared client, so it is cleared before being added, which
        ' keeps a single application/json entry.
        client.DefaultRequestHeaders.Accept.Clear()
        client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

        ' Transport, parsing and deserialization errors, including bad dates from DateTime.Parse,
        ' land in the Catch and come back as APIError with the exception message.
        Try
            'Invoke the PayByText API
            response = Await client.GetAsync("?username=" + application("PayByTextUserName") + "&password=" + application("PayByTextPassWord") + "&vehicleReg=" + HttpUtility.UrlEncode(ReqDetails.RegNumber) + "&locationCode=" + HttpUtility.UrlEncode(ReqDetails.LocationId.ToString))

            'Get a list of pay-by-text responses
            If response.IsSuccessStatusCode Then

                PayByTextResponse = response.Content.ReadAsStringAsync().Result

                ' Example: "responseCode=0, responseText=[{...}]" becomes "[{...}]" after the
                ' Replace below and is then deserialized as a list.
                If PayByTextResponse.Contains("responseCode=0") Then

                    PayByTextResponse = PayByTextResponse.Replace("responseCode=0, responseText=", "")
                    ' An empty list makes First() throw, which the Catch reports as APIError.
                    PayByTextResponseList = JsonConvert.DeserializeObject(Of List(Of PayByTextResponse))(PayByTextResponse)

                    Response_Temp.response_code = ParkByTextResponseCodes.ParkingPaymentFound

                    ' Only the first entry is used even when several come back, giving one
                    ' parameter set with the tariff fixed at "N".
                    Response_Temp.responseList = New List(Of List(Of SqlParameter))
                    SqlParameters = New List(Of SqlParameter)
                    SqlParameters.Add(AddSqlParameter("@nvPlateNumber", SqlDbType.NVarChar, PayByTextResponseList.First().carReg))
                    ' DateTime.Parse uses the server's current culture, so the service's date text
                    ' must match that format.
                    ToDateTime = DateTime.Parse(PayByTextResponseList.First().toDateTime)
                    FromDateTime = DateTime.Parse(PayByTextResponseList.First().fromDateTime)

                    SqlParameters.Add(AddSqlParameter("@nvExpiryTime", SqlDbType.DateTime, ToDateTime))
                    SqlParameters.Add(AddSqlParameter("@nvStartTime", SqlDbType.DateTime, FromDateTime))
                    SqlParameters.Add(AddSqlParameter("@nvZoneName", SqlDbType.NVarChar, PayByTextResponseList.First().locationCode))
                    SqlParameters.Add(AddSqlParameter("@nvTariff", SqlDbType.NVarChar, "N"))

                    Response_Temp.responseList.Add(SqlParameters)

                    errorHandler.BuildLogString(String.Format("PayByText API returned data for '{0}'", PayByTextResponseList.First().carReg))

                Else

                    ' Example: "responseCode=1301, responseText=No record" becomes
                    ' {"responseCode":1301, "responseText":"No record"} after wrapping. A double
                    ' quote inside the text breaks JObject.Parse and ends in the Catch.
                    PayByTextResponse = PayByTextResponse.Replace("responseCode=", """responseCode"":").Replace("responseText=", """responseText"":""")
                    PayByTextResponse = "{" & PayByTextResponse & """}"

                    JSONObject = JObject.Parse(PayByTextResponse)

                    Properties = JSONObject.Children.ToList()

                    ' Properties other than responseCode and responseText are ignored. If no code
                    ' is present, ResponseCode stays 0 and falls through to APIError.
                    For Each Prop As JProperty In Properties

                        Select Case Prop.Name

                            Case "responseCode"

                                ResponseCode = CType(Prop.Value, Integer)

                            Case "responseText"

                                ResponseMessage = CType(Prop.Value, String)

                        End Select

                    Next

                    If ResponseCode = 1301 Then 'No pay by text found

                        errorHandler.BuildLogString("PayByText API: No payment found.")

                        Response_Temp.response_code = ParkByTextResponseCodes.NoPaymentFound
                        Response_Temp.response_message = "Vehicle not found"

                    ElseIf ResponseCode = 1101 Then 'Vehicle not found

                        errorHandler.BuildLogString("PayByText API: Vehicle not found in this location.")

                        Response_Temp.response_code = ParkByTextResponseCodes.NoPaymentFound
                        Response_Temp.response_message = "Vehicle not found in this location"

                    Else

                        ' This branch runs after an HTTP success, so the logged status is a
                        ' success code, and the service's own text is returned in
                        ' response_message.
                        errorHandler.BuildLogString("Error invoking the PayByText API: Status " & response.StatusCode.ToString())
                        errorHandler.ProcessError("PayByText", Nothing, Nothing)

                        Response_Temp.response_code = ParkByTextResponseCodes.APIError
                        Response_Temp.response_message = ResponseMessage

                    End If

                End If

            Else

                ' A non-success HTTP status skips body parsing entirely and reports the reason
                ' phrase.
                errorHandler.BuildLogString("Error invoking the PayByText API: Status " & response.StatusCode.ToString())
                errorHandler.ProcessError("PayByText", Nothing, Nothing)

                Response_Temp.response_code = ParkByTextResponseCodes.APIError
                Response_Temp.response_message = response.ReasonPhrase

            End If

        Catch ex As Exception

            errorHandler.BuildLogString("Error invoking the PayByText API: " & ex.Message)
            errorHandler.ProcessError("PayByText", Nothing, Nothing)

            Response_Temp.response_code = ParkByTextResponseCodes.APIError
            Response_Temp.response_message = ex.Message

        End Try

        ' Every path, the Catch included, ends here with a filled-in response.
        Return Response_Temp

    End Function

End Class
