Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.Web.Script
Imports System.Xml.Serialization

<System.Web.Services.WebService(Namespace:="http://gticket.welsanex.ie/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
Public Class TestWS
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Copies the flat web-method parameters into a CheckVehicleStatusRequest and returns
    ''' VehicleCheck's response unchanged. Several inputs are renamed along the way: CountryID
    ''' becomes VehicleCountry, CategoryID becomes VehicleCategory, TariffID becomes Tariff and
    ''' UserID becomes Attendant. No input is checked here, so values pass through as given.
    ''' </summary>
    <WebMethod()>
    Public Function CheckVehicleStatusTest(plateNumber As String,
                                           CountryID As Integer,
                                           CategoryID As Integer,
                                           ContraventionCode As Integer,
                                           Location As Integer,
                                           TariffID As String,
                                           Locale As String,
                                           UserID As Integer) As CheckVehicleStatusResponse


        Dim checkVehicle As VehicleCheck
        Dim req As CheckVehicleStatusRequest
        Dim rsp As CheckVehicleStatusResponse

        ' A new VehicleCheck is created per call, so this method keeps no state between requests.
        checkVehicle = New VehicleCheck()
        req = New CheckVehicleStatusRequest()

        req.Reg = plateNumber
        req.VehicleCountry = CountryID
        req.VehicleCategory = CategoryID
        req.ContraventionCode = ContraventionCode
        req.Location = Location
        req.Tariff = TariffID
        req.Locale = Locale
        req.Attendant = UserID

        rsp = checkVehicle.CheckVehicleStatus(req)

        Return rsp


    End Function

    ''' <summary>
    ''' Wraps the three inputs in an HHQuery.ValidateTicketRangeRequest: username goes to
    ''' userloginname, handheldID to handheldid and organisationID to organisationid. A fresh
    ''' TicketRangeAllocation then handles the call. Its result and any exception pass straight back
    ''' to the service caller.
    ''' </summary>
    <WebMethod()>
    Public Function ValidateTicketRangeAllocation(username As String, handheldID As String, organisationID As Integer) As HHQuery.ValidateTicketRangeResponse

        Dim ticketRange As TicketRangeAllocation
        Dim req As HHQuery.ValidateTicketRangeRequest
        Dim rsp As HHQuery.ValidateTicketRangeResponse

        ticketRange = New TicketRangeAllocation()
        req = New HHQuery.ValidateTicketRangeRequest()

        req.handheldid = handheldID
        req.userloginname = username
        req.organisationid = organisationID

        rsp = ticketRange.ValidateTicketRangeAllocation(req)

        Return rsp

    End Function

End Class
