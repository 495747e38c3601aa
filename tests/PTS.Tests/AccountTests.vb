Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity

<Collection("Database")>
Public Class AccountTests

    Private Shared Function Account(Optional userId As String = DatabaseFixture.AdminId) As AccountController
        DatabaseFixture.SignIn(userId)
        Return DatabaseFixture.Prepare(New AccountController())
    End Function

    Private Shared Function NewUser(name As String, Optional password As String = "Start#2026") As PTSUser
        Dim manager = Account().UserManager
        Dim user As New PTSUser With {.UserName = name, .Name = name, .Email = name & "@ward.example", .JobRoleID = 3, .PasswordDate = Date.Now}
        Assert.True(manager.Create(user, password).Succeeded)
        Return user
    End Function

    <Fact>
    Public Sub LoginWithTheRightPasswordSignsInAndGoesToTheReturnAddress()
        Dim result = Assert.IsType(Of RedirectResult)(Account().Login(New LoginViewModel With {.UserName = "admin", .Password = "Admin#2026"}, "/Home").Result)
        Assert.Equal("/Home", result.Url)
    End Sub

    <Fact>
    Public Sub LoginWithAWrongPasswordIsRefusedWithAMessage()
        Dim controller = Account()
        Dim result = Assert.IsType(Of ViewResult)(controller.Login(New LoginViewModel With {.UserName = "admin", .Password = "wrong"}, "/").Result)
        Assert.Contains("Invalid login attempt.", controller.ModelState(String.Empty).Errors.Select(Function(e) e.ErrorMessage))
    End Sub

    <Fact>
    Public Sub LoginPageOffersRegistrationWhenAllowed()
        Dim controller = Account()
        Assert.IsType(Of ViewResult)(controller.Login("/"))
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
        Dim model As New RegisterViewModel With {.Name = "Admin Again", .Email = "admin@pharmacy.example", .Password = "Abc#12345", .ConfirmPassword = "Abc#12345", .WardIDs = "1", .DefaultWardID = "1"}
        Assert.IsType(Of ViewResult)(controller.Register(model).Result)
        Assert.False(controller.ModelState.IsValid)
    End Sub

    <Fact>
    Public Sub ConfirmEmailWithTheUsersTokenConfirmsIt()
        Dim user = NewUser("confirmer")
        Dim controller = Account()
        Dim code = controller.UserManager.GenerateEmailConfirmationToken(user.Id)
        Assert.Equal("ConfirmEmail", Assert.IsType(Of ViewResult)(controller.ConfirmEmail(user.Id, code).Result).ViewName)
        Assert.True(Account().UserManager.IsEmailConfirmed(user.Id))
        Assert.Equal("Error", Assert.IsType(Of ViewResult)(Account().ConfirmEmail(Nothing, Nothing).Result).ViewName)
    End Sub

    <Fact>
    Public Sub ResetPasswordWithTheTokenChangesItAndKeepsTheHistory()
        Dim user = NewUser("resetter")
        Dim controller = Account()
        Dim code = controller.UserManager.GeneratePasswordResetToken(user.Id)
        Dim result = controller.ResetPassword(New ResetPasswordViewModel With {.UserName = "resetter", .Code = code, .Password = "Changed#2026", .ConfirmPassword = "Changed#2026"}).Result
        Assert.Equal("ResetPasswordConfirmation", Assert.IsType(Of RedirectToRouteResult)(result).RouteValues("action"))
        Assert.NotNull(Account().UserManager.Find("resetter", "Changed#2026"))
        ' Once in the history, the same password is refused.
        controller = Account()
        code = controller.UserManager.GeneratePasswordResetToken(user.Id)
        Dim again = Assert.IsType(Of ViewResult)(controller.ResetPassword(New ResetPasswordViewModel With {.UserName = "resetter", .Code = code, .Password = "Changed#2026", .ConfirmPassword = "Changed#2026"}).Result)
        Assert.Equal("ResetPasswordConfirmation", again.ViewName)
        Assert.Equal(PTS.My.Resources.DisplayResources.CannotReusePassword, controller.ViewBag.LogonError)
    End Sub

    <Fact>
    Public Sub ResetPasswordForAnUnknownUserSaysSo()
        Dim controller = Account()
        Assert.Equal("ResetPasswordConfirmation", Assert.IsType(Of ViewResult)(controller.ResetPassword(New ResetPasswordViewModel With {.UserName = "nobody", .Code = "x", .Password = "Abc#12345"}).Result).ViewName)
        Assert.Contains(PTS.My.Resources.DisplayResources.CannotBeFound, CStr(controller.ViewBag.LogonError))
    End Sub

    <Fact>
    Public Sub ForgotPasswordNeedsThePasswordClaim()
        NewUser("noclaim")
        Dim controller = Account()
        Assert.Equal("ForgotPasswordConfirmation", Assert.IsType(Of ViewResult)(controller.ForgotPassword(New ForgotViewModel With {.UserName = "noclaim"}).Result).ViewName)
        Assert.Contains(PTS.My.Resources.DisplayResources.NoPermissionToChangePassword, CStr(controller.ViewBag.LogonError))
    End Sub

    <Fact>
    Public Sub VerifyCodeWithoutASignInStepShowsTheErrorPage()
        Assert.Equal("Error", Assert.IsType(Of ViewResult)(Account().VerifyCode("Email", "/", False).Result).ViewName)
    End Sub

    <Fact>
    Public Sub WindowsLoginWithoutAnExternalSignInGoesToTheLoginPage()
        Dim result = Assert.IsType(Of RedirectToRouteResult)(Account().ExternalLoginCallback("/").Result)
        Assert.Equal("Login", result.RouteValues("action"))
    End Sub

    <Fact>
    Public Sub DeleteADUserRemovesTheUserAndTheirRows()
        Dim user = NewUser("leaver")
        Using db As New ApplicationDbContext
            db.UserWards.Add(New UserWard With {.PTSUserId = user.Id, .WardID = 1, .IsDefault = True})
            db.SaveChanges()
        End Using
        Assert.True(Account().DeleteADUser(user.Id))
        Using db As New ApplicationDbContext
            Assert.False(db.Users.Any(Function(u) u.Id = user.Id))
            Assert.False(db.UserWards.Any(Function(u) u.PTSUserId = user.Id))
        End Using
    End Sub

End Class
