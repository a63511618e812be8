Imports System.Configuration

Public Class Global_asax
    Inherits HttpApplication

    Sub Application_Start(sender As Object, e As EventArgs)
        ' Runs once as the application starts, so the HttpClients and settings put into
        ' application state here are shared by all later requests; a missing setting makes
        ' AppSettingsReader throw and the start fail.
        ReadConfig(Application)
    End Sub

    ''' <summary>Every client's start: its settings and HttpClient go into application state.</summary>
    Public Shared Sub ReadConfig(application As HttpApplicationState)
        GoParkitClient.ReadConfig(application, New AppSettingsReader())
        PayZoneClient.ReadConfig(application, New AppSettingsReader())
        ParkByTextClient.ReadConfig(application, New AppSettingsReader())
        ParkMagicClient.ReadConfig(application, New AppSettingsReader())
    End Sub
End Class
