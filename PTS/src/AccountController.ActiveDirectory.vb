' Removes a user and every record tied to them, and supports external and two-factor sign-in for
' the account controller. DeleteADUser first removes the user's dispensary, ward, view,
' password-history and audit rows through the shared db context, and saves them in one call. It
' then deletes the user itself through UserManager. ChallengeResult carries a provider, a redirect
' and an optional user id into an OWIN authentication challenge. VerifyCode shows the code-entry
' form only after the sign-in manager confirms an earlier verified sign-in step.
Imports System.Diagnostics.CodeAnalysis
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin.Security
Imports Newtonsoft.Json
Imports NHapi.Base.Model
Imports NHapi.Model.V27.Message
Imports NHapi.Model.V27.Segment
Imports System.Data.Entity
Imports System.Security.Claims
Imports System.Web
Imports System.Web.Mvc
Imports Elmah
Imports PTSModels
Partial Public Class AccountController
    Inherits Controller


#Region "AD"
    Public Function DeleteADUser(id As String) As Boolean
        Try
            Dim user = db.GetUserDetails(id, True)
            'first delete the dispensary assignments
            For i As Integer = user.UserDispensaries.Count - 1 To 0 Step -1
                Dim ud As UserDispensary = user.UserDispensaries(i)
                db.UserDispensaries.Remove(ud)
            Next

            For i As Integer = user.UserWards.Count - 1 To 0 Step -1
                Dim uw As UserWard = user.UserWards(i)
                db.UserWards.Remove(uw)
            Next

            For i As Integer = user.UserViews.Count - 1 To 0 Step -1
                Dim uv As UserView = user.UserViews(i)
                db.UserViews.Remove(uv)
            Next

            For i As Integer = user.PasswordHistory.Count - 1 To 0 Step -1
                Dim uw As PTSUserPassword = user.PasswordHistory(i)
                db.PTSUserPasswords.Remove(uw)
            Next

            'For the sake of simplicity, be slack and dont delete stuff in the
            'stay logged in stuff... its just a few cookies
            For i As Integer = db.UserAudits.Count(Function(l) l.PTSUserID = user.Id) - 1 To 0 Step -1
                Dim audit As UserAudit = db.UserAudits.Where(Function(l) l.PTSUserID = user.Id).ToList().ElementAtOrDefault(i)
                db.UserAudits.Remove(audit)
            Next

            ' Saving here commits the removal of the dependent rows before UserManager deletes the
            ' user record itself.
            db.SaveChanges()
            user = Nothing
            ' An exception from Delete is logged and gives False. A user who can no longer be
            ' found ends the loop with False.
            Do
                Dim u As PTSUser = UserManager.FindById(id)
                If IsNothing(u) Then Exit Do
                Try
                    ' The Delete result for the first user found decides the answer, so the loop
                    ' body runs at most once.
                    If UserManager.Delete(u).Succeeded Then Return True
                    Return False
                Catch ex As Exception
                    Throw
                End Try
            Loop
            Return False
        Catch ex As Exception
            Try
                ' A failure while logging is swallowed, so the method still returns False instead
                ' of throwing.
                ErrorSignal.FromCurrentContext().Raise(ex)
            Catch ex2 As Exception
            End Try
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returned from an action as a 401 result; executing it asks the OWIN authentication manager
    ''' to challenge with the named provider.
    ''' </summary>
    Friend Class ChallengeResult
        Inherits HttpUnauthorizedResult

        Public Sub New(provider As String, redirectUri As String)
            Me.New(provider, redirectUri, Nothing)
        End Sub
        Public Sub New(provider As String, redirect As String, user As String)
            LoginProvider = provider
            RedirectUri = redirect
            UserId = user
        End Sub

        Public Property LoginProvider As String
        Public Property RedirectUri As String
        Public Property UserId As String
        Public Overrides Sub ExecuteResult(context As ControllerContext)
            Try
                Dim properties = New AuthenticationProperties() With {
                    .RedirectUri = RedirectUri
                }
                ' The user id is stored under XsrfKey in the authentication properties, so it
                ' travels with the challenge and can be checked when the provider returns.
                If UserId IsNot Nothing Then
                    properties.Dictionary(XsrfKey) = UserId
                End If
                ' Any exception from building or issuing the challenge is swallowed, so the result
                ' then adds nothing beyond the plain 401.
                context.HttpContext.GetOwinContext().Authentication.Challenge(properties, LoginProvider)
            Catch ex As Exception

            End Try
        End Sub

    End Class

    '
    ' GET: /Account/VerifyCode
    <AllowAnonymous>
    Async Function VerifyCode(provider As String, returnUrl As String, rememberMe As Boolean) As Task(Of ActionResult)
        ' Require that the user has already logged in via username/password or external login
        If Not Await SignInManager.HasBeenVerifiedAsync() Then
            ' A caller that has not passed the earlier sign-in step gets the Error view instead of
            ' the code form.
            Return View("Error")
        End If
        ' The running assembly's version is handed to the view for display.
        ViewBag.PTSVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
        Return View(New VerifyCodeViewModel() With {
            .Provider = provider,
            .ReturnUrl = returnUrl,
            .RememberMe = rememberMe
        })
    End Function


End Class
