' Stand-in for OWIN-MixedAuth: signs the Windows user that the host passes in as an external "Windows" login, beside cookie login.
Imports System.Runtime.CompilerServices
Imports System.Security.Claims
Imports System.Security.Principal
Imports System.Web
Imports Microsoft.Owin
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.DataHandler
Imports Microsoft.Owin.Security.DataProtection
Imports Microsoft.Owin.Security.Infrastructure
Imports Owin

Namespace MohammadYounes.Owin.Security.MixedAuth
    Public Module MixedAuthExtensions
        Friend Const ItemKey As String = "MixedAuth.WindowsUser"

        ''' <summary>Keeps the Windows identity the server authenticated (name and SID) before cookie login replaces the request's user.</summary>
        <Extension>
        Public Sub RegisterMixedAuth(app As HttpApplication)
            AddHandler app.PostAuthenticateRequest, Sub()
                                                        Dim wi = TryCast(app.Context.User?.Identity, WindowsIdentity)
                                                        If wi IsNot Nothing AndAlso wi.IsAuthenticated Then app.Context.Items(ItemKey) = {wi.Name, wi.User?.Value}
                                                    End Sub
        End Sub

        ''' <summary>Adds the "Windows" external login; register it after the external sign-in cookie.</summary>
        <Extension>
        Public Function UseMixedAuth(app As IAppBuilder, Optional options As MixedAuthenticationOptions = Nothing) As IAppBuilder
            Return app.Use(GetType(MixedAuthenticationMiddleware), app, If(options, New MixedAuthenticationOptions()))
        End Function
    End Module

    Public Class MixedAuthenticationOptions
        Inherits AuthenticationOptions
        Public Sub New()
            MyBase.New("Windows")
            Description.Caption = "Windows"
            AuthenticationMode = AuthenticationMode.Passive
        End Sub
        ''' <summary>Where a challenge sends the browser; the front server authenticates this path with Windows authentication.</summary>
        Public Property CallbackPath As New PathString("/signin-windows")
        Public Property SignInAsAuthenticationType As String
        Public Property StateDataFormat As ISecureDataFormat(Of AuthenticationProperties)
    End Class

    Public Class MixedAuthenticationMiddleware
        Inherits AuthenticationMiddleware(Of MixedAuthenticationOptions)
        Public Sub New([next] As OwinMiddleware, app As IAppBuilder, options As MixedAuthenticationOptions)
            MyBase.New([next], options)
            If String.IsNullOrEmpty(options.SignInAsAuthenticationType) Then options.SignInAsAuthenticationType = app.GetDefaultSignInAsAuthenticationType()
            If options.StateDataFormat Is Nothing Then options.StateDataFormat = New PropertiesDataFormat(app.CreateDataProtector(GetType(MixedAuthenticationMiddleware).FullName, options.AuthenticationType))
        End Sub
        Protected Overrides Function CreateHandler() As AuthenticationHandler(Of MixedAuthenticationOptions)
            Return New MixedAuthenticationHandler()
        End Function
    End Class

    Friend Class MixedAuthenticationHandler
        Inherits AuthenticationHandler(Of MixedAuthenticationOptions)

        Protected Overrides Function AuthenticateCoreAsync() As Task(Of AuthenticationTicket)
            Return Task.FromResult(Of AuthenticationTicket)(Nothing)
        End Function

        ''' <summary>A 401 with a "Windows" challenge goes to the callback path, carrying the challenge's properties.</summary>
        Protected Overrides Function ApplyResponseChallengeAsync() As Task
            If Response.StatusCode = 401 AndAlso Request.Path <> Options.CallbackPath Then
                Dim challenge = Helper.LookupChallenge(Options.AuthenticationType, Options.AuthenticationMode)
                If challenge IsNot Nothing Then Response.Redirect(Request.PathBase.Add(Options.CallbackPath).ToString() & "?state=" & Uri.EscapeDataString(Options.StateDataFormat.Protect(challenge.Properties)))
            End If
            Return Task.FromResult(0)
        End Function

        ''' <summary>At the callback path: signs in the Windows user as an external identity and returns to RedirectUri, or answers 401 when the host passed no Windows user.</summary>
        Public Overrides Function InvokeAsync() As Task(Of Boolean)
            If Request.Path <> Options.CallbackPath Then Return Task.FromResult(False)
            Dim props = Options.StateDataFormat.Unprotect(Request.Query("state"))
            Dim sid As String = Nothing, name As String = WindowsUser(sid)
            If props Is Nothing Then
                Response.StatusCode = 400
            ElseIf name Is Nothing Then
                Response.StatusCode = 401
                ' Keeps cookie login from turning this 401 into a redirect to its login page.
                Context.Authentication.Challenge(Options.AuthenticationType)
            Else
                Dim identity As New ClaimsIdentity(Options.SignInAsAuthenticationType, ClaimTypes.Name, ClaimTypes.Role)
                identity.AddClaim(New Claim(ClaimTypes.NameIdentifier, If(String.IsNullOrEmpty(sid), name, sid), ClaimValueTypes.String, Options.AuthenticationType))
                identity.AddClaim(New Claim(ClaimTypes.Name, name, ClaimValueTypes.String, Options.AuthenticationType))
                Context.Authentication.SignIn(props, identity)
                Response.Redirect(If(props.RedirectUri, Request.PathBase.ToString() & "/"))
            End If
            Return Task.FromResult(True)
        End Function

        ''' <summary>The Windows user: kept by RegisterMixedAuth, else the request's WindowsIdentity, LOGON_USER or REMOTE_USER, else the X-Remote-User (and X-Remote-User-Sid) header of the front server.</summary>
        Private Function WindowsUser(ByRef sid As String) As String
            Dim o As Object = Nothing, http As HttpContextBase = If(Context.Environment.TryGetValue("System.Web.HttpContextBase", o), TryCast(o, HttpContextBase), Nothing)
            Dim kept = TryCast(http?.Items(ItemKey), String())
            If kept IsNot Nothing Then sid = kept(1) : Return kept(0)
            Dim wi = TryCast(Request.User?.Identity, WindowsIdentity)
            If wi IsNot Nothing AndAlso wi.IsAuthenticated Then sid = wi.User?.Value : Return wi.Name
            Dim name As String = http?.Request.ServerVariables("LOGON_USER")
            If String.IsNullOrEmpty(name) Then name = http?.Request.ServerVariables("REMOTE_USER")
            If String.IsNullOrEmpty(name) Then name = Request.Headers("X-Remote-User") : sid = Request.Headers("X-Remote-User-Sid")
            Return If(String.IsNullOrEmpty(name), Nothing, name)
        End Function
    End Class
End Namespace
