Imports System.Data.Entity
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin.Security
Imports PTSModels

''' <summary>
''' Sign-in by user name or barcode and password, sign-out, the pages the account actions send
''' the browser to, and the Identity managers and helpers they share.
''' </summary>
Partial Public Class AccountController
    Inherits Controller

    ' Used for XSRF protection when adding external logins
    Private Const XsrfKey As String = "XsrfId"

    ''' <summary>
    ''' Both fields stay Nothing unless a private setter fills them; while Nothing, the properties
    ''' below fetch the per-request instance from the OWIN context instead.
    ''' </summary>
    Private _userManager As ApplicationUserManager
    Private _signInManager As ApplicationSignInManager

    ''' <summary>
    ''' Each controller instance opens its own database context, shared by every partial file of
    ''' this class and released in Dispose.
    ''' </summary>
    Public Sub New()
        db = New ApplicationDbContext
    End Sub

    Public Property UserManager As ApplicationUserManager
        Get
            ' The two-argument If returns the stored manager when set, otherwise the one
            ' registered for this request in the OWIN context.
            Return If(_userManager, HttpContext.GetOwinContext().GetUserManager(Of ApplicationUserManager)())
        End Get
        Private Set(value As ApplicationUserManager)
            _userManager = value
        End Set
    End Property

    Public Property SignInManager As ApplicationSignInManager
        Get
            ' Same fallback as UserManager, but read with Get rather than GetUserManager.
            Return If(_signInManager, HttpContext.GetOwinContext().Get(Of ApplicationSignInManager)())
        End Get
        Private Set(value As ApplicationSignInManager)
            _signInManager = value
        End Set
    End Property

    Private ReadOnly Property AuthenticationManager As IAuthenticationManager
        Get
            ' Read from the current request each time, so nothing is cached between calls.
            Return HttpContext.GetOwinContext().Authentication
        End Get
    End Property

    ' GET: /Account/Login
    ' In mode "W" users sign in with their Windows logon only.
    <AllowAnonymous>
    Public Function Login(returnUrl As String) As ActionResult
        ' Only the exact value "W" skips the form, handing off to the Windows challenge; the
        ' anonymous type names its member returnUrl, so the query value keeps that name.
        If db.GetAppSetting("SECMODE") = "W" Then Return RedirectToAction("WindowsLogin", New With {returnUrl})
        ViewBag.ReturnUrl = returnUrl
        ' Registration is offered only when ALLOWREG is exactly "True"; any other text or a
        ' missing value hides it.
        ViewBag.AllowRegistration = db.GetAppSetting("ALLOWREG") = "True"
        Return View()
    End Function

    ' POST: /Account/Login
    ' The user name field also takes the user's barcode, which is the user name.
    <HttpPost>
    <AllowAnonymous>
    <ValidateAntiForgeryToken>
    Public Async Function Login(model As LoginViewModel, returnUrl As String) As Task(Of ActionResult)
        If Not ModelState.IsValid Then Return View(model)
        ' Looked up before signing in so the audit row can carry the account id; an unknown name
        ' gives Nothing, which Audit stores as an empty string.
        Dim user = Await UserManager.FindByNameAsync(model.UserName)
        ' With shouldLockout True each wrong password counts toward lockout, which is how
        ' LockedOut can come back below.
        Dim result = Await SignInManager.PasswordSignInAsync(model.UserName, model.Password, model.RememberMe, shouldLockout:=True)
        ' Every attempt is audited; only Success records FormsLogin, while LockedOut and
        ' RequiresVerification are recorded as FailedFormsLogin.
        Audit(user?.Id, model.UserName, If(result = SignInStatus.Success, UserAudit.UserAuditEventType.FormsLogin, UserAudit.UserAuditEventType.FailedFormsLogin))
        Select Case result
            Case SignInStatus.Success
                Return RedirectToLocal(returnUrl)
            Case SignInStatus.LockedOut
                Return View("Lockout")
            Case SignInStatus.RequiresVerification
                ' RememberMe travels on so SendCode and then VerifyCode can apply the user's
                ' choice once the second factor passes.
                Return RedirectToAction("SendCode", New With {returnUrl, model.RememberMe})
            Case Else
                ModelState.AddModelError("", "Invalid login attempt.")
                Return View(model)
        End Select
    End Function

    ' GET: /Account/WindowsLogin
    ' Challenges the Windows (MixedAuth) sign-in; the answer comes back to ExternalLoginCallback.
    <AllowAnonymous>
    Public Function WindowsLogin(returnUrl As String) As ActionResult
        ' The redirect URI carries returnUrl so the callback can send the user on after Windows
        ' sign-in.
        Return New ChallengeResult("Windows", Url.Action("ExternalLoginCallback", "Account", New With {returnUrl}))
    End Function

    ' POST: /Account/LogOff
    <HttpPost>
    <ValidateAntiForgeryToken>
    Public Function LogOff() As ActionResult
        ' The audit runs before SignOut, while User still holds the signed-in identity and its id.
        Audit(User.Identity.GetUserId(), User.Identity.GetUserName(), UserAudit.UserAuditEventType.Logout)
        AuthenticationManager.SignOut(DefaultAuthenticationTypes.ApplicationCookie)
        Return RedirectToAction("Index", "Home")
    End Function

    <AllowAnonymous>
    Public Function Register() As ActionResult
        ' The setting's raw value is passed on as allowreg for the failure page to test.
        If db.GetAppSetting("ALLOWREG") <> "True" Then Return RedirectToAction("ExternalLoginFailure", New With {.allowreg = db.GetAppSetting("ALLOWREG")})
        ' Only dispensaries marked ShowOnLogin that have at least one ward are listed, with their
        ' wards loaded in the same query.
        ViewBag.Dispensaries = db.Dispensaries.Where(Function(d) d.ShowOnLogin And d.Wards.Count > 0).Include(Function(a) a.Wards.Select(Function(w) w.Ward)).ToList
        Return View()
    End Function

    <AllowAnonymous>
    Public Function ForgotPassword() As ActionResult
        Return View()
    End Function

    <AllowAnonymous>
    Public Function ResetPassword(code As String) As ActionResult
        ' Without a code in the link there is nothing to reset with, so the Error page is shown.
        Return If(code Is Nothing, View("Error"), View())
    End Function

    ' POST: /Account/VerifyCode
    <HttpPost>
    <AllowAnonymous>
    <ValidateAntiForgeryToken>
    Public Async Function VerifyCode(model As VerifyCodeViewModel) As Task(Of ActionResult)
        If Not ModelState.IsValid Then Return View(model)
        ' RememberBrowser lets a successful code skip the second factor on later sign-ins from
        ' this browser.
        Select Case Await SignInManager.TwoFactorSignInAsync(model.Provider, model.Code, model.RememberMe, model.RememberBrowser)
            Case SignInStatus.Success
                Return RedirectToLocal(model.ReturnUrl)
            Case SignInStatus.LockedOut
                Return View("Lockout")
            Case Else
                ModelState.AddModelError("", "Invalid code.")
                Return View(model)
        End Select
    End Function

    ' GET: /Account/SendCode
    ' Offers the two-factor providers valid for the user who has passed the password step.
    <AllowAnonymous>
    Public Async Function SendCode(returnUrl As String, rememberMe As Boolean) As Task(Of ActionResult)
        Dim userId = Await SignInManager.GetVerifiedUserIdAsync()
        ' Nothing means no user has passed the password step in this browser, so there is no one
        ' to send a code to.
        If userId Is Nothing Then Return View("Error")
        Dim providers = Await UserManager.GetValidTwoFactorProvidersAsync(userId)
        Return View(New SendCodeViewModel With {.Providers = providers.Select(Function(p) New SelectListItem With {.Text = p, .Value = p}).ToList(), .ReturnUrl = returnUrl, .RememberMe = rememberMe})
    End Function

    ' POST: /Account/SendCode
    ' Sends the code through the chosen provider, then asks for it.
    <HttpPost>
    <AllowAnonymous>
    <ValidateAntiForgeryToken>
    Public Async Function SendCode(model As SendCodeViewModel) As Task(Of ActionResult)
        ' A False result, such as a provider that cannot send, shows the Error page instead of
        ' asking for a code.
        If Not Await SignInManager.SendTwoFactorCodeAsync(model.SelectedProvider) Then Return View("Error")
        Return RedirectToAction("VerifyCode", New With {.provider = model.SelectedProvider, model.ReturnUrl, model.RememberMe})
    End Function

    <AllowAnonymous>
    Public Function Lockout() As ActionResult
        Return View()
    End Function

    <AllowAnonymous>
    Public Function ExternalLoginFailure(allowreg As String) As ActionResult
        ' The comparison is case-sensitive; a missing allowreg is Nothing and gives False.
        ViewBag.AllowRegistration = allowreg = "True"
        Return View()
    End Function

    <AllowAnonymous>
    Public Function RegisterConfirmation() As ActionResult
        Return View()
    End Function

    <AllowAnonymous>
    Public Function ForgotPasswordConfirmation() As ActionResult
        Return View()
    End Function

    <AllowAnonymous>
    Public Function ResetPasswordConfirmation() As ActionResult
        Return View()
    End Function

    ''' <summary>
    ''' An audit row for the sign-in; a failure to write it never stops the sign-in.
    ''' </summary>
    Private Sub Audit(userId As String, userName As String, auditEvent As UserAudit.UserAuditEventType)
        Try
            ' If(userId, "") keeps the row valid for unknown user names, as in a failed form
            ' login.
            db.UserAudits.Add(New UserAudit With {.PTSUserID = If(userId, ""), .UserName = userName, .IpAddress = PTSShared.GetIPAddress(), .AuditEvent = auditEvent})
            db.SaveChanges()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub AddErrors(result As IdentityResult)
        For Each e In result.Errors
            ModelState.AddModelError("", e)
        Next
    End Sub

    Private Function RedirectToLocal(returnUrl As String) As ActionResult
        ' Only local paths are followed; for example "/Home/About" redirects there, while an
        ' absolute URL to another host, Nothing or empty falls through to Home.
        If Url.IsLocalUrl(returnUrl) Then Return Redirect(returnUrl)
        Return RedirectToAction("Index", "Home")
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Only the context this controller created is disposed here; the managers obtained from
        ' the OWIN context are not.
        If disposing Then db.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
