' Stand-in for Parking Magic: takes <parkingCheck><registration>plate or barcode</registration>...
' and answers <parkingCheckResult> with a <session/> for each parking session found.
Module ParkMagicStub
    Function Answer(body As String, response As HttpListenerResponse) As String
        Dim registration As XElement = Nothing
        Try
            registration = XElement.Parse(body).Element("registration")
        Catch ex As Xml.XmlException
        End Try
        If registration Is Nothing Then
            response.StatusCode = 400
            response.StatusDescription = "Unreadable parking check"
            Return ""
        End If
        Return New XElement("parkingCheckResult", FindSessions(registration.Value).Select(Function(s) New XElement("session",
            New XAttribute("plate", s.Plate), New XAttribute("start", Iso(s.Start)), New XAttribute("expiry", Iso(s.Expiry)),
            New XAttribute("zone", s.Zone), New XAttribute("tariff", s.Tariff)))).ToString()
    End Function
End Module
