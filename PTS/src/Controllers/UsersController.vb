Imports System.Data.Entity
Imports System.Web.Mvc
Imports PTSModels
Imports System.Data.Entity.Validation
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.AspNet.Identity.Owin
Imports System.Web

Namespace Controllers
<Authorize>
Partial Public Class UsersController
    Inherits System.Web.Mvc.Controller

    Function Index() As ActionResult
        Return View()
    End Function

    ''' <summary>
    ''' Creates a user from the template user whose JobRoleID equals UserTemplate, copying the
    ''' template's claims and home page views. The user also gets one default dispensary or ward,
    ''' and the first entry in the password history. Only a caller holding a "USERS" claim of
    ''' "ADMIN" may proceed.
    ''' </summary>
    <HttpPost>
    Function Create(ByVal UserTemplate As Integer, ByVal defaultdispensary As String, ByVal defaultward As String, ByVal password As String) As ActionResult
        Using db As New ApplicationDbContext
            'check user has permissions to access the page (only admins can access this page)
            Dim currentUser = TryCast(User.Identity, System.Security.Claims.ClaimsIdentity)
            If (currentUser.Claims.Where(Function(c) c.Type = "USERS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN") Then
                Return New HttpStatusCodeResult(System.Net.HttpStatusCode.Forbidden)
            End If

            ' If no template has this job role, the result is Nothing and building the name below
            ' throws.
            Dim defaultusertemplate = db.GetTemplateUsers().Where(Function(u) u.JobRoleID = UserTemplate).FirstOrDefault

            'create user data object
            Dim hasher As New PasswordHasher
            Dim userManager = HttpContext.GetOwinContext.GetUserManager(Of ApplicationUserManager)()


            'generate the next available userid
            Dim nextuserid As String = db.GetNextUserId()

            ' The name joins the _New resource text, the template name and nextuserid. For
            ' example, a template named "Nurse" with next ID 1234 gives "<_New> Nurse 1234".
            ' UserName calls GetNextUserId a second time, separately from nextuserid.
            Dim userdetail As PTSUser = New PTSUser() With {.Name = My.Resources.DisplayResources._New & " " & defaultusertemplate.Name & " " & nextuserid, .AccessFailedCount = 0, .DefaultBookinPrinter = Nothing,
                            .DefaultBookinPrescriptionType = Nothing, .DefaultBookinWard = Nothing, .Email = "", .EmailConfirmed = False,
                            .LockoutEnabled = True, .PhoneNumber = "", .PhoneNumberConfirmed = False, .ProfRegNo = "", .ReceiveDispensaryNotifications = False,
                            .TwoFactorEnabled = False, .UserName = db.GetNextUserId(), .PasswordHash = hasher.HashPassword(password),
                            .JobRoleID = UserTemplate, .IsTemplate = False, .TemplateUsedOnCreation = UserTemplate, .PTSActiveDirectoryToJobRoleMapID = 0}

            'if the template is dispensary staff then set up user dispensaries, otherwise user wards
            userdetail.UserViews = New List(Of UserView)
            ' The user counts as dispensary staff only when the template's first DISPENSARYSTAFF
            ' claim is the string "True". In that case a default dispensary is set up; otherwise a
            ' default ward. The chosen ID is parsed with CInt, so a non-numeric value throws.
            If (defaultusertemplate.Claims.Where(Function(c) c.ClaimType = "DISPENSARYSTAFF").Select(Function(c) c.ClaimValue).FirstOrDefault() = "True") Then
                userdetail.UserDispensaries = New List(Of UserDispensary)
                Dim userdispensaryview = New UserDispensary With {
                    .DispensaryID = CInt(defaultdispensary), .isDefault = True, .PTSUserId = userdetail.Id, .displayOnHomepage = True
                }
                userdetail.UserDispensaries.Add(userdispensaryview)
            Else
                userdetail.UserWards = New List(Of UserWard)
                Dim userwardview = New UserWard With {
                    .WardID = CInt(defaultward), .IsDefault = True, .PTSUserId = userdetail.Id
                }
                userdetail.UserWards.Add(userwardview)
            End If

            'create user claims
            For Each claim In defaultusertemplate.Claims
                ' Claims is not created here because the IdentityUser base constructor already
                ' provides the collection. Each copied claim keeps the template's type and value
                ' but takes the new user's Id.
                userdetail.Claims.Add(New Microsoft.AspNet.Identity.EntityFramework.IdentityUserClaim With {.ClaimType = claim.ClaimType, .ClaimValue = claim.ClaimValue, .UserId = userdetail.Id})
            Next

            'create user views
            For Each view As PTSModels.UserView In defaultusertemplate.UserViews
                ' Each view copies the template's default flag, tab index and tab. The new rows
                ' are tied to the new user's Id.
                userdetail.UserViews.Add(New UserView With {.IsDefault = view.IsDefault, .PTSUserID = userdetail.Id, .TabIndex = view.TabIndex, .HomepageTabID = view.HomepageTabID})
            Next

            'create user
            Dim result = userManager.Create(userdetail, password)


            ' Create runs password validation and saves the user through the user manager. That is
            ' why the user is read back through db below before the history row is added.
            If result.Succeeded Then

                'get and display user detail
                userdetail = db.GetUserDetails(userdetail.Id, True)

                'record the initial password in the user password history
                userdetail.PasswordHistory = New List(Of PTSUserPassword)
                ' The first history entry records the hash and PasswordDate the saved user now
                ' has, so later password changes can be compared against it.
                userdetail.PasswordHistory.Add(New PTSUserPassword With {
                    .HashedPassword = userdetail.PasswordHash,
                    .PasswordDate = userdetail.PasswordDate,
                    .PTSUserID = userdetail.Id
                    })

                db.SaveChanges()

                'reset persons jobroles combo
                If Not IsNothing(userdetail.JobRole) Then
                    ' Each combo preselects the user's current value when one is set, and
                    ' otherwise shows no selection.
                    ViewBag.jobroles = New SelectList(db.GetJobRoles(Nothing), "JobRoleID", "Description", userdetail.JobRoleID)
                Else
                    ViewBag.jobroles = New SelectList(db.GetJobRoles(Nothing), "JobRoleID", "Description")
                End If
                'reset default printer combo
                If Not IsNothing(userdetail.DefaultBookinPrinter) Then
                    ViewBag.printers = New SelectList(db.GetPrintersForUser(userdetail.Id, -1, -1), "PrinterID", "Description", userdetail.DefaultBookinPrinter.PrinterID)
                Else
                    ViewBag.printers = New SelectList(db.GetPrintersForUser(userdetail.Id, -1, -1), "PrinterID", "Description")
                End If
                'reset default prescription type combo
                If Not IsNothing(userdetail.DefaultBookinPrescriptionType) Then
                    ViewBag.types = New SelectList(db.getPrescriptionTypeListForUser(userdetail.Id, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, False, 0), "PrescriptionTypeID", "Description", userdetail.DefaultBookinPrescriptionType.PrescriptionTypeID)
                Else
                    ViewBag.types = New SelectList(db.getPrescriptionTypeListForUser(userdetail.Id, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, False, 0), "PrescriptionTypeID", "Description")
                End If
                'reset default ward combo
                If Not IsNothing(userdetail.DefaultBookinWard) Then
                    ViewBag.wards = New SelectList(db.GetWardListForUser(userdetail.Id, False), "WardID", "Description", userdetail.DefaultBookinWard.WardID)
                Else
                    ViewBag.wards = New SelectList(db.GetWardListForUser(userdetail.Id, False), "WardID", "Description")
                End If
                ' The dispensary and ward counts are passed to the Edit partial together with the
                ' dispensary staff flag below.
                ViewBag.noOfDispensaries = db.Dispensaries.Count
                ViewBag.noOfWards = db.Wards.Count

                ViewBag.DispensaryStaff = userdetail.Claims.Where(Function(c) c.ClaimType = "DISPENSARYSTAFF").Select(Function(c) c.ClaimValue).FirstOrDefault()
                ViewBag.currentUserId = User.Identity.GetUserId

                ' On success the new user opens straight in the Edit partial rather than in a
                ' separate page.
                Return PartialView("Edit", userdetail)
            Else
                ' Only the first validation error from the user manager is returned; no user has
                ' been created at this point.
                Return Json(New With {.success = False, .[error] = result.Errors(0)}, JsonRequestBehavior.AllowGet)
            End If
        End Using


    End Function


End Class
End Namespace
