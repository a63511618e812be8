''' <summary>The hosted site (start.sh) and the clients' start as Global.asax makes it.</summary>
Module Helpers
    Private ReadOnly site As New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:8080/TestWS.asmx/")}

    ''' <summary>Application state after every client's ReadConfig.</summary>
    Function StartedApplication() As HttpApplicationState
        Dim application = CType(Activator.CreateInstance(GetType(HttpApplicationState), True), HttpApplicationState)
        Global_asax.ReadConfig(application)
        Return application
    End Function

    Function Check(plate As String, Optional barcode As String = Nothing, Optional location As Integer = 12) As ParkingCheckRequest
        Return New ParkingCheckRequest With {.RegNumber = plate, .Barcode = barcode, .LocationId = location}
    End Function

    ''' <summary>Calls a web method of the hosted site by HTTP POST and returns its answer, namespaces left out.</summary>
    Function CallWebMethod(method As String, form As String) As XElement
        Dim answer As HttpResponseMessage = site.PostAsync(method, New StringContent(form, System.Text.Encoding.UTF8, "application/x-www-form-urlencoded")).Result
        Dim text As String = answer.Content.ReadAsStringAsync().Result
        Assert.True(answer.IsSuccessStatusCode, text)
        Dim root As XElement = XElement.Parse(text)
        For Each element As XElement In root.DescendantsAndSelf()
            element.Name = element.Name.LocalName
        Next
        Return root
    End Function

    ''' <summary>Plate, start, expiry, zone and tariff of one paid session, times in UTC.</summary>
    Function Describe(parameters As List(Of SqlClient.SqlParameter)) As String
        Dim values = parameters.ToDictionary(Function(p) p.ParameterName, Function(p) p.Value)
        Return String.Join("|", values("@nvPlateNumber"), CDate(values("@nvStartTime")).ToUniversalTime().ToString("s"),
                           CDate(values("@nvExpiryTime")).ToUniversalTime().ToString("s"), values("@nvZoneName"), values("@nvTariff"))
    End Function
End Module
