' Shows the edit form for one user. It rejects a missing id and passes the signed-in user's id to
' the view. It then loads the edited user and fills the ViewBag with select lists and flags: job
' roles, printers, prescription types and wards, each scoped to that user and preselecting any
' stored default. It also adds dispensary and ward counts, whether the user can be deleted, and
' their dispensary-staff claim. Everything is read from one ApplicationDbContext that lives for
' the whole request.
Imports System.Data.Entity
Imports System.Net
Imports System.Security.Claims
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports PTSModels

Namespace Controllers
    Partial Public Class UsersController
        Inherits System.Web.Mvc.Controller


        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Load The edit page with all the parameters.
        ''' </summary>
        ''' <param name="id">user id</param>
        ''' <returns>Action Result for edit pages</returns>
        ''' <history>
        ''' 	Added Documentant	12/09/2014	10:31 AM
        ''' </history>
        ''' <remarks>
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        '
        ' GET: /Users/Edit/Id
        Function Edit(id As String) As ActionResult

            ' Only a missing id gives 400. An id that matches no user gets 404 further down.
            If IsNothing(id) Then
                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            End If

            ' This is the signed-in user's id, kept apart from the id being edited, so the view
            ' can compare the two.
            ViewBag.currentUserId = TryCast(User.Identity, ClaimsIdentity).GetUserId

            Using context As New ApplicationDbContext
                checkUserClaims(id)
                Dim eduser = context.GetUserDetails(id, True)

                If IsNothing(eduser) Then
                    Return HttpNotFound()
                End If

                ' Each pair of branches differs only in the selected value. A default is
                ' preselected only when the related entity is loaded; otherwise the list shows no
                ' selection.
                If Not IsNothing(eduser.JobRole) Then
                    ViewBag.jobroles = New SelectList(context.GetJobRoles(Nothing), "JobRoleID", "Description", eduser.JobRoleID)
                Else
                    ViewBag.jobroles = New SelectList(context.GetJobRoles(Nothing), "JobRoleID", "Description")
                End If
                If Not IsNothing(eduser.DefaultBookinPrinter) Then
                    ViewBag.printers = New SelectList(context.GetPrintersForUser(id, -1, -1), "PrinterID", "Description", eduser.DefaultBookinPrinter.PrinterID)
                Else
                    ViewBag.printers = New SelectList(context.GetPrintersForUser(id, -1, -1), "PrinterID", "Description")
                End If
                If Not IsNothing(eduser.DefaultBookinPrescriptionType) Then
                    ' Only prescription types the edited user may Create are offered.
                    ViewBag.types = New SelectList(context.getPrescriptionTypeListForUser(id, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, False, 0), "PrescriptionTypeID", "Description", eduser.DefaultBookinPrescriptionType.PrescriptionTypeID)
                Else
                    ViewBag.types = New SelectList(context.getPrescriptionTypeListForUser(id, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, False, 0), "PrescriptionTypeID", "Description")
                End If

                If Not IsNothing(eduser.DefaultBookinWard) Then
                    ViewBag.wards = New SelectList(context.GetWardListForUser(id, False), "WardID", "Description", eduser.DefaultBookinWard.WardID)
                Else
                    ViewBag.wards = New SelectList(context.GetWardListForUser(id, False), "WardID", "Description")
                End If

                ViewBag.noOfDispensaries = context.Dispensaries.Count
                ViewBag.noOfWards = context.Wards.Count

                ' The query is deferred and runs in the database when Count is called. One event
                ' for this user, for example, gives a count of 1, so candelete is False.
                Dim events = From r In context.Events Where r.PTSUserID = eduser.Id
                If events.Count > 0 Then
                    ViewBag.candelete = False
                Else
                    ViewBag.candelete = True
                End If
                ' Takes the value of the first DISPENSARYSTAFF claim, or Nothing when the user has
                ' no such claim.
                ViewBag.DispensaryStaff = eduser.Claims.Where(Function(c) c.ClaimType = "DISPENSARYSTAFF").Select(Function(c) c.ClaimValue).FirstOrDefault
                Return PartialView(eduser)
            End Using

        End Function

    End Class
End Namespace
