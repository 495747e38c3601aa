' Handles the admin-only saving and deleting of user accounts, and a lookup search for users. Edit
' validates the posted user and sets the confirmed flags from the two-factor setting. It then
' saves the user with its claims and answers with JSON on success; on failure it redraws the edit
' partial with rebuilt lists and refilled collections. DeleteConfirm removes a user's dependent
' rows inside one database transaction and commits only once the identity account has been
' deleted, answering with JSON either way. UsersSearch returns matching users as JSON.
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.AspNet.Identity.Owin
Imports PagedList
Imports PTSModels
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Entity
Imports System.Net
Imports System.Security.Claims
Imports System.Web
Imports System.Web.Mvc


Namespace Controllers
Partial Public Class UsersController
    Inherits System.Web.Mvc.Controller

    '
    ' POST: /Users/Edit/5
    <HttpPost()>
    <ValidateAntiForgeryToken()>
    Function Edit(ptsUser As PTSUser) As ActionResult
        Using db As New ApplicationDbContext
            Dim currentIdentity = TryCast(User.Identity, ClaimsIdentity)

            ' Only a USERS claim whose value is ADMIN passes. With no USERS claim, FirstOrDefault
            ' gives Nothing, and in Visual Basic Nothing <> "ADMIN" is True, so the caller gets
            ' 403 Forbidden.
            If currentIdentity.Claims.Where(Function(c) c.Type = "USERS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            If ModelState.IsValid Then
                '199 - server validation of email and phone number
                Try
                    ' Blank email and phone values skip format checks, so a user may have neither
                    ' unless two-factor authentication requires one.
                    If Not String.IsNullOrEmpty(ptsUser.Email) AndAlso Not New EmailAddressAttribute().IsValid(ptsUser.Email) Then
                        ModelState.AddModelError("Email", "Invalid email address")
                    End If
                    If Not String.IsNullOrEmpty(ptsUser.PhoneNumber) AndAlso (Not New PhoneAttribute().IsValid(ptsUser.PhoneNumber)) Then
                        ModelState.AddModelError("PhoneNumber", "Invalid phone number")
                    End If

                    'two factor authentication can only be enabled if an email address or phone number has been provided
                    If ptsUser.TwoFactorEnabled Then

                        If String.IsNullOrEmpty(ptsUser.Email) AndAlso String.IsNullOrEmpty(ptsUser.PhoneNumber) Then

                            ModelState.AddModelError("Email", "Email address and/or phone number required for two factor authentication")

                        Else

                            'can only set to true if there is an email address or phone number
                            ptsUser.EmailConfirmed = Not String.IsNullOrEmpty(ptsUser.Email)
                            ptsUser.PhoneNumberConfirmed = Not String.IsNullOrEmpty(ptsUser.PhoneNumber)

                        End If

                    Else

                        'if two factor authentication if turned off then automatically mark email and phone number (if any) as confirmed False
                        ptsUser.EmailConfirmed = False
                        ptsUser.PhoneNumberConfirmed = False

                    End If

                    ' Checked again because the email, phone and two-factor checks above may have
                    ' added errors after the first check passed.
                    If ModelState.IsValid Then

                        Try

                            For Each claim In ptsUser.Claims

                                Try
                                    ' A claim whose Id is 0 is marked Added and any other claim
                                    ' Modified. If that throws, a claim with Id 0 is marked Added;
                                    ' otherwise the claim is left as it was.
                                    db.Entry(claim).State = If(claim.Id = 0, EntityState.Added, EntityState.Modified)
                                Catch ex As Exception
                                    If claim.Id = 0 Then
                                        db.Entry(claim).State = EntityState.Added
                                    End If
                                End Try

                            Next

                            ' Marking the whole user Modified makes SaveChanges write every scalar
                            ' column from the posted values, so fields left out of the form would
                            ' overwrite stored data with defaults. The claims and the user are
                            ' saved together in the next call.
                            db.Entry(ptsUser).State = EntityState.Modified
                            db.SaveChanges()

                            ' Success answers with JSON while every failure path returns the
                            ' partial view, so the client tells the outcomes apart by response
                            ' type.
                            Return Json(New With {.success = True}, JsonRequestBehavior.AllowGet)

                        Catch sEx As System.Data.Entity.Infrastructure.DbUpdateException When TypeOf sEx.GetBaseException() Is System.Data.Common.DbException

                            ' Any database error from the save is shown to the user as a duplicate
                            ' username.
                            ModelState.AddModelError("Name", "Duplicate username")

                        Catch ex As Exception

                            Try

                                ' Logging is wrapped so that a failure in the error logger cannot
                                ' stop the model error below from being added.
                                Elmah.ErrorSignal.FromCurrentContext().Raise(ex)

                            Catch ex2 As Exception

                            End Try
                            ModelState.AddModelError("", "Unable to save changes")

                        End Try

                    End If


                    ' Reached whenever the save did not return, including when validation failed,
                    ' so the form is rebuilt with its lists and the errors shown.
                    ViewBag.currentUserId = currentIdentity.GetUserId()

                    ' A preselected item is set only when the related navigation object was posted
                    ' or loaded; otherwise the list has no selection. Each of these four lists
                    ' follows the same pattern.
                    ViewBag.jobroles = If(Not IsNothing(ptsUser.JobRole), New SelectList(db.GetJobRoles(Nothing), "JobRoleID", "Description", ptsUser.JobRoleID), New SelectList(db.GetJobRoles(Nothing), "JobRoleID", "Description"))
                    ViewBag.printers = If(Not IsNothing(ptsUser.DefaultBookinPrinter), New SelectList(db.GetPrintersForUser(ptsUser.Id, -1, -1), "PrinterID", "Description", ptsUser.DefaultBookinPrinter.PrinterID), New SelectList(db.GetPrintersForUser(ptsUser.Id, -1, -1), "PrinterID", "Description"))
                    ViewBag.types = If(Not IsNothing(ptsUser.DefaultBookinPrescriptionType), New SelectList(db.getPrescriptionTypeListForUser(ptsUser.Id, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, False, 0), "PrescriptionTypeID", "Description", ptsUser.DefaultBookinPrescriptionType.PrescriptionTypeID), New SelectList(db.getPrescriptionTypeListForUser(ptsUser.Id, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, False, 0), "PrescriptionTypeID", "Description"))
                    ViewBag.wards = If(Not IsNothing(ptsUser.DefaultBookinWard), New SelectList(db.GetWardListForUser(ptsUser.Id, False), "WardID", "Description", ptsUser.DefaultBookinWard.WardID), New SelectList(db.GetWardListForUser(ptsUser.Id, False), "WardID", "Description"))

                    ViewBag.noOfDispensaries = db.Dispensaries.Count()
                    ViewBag.noOfWards = db.Wards.Count()

                    ' The delete option is turned off whenever any event row references this user.
                    If db.Events.Where(Function(r) r.PTSUserID = ptsUser.Id).Count() > 0 Then
                        ViewBag.candelete = False
                    Else
                        ViewBag.candelete = True
                    End If

                    ' The stored user is reloaded so that collections the form did not post back
                    ' can be refilled from the database before the view is drawn.
                    Dim u = db.GetUserDetails(ptsUser.Id, True)

                    ' The new empty list is replaced at once by the stored collection; each
                    ' collection is refilled this way only when the post left it as Nothing.
                    If IsNothing(ptsUser.UserDispensaries) Then
                        ptsUser.UserDispensaries = New List(Of UserDispensary)
                        ptsUser.UserDispensaries = u.UserDispensaries
                    End If
                    If IsNothing(ptsUser.UserViews) Then
                        ptsUser.UserViews = New List(Of UserView)
                        ptsUser.UserViews = u.UserViews
                    End If
                    ' Errors while adding stored claims are swallowed, so the view still draws
                    ' with whatever claims the posted user has.
                    If IsNothing(ptsUser.Claims) Then
                        For Each claim In u.Claims
                            Try
                                ptsUser.Claims.Add(u.Claims)
                            Catch ex As Exception

                            End Try

                        Next

                    End If
                    If IsNothing(ptsUser.UserWards) Then
                        ptsUser.UserWards = New List(Of UserWard)
                        ptsUser.UserWards = u.UserWards
                    End If
                    If IsNothing(ptsUser.UserAudits) Then
                        ptsUser.UserAudits = New List(Of UserAudit)
                        ptsUser.UserAudits = u.UserAudits
                    End If

                    ' Gives Nothing when the user has no DISPENSARYSTAFF claim.
                    ViewBag.DispensaryStaff = ptsUser.Claims.Where(Function(c) c.ClaimType = "DISPENSARYSTAFF").Select(Function(c) c.ClaimValue).FirstOrDefault

                    Return PartialView(ptsUser)
                Catch ex As Exception
                    'return error to user
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch ex2 As Exception
                    End Try
                    ModelState.AddModelError("", "Unable to save changes")
                    Return PartialView(ptsUser)

                End Try
             Else
                ' An invalid posted model is returned as is, without reading or writing the
                ' database.
                Return PartialView(ptsUser)
            End If

        End Using
    End Function
    '
    ' POST: /Users/Delete/5
    <HttpPost()>
    <ValidateAntiForgeryToken()>
    <ActionName("Delete")>
    Public Function DeleteConfirm(ByVal id As String) As ActionResult

        ' Every failure, including failures inside the transaction, ends in the catch below and
        ' reaches the client as JSON with the exception message.
        Try
            ' The rows are removed on the user manager's own context, so one transaction holds
            ' them and the account.
            Dim db = HttpContext.GetOwinContext().Get(Of ApplicationDbContext)()
            ' The transaction begins before the permission check; a Forbidden return disposes it
            ' without a commit, so nothing is changed.
            Using scope = db.Database.BeginTransaction()
                Dim currentIdentity = TryCast(User.Identity, ClaimsIdentity)
                If currentIdentity.Claims.Where(Function(c) c.Type = "USERS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                'remove any userview, userward, userdispensary, password history
                Dim userDetails = db.GetUserDetails(id, True)

                'remove all the UserDispensaries
                For i = userDetails.UserDispensaries.Count() - 1 To 0 Step -1
                    ' Walking from the last index down keeps the indexes still to be visited valid
                    ' if removal shrinks the collection. The other three loops use the same order.
                    Dim ud = userDetails.UserDispensaries(i)

                    db.UserDispensaries.Remove(ud)

                Next

                'remove all the UserWards
                For i = userDetails.UserWards.Count() - 1 To 0 Step -1
                    Dim ud = userDetails.UserWards(i)

                    db.UserWards.Remove(ud)

                Next

                'remove all the user views
                For i = userDetails.UserViews.Count() - 1 To 0 Step -1
                    Dim ud = userDetails.UserViews(i)

                    db.UserViews.Remove(ud)

                Next

                'remove the user password history
                For i = userDetails.PasswordHistory.Count() - 1 To 0 Step -1
                    Dim ph = userDetails.PasswordHistory(i)

                    db.PTSUserPasswords.Remove(ph)

                Next

                ' Dependent rows are saved before the login account is deleted. The transaction
                ' commits them only when deleting the account succeeds.
                db.SaveChanges()

            ' The account is looked up only after the dependent rows are saved inside the open
            ' transaction.
            Dim manager = HttpContext.GetOwinContext().GetUserManager(Of ApplicationUserManager)
            Dim aspuser = manager.FindById(id)

            ' If no account exists, failure is returned and the transaction is disposed
            ' uncommitted, which rolls back the dependent-row deletes.
            If Not IsNothing(aspuser) Then

                Dim aspuserResult = manager.Delete(aspuser)

                If aspuserResult.Succeeded Then
                    ' This commit is the only one; every other exit leaves the removed rows rolled
                    ' back.
                    scope.Commit()
                    Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
                Else
                    ' Only the first error from the identity result is passed to the client.
                    Return Json(New With {.success = False, .[error] = aspuserResult.Errors.ElementAtOrDefault(0).ToString}, JsonRequestBehavior.AllowGet)
                End If

            Else
                Return Json(New With {.success = False, .[error] = My.Resources.DisplayResources.InvalidUser}, JsonRequestBehavior.AllowGet)
            End If
            End Using

        Catch ex As Exception

            Try
                Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
            Catch ex2 As Exception
            End Try

            ' The raw exception message is sent to the client in the error field.
            Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)

        End Try

    End Function
    ''' <summary>
    ''' Returns the keyvaluepairs matching the given criteria to populate the Users Lookup
    ''' </summary>
    Function UsersSearch(q As String) As JsonResult
        Using db As New ApplicationDbContext

            ' In Visual Basic a Nothing string equals "", so a missing q also returns Nothing,
            ' which MVC sends as an empty response.
            If q = "" Then

                Return Nothing

            Else

                ' The search is run for the signed-in user's id, so results depend on who is
                ' asking.
                Dim data = db.SearchUsersForUser(User.Identity.GetUserId(), q)

                Return Json(data, JsonRequestBehavior.AllowGet)

            End If

        End Using
    End Function

End Class
End Namespace
