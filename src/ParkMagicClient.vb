Imports System.Xml

''' <summary>
''' Parking Magic's plain XML exchange. The request is
''' &lt;parkingCheck&gt;&lt;registration&gt;plate or barcode&lt;/registration&gt;&lt;location&gt;id&lt;/location&gt;&lt;/parkingCheck&gt;;
''' the answer is &lt;parkingCheckResult&gt; with one &lt;session plate start expiry zone tariff/&gt; a paid
''' session (times in ISO 8601), or &lt;error&gt;message&lt;/error&gt;.
''' </summary>
Partial Public Class ParkMagicClient

    ''' <summary>
    ''' Set once in the constructor from the value ReadConfig stored; if ReadConfig has not run, the
    ''' missing entry converts to False.
    ''' </summary>
    Private ReadOnly doBarcodeCheck As Boolean
    Private parkingCheckRequest As ParkingCheckRequest

    Public Sub New(application As HttpApplicationState, errorHandler As IErrorHandler)
        MyBase.New(application, errorHandler)
        doBarcodeCheck = CBool(application("ParkMagicBarcodeCheck"))
    End Sub

    ''' <summary>
    ''' Builds one HttpClient for the whole application, with its BaseAddress taken from
    ''' ParkMagicUrl; a missing key makes GetValue throw, and text that is not an absolute URI makes
    ''' the Uri constructor throw.
    ''' </summary>
    Public Shared Sub ReadConfig(application As HttpApplicationState, configReader As System.Configuration.AppSettingsReader)
        Dim client As New HttpClient()
        client.BaseAddress = New Uri(CStr(configReader.GetValue("ParkMagicUrl", GetType(String))))
        application("parkMagicClient") = client
        ' CBool accepts True or False in any case and numeric text, so "1" gives True and "0"
        ' gives False; any other text throws InvalidCastException.
        application("ParkMagicBarcodeCheck") = CBool(configReader.GetValue("ParkMagicBarcodeCheck", GetType(String)))
    End Sub

    ''' <summary>
    ''' The registration text is passed apart from the request so a caller may send either the plate
    ''' or a barcode; for "AB12CDE" at LocationId 7 this builds
    ''' &lt;parkingCheck&gt;&lt;registration&gt;AB12CDE&lt;/registration&gt;&lt;location&gt;7&lt;/location&gt;&lt;/parkingCheck&gt;,
    ''' and InnerText escapes any markup characters.
    ''' </summary>
    Private Function EncodeRequest(regNumber As String, permit As ParkingCheckRequest) As XmlDocument
        Dim document As New XmlDocument()
        Dim root As XmlElement = document.AppendChild(document.CreateElement("parkingCheck"))
        root.AppendChild(document.CreateElement("registration")).InnerText = regNumber
        root.AppendChild(document.CreateElement("location")).InnerText = permit.LocationId.ToString()
        Return document
    End Function

    ''' <summary>
    ''' LoadXml throws XmlException on text that is not well formed, and that exception is not
    ''' caught here.
    ''' </summary>
    Private Function ProcessResponse(xml As String) As ParkingPaymentResponse
        Dim document As New XmlDocument()
        document.LoadXml(xml)
        Dim response As New ParkingPaymentResponse

        ' Any root other than parkingCheckResult, such as <error>, becomes APIError with the
        ' root's text as the message.
        If document.DocumentElement.Name <> "parkingCheckResult" Then
            errorHandler.BuildLogString("Error invoking the ParkMagic API: " & document.DocumentElement.InnerText)
            response.response_code = ParkByTextResponseCodes.APIError
            response.response_message = document.DocumentElement.InnerText
            Return response
        End If

        ' SelectNodes with a bare name finds only the session elements that are direct children of
        ' the root.
        Dim sessions As XmlNodeList = document.DocumentElement.SelectNodes("session")
        ' On NoPaymentFound responseList stays Nothing, which VehicleCheck treats as no sessions.
        If sessions.Count = 0 Then
            errorHandler.BuildLogString("ParkMagic API: No payment found.")
            response.response_code = ParkByTextResponseCodes.NoPaymentFound
            response.response_message = "Vehicle not found"
            Return response
        End If

        response.response_code = ParkByTextResponseCodes.ParkingPaymentFound
        response.responseList = New List(Of List(Of SqlClient.SqlParameter))
        For Each session As XmlElement In sessions
            ' The five names are the keys that VehicleCheck.CheckVehicleStatus looks up; a missing
            ' start or expiry attribute gives an empty string, which XmlConvert.ToDateTime rejects
            ' with FormatException, and Local mode converts a time with an offset or Z to the
            ' server's local time.
            response.responseList.Add(New List(Of SqlClient.SqlParameter) From {
                AddSqlParameter("@nvPlateNumber", SqlDbType.NVarChar, session.GetAttribute("plate")),
                AddSqlParameter("@nvExpiryTime", SqlDbType.DateTime, XmlConvert.ToDateTime(session.GetAttribute("expiry"), XmlDateTimeSerializationMode.Local)),
                AddSqlParameter("@nvStartTime", SqlDbType.DateTime, XmlConvert.ToDateTime(session.GetAttribute("start"), XmlDateTimeSerializationMode.Local)),
                AddSqlParameter("@nvZoneName", SqlDbType.NVarChar, session.GetAttribute("zone")),
                AddSqlParameter("@nvTariff", SqlDbType.NVarChar, session.GetAttribute("tariff"))})
        Next
        errorHandler.BuildLogString("ParkMagic API returned data for '" & parkingCheckRequest.RegNumber & "'")
        Return response
    End Function
End Class
