' Stand-in for PayByText's look-up: answers "responseCode=N, responseText=..." for a vehicle at a
' location, with a JSON array of its sessions there when N is 0.
Imports System.Collections.Specialized

Module PayByTextStub
    Function Answer(query As NameValueCollection) As String
        If query("username") <> Setting("PayByTextUserName") OrElse query("password") <> Setting("PayByTextPassword") Then
            Return "responseCode=1001, responseText=Invalid username or password"
        End If
        Dim sessions As List(Of ParkingSession) = FindSessions(query("vehicleReg"))
        If sessions.Count = 0 Then Return "responseCode=1301, responseText=No payment found"
        Dim here As List(Of ParkingSession) = sessions.Where(Function(s) s.Location = query("locationCode")).ToList()
        If here.Count = 0 Then Return "responseCode=1101, responseText=Vehicle not found in this location"
        Return "responseCode=0, responseText=" & New JArray(here.Select(Function(s) New JObject From {
            {"carReg", s.Plate}, {"fromDateTime", Iso(s.Start)}, {"toDateTime", Iso(s.Expiry)}, {"locationCode", s.Location}})).ToString(Newtonsoft.Json.Formatting.None)
    End Function
End Module
