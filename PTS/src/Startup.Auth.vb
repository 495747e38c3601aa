Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin
Imports Microsoft.Owin.Security.Cookies
Imports MohammadYounes.Owin.Security.MixedAuth
Imports Owin
Imports PTSModels

Partial Public Class Startup

    ''' <summary>
    ''' One context, user manager and sign-in manager per request; forms sign-in by cookie, and
    ''' Windows sign-in through MixedAuth as an external login.
    ''' </summary>
    Public Sub ConfigureAuth(app As IAppBuilder)
        app.CreatePerOwinContext(AddressOf ApplicationDbContext.Create)
        app.CreatePerOwinContext(Of ApplicationUserManager)(AddressOf ApplicationUserManager.Create)
        app.CreatePerOwinContext(Of ApplicationSignInManager)(AddressOf ApplicationSignInManager.Create)
        app.UseCookieAuthentication(New CookieAuthenticationOptions With {
            .AuthenticationType = DefaultAuthenticationTypes.ApplicationCookie,
            .LoginPath = New PathString("/Account/Login"),
            .Provider = New CookieAuthenticationProvider With {
                .OnValidateIdentity = SecurityStampValidator.OnValidateIdentity(Of ApplicationUserManager, PTSUser)(
                    validateInterval:=TimeSpan.FromMinutes(30),
                    regenerateIdentity:=Function(manager, user) user.GenerateUserIdentityAsync(manager))}})
        app.UseExternalSignInCookie(DefaultAuthenticationTypes.ExternalCookie)
        ' The user between password and two-factor code, and a browser remembered after its code.
        app.UseTwoFactorSignInCookie(DefaultAuthenticationTypes.TwoFactorCookie, TimeSpan.FromMinutes(5))
        app.UseTwoFactorRememberBrowserCookie(DefaultAuthenticationTypes.TwoFactorRememberBrowserCookie)
        app.UseMixedAuth()
    End Sub

End Class
