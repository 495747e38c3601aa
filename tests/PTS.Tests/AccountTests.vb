Imports System.Security.Claims
Imports System.Security.Principal
Imports System.Web
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports Microsoft.Owin.Security

<Collection("Database")>
Public Class AccountTests

    ''' <summary>
    ''' Each call replaces HttpContext.Current with a fresh context for the given user, default the
    ''' administrator. A controller or grant taken from an earlier call no longer matches the
    ''' current context once this runs again, so read anything needed from the current context
    ''' before calling it again.
    ''' </summary>
    Private Shared Function Account(Optional userId As String = DatabaseFixture.AdminId) As AccountController
        Dim user = DatabaseFixture.SignIn(userId)
        ' A request from an address, which the sign-in audit rows need.
        HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("/", DatabaseFixture.Root, "", "", New IO.StringWriter())) With {.User = user}
        Return DatabaseFixture.Prepare(New AccountController())
    End Function

    Private Shared Function NewUser(name As String, Optional password As String = "Start#2026") As PTSUser
        ' The user is created through the same UserManager a controller uses, so the account is
        ' stored just as a real registration would store it.
        Dim manager = Account().UserManager
        Dim user As New PTSUser With {.UserName = name, .Name = name, .Email = name & "@ward.example", .JobRoleID = 3, .PasswordDate = Date.Now}
        ' Assert.True stops the calling test here when Create reports any error, so later steps
        ' never run against a user that was not stored.
        Assert.True(manager.Create(user, password).Succeeded)
        Return user
    End Function

    ''' <summary>
    ''' The account controller on the next request of a browser whose sign-in cookies hold what was granted.
    ''' </summary>
    Private Shared Function Browser(cookie As AuthenticationResponseGrant) As AccountController
        ' Account must run first because it replaces HttpContext.Current; the hook below is then
        ' set on the OWIN environment of that new context, which the returned controller uses.
        Dim controller = Account()
        ' The security.Authenticate environment entry is the OWIN authentication hook. When the
        ' controller asks to authenticate a list of types, the callback hands back the granted
        ' identity and its properties only if the identity's authentication type is among those
        ' asked for. Otherwise it reports nothing, as for a browser without that cookie.
        HttpContext.Current.GetOwinContext().Set(Of Func(Of String(), Action(Of IIdentity, IDictionary(Of String, String), IDictionary(Of String, Object), Object), Object, Task))("security.Authenticate",
            Function(types, callback, state)
                If types.Contains(cookie.Identity.AuthenticationType) Then callback(cookie.Identity, cookie.Properties.Dictionary, New Dictionary(Of String, Object), state)
                ' The hook finishes at once with a completed task, so awaiting callers never wait
                ' on it.
                Return Task.FromResult(0)
            End Function)
        Return controller
    End Function

    ''' <summary>What the last request signed in.</summary>
    Private Shared Function Granted() As AuthenticationResponseGrant
        ' This reads the grant from whatever context is current, so call it right after the
        ' sign-in action, before the next Account or Browser call replaces the context.
        Return HttpContext.Current.GetOwinContext().Authentication.AuthenticationResponseGrant
    End Function

    ''' <summary>The Active Directory stand-in's directory: two Windows accounts.</summary>
    Private Shared Sub UseDirectory()
        Dim file = IO.Path.GetTempFileName()
        ' There are two tab-separated lines. The first has only an account name and SID, so
        ' UserPrincipal.DisplayName is Nothing and Name falls back to the account name. The second
        ' also has a display name. Neither line lists any groups.
        IO.File.WriteAllText(file, "winner" & vbTab & "S-1-5-21-5-5-5-1001" & vbLf & "newstarter" & vbTab & "S-1-5-21-5-5-5-1002" & vbTab & "New Starter" & vbLf)
        ' The environment variable is process-wide and stays set after the test, so every later
        ' directory look-up in this process reads this file.
        Environment.SetEnvironmentVariable("AD_DIRECTORY_FILE", file)
    End Sub

    <Fact>
    Public Sub LoginWithTheRightPasswordSignsInAndGoesToTheReturnAddress()
        ' A right password gives a RedirectResult to the return address given, not a route
        ' redirect.
        Dim result = Assert.IsType(Of RedirectResult)(Account().Login(New LoginViewModel With {.UserName = "admin", .Password = "Admin#2026"}, "/Home").Result)
        Assert.Equal("/Home", result.Url)
    End Sub

    <Fact>
    Public Sub LoginWithAWrongPasswordIsRefusedWithAMessage()
        Dim controller = Account()
        Dim result = Assert.IsType(Of ViewResult)(controller.Login(New LoginViewModel With {.UserName = "admin", .Password = "wrong"}, "/").Result)
        ' The message sits under the empty key, which holds errors for the whole model rather than
        ' for one field.
        Assert.Contains("Invalid login attempt.", controller.ModelState(String.Empty).Errors.Select(Function(e) e.ErrorMessage))
    End Sub

    <Fact>
    Public Sub LoginPageOffersRegistrationWhenAllowed()
        Dim controller = Account()
        Assert.IsType(Of ViewResult)(controller.Login("/"))
        ' AllowRegistration comes from the fixture database's settings, so this holds only while
        ' they allow registration.
        Assert.True(controller.ViewBag.AllowRegistration)
    End Sub

    <Fact>
    Public Sub LogOffEndsTheSessionAndGoesHome()
        Dim result = Assert.IsType(Of RedirectToRouteResult)(Account().LogOff())
        Assert.Equal("Index", result.RouteValues("action"))
    End Sub

    <Fact>
    Public Sub RegisteringAnUsedEMailIsRefused()
        Dim controller = Account()
        ' The e-mail already belongs to the fixture's administrator, so the controller shows the
        ' form again with an invalid ModelState instead of redirecting.
        Dim model As New RegisterViewModel With {.Name = "Admin Again", .Email = "admin@pharmacy.example", .Password = "Abc#12345", .ConfirmPassword = "Abc#12345", .WardIDs = "1", .DefaultWardID = "1"}
        Assert.IsType(Of ViewResult)(controller.Register(model).Result)
        Assert.False(controller.ModelState.IsValid)
    End Sub

    <Fact>
    Public Sub ConfirmEmailWithTheUsersTokenConfirmsIt()
        Dim user = NewUser("confirmer")
        Dim controller = Account()
        Dim code = controller.UserManager.GenerateEmailConfirmationToken(user.Id)
        ' A matching token gives the ConfirmEmail view.
        Assert.Equal("ConfirmEmail", Assert.IsType(Of ViewResult)(controller.ConfirmEmail(user.Id, code).Result).ViewName)
        ' The check uses a fresh controller, so it shows the confirmation reached the store and
        ' not just the first controller's state.
        Assert.True(Account().UserManager.IsEmailConfirmed(user.Id))
        ' A null user id and code give the Error view.
        Assert.Equal("Error", Assert.IsType(Of ViewResult)(Account().ConfirmEmail(Nothing, Nothing).Result).ViewName)
    End Sub

    <Fact>
    Public Sub ResetPasswordWithTheTokenChangesItAndKeepsTheHistory()
        Dim user = NewUser("resetter")
        Dim controller = Account()
        Dim code = controller.UserManager.GeneratePasswordResetToken(user.Id)
        Dim result = controller.ResetPassword(New ResetPasswordViewModel With {.UserName = "resetter", .Code = code, .Password = "Changed#2026", .ConfirmPassword = "Changed#2026"}).Result
        Assert.Equal("ResetPasswordConfirmation", Assert.IsType(Of RedirectToRouteResult)(result).RouteValues("action"))
        ' Find with the new password succeeding through a fresh controller proves the change was
        ' stored.
        Assert.NotNull(Account().UserManager.Find("resetter", "Changed#2026"))
        ' Once in the history, the same password is refused.
        controller = Account()
        code = controller.UserManager.GeneratePasswordResetToken(user.Id)
        ' The refusal also carries the view name ResetPasswordConfirmation. Only the result type
        ' differs: a ViewResult here, a RedirectToRouteResult on success. LogonError carries the
        ' reason.
        Dim again = Assert.IsType(Of ViewResult)(controller.ResetPassword(New ResetPasswordViewModel With {.UserName = "resetter", .Code = code, .Password = "Changed#2026", .ConfirmPassword = "Changed#2026"}).Result)
        Assert.Equal("ResetPasswordConfirmation", again.ViewName)
        Assert.Equal(PTS.My.Resources.DisplayResources.CannotReusePassword, controller.ViewBag.LogonError)
    End Sub

    <Fact>
    Public Sub ResetPasswordForAnUnknownUserSaysSo()
        Dim controller = Account()
        Assert.Equal("ResetPasswordConfirmation", Assert.IsType(Of ViewResult)(controller.ResetPassword(New ResetPasswordViewModel With {.UserName = "nobody", .Code = "x", .Password = "Abc#12345"}).Result).ViewName)
        ' Contains rather than Equal, because LogonError may hold more text around the
        ' CannotBeFound message.
        Assert.Contains(PTS.My.Resources.DisplayResources.CannotBeFound, CStr(controller.ViewBag.LogonError))
    End Sub

    <Fact>
    Public Sub ForgotPasswordNeedsThePasswordClaim()
        ' A user made by NewUser gets no claim allowing a password change, so ForgotPassword
        ' answers with the confirmation view and an explanation instead of sending anything.
        NewUser("noclaim")
        Dim controller = Account()
        Assert.Equal("ForgotPasswordConfirmation", Assert.IsType(Of ViewResult)(controller.ForgotPassword(New ForgotViewModel With {.UserName = "noclaim"}).Result).ViewName)
        Assert.Contains(PTS.My.Resources.DisplayResources.NoPermissionToChangePassword, CStr(controller.ViewBag.LogonError))
    End Sub

    <Fact>
    Public Sub VerifyCodeWithoutASignInStepShowsTheErrorPage()
        ' With no earlier two-factor sign-in step in the request, VerifyCode cannot tell which
        ' user it serves and shows the Error view.
        Assert.Equal("Error", Assert.IsType(Of ViewResult)(Account().VerifyCode("Email", "/", False).Result).ViewName)
    End Sub

    <Fact>
    Public Sub WindowsLoginWithoutAnExternalSignInGoesToTheLoginPage()
        ' Browser is not used, so no external identity is reported and the callback sends the user
        ' to Login.
        Dim result = Assert.IsType(Of RedirectToRouteResult)(Account().ExternalLoginCallback("/").Result)
        Assert.Equal("Login", result.RouteValues("action"))
    End Sub

    <Fact>
    Public Sub TwoFactorSignInSendsTheCodeByMailOrTextAndTakesOnlyTheRightOne()
        Dim user = NewUser("twofactor")
        Using db As New ApplicationDbContext
            ' Raw SQL sets the two-factor and confirmation flags directly, so both the e-mail and
            ' phone providers become valid for this user without going through confirmation.
            db.Database.ExecuteSqlCommand("UPDATE AspNetUsers SET TwoFactorEnabled = 1, EmailConfirmed = 1, PhoneNumber = '07700 900123', PhoneNumberConfirmed = 1 WHERE Id = @p0", user.Id)
        End Using
        ' With two-factor on, a right password leads to SendCode instead of the return address.
        Assert.Equal("SendCode", Assert.IsType(Of RedirectToRouteResult)(Account().Login(New LoginViewModel With {.UserName = "twofactor", .Password = "Start#2026"}, "/Home").Result).RouteValues("action"))
        ' The partial sign-in is captured now, because every following Browser call replaces the
        ' current context.
        Dim cookie = Granted()
        Dim offered As SendCodeViewModel = Assert.IsType(Of ViewResult)(Browser(cookie).SendCode("/Home", False).Result).Model
        Assert.Equal({"Email Code", "Phone Code"}, offered.Providers.Select(Function(p) p.Value))
        ' The text goes through the text message settings: pointed nowhere, it cannot be sent.
        Dim url = New ApplicationDbContext().GetAppSetting("SMSURL")
        Using db As New ApplicationDbContext
            ' Port 1 on the loopback address has nothing listening, so sending the text fails.
            db.Database.ExecuteSqlCommand("UPDATE AppSettings SET Value = 'http://127.0.0.1:1/txtlocal' WHERE AppSettingID = 'SMSURL'")
        End Using
        Try
            ' Reading Result wraps the failure in an AggregateException; the test expects an
            ' InvalidOperationException inside it.
            Assert.IsType(Of InvalidOperationException)(Assert.Throws(Of AggregateException)(Function() Browser(cookie).SendCode(New SendCodeViewModel With {.SelectedProvider = "Phone Code"}).Result).InnerException)
        Finally
            Using db As New ApplicationDbContext
                db.Database.ExecuteSqlCommand("UPDATE AppSettings SET Value = @p0 WHERE AppSettingID = 'SMSURL'", url)
            End Using
        End Try
        Assert.Equal("VerifyCode", Assert.IsType(Of RedirectToRouteResult)(Browser(cookie).SendCode(New SendCodeViewModel With {.SelectedProvider = "Email Code", .ReturnUrl = "/Home"}).Result).RouteValues("action"))
        Dim controller = Browser(cookie)
        ' The code x cannot match any token, so the form comes back with the model error asserted
        ' next.
        Assert.IsType(Of ViewResult)(controller.VerifyCode(New VerifyCodeViewModel With {.Provider = "Email Code", .Code = "x", .ReturnUrl = "/Home"}).Result)
        Assert.Contains("Invalid code.", controller.ModelState(String.Empty).Errors.Select(Function(e) e.ErrorMessage))
        controller = Browser(cookie)
        ' The token is made for the same provider name the view model names, so VerifyCode accepts
        ' it.
        Dim code = controller.UserManager.GenerateTwoFactorToken(user.Id, "Email Code")
        Assert.Equal("/Home", Assert.IsType(Of RedirectResult)(controller.VerifyCode(New VerifyCodeViewModel With {.Provider = "Email Code", .Code = code, .ReturnUrl = "/Home"}).Result).Url)
        ' After the right code, the grant is the full application cookie rather than the partial
        ' two-factor sign-in.
        Assert.Equal(DefaultAuthenticationTypes.ApplicationCookie, Granted().Identity.AuthenticationType)
    End Sub

    <Fact>
    Public Sub ALinkedWindowsUserSignsInFoundInTheDirectoryAndIsAudited()
        UseDirectory()
        Dim user = NewUser("winner")
        ' The login links the user to the first directory line's SID under the provider name
        ' Windows.
        Account().UserManager.AddLogin(user.Id, New UserLoginInfo("Windows", "S-1-5-21-5-5-5-1001"))
        ' The identity looks like what Windows authentication would hand over: the SID as name
        ' identifier, with Windows as the claim issuer, and DEMO\winner as name. FindByIdentity
        ' drops the DEMO\ prefix, so the name matches the directory's winner line.
        Dim external As New ClaimsIdentity({New Claim(ClaimTypes.NameIdentifier, "S-1-5-21-5-5-5-1001", ClaimValueTypes.String, "Windows"), New Claim(ClaimTypes.Name, "DEMO\winner")}, DefaultAuthenticationTypes.ExternalCookie)
        ' A null return address sends the user to the Home controller.
        Dim result = Assert.IsType(Of RedirectToRouteResult)(Browser(New AuthenticationResponseGrant(external, New AuthenticationProperties())).ExternalLoginCallback(Nothing).Result)
        Assert.Equal("Home", result.RouteValues("controller"))
        ' And rather than AndAlso is harmless here, because the lambda is translated into a query
        ' and never runs as Visual Basic.
        Assert.True(New ApplicationDbContext().UserAudits.Any(Function(a) a.PTSUserID = user.Id And a.AuditEvent = UserAudit.UserAuditEventType.WindowsLogin))
    End Sub

    <Fact>
    Public Sub RegisteringWithAWindowsLogonLinksItAndAnUnknownOneSavesNothing()
        UseDirectory()
        ' DEMO\newstarter is found in the directory file through its account name. Registering
        ' links the SID of that line, which the query below looks up.
        Dim model As New RegisterViewModel With {.Name = "New Starter", .Email = "newstarter@ward.example", .Password = "Abc#12345", .ConfirmPassword = "Abc#12345", .WardIDs = "1", .DefaultWardID = "1", .WindowsLogon = "DEMO\newstarter"}
        Assert.Equal("RegisterConfirmation", Assert.IsType(Of RedirectToRouteResult)(Account().Register(model).Result).RouteValues("action"))
        Using db As New ApplicationDbContext
            Dim user = db.Users.Single(Function(u) u.Logins.Any(Function(l) l.LoginProvider = "Windows" And l.ProviderKey = "S-1-5-21-5-5-5-1002"))
            Assert.Equal("newstarter@ward.example", user.Email)
            ' A new registration stores exactly one password history row.
            Assert.Equal(1, db.PTSUserPasswords.Count(Function(p) p.PTSUserID = user.Id))
        End Using
        model.Email = "unknown@ward.example"
        model.WindowsLogon = "DEMO\unknown"
        Dim controller = Account()
        Assert.IsType(Of ViewResult)(controller.Register(model).Result)
        Assert.False(controller.ModelState.IsValid)
        ' Nothing is saved for the failed registration, not even a user without a Windows login.
        Assert.False(New ApplicationDbContext().Users.Any(Function(u) u.Email = "unknown@ward.example"))
    End Sub

    <Fact>
    Public Sub DeleteADUserRemovesTheUserAndTheirRows()
        Dim user = NewUser("leaver")
        ' Each sign-in, good or bad, leaves an audit row.
        Account().Login(New LoginViewModel With {.UserName = "leaver", .Password = "Start#2026"}, "/").Wait()
        Account().Login(New LoginViewModel With {.UserName = "leaver", .Password = "wrong"}, "/").Wait()
        Using db As New ApplicationDbContext
            ' A ward assignment is added, so the delete must also clear UserWards rows.
            db.UserWards.Add(New UserWard With {.PTSUserId = user.Id, .WardID = 1, .IsDefault = True})
            db.SaveChanges()
        End Using
        Assert.True(Account().DeleteADUser(user.Id))
        Using db As New ApplicationDbContext
            Assert.False(db.Users.Any(Function(u) u.Id = user.Id))
            Assert.False(db.UserWards.Any(Function(u) u.PTSUserId = user.Id))
            Assert.False(db.UserAudits.Any(Function(a) a.PTSUserID = user.Id))
        End Using
        ' A user who completed a prescription stays: the delete answers False instead of retrying for ever.
        Dim keeper = NewUser("keeper")
        Dim id = PrescriptionsApiTests.NewPrescription().Prescription.PrescriptionId
        Using db As New ApplicationDbContext
            db.Prescriptions.Find(id).CompletedBy = keeper.Id
            db.SaveChanges()
        End Using
        Dim controller = Account()
        ' The delete runs on another task with a 60-second wait, so a delete that never returns
        ' fails the test instead of hanging the run. The controller was built on this thread
        ' beforehand, so it already holds its context.
        Dim deleting = Task.Run(Function() controller.DeleteADUser(keeper.Id))
        Assert.True(deleting.Wait(60000))
        Assert.False(deleting.Result)
    End Sub

End Class
