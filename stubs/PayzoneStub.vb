' Stand-in for Payzone: the REX server (a hello on UDP 11110, then one XML request line over TCP),
' the web API (sign-in, session, ticket look-up) and the command server on TCP 35646.
Imports System.Collections.Concurrent
Imports System.Net.Sockets

Module PayzoneStub
    Private ReadOnly accessTokens As New ConcurrentDictionary(Of String, Boolean)
    Private ReadOnly sessionTokens As New ConcurrentDictionary(Of String, Boolean)

    Sub AnswerHello()
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 11110))
            Do
                Dim sender As IPEndPoint = Nothing
                If Encoding.ASCII.GetString(udp.Receive(sender)) = "REX HELLO" Then
                    Dim reply As Byte() = Encoding.ASCII.GetBytes("REX HERE")
                    udp.Send(reply, reply.Length, sender)
                End If
            Loop
        End Using
    End Sub

    ''' <summary>Reads a parktag_validatepark request line; answers 0 with the plate's (or barcode's) latest session, 312 when none.</summary>
    Function AnswerRex(stream As Stream) As String
        Dim request As XElement = XDocument.Parse(New StreamReader(stream).ReadLine()).Root
        Dim validate As XElement = request.Element("body").Element("parktag_validatepark")
        Dim plate As String = CStr(validate.Element("numberPlate"))
        Dim header As New XElement("header", request.Element("header").Element("requestId"))
        Dim body As New XElement("body")
        Dim session As ParkingSession = FindSessions(If(String.IsNullOrEmpty(plate), CStr(validate.Element("barcode")), plate)).OrderBy(Function(s) s.Expiry).LastOrDefault()
        If CStr(validate.Element("clientId")) <> Setting("PayzoneClientId") Then
            header.Add(New XElement("responseCode", 101), New XElement("errorMessage", "Unknown client"))
        ElseIf session Is Nothing Then
            header.Add(New XElement("responseCode", 312), New XElement("errorMessage", "No parking session found"))
        Else
            header.Add(New XElement("responseCode", 0), New XElement("errorMessage"))
            body.Add(New XElement("parktag", New XElement("numberPlate", session.Plate), New XElement("zoneName", session.Zone),
                New XElement("startTime", UnixSeconds(session.Start)), New XElement("expiryTime", UnixSeconds(session.Expiry))))
        End If
        Return New XElement("response", header, body).ToString(SaveOptions.DisableFormatting)
    End Function

    Private Function UnixSeconds(time As Date) As Long
        Return CLng((time - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)
    End Function

    ''' <summary>Reads a command up to its NUL; answers the sessions of the plate that its last word names.</summary>
    Function AnswerCommand(stream As Stream) As String
        Dim command As New StringBuilder()
        Dim b As Integer = stream.ReadByte()
        While b > 0
            command.Append(ChrW(b))
            b = stream.ReadByte()
        End While
        Dim plate As String = command.ToString().Trim().Split(" "c).Last()
        Dim sessions As List(Of ParkingSession) = FindSessions(plate)
        If sessions.Count = 0 Then Return "NO SESSION " & plate & vbCrLf
        Return String.Concat(sessions.Select(Function(s) String.Join(" ", "SESSION", s.Plate, s.Zone, Iso(s.Start), Iso(s.Expiry)) & vbCrLf))
    End Function

    Function AnswerWeb(resource As String, request As HttpListenerRequest, body As String, response As HttpListenerResponse) As String
        Select Case resource
            Case "Core/Users"
                If request.QueryString("UserName") = Setting("PayzoneUserName") AndAlso request.QueryString("Password") = Setting("PayzonePassword") Then
                    Return New JObject From {{"AccessToken", Issue(accessTokens)}, {"StatusCode", 200}}.ToString()
                End If
            Case "Core/Sessions"
                If accessTokens.ContainsKey(If(CStr(JObject.Parse(body)("AccessToken")), "")) Then
                    response.AddHeader("pz-authorisation", Issue(sessionTokens))
                    Return "{}"
                End If
            Case "ParkingTag/Tickets"
                If sessionTokens.ContainsKey(If(request.Headers("Pz-Authorisation"), "")) AndAlso request.QueryString("client") = Setting("PayzoneClientName") Then
                    Dim sessions = FindSessions(request.QueryString("numberPlate")).OrderByDescending(Function(s) s.Expiry)
                    Dim tickets As New JArray(sessions.Take(If(request.QueryString("returnMultiple") = "True", sessions.Count(), 1)).Select(Function(s) New JObject From {
                        {"RetLicencePlate", s.Plate}, {"StartTime", Iso(s.Start)}, {"ExpiryTime", Iso(s.Expiry)}, {"ZoneName", s.Zone}}))
                    Return New JObject From {{"Tickets", tickets}}.ToString()
                End If
            Case Else
                response.StatusCode = 404
                Return "{}"
        End Select
        response.StatusCode = 401
        Return New JObject From {{"StatusCode", 401}}.ToString()
    End Function
End Module
