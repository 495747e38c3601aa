' Completes an external sign-in for a visitor without a local account. The posted email becomes
' both user name and email of a new PTSUser, the external login is linked to it, and the user is
' signed in with a non-persistent cookie. A notice filled with the user's name and directory
' account name is passed to the next request through TempData before redirecting; any failure
' redisplays the form.
Imports System.DirectoryServices.AccountManagement
Imports System.Net.Mail
Imports System.Web
Imports System.Web.Helpers
Imports System.Web.Mvc
Imports System.Web.Security.AntiXss
Imports System.Web.UI.WebControls
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin.Security
Imports PTSModels
Imports PTSPasswordHistory
Imports System.Security.Principal
Imports System.Timers
Partial Public Class AccountController
    Inherits Controller

#Region "Views"
    '
    ' POST: /Account/ExternalLoginConfirmation
    <HttpPost>
    <AllowAnonymous>
    <ValidateAntiForgeryToken>
    Public Async Function ExternalLoginConfirmation(model As ExternalLoginConfirmationViewModel, returnUrl As String) As Task(Of ActionResult)
        ' Visitors who are already signed in go home and no account is created.
        If User.Identity.IsAuthenticated Then
            Return RedirectToAction("Index", "Home")
        End If

        If ModelState.IsValid Then
            ' Get the information about the user from the external login provider
            Dim info = Await AuthenticationManager.GetExternalLoginInfoAsync()
            ' Nothing is returned when there is no pending external sign-in to confirm.
            If info Is Nothing Then
                Return View("ExternalLoginFailure")
            End If
            Dim newUser = New PTSUser() With {
                .UserName = model.Email,
                .Email = model.Email
            }
            Dim result = Await UserManager.CreateAsync(newUser)
            If result.Succeeded Then
                result = Await UserManager.AddLoginAsync(newUser.Id, info.Login)
                If result.Succeeded Then
                    Await SignInManager.SignInAsync(newUser, isPersistent:=False, rememberBrowser:=False)
                    Dim authString = My.Resources.DisplayResources.AutomaticLogon
                    ' FirstOrDefault gives Nothing when no login matches, and String.Replace with
                    ' Nothing then just deletes "{0}".
                    Dim userName As String = (From u In db.Users From l In u.Logins Where l.ProviderKey = info.Login.ProviderKey Select u.Name).FirstOrDefault
                    authString = authString.Replace("{0}", userName)
                    ' ProviderKey is a SID, looked up in the directory for its account name;
                    ' this throws if the SID maps to no account.
                    authString = authString.Replace("{1}", UserPrincipal.FindByIdentity(New PrincipalContext(ContextType.Domain), info.Login.ProviderKey).SamAccountName)
                    ' A DOMAIN\name account becomes DOMAIN&#92;name, so the notice holds no
                    ' literal backslash.
                    authString = authString.Replace("\", "&#92;")
                    TempData("WindowsLogon") = authString
                    Return RedirectToLocal(returnUrl)
                End If
            End If
            ' result holds whichever call failed, creation or linking.
            AddErrors(result)
        End If

        ' Restored so the redisplayed form keeps its redirect target.
        ViewData("ReturnUrl") = returnUrl
        Return View(model)
    End Function

#End Region ' Views

End Class
