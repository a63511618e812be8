' Stand-in for the pay-by-phone providers that the site's clients call: GoParkit, PayByText,
' Parking Magic, and Payzone's web API, REX server and command server. None can be reached from
' here; this program answers their calls on 127.0.0.1 from the parking sessions in sessions.csv
' and the credentials in App.config. Run it from this folder: mono bin/Stubs.exe
Imports System.Collections.Concurrent
Imports System.Configuration
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Threading.Tasks

Public Class ParkingSession
    Public Plate, Barcode, Location, Zone, Tariff As String
    Public Start As Date
    Public Minutes As Integer

    Public ReadOnly Property Expiry As Date
        Get
            Return Start.AddMinutes(Minutes)
        End Get
    End Property
End Class

Module Stubs

    Function Setting(name As String) As String
        Return ConfigurationManager.AppSettings(name)
    End Function

    ''' <summary>The sessions of sessions.csv whose plate or permit barcode is the value asked for.</summary>
    Function FindSessions(value As String) As List(Of ParkingSession)
        Dim key As String = If(value, "").Replace(" ", "").ToUpperInvariant()
        Dim sessions As New List(Of ParkingSession)
        For Each line As String In File.ReadLines("sessions.csv").Skip(1)
            Dim f As String() = line.Split(","c)
            If key <> "" AndAlso (f(0) = key OrElse f(1) = key) Then
                sessions.Add(New ParkingSession With {.Plate = f(0), .Barcode = f(1), .Location = f(2), .Zone = f(3), .Tariff = f(4),
                    .Start = Date.Parse(f(5), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal), .Minutes = CInt(f(6))})
            End If
        Next
        Return sessions
    End Function

    Function Iso(time As Date) As String
        Return time.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A new token, remembered in the given set.</summary>
    Function Issue(tokens As ConcurrentDictionary(Of String, Boolean)) As String
        Dim token As String = Guid.NewGuid().ToString()
        tokens(token) = True
        Return token
    End Function

    Sub Main()
        Task.Run(AddressOf PayzoneStub.AnswerHello)
        Task.Run(Sub() ServeTcp(CInt(Setting("PayzoneRexPort")), AddressOf PayzoneStub.AnswerRex))
        Task.Run(Sub() ServeTcp(35646, AddressOf PayzoneStub.AnswerCommand))
        Dim listener As New HttpListener()
        listener.Prefixes.Add(Setting("HttpPrefix"))
        listener.Start()
        Console.WriteLine("Provider stand-ins listening on " & Setting("HttpPrefix"))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Task.Run(Sub() Answer(context))
        Loop
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim response As HttpListenerResponse = context.Response
        Dim path As String = request.Url.AbsolutePath
        Dim body As String = New StreamReader(request.InputStream).ReadToEnd()
        Dim text As String
        response.ContentType = "application/json"
        Try
            If path.StartsWith("/api/json/reply/") Then
                text = GoParkitStub.Answer(path.Substring(16), body, response)
            ElseIf path.StartsWith("/payzone/") Then
                text = PayzoneStub.AnswerWeb(path.Substring(9), request, body, response)
            ElseIf path = "/paybytext" Then
                response.ContentType = "text/plain"
                text = PayByTextStub.Answer(request.QueryString)
            ElseIf path = "/parkmagic" Then
                response.ContentType = "application/xml"
                text = ParkMagicStub.Answer(body, response)
            Else
                response.StatusCode = 404
                text = ""
            End If
        Catch ex As Exception
            response.StatusCode = 400
            text = ex.Message
        End Try
        Console.WriteLine(request.HttpMethod & " " & request.Url.PathAndQuery & " -> " & response.StatusCode)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
        response.OutputStream.Write(bytes, 0, bytes.Length)
        response.Close()
    End Sub

    ''' <summary>Answers each TCP connection on the port with what answer makes of its stream, then closes it.</summary>
    Private Sub ServeTcp(port As Integer, answer As Func(Of Stream, String))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer(client.GetStream()))
                    client.GetStream().Write(bytes, 0, bytes.Length)
                Catch ex As Exception
                    Console.WriteLine("TCP " & port & ": " & ex.Message)
                End Try
            End Using
        Loop
    End Sub
End Module
