''' <summary>
''' Plain property classes for the GoParkit search and user calls. SearchParkingTicketRequest
''' carries a plate, two filter flags, a history window in days and a session guid.
''' SearchParkingTicketResponse holds size-limit information, a status and the Item list, which has
''' the shape GoParkitClient.MapResponse expects. GetUserRequest and GetUserResponse carry a session
''' guid and a registered user with status text. None of the classes check their values, so unset
''' members keep Nothing, False or 0.
''' </summary>
Public Class SearchParkingTicketRequest
    Private _registrationNumber As String
    Public Property registrationNumber() As String
        Get
            Return _registrationNumber
        End Get
        Set(ByVal value As String)
            _registrationNumber = value
        End Set
    End Property

    Private _basedOnExpiry As Boolean
    Public Property basedOnExpiry() As Boolean
        Get
            Return _basedOnExpiry
        End Get
        Set(ByVal value As Boolean)
            _basedOnExpiry = value
        End Set
    End Property

    Private _validTicketsOnly As Boolean
    Public Property validTicketsOnly() As Boolean
        Get
            Return _validTicketsOnly
        End Get
        Set(ByVal value As Boolean)
            _validTicketsOnly = value
        End Set
    End Property

    ''' <summary>
    ''' When unset, it stays 0; this class imposes no range.
    ''' </summary>
    Private _numDaysHistory As Integer
    Public Property numDaysHistory() As Integer
        Get
            Return _numDaysHistory
        End Get
        Set(ByVal value As Integer)
            _numDaysHistory = value
        End Set
    End Property

    Private _sessionGuid As String
    Public Property sessionGuid() As String
        Get
            Return _sessionGuid
        End Get
        Set(ByVal value As String)
            _sessionGuid = value
        End Set
    End Property

End Class

'This class is required to deserialize the JSON Response from GoParkitClient API for searchParkTicket
Public Class SearchParkingTicketResponse
    Private _maxAllowedSize As Integer
    Public Property maxAllowedSize() As Integer
        Get
            Return _maxAllowedSize
        End Get
        Set(ByVal value As Integer)
            _maxAllowedSize = value
        End Set
    End Property

    ''' <summary>
    ''' Both size fields are only stored. Nothing here caps or checks the length of items against
    ''' them.
    ''' </summary>
    Private _maxSizeReached As Boolean
    Public Property maxSizeReached() As Boolean
        Get
            Return _maxSizeReached
        End Get
        Set(ByVal value As Boolean)
            _maxSizeReached = value
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing when never set, so code that iterates it, as MapResponse does with For Each,
    ''' must check for Nothing first.
    ''' </summary>
    Private _items As List(Of Item)
    Public Property items() As List(Of Item)
        Get
            Return _items
        End Get
        Set(ByVal value As List(Of Item))
            _items = value
        End Set
    End Property

    Private _status As String
    Public Property status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            _status = value
        End Set
    End Property

End Class

''' <summary>
''' Carries only the session guid; no user identifier is sent alongside it.
''' </summary>
Public Class GetUserRequest
    Private _sessionGuid As String
    Public Property sessionGuid() As String
        Get
            Return _sessionGuid
        End Get
        Set(ByVal value As String)
            _sessionGuid = value
        End Set
    End Property

End Class

'This class is required to deserialize the JSON Response from GoParkitClient API for GetUser
Public Class GetUserResponse

    Private _registeredUser As RegisteredUser
    Public Property registeredUser() As RegisteredUser
        Get
            Return _registeredUser
        End Get
        Set(ByVal value As RegisteredUser)
            _registeredUser = value
        End Set
    End Property

    Private _status As String
    Public Property status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            _status = value
        End Set
    End Property

    ''' <summary>
    ''' Kept separately from status so the status can be compared while the message text is only
    ''' shown or logged.
    ''' </summary>
    Private _statusMessage As String
    Public Property statusMessage() As String
        Get
            Return _statusMessage
        End Get
        Set(ByVal value As String)
            _statusMessage = value
        End Set
    End Property
End Class
