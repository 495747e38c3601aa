Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Security

<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=True)>
Public Class CheckSessionOutAttribute
    Inherits ActionFilterAttribute

    Public Overrides Sub OnActionExecuting(ByVal filterContext As System.Web.Mvc.ActionExecutingContext)

        Dim httpContext As HttpContextBase = filterContext.HttpContext

        ' Session is Nothing when session state is off, and then nothing is checked.
        If (Not httpContext.Session Is Nothing) AndAlso httpContext.Session.IsNewSession Then
            ' If it says it is a new session, but an existing cookie exists, then it must
            ' be a new session (user changed session).

            Dim sessionCookie As String = httpContext.Request.Headers("Cookie")

            ' A new session arriving with a session cookie means the browser sent an id the server
            ' no longer holds, for example after a timeout.
            If (Not sessionCookie Is Nothing) AndAlso (sessionCookie.IndexOf("ASP.NET_SessionId") >= 0) Then
                'User is using an expired session cookie (e.g. Timed Out), nothing to do but redirect,
                'otherwise it gets caught in a loop - User and Manager Details functions return SystemError
                'as neither can see a username
                FormsAuthentication.SignOut()

                If Not String.IsNullOrEmpty(httpContext.Request.RawUrl) Then

                    ' For example, a RawUrl of "/Home/Index?x=1" gives
                    ' "~/Account/Login?ReturnUrl=%2fHome%2fIndex%3fx%3d1".
                    Dim redirectURL As String = String.Format("~/Account/Login?ReturnUrl={0}", HttpUtility.UrlEncode(httpContext.Request.RawUrl))
                    ' Setting Result stops the action from running.
                    filterContext.Result = New RedirectResult(redirectURL)
                End If
            End If
        End If

        MyBase.OnActionExecuting(filterContext)

    End Sub

End Class
