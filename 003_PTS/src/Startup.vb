Imports Microsoft.AspNet.SignalR
Imports Microsoft.Owin
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.Cookies
Imports Microsoft.AspNet.Identity
Imports Owin

Partial Public Class Startup

    Public Sub Configuration(app As IAppBuilder)
        ' Auth middleware must run first so SignalR hubs see the signed-in user.
        ConfigureAuth(app)
        app.MapSignalR()
    End Sub

End Class
