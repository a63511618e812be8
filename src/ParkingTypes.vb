Imports System.Data.SqlClient

''' <summary>What a client is asked: the vehicle (or its permit's barcode) and where it is parked.</summary>
Public Class ParkingCheckRequest
    Public Property RegNumber As String
    Public Property Barcode As String
    Public Property GoParkitSessionId As String
    Public Property LocationId As Integer
End Class

''' <summary>A client's answer: a ParkByTextResponseCodes value, a message, and one list of @nv parameters a paid session.</summary>
Public Class ParkingPaymentResponse
    Public Property response_code As Integer
    Public Property response_message As String
    Public Property responseList As List(Of List(Of SqlParameter))
End Class

Public Enum ParkByTextResponseCodes
    ParkingPaymentFound = 0
    NoPaymentFound = 1
    APIError = 2
End Enum

Public Interface IErrorHandler
    Sub BuildLogString(text As String)
    Sub ProcessError(source As String, exception As Exception, x As Object)
End Interface

''' <summary>Writes the log through System.Diagnostics.Trace; Web.config sends it to a file.</summary>
Public Class ErrorHandler
    Implements IErrorHandler

    Public Sub BuildLogString(text As String) Implements IErrorHandler.BuildLogString
        Trace.WriteLine(Date.Now.ToString("s") & " " & text)
    End Sub

    Public Sub ProcessError(source As String, exception As Exception, x As Object) Implements IErrorHandler.ProcessError
        Trace.TraceError(source & ": " & If(exception Is Nothing, "call failed", exception.ToString()))
    End Sub
End Class

''' <summary>Logs how long the block it wraps took.</summary>
Public Class StopWatchLogger
    Implements IDisposable

    Private ReadOnly name As String
    Private ReadOnly errorHandler As IErrorHandler
    Private ReadOnly watch As Stopwatch = Stopwatch.StartNew()

    Public Sub New(name As String, errorHandler As IErrorHandler)
        Me.name = name
        Me.errorHandler = errorHandler
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        errorHandler.BuildLogString(name & " took " & watch.ElapsedMilliseconds & " ms")
    End Sub
End Class
