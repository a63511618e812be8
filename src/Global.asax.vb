Imports System.Configuration

Public Class Global_asax
    Inherits HttpApplication

    Sub Application_Start(sender As Object, e As EventArgs)
        GoParkitClient.ReadConfig(Application, New AppSettingsReader())
        PayZoneClient.ReadConfig(Application, New AppSettingsReader())
        ParkByTextClient.ReadConfig(Application, New AppSettingsReader())
        ParkMagicClient.ReadConfig(Application, New AppSettingsReader())
    End Sub
End Class
