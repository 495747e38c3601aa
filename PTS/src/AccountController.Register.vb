Imports System.IO
Imports System.Security.Claims
Imports System.Security.Principal
Imports System.Threading.Tasks
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin.Security
Imports PTSModels
Imports PTS.My.Resources
Imports System.Data.Entity
Imports System.Web.Mvc
Imports System.Web
Imports System.DirectoryServices.AccountManagement

Partial Public Class AccountController
    Inherits Controller

    '
    ' POST: /Account/Register
    <HttpPost()>
    <AllowAnonymous>
    <ValidateAntiForgeryToken()>
    Public Async Function Register(ByVal model As RegisterViewModel) As Task(Of ActionResult)
        If ModelState.IsValid Then
            ' An e-mail address already held by any stored user stops registration; the message is
            ' the DuplicateEMail resource with every "{0}" replaced by that address.
            If db.Users.Where(Function(u) u.Email = model.Email).Count > 0 Then
                ModelState.AddModelError("", DisplayResources.DuplicateEMail.Replace("{0}", model.Email))
            ElseIf Not IsNothing(model.WindowsLogon) AndAlso IsNothing(UserPrincipal.FindByIdentity(New PrincipalContext(ContextType.Domain), model.WindowsLogon)) Then
                ' A Windows logon the directory does not know is refused before anything is saved.
                ModelState.AddModelError("", model.WindowsLogon & " " & DisplayResources.CannotBeFound)
            Else
                'The following Code is to check whether it is running in Active Directory Mode
                If db.GetAppSetting("SECMODE") = "W" And IsNothing(model.WindowsLogon) Then
                    ' In Windows security mode ("W"), a form with no Windows logon is not
                    ' registered here but sent to ExternalLoginFailure, carrying the ALLOWREG
                    ' setting as its allowreg value.
                    Return RedirectToAction("ExternalLoginFailure", New With {.allowreg = db.GetAppSetting("ALLOWREG")})
                End If
                Dim Usertemplates As List(Of UserTemplate) = HttpContext.Application.Item("UserTemplates")
                ' The template below will determine the job role assigned to this user
                Dim template As PTSModels.PTSUser = (From u In db.GetTemplateUsers, c In u.Claims Where c.ClaimType = "DISPENSARYSTAFF" And c.ClaimValue = "False" Select u).FirstOrDefault

                Dim PasswordHash As New PasswordHasher
                Dim UserManager As ApplicationUserManager = HttpContext.GetOwinContext.GetUserManager(Of ApplicationUserManager)()
                Dim nextuserid As String = db.GetNextUserId()
                Dim PasswordDate As Date = Date.Now
                ' LockoutEnabled with LockoutEndDateUtc set 100 years after PasswordDate means
                ' ASP.NET Identity's lockout check treats the new account as locked out until that
                ' date. JobRoleID and TemplateUsedOnCreation come from the template chosen above.
                Dim user As New PTSUser With {.Name = model.Name, .AccessFailedCount = 0, .DefaultBookinPrinter = Nothing, .DefaultBookinPrescriptionType = Nothing, .DefaultBookinWard = Nothing, .Email = model.Email, .EmailConfirmed = False, .LockoutEnabled = True, .LockoutEndDateUtc = DateAdd(DateInterval.Year, 100, PasswordDate), .PhoneNumber = "", .PhoneNumberConfirmed = False, .ProfRegNo = "", .ReceiveDispensaryNotifications = False, .TwoFactorEnabled = False, .UserName = db.GetNextUserId, .PasswordHash = PasswordHash.HashPassword(model.Password), .PasswordDate = PasswordDate, .IsTemplate = False, .JobRoleID = template.JobRoleID, .TemplateUsedOnCreation = template.TemplateUsedOnCreation, .PTSActiveDirectoryToJobRoleMapID = 0}

                user.UserViews = New List(Of UserView)

                Dim anotheruserid As String = template.Claims.Where(Function(c) c.ClaimType = "DISPENSARYSTAFF").Select(Function(x) x.ClaimValue).FirstOrDefault

                user.UserWards = New List(Of UserWard)
                ' WardIDs is split on commas with no trimming, so "3,7" with DefaultWardID "7"
                ' gives two UserWard rows with only the second marked default, while "3, 7" gives
                ' " 7", which matches nothing.
                Dim WardIDs() As String = model.WardIDs.Split(",")
                Dim i As Integer
                For i = 0 To WardIDs.Length - 1
                    ' user.Id is read before CreateAsync, so each ward, claim and view row carries
                    ' whatever Id the new object holds at this point.
                    Dim newuserward As New UserWard With {.WardID = WardIDs(i), .IsDefault = IIf(WardIDs(i) = model.DefaultWardID, True, False), .PTSUserId = user.Id}
                    user.UserWards.Add(newuserward)
                Next

                ' The template's claims are copied, so the new user gets that template's claim
                ' types and values, including its DISPENSARYSTAFF value of "False".
                For Each ur In template.Claims
                    Dim newuserrole As New IdentityUserClaim With {.ClaimType = ur.ClaimType, .ClaimValue = ur.ClaimValue, .UserId = user.Id}
                    user.Claims.Add(newuserrole)
                Next

                For Each uv In template.UserViews
                    Dim newuserview As New UserView With {.IsDefault = uv.IsDefault, .PTSUserID = user.Id, .TabIndex = uv.TabIndex, .HomepageTabID = uv.HomepageTabID}
                    user.UserViews.Add(newuserview)
                Next

                ' The wards, claims and views attached above are saved by this call together with
                ' the user; on failure none of them are stored.
                Dim result As IdentityResult = Await UserManager.CreateAsync(user, model.Password)

                If result.Succeeded Then
                    ' The directory is searched again for the logon, and its SID string becomes
                    ' the provider key of a "Windows" login, so later Windows sign-ins resolve to
                    ' this user.
                    If Not IsNothing(model.WindowsLogon) Then
                        Dim sid As SecurityIdentifier
                        sid = UserPrincipal.FindByIdentity(New PrincipalContext(ContextType.Domain), model.WindowsLogon).Sid
                        Dim stringSid As String
                        stringSid = sid.ToString

                        'Adding the information to the Aspnet User Logins Table
                        UserManager.AddLogin(user.Id, New Microsoft.AspNet.Identity.UserLoginInfo("Windows", stringSid))

                    End If

                    ' The user is reloaded through db, and the history is started with the hash
                    ' stored for the account, so ResetPassword's reuse check has an entry to
                    ' compare against.
                    user = db.GetUserDetails(user.Id, False)
                    user.PasswordHistory = New List(Of PTSUserPassword)
                    user.PasswordHistory.Add(New PTSUserPassword With {.HashedPassword = user.PasswordHash, .PasswordDate = user.PasswordDate, .PTSUserID = user.Id})
                    db.SaveChanges()
                    Await UserManager.SendEmailAsync(user.Id, DisplayResources.AppLongTitle & " " & DisplayResources.Registration, DisplayResources.RegisterConfirmation)
                    ' Any application cookie is cleared before the redirect to
                    ' RegisterConfirmation.
                    AuthenticationManager.SignOut(DefaultAuthenticationTypes.ApplicationCookie)
                    Return RedirectToAction("RegisterConfirmation")
                Else
                    AddErrors(result)
                End If
            End If

        End If
        ' This point is reached on an invalid model, a duplicate e-mail, an unknown Windows logon,
        ' or a failed create. The form is redrawn with the version and the dispensaries marked
        ' ShowOnLogin that have at least one ward, with their wards loaded.
        ViewBag.PTSVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
        ViewBag.Dispensaries = db.Dispensaries.Where(Function(d) d.ShowOnLogin And d.Wards.Count > 0).Include(Function(a) a.Wards).ToList

        ' If we got this far, something failed, redisplay form
        Return View(model)
    End Function
End Class
