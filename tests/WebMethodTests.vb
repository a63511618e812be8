' Through the hosted site: start.sh must have started it with ParkingSystem = GoParkit.
Public Class WebMethodTests

    ''' <summary>
    ''' Only plateNumber varies, and the other form fields stay fixed. The form is joined without
    ''' URL encoding, so a plate must not contain "&amp;" or "=".
    ''' </summary>
    Private Function CheckVehicleStatus(plate As String) As XElement
        Return CallWebMethod("CheckVehicleStatusTest", "plateNumber=" & plate & "&CountryID=1&CategoryID=1&ContraventionCode=1&Location=12&TariffID=N&Locale=en&UserID=7")
    End Function

    <Fact>
    Public Sub CheckVehicleStatusTest_AnswersEveryGoParkitSessionOfAPaidPlate()
        Dim answer As XElement = CheckVehicleStatus("AB12CDE")
        Assert.Equal("0", answer.Element("ResponseCode").Value)
        ' Each time is parsed as a DateTimeOffset and converted to UTC before formatting, so the
        ' comparison holds whatever offset the service writes.
        Dim sessions = answer.Element("Sessions").Elements().Select(Function(s) String.Join("|", s.Element("PlateNumber").Value,
            DateTimeOffset.Parse(s.Element("StartTime").Value).UtcDateTime.ToString("s"), DateTimeOffset.Parse(s.Element("ExpiryTime").Value).UtcDateTime.ToString("s"),
            s.Element("ZoneName").Value, s.Element("Tariff").Value))
        ' Assert.Equal on a sequence also checks order, so the two sessions must come back in this
        ' order.
        Assert.Equal({"AB12CDE|2026-12-16T08:00:00|2026-12-16T10:00:00|Zone A|Standard", "AB12CDE|2026-12-16T18:30:00|2026-12-16T20:00:00|Zone C|Evening"}, sessions)
    End Sub

    <Fact>
    Public Sub CheckVehicleStatusTest_AnswersCode1ForAPlateWithNoSession()
        Dim answer As XElement = CheckVehicleStatus("ZZ99ZZZ")
        Assert.Equal("1", answer.Element("ResponseCode").Value)
        ' The Sessions element must still be present but empty. If it were missing, Element would
        ' return Nothing and this line would throw.
        Assert.Empty(answer.Element("Sessions").Elements())
    End Sub

    <Fact>
    Public Sub ValidateTicketRangeAllocation_AnswersTheRangeAllocatedToTheHandheld()
        ' warden1 holds range 100000 to 100999 on handheld HH1 in organisation 1, and each refusal
        ' below changes one of these values.
        Dim answer As XElement = CallWebMethod("ValidateTicketRangeAllocation", "username=warden1&handheldID=HH1&organisationID=1")
        Assert.Equal("true", answer.Element("isvalid").Value)
        Assert.Equal("100000", answer.Element("rangestart").Value)
        Assert.Equal("100999", answer.Element("rangeend").Value)
    End Sub

    <Theory>
    <InlineData("warden2", "HH1", 1, "not allocated to this user")>
    <InlineData("warden1", "HH1", 2, "not allocated to this user")>
    <InlineData("warden1", "HH9", 1, "No ticket range is allocated")>
    <InlineData("warden1", "", 1, "No handheld id")>
    Public Sub ValidateTicketRangeAllocation_RefusesAnotherUserOrganisationOrHandheld(user As String, handheld As String, organisation As Integer, message As String)
        Dim answer As XElement = CallWebMethod("ValidateTicketRangeAllocation", "username=" & user & "&handheldID=" & handheld & "&organisationID=" & organisation)
        Assert.Equal("false", answer.Element("isvalid").Value)
        Assert.Contains(message, answer.Element("message").Value)
    End Sub
End Class
