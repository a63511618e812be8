Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' CheckVehicleStatus passes on only Reg and Location; the other fields never reach a provider.
''' </summary>
Public Class CheckVehicleStatusRequest
    Public Property Reg As String
    Public Property VehicleCountry As Integer
    Public Property VehicleCategory As Integer
    Public Property ContraventionCode As Integer
    Public Property Location As Integer
    Public Property Tariff As String
    Public Property Locale As String
    Public Property Attendant As Integer
End Class

Public Class CheckVehicleStatusResponse
    ''' <summary>0 paid, 1 no payment found, 2 error (ParkByTextResponseCodes).</summary>
    Public Property ResponseCode As Integer
    Public Property ResponseMessage As String
    ''' <summary>
    ''' Starts empty, so a response with no payment or an error still has a list.
    ''' </summary>
    Public Property Sessions As New List(Of ParkingSession)
End Class

Public Class ParkingSession
    Public Property PlateNumber As String
    Public Property StartTime As Date
    Public Property ExpiryTime As Date
    Public Property ZoneName As String
    Public Property Tariff As String
End Class

''' <summary>Asks the provider that the setting ParkingSystem names whether a vehicle has paid.</summary>
Public Class VehicleCheck

    ''' <summary>
    ''' Maps the request to a ParkingCheckRequest, waits for the chosen provider, then turns each
    ''' parameter list of its answer into a ParkingSession; an exception in the provider, or an
    ''' unknown setting, comes out of Result as an AggregateException.
    ''' </summary>
    Public Function CheckVehicleStatus(request As CheckVehicleStatusRequest) As CheckVehicleStatusResponse
        Dim check As New ParkingCheckRequest With {.RegNumber = request.Reg, .LocationId = request.Location}
        ' Read here on the request thread, because HttpContext.Current is Nothing on the
        ' thread-pool thread that the provider runs on.
        Dim application As HttpApplicationState = HttpContext.Current.Application
        ' A missing setting gives Nothing, which matches no case in AskProvider and ends in its
        ' exception.
        Dim parkingSystem As String = ConfigurationManager.AppSettings("ParkingSystem")
        ' The clients are async and the web method is not: they run on the thread pool, away from
        ' the request's context, so that waiting on them cannot deadlock.
        Dim payment As ParkingPaymentResponse = Task.Run(Function() AskProvider(parkingSystem, check, application, New ErrorHandler())).Result

        Dim response As New CheckVehicleStatusResponse With {.ResponseCode = payment.response_code, .ResponseMessage = payment.response_message}
        ' A Nothing responseList leaves Sessions empty, so callers should read ResponseCode before
        ' the sessions.
        If payment.responseList IsNot Nothing Then
            For Each parameters As List(Of SqlParameter) In payment.responseList
                ' ToDictionary throws when two parameters share a name, and a missing name throws
                ' KeyNotFoundException, so each list must hold each of the five names exactly
                ' once.
                Dim values = parameters.ToDictionary(Function(p) p.ParameterName, Function(p) p.Value)
                response.Sessions.Add(New ParkingSession With {
                    .PlateNumber = CStr(values("@nvPlateNumber")),
                    .StartTime = CDate(values("@nvStartTime")),
                    .ExpiryTime = CDate(values("@nvExpiryTime")),
                    .ZoneName = CStr(values("@nvZoneName")),
                    .Tariff = CStr(values("@nvTariff"))})
            Next
        End If
        Return response
    End Function

    Private Function AskProvider(parkingSystem As String, check As ParkingCheckRequest, application As HttpApplicationState, errorHandler As IErrorHandler) As Task(Of ParkingPaymentResponse)
        ' Each setting value builds a new client for this call; Payzone and PayzoneWeb use the
        ' same client through two different entry points.
        Select Case parkingSystem
            Case "GoParkit"
                Return New GoParkitClient(application, errorHandler).CheckVehicleAsync(check)
            Case "Payzone"
                Return New PayZoneClient(application, errorHandler).CheckVehicleAsync(check)
            Case "PayzoneWeb"
                Return New PayZoneClient(application, errorHandler).InvokeParkingSystem(check, Nothing)
            Case "PayByText"
                Return New ParkByTextClient(application, errorHandler).SearchParkingTicket(check)
            Case "ParkMagic"
                Return New ParkMagicClient(application, errorHandler).InvokeParkingSystem(check, Nothing)
        End Select
        ' Thrown inside the Task.Run lambda, so it faults the task and reaches CheckVehicleStatus
        ' through Result.
        Throw New ConfigurationErrorsException("Unknown ParkingSystem setting: " & parkingSystem)
    End Function
End Class
