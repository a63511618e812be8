''' <summary>
''' Plain property bags for the GoParkit login exchange. GetLoginRequest carries the email address
''' and password that CheckVehicleAsync copies from application state. GetLoginResponse holds a
''' session guid, a registered user and a status string. Neither class checks its values, so unset
''' properties stay Nothing.
''' </summary>
Public Class GetLoginRequest
    Private _emailAddress As String
    Public Property emailAddress() As String
        Get
            Return _emailAddress
        End Get
        Set(ByVal value As String)
            _emailAddress = value
        End Set
    End Property

    Private _password As String
    Public Property password() As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property

End Class

Public Class GetLoginResponse
    Private _sessionGuid As String

    ''' <summary>
    ''' Stored as given. Nothing here checks that it is a well-formed guid or non-empty.
    ''' </summary>
    Public Property sessionGuid() As String
        Get
            Return _sessionGuid
        End Get
        Set(ByVal value As String)
            _sessionGuid = value
        End Set
    End Property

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

    ''' <summary>
    ''' The status is kept as raw text; this class does not interpret it.
    ''' </summary>
    Public Property status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            _status = value
        End Set
    End Property
End Class
