' Public entry point that searches GoParkit using only the registration number of a
' ParkingCheckRequest, forwarding it to the private search.
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports System.Net.Http
Imports System.Net.Http.Headers

Imports System.Web
Imports System.Threading.Tasks

Imports System.Data.SqlClient

Partial Public Class GoParkitClient

    Inherits ParkingSystemClient

    Public Async Function SearchParkingTicket(ReqDetails As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)
        Return Await SearchParkingTicket(ReqDetails.RegNumber)
    End Function

End Class
