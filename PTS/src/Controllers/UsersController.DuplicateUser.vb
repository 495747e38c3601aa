Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Net
Imports System.Security.Claims
Imports System.Web
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.AspNet.Identity.Owin
Imports Newtonsoft.Json
Imports PagedList
Imports PTSModels


Namespace Controllers
Partial Public Class UsersController
    Inherits System.Web.Mvc.Controller


    ''' <summary>
    ''' Only a caller whose first "USERS" claim is exactly "ADMIN" gets past the check. A successful
    ''' copy is returned inside the Edit partial view. Every failure after the check returns a JSON
    ''' object with success set to False and an error text.
    ''' </summary>
    <HttpPost()>
    <ValidateAntiForgeryToken()>
    Public Function DuplicateUser(userId As String) As ActionResult

        '''''''''''''''''''''''''''''''''''''''''''''''''
        '' Duplicate an existing user.
        '''''''''''''''''''''''''''''''''''''''''''''''''
        Dim OriginalUser As PTSUser = Nothing
        Dim NewUser As PTSUser
        ' The Identity user manager is taken from the OWIN context, so the new account goes
        ' through its Create call rather than being added directly to the DbContext.
        Dim manager As ApplicationUserManager = HttpContext.GetOwinContext.GetUserManager(Of ApplicationUserManager)()

        Using context As New ApplicationDbContext()

            ' With no USERS claim, FirstOrDefault gives Nothing. VB compares Nothing as an empty
            ' string, so the test is True and the reply is 403.
            If TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "USERS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            Else

                Try

                    ' A Nothing result means no user has this id, and the call ends with the
                    ' InvalidUser JSON reply at the Else branch.
                    OriginalUser = context.GetUserDetails(userId, True)
                    If Not IsNothing(OriginalUser) Then


                        ' Role, booking defaults, lockout settings, notification choice,
                        ' two-factor flag and password hash are copied. Email, phone and
                        ' registration number start empty, and the confirmation flags and
                        ' failed-access count are reset.
                        NewUser = New PTSUser
                        NewUser.AccessFailedCount = 0
                        NewUser.DefaultBookinPrescriptionTypeID = OriginalUser.DefaultBookinPrescriptionTypeID
                        NewUser.DefaultBookinPrinterID = OriginalUser.DefaultBookinPrinterID
                        NewUser.DefaultBookinWardID = OriginalUser.DefaultBookinWardID
                        NewUser.Email = Nothing
                        NewUser.EmailConfirmed = False
                        NewUser.JobRoleID = OriginalUser.JobRoleID
                        NewUser.LockoutEnabled = OriginalUser.LockoutEnabled
                        NewUser.LockoutEndDateUtc = OriginalUser.LockoutEndDateUtc
                        ' For example, if DuplicateOf reads "Duplicate of" and the original is "Jo
                        ' Smith", the copy is named "Duplicate of Jo Smith".
                        NewUser.Name = My.Resources.DisplayResources.DuplicateOf & " " & OriginalUser.Name
                        ' Because the hash is copied, the duplicate signs in with the original's
                        ' password until it is changed.
                        NewUser.PasswordHash = OriginalUser.PasswordHash
                        NewUser.PhoneNumber = Nothing
                        NewUser.PhoneNumberConfirmed = False
                        NewUser.ProfRegNo = Nothing
                        NewUser.ReceiveDispensaryNotifications = OriginalUser.ReceiveDispensaryNotifications
                        NewUser.TwoFactorEnabled = OriginalUser.TwoFactorEnabled
                        ' The login name comes from GetNextUserId, not from the original, so each
                        ' copy gets a fresh one.
                        NewUser.UserName = context.GetNextUserId()
                        ' The copy is never a template, even when the original is one, but it
                        ' keeps the original's TemplateUsedOnCreation value.
                        NewUser.IsTemplate = False
                        NewUser.TemplateUsedOnCreation = OriginalUser.TemplateUsedOnCreation
                        NewUser.PTSActiveDirectoryToJobRoleMapID = OriginalUser.PTSActiveDirectoryToJobRoleMapID

                        ' Each child row is rebuilt as a new object holding only the copied values
                        ' and NewUser.Id, so the original's own rows stay with the original user.
                        NewUser.UserViews = New List(Of PTSModels.UserView)
                        If Not IsNothing(OriginalUser.UserViews) Then
                            For Each origView As UserView In OriginalUser.UserViews
                                Dim newUserView As New UserView With {.IsDefault = origView.IsDefault, .PTSUserID = NewUser.Id, .TabIndex = origView.TabIndex, .HomepageTabID = origView.HomepageTabID}
                                NewUser.UserViews.Add(newUserView)
                            Next
                        End If

                        ' Copying every claim gives the duplicate the same permission claims, such
                        ' as USERS and DISPENSARYSTAFF, that this controller checks. Claims is not
                        ' reassigned first, so rows go into the collection the new object already
                        ' holds.
                        If Not IsNothing(OriginalUser.Claims) Then
                            For Each userClaim In OriginalUser.Claims

                                NewUser.Claims.Add(New IdentityUserClaim With {.ClaimType = userClaim.ClaimType, .ClaimValue = userClaim.ClaimValue, .UserId = NewUser.Id})

                            Next

                        End If

                        NewUser.UserDispensaries = New List(Of UserDispensary)
                        If Not IsNothing(OriginalUser.UserDispensaries) Then
                            For Each dispo As UserDispensary In OriginalUser.UserDispensaries
                                NewUser.UserDispensaries.Add(New UserDispensary With {.DispensaryID = dispo.DispensaryID, .displayOnHomepage = dispo.displayOnHomepage, .isDefault = dispo.isDefault, .PTSUserId = NewUser.Id})
                            Next
                        End If

                        NewUser.UserWards = New List(Of UserWard)
                        If Not IsNothing(OriginalUser.UserWards) Then
                            For Each ward As UserWard In OriginalUser.UserWards
                                NewUser.UserWards.Add(New UserWard With {.IsDefault = ward.IsDefault, .PTSUserId = NewUser.Id, .WardID = ward.WardID})
                            Next
                        End If

                        ' Create stores the user together with the child collections built above.
                        ' On failure, only the first Identity error is sent back.
                        Dim result As IdentityResult = manager.Create(NewUser)
                        If (result.Succeeded) Then

                            ' Reloading through this context fills navigation properties such as
                            ' JobRole and DefaultBookinPrinter, which the dropdown setup below
                            ' reads. It also supplies the stored PasswordDate for the history row.
                            NewUser = context.GetUserDetails(NewUser.Id, True)
                            ' Set up the password history
                            NewUser.PasswordHistory = New List(Of PTSUserPassword)
                            NewUser.PasswordHistory.Add(New PTSUserPassword With {.HashedPassword = NewUser.PasswordHash, .PasswordDate = NewUser.PasswordDate, .PTSUserID = NewUser.Id})
                            ' This save writes the password history row added to the reloaded
                            ' user. Creation itself was already committed by the manager.
                            context.SaveChanges()
                            ' The dropdowns are built as Edit builds them, but keyed to the new
                            ' user's id, so the lists show what the copy itself may select.
                            If Not IsNothing(NewUser.JobRole) Then
                                ViewBag.jobroles = New SelectList(context.GetJobRoles(Nothing), "JobRoleID", "Description", NewUser.JobRoleID)
                            Else
                                ViewBag.jobroles = New SelectList(context.GetJobRoles(Nothing), "JobRoleID", "Description")
                            End If

                            If Not IsNothing(NewUser.DefaultBookinPrinter) Then
                                ViewBag.printers = New SelectList(context.GetPrintersForUser(NewUser.Id, -1, -1), "PrinterID", "Description", NewUser.DefaultBookinPrinter.PrinterID)
                            Else
                                ViewBag.printers = New SelectList(context.GetPrintersForUser(NewUser.Id, -1, -1), "PrinterID", "Description")
                            End If

                            If Not IsNothing(NewUser.DefaultBookinPrescriptionType) Then
                                ViewBag.types = New SelectList(context.getPrescriptionTypeListForUser(NewUser.Id, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, False, 0), "PrescriptionTypeID", "Description", NewUser.DefaultBookinPrescriptionType.PrescriptionTypeID)
                            Else
                                ViewBag.types = New SelectList(context.getPrescriptionTypeListForUser(NewUser.Id, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, False, 0), "PrescriptionTypeID", "Description")
                            End If

                            If Not IsNothing(NewUser.DefaultBookinWard) Then
                                ViewBag.wards = New SelectList(context.GetWardListForUser(NewUser.Id, False), "WardID", "Description", NewUser.DefaultBookinWard.WardID)
                            Else
                                ViewBag.wards = New SelectList(context.GetWardListForUser(NewUser.Id, False), "WardID", "Description")
                            End If


                            ViewBag.noOfDispensaries = context.Dispensaries.Count()
                            ViewBag.noOfWards = context.Wards.Count()

                            ViewBag.DispensaryStaff = (NewUser.Claims.Where(Function(c) c.ClaimType = "DISPENSARYSTAFF").Select(Function(c) c.ClaimValue).FirstOrDefault)
                            ' These ViewBag entries match the ones Edit sets, so the shared Edit
                            ' view renders the copy just as it renders an existing user.
                            ViewBag.currentUserId = IdentityExtensions.GetUserId(User.Identity)
                            Return PartialView("Edit", NewUser)
                        Else

                            ' Only the first of the Identity errors reaches the client.
                            Return Json(New With {.success = False, .[error] = result.Errors(0)}, JsonRequestBehavior.AllowGet)

                        End If

                    Else
                        Return Json(New With {.success = False, .[error] = My.Resources.DisplayResources.InvalidUser}, JsonRequestBehavior.AllowGet)
                    End If

                Catch ex As Exception
                    ' A failure while logging is swallowed, so the JSON reply carrying the
                    ' original exception message is still returned.
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch innerex As Exception
                    End Try

                    Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)

                End Try

            End If

        End Using


    End Function


End Class
End Namespace
