' The clients in-process against the stand-ins of stubs/, after the same ReadConfig as the site's start.
Public Class GoParkitClientTests

    <Fact>
    Public Async Function WrongPasswordGivesCode2WithTheAuthenticationMessage() As Task
        Dim application = StartedApplication()
        ' Only the password is overridden here, and the rest of the configuration stays as
        ' ReadConfig left it, so the code 2 can come only from the authentication step.
        application("GoParkitPassword") = "wrong"
        Dim answer = Await New GoParkitClient(application, New ErrorHandler()).CheckVehicleAsync(Check("AB12CDE"))
        Assert.Equal(2, answer.response_code)
        ' StartsWith rather than Equal fixes only the leading text of the message, so any detail
        ' appended after it may change without breaking the test.
        Assert.StartsWith("Failure in Authenticating", answer.response_message)
    End Function

    <Fact>
    Public Async Function LoginExceptionGivesCode2WithLoginFailure() As Task
        Dim application = StartedApplication()
        ' Replacing the HttpClient stored under GoParkitClient sends every request to port 9 on
        ' the local host. The test relies on that request throwing during login rather than
        ' returning an error answer, and the client must turn the exception into code 2 with a
        ' "Login failure:" message.
        application("GoParkitClient") = New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:9/")}
        Dim answer = Await New GoParkitClient(application, New ErrorHandler()).SearchParkingTicket(Check("AB12CDE"))
        Assert.Equal(2, answer.response_code)
        Assert.StartsWith("Login failure:", answer.response_message)
    End Function

    <Fact>
    Public Async Function RefusedSessionTokenIsDroppedSoTheNextCheckLogsInAgain() As Task
        Dim application = StartedApplication()
        ' Seeding a token the service does not accept makes the first check use it instead of
        ' logging in.
        application("GoParkitSessionToken") = "expired"
        Dim client As New GoParkitClient(application, New ErrorHandler())
        ' Both calls share one client and one application state, so their order matters. The
        ' refused token gives code 2 and is dropped, and the second call must then log in with the
        ' configured password and answer 0.
        Assert.Equal(2, (Await client.CheckVehicleAsync(Check("AB12CDE"))).response_code)
        Assert.Equal(0, (Await client.CheckVehicleAsync(Check("AB12CDE"))).response_code)
    End Function

    <Fact>
    Public Async Function EmptyItemListGivesCode1WithNoList() As Task
        ' ZZ99ZZZ is the plate these tests use for a vehicle with no session, in every client.
        Dim answer = Await New GoParkitClient(StartedApplication(), New ErrorHandler()).CheckVehicleAsync(Check("ZZ99ZZZ"))
        Assert.Equal(1, answer.response_code)
        ' When nothing is found, responseList is Nothing rather than an empty list, so callers
        ' must test for Nothing before reading it.
        Assert.Null(answer.responseList)
    End Function
End Class

Public Class PayZoneClientTests

    <Fact>
    Public Async Function RexCheckAnswersThePaidSessionAndCode1ForNone() As Task
        ' One client serves both lookups below, so a found answer must not affect the next lookup
        ' of an unknown plate.
        Dim client As New PayZoneClient(StartedApplication(), New ErrorHandler())
        Dim paid = Await client.CheckVehicleAsync(Check("KX70PLT"))
        Assert.Equal(0, paid.response_code)
        ' Describe formats the times as UTC in the "s" pattern, so this string holds whatever
        ' offset the client attaches to the dates.
        Assert.Equal("KX70PLT|2026-12-16T09:15:00|2026-12-16T10:15:00|Zone B|N", Describe(paid.responseList.Single()))
        Dim unknown = Await client.CheckVehicleAsync(Check("ZZ99ZZZ"))
        Assert.Equal(1, unknown.response_code)
    End Function

    <Fact>
    Public Async Function RexCodeOtherThan312Or316GivesCode2() As Task
        Dim application = StartedApplication()
        ' Per the test name, only the REX codes 312 and 316 map to 0 or 1. Any other code gives 2,
        ' and the service's own message is passed through as response_message.
        application("PayzoneClientId") = "7"
        Dim answer = Await New PayZoneClient(application, New ErrorHandler()).CheckVehicleAsync(Check("KX70PLT"))
        Assert.Equal(2, answer.response_code)
        Assert.Equal("Unknown client", answer.response_message)
    End Function

    <Fact>
    Public Async Function WebApiAnswersThePaidSessionAndCode1ForNone() As Task
        Dim client As New PayZoneClient(StartedApplication(), New ErrorHandler())
        ' The web API path, called with Nothing as its second argument, must produce exactly the
        ' same session string as the REX check, so both paths agree on the format.
        Dim paid = Await client.InvokeParkingSystem(Check("KX70PLT"), Nothing)
        Assert.Equal(0, paid.response_code)
        Assert.Equal("KX70PLT|2026-12-16T09:15:00|2026-12-16T10:15:00|Zone B|N", Describe(paid.responseList.Single()))
        Dim unknown = Await client.InvokeParkingSystem(Check("ZZ99ZZZ"), Nothing)
        Assert.Equal(1, unknown.response_code)
    End Function

    ''' <summary>
    ''' Each row breaks the web API flow in one way: the password, the address or the client name.
    ''' Whether sign-in or the look-up fails, the answer must be code 2.
    ''' </summary>
    <Theory>
    <InlineData("PayzonePassWord", "wrong")>
    <InlineData("PayzoneUrl", "http://127.0.0.1:9/")>
    <InlineData("PayzoneClientName", "Elsewhere")>
    Public Async Function WebApiFailedSignInOrLookUpGivesCode2(setting As String, value As String) As Task
        Dim application = StartedApplication()
        application(setting) = value
        Dim answer = Await New PayZoneClient(application, New ErrorHandler()).InvokeParkingSystem(Check("KX70PLT"), Nothing)
        Assert.Equal(2, answer.response_code)
    End Function

    <Fact>
    Public Async Function ServerCommandReturnsTheServersAnswer() As Task
        ' The raw command's reply comes back as text, unchanged, including its trailing CRLF and
        ' its times with the Z suffix.
        Dim answer = Await New PayZoneClient(StartedApplication(), New ErrorHandler()).TelnetToPayzoneServer("STATUS KX70PLT")
        Assert.Equal("SESSION KX70PLT Zone B 2026-12-16T09:15:00Z 2026-12-16T10:15:00Z" & vbCrLf, answer)
    End Function
End Class

Public Class ParkByTextClientTests

    <Fact>
    Public Async Function AnswersTheSessionAtItsLocation() As Task
        ' The session is matched by plate and location together, and the location id 12 is what
        ' fills the zone field that Describe reports.
        Dim answer = Await New ParkByTextClient(StartedApplication(), New ErrorHandler()).SearchParkingTicket(Check("LOC12ON", location:=12))
        Assert.Equal(0, answer.response_code)
        Assert.Equal("LOC12ON|2026-12-16T10:00:00|2026-12-16T10:30:00|12|N", Describe(answer.responseList.Single()))
    End Function

    <Theory>
    <InlineData("LOC12ON", 13, "Vehicle not found in this location")>
    <InlineData("ZZ99ZZZ", 12, "Vehicle not found")>
    Public Async Function Codes1301And1101GiveCode1WithTheirMessages(plate As String, location As Integer, message As String) As Task
        Dim answer = Await New ParkByTextClient(StartedApplication(), New ErrorHandler()).SearchParkingTicket(Check(plate, location:=location))
        Assert.Equal(1, answer.response_code)
        Assert.Equal(message, answer.response_message)
    End Function

    <Fact>
    Public Async Function AnyOtherCodeGivesCode2() As Task
        Dim application = StartedApplication()
        application("PayByTextPassWord") = "wrong"
        Dim answer = Await New ParkByTextClient(application, New ErrorHandler()).SearchParkingTicket(Check("LOC12ON"))
        Assert.Equal(2, answer.response_code)
        Assert.Equal("Invalid username or password", answer.response_message)
        ' The wrong password stays set while the HttpClient is replaced, so this second call
        ' checks that a transport failure also ends as code 2.
        application("PayByTextClient") = New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:9/")}
        Assert.Equal(2, (Await New ParkByTextClient(application, New ErrorHandler()).SearchParkingTicket(Check("LOC12ON"))).response_code)
    End Function
End Class

Public Class ParkMagicClientTests

    <Fact>
    Public Async Function AnswersThePaidSessionOfAPlate() As Task
        ' The tariff here is "Standard", while PayZone gives "N" for the same plate. Describe
        ' reports whatever value the client maps.
        Dim answer = Await New ParkMagicClient(StartedApplication(), New ErrorHandler()).InvokeParkingSystem(Check("KX70PLT"), Nothing)
        Assert.Equal(0, answer.response_code)
        Assert.Equal("KX70PLT|2026-12-16T09:15:00|2026-12-16T10:15:00|Zone B|Standard", Describe(answer.responseList.Single()))
    End Function

    <Theory>
    <InlineData(True, 0)>
    <InlineData(False, 1)>
    Public Async Function BarcodeIsTriedOnlyWhenThePlateIsNotFoundAndTheSettingIsOn(barcodeCheck As Boolean, code As Integer) As Task
        Dim application = StartedApplication()
        application("ParkMagicBarcodeCheck") = barcodeCheck
        Dim answer = Await New ParkMagicClient(application, New ErrorHandler()).InvokeParkingSystem(Check("ZZ99ZZZ", "PM55501"), Nothing)
        Assert.Equal(code, answer.response_code)
    End Function

    <Fact>
    Public Async Function NonSuccessStatusGivesCode2WithTheReasonPhrase() As Task
        Dim application = StartedApplication()
        ' The stub answers this address with a non-success status, and the client must return code
        ' 2 with the HTTP reason phrase as its message.
        application("parkMagicClient") = New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:8081/nowhere")}
        Dim answer = Await New ParkMagicClient(application, New ErrorHandler()).InvokeParkingSystem(Check("KX70PLT"), Nothing)
        Assert.Equal(2, answer.response_code)
        Assert.Equal("Not Found", answer.response_message)
    End Function
End Class
