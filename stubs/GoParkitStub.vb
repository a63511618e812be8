' Stand-in for GoParkit's JSON API: GetLogin issues a session for the configured account, and
' SearchParkingTicket answers the sessions of a registration to a session it issued.
Imports System.Collections.Concurrent

Module GoParkitStub
    Private ReadOnly sessionGuids As New ConcurrentDictionary(Of String, Boolean)

    Function Answer(method As String, body As String, response As HttpListenerResponse) As String
        Dim request As JObject = JObject.Parse(body)
        Select Case method
            Case "GetLogin"
                If CStr(request("emailAddress")) = Setting("GoParkitEmail") AndAlso CStr(request("password")) = Setting("GoParkitPassword") Then
                    Return New JObject From {{"sessionGuid", Issue(sessionGuids)}, {"status", "success"}}.ToString()
                End If
                Return New JObject From {{"status", "invalid email address or password"}}.ToString()
            Case "SearchParkingTicket"
                If Not sessionGuids.ContainsKey(If(CStr(request("sessionGuid")), "")) Then
                    response.StatusCode = 401
                    Return New JObject From {{"status", "unknown session"}}.ToString()
                End If
                Dim items As New JArray(FindSessions(CStr(request("registrationNumber"))).Select(Function(s) New JObject From {
                    {"car", New JObject From {{"registrationNumber", s.Plate}}}, {"utcStart", Iso(s.Start)},
                    {"duration", s.Minutes}, {"zone", s.Zone}, {"ticketType", s.Tariff}}))
                Return New JObject From {{"items", items}, {"status", "success"}}.ToString()
        End Select
        response.StatusCode = 404
        Return "{}"
    End Function
End Module
