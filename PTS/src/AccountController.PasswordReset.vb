' Implements the e-mail confirmation and password-reset steps of account management through the
' ASP.NET Identity UserManager. ForgotPassword finds the user, checks that a "PASSWORD" claim
' allows self-service reset, and e-mails a link carrying a reset token. ResetPassword consumes
' that token from the link's form post. When the "PWDREUSE" app setting is "False", it first
' rejects passwords already used. After a successful reset, the new hash is appended to the user's
' password history, so later reuse checks can see it.
Imports System.Data.Entity.Core.Mapping
Imports System.Data.Entity.Infrastructure
Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Web.Mvc
Imports Elmah
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin.Security
Imports PTSModels
Imports PTS.My

Partial Public Class AccountController
    Inherits Controller

    '
    ' GET: /Account/ConfirmEmail
    <AllowAnonymous>
    Public Async Function ConfirmEmail(userId As String, code As String) As Task(Of ActionResult)
        ' A missing query value means the link was not produced by ForgotPassword or the
        ' confirmation mail, so the error view is shown without calling the manager.
        If userId Is Nothing OrElse code Is Nothing Then
            Return View("Error")
        End If
        Dim result = Await UserManager.ConfirmEmailAsync(userId, code)
        Return View(If(result.Succeeded, "ConfirmEmail", "Error"))
    End Function

    '
    ' POST: /Account/ForgotPassword
    <HttpPost>
    <AllowAnonymous>
    <ValidateAntiForgeryToken>
    Public Async Function ForgotPassword(model As ForgotViewModel) As Task(Of ActionResult)
        ' The version string is read for the view to display; it is set before validation so every
        ' returned view has it.
        ViewBag.PTSVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString()

        If ModelState.IsValid Then

            Dim user As PTSUser
            ' The entered value may be a user name or an e-mail address, so name lookup is tried
            ' first and e-mail lookup is the fallback.
            user = Await UserManager.FindByNameAsync(model.UserName)
            If user Is Nothing Then
                user = Await UserManager.FindByEmailAsync(model.UserName)
            End If
            If user Is Nothing Then
                ViewBag.LogonError = model.UserName & " " & Resources.DisplayResources.CannotBeFound
                ' Failures render the confirmation view directly with ViewBag.LogonError, while
                ' success redirects to it with no error.
                Return View("ForgotPasswordConfirmation")
            End If

            Dim claims = user.Claims
            ' A user with no "PASSWORD" claim gets Nothing here, which does not equal "True", so
            ' they fall to the no-permission branch.
            Dim changePassword = (From p As IdentityUserClaim In claims
                                  Where p.ClaimType = "PASSWORD"
                                  Select p.ClaimValue).FirstOrDefault

            If changePassword = "True" Then
                ' In VB a Nothing string equals "", so a user with no stored e-mail takes the
                ' NoEMail branch too.
                If user.Email <> "" Then
                    Dim code = Await UserManager.GeneratePasswordResetTokenAsync(user.Id)
                    Dim callbackUrl = Url.Action("ResetPassword", "Account", New With {.userId = user.Id, .code = code}, Request.Url.Scheme)
                    Dim mailText As String = Resources.DisplayResources.PasswordClickHere
                    ' String.Replace is case-sensitive and replaces every "here" in the resource
                    ' text; a translation without that exact word produces mail with no link.
                    mailText = mailText.Replace("here", "<a href=""" & callbackUrl & """>here</a>")
                    Await UserManager.SendEmailAsync(user.Id, Resources.DisplayResources.ResetPassword, mailText)

                    Return RedirectToAction("ForgotPasswordConfirmation", "Account")
                Else
                    ViewBag.LogonError = model.UserName & " " & Resources.DisplayResources.NoEMail
                    Return View("ForgotPasswordConfirmation")
                End If
            Else
                ViewBag.LogonError = model.UserName & " " & Resources.DisplayResources.NoPermissionToChangePassword
                Return View("ForgotPasswordConfirmation")
            End If
        End If

        ' If we got this far, something failed, redisplay the form
        Return View(model)
    End Function

    '
    ' POST: /Account/ResetPassword
    <HttpPost>
    <AllowAnonymous>
    <ValidateAntiForgeryToken>
    Public Async Function ResetPassword(model As ResetPasswordViewModel) As Task(Of ActionResult)
        ViewBag.PTSVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString()

        If Not ModelState.IsValid Then
            Return View(model)
        End If

        Dim user As PTSUser

        user = Await UserManager.FindByNameAsync(model.UserName)
        If user Is Nothing Then
            user = Await UserManager.FindByEmailAsync(model.UserName)
        End If
        If user Is Nothing Then
            ViewBag.LogonError = model.UserName & " " & Resources.DisplayResources.CannotBeFound
            Return View("ResetPasswordConfirmation")
        End If

        ' Reuse is only checked when the setting is exactly "False"; any other value skips
        ' straight to the reset.
        If db.GetAppSetting("PWDREUSE") = "False" Then
            ' Without history, only the current hash is compared, so resetting to the same
            ' password is refused.
            If IsNothing(user.PasswordHistory) Then
                Dim hasher As IPasswordHasher = UserManager.PasswordHasher
                Dim result1 As PasswordVerificationResult
                result1 = hasher.VerifyHashedPassword(user.PasswordHash, model.Password)
                If result1 = PasswordVerificationResult.Success Then
                    ViewBag.LogonError = Resources.DisplayResources.CannotReusePassword
                    Return View("ResetPasswordConfirmation")
                End If

            Else
                ' Each stored history hash is verified against the new password; the first match
                ' stops the reset.
                For Each PW As PTSUserPassword In user.PasswordHistory
                    Dim hasher As IPasswordHasher = UserManager.PasswordHasher
                    Dim result1 As PasswordVerificationResult
                    result1 = hasher.VerifyHashedPassword(PW.HashedPassword, model.Password)
                    If result1 = PasswordVerificationResult.Success Then
                        ViewBag.LogonError = Resources.DisplayResources.CannotReusePassword
                        Return View("ResetPasswordConfirmation")
                    End If
                Next

            End If

        End If


        Dim result = Await UserManager.ResetPasswordAsync(user.Id, model.Code, model.Password)
        If result.Succeeded Then
            ' Save Password History
            Using db As New ApplicationDbContext
                ' The user is reloaded in a fresh context after the reset, so PasswordHash and
                ' PasswordDate here are the new values recorded into history.
                user = db.GetUserDetails(user.Id, False)
                user.PasswordHistory.Add(New PTSUserPassword With {.HashedPassword = user.PasswordHash, .PasswordDate = user.PasswordDate, .PTSUserID = user.Id})
                db.SaveChanges()
            End Using

            Return RedirectToAction("ResetPasswordConfirmation", "Account")
        End If
        ' Identity errors go into ModelState and the form is redisplayed without the posted model.
        AddErrors(result)
        Return View()
    End Function
End Class
