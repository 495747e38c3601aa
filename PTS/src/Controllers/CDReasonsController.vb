Imports System.Data.Entity
Imports System.Net
Imports System.Web.Mvc
Imports PTSModels
Imports System.Security.Claims
Imports Microsoft.AspNet.Identity
Imports Elmah

Namespace Controllers
''' <summary>
''' Serves the management screen for controlled-drug reasons for amendment: a page, a JSON search
''' limited to the signed-in user, and partial Edit views that return JSON on success. Each action
''' opens its own ApplicationDbContext and disposes it before returning. Create, the Edit post and
''' Delete answer 403 unless the user's CDREASONSFORAMENDMENT claim is ADMIN. ViewBag.canDelete
''' tells the Edit partial whether any ward stock transaction still references the reason.
''' </summary>
Public Class CDReasonsController
    Inherits System.Web.Mvc.Controller

    ' GET: /CDReasons
    Function Index() As ActionResult
        Return View()
    End Function

    ' GET: CDReasons/CDReasonsSearch?q={searchvalue}
    Function CDReasonsSearch(q As String) As JsonResult
        Using db As New ApplicationDbContext
            ' In Visual Basic a Nothing string equals the empty string, so a missing or empty q
            ' skips the search. Returning Nothing from an action gives an empty response rather
            ' than JSON.
            If q <> "" Then
                ' Results are filtered by the current user's id as well as by the search term.
                Dim searchResults = db.SearchCDReasonsForAmendmentForUser(User.Identity.GetUserId, q)
                Return Json(searchResults, JsonRequestBehavior.AllowGet)
            Else
                Return Nothing
            End If
        End Using

    End Function

    ' GET: CDReasons/Edit/5
    Function Edit(id As Integer?) As ActionResult
        If IsNothing(id) Then
            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If
        Using db As New ApplicationDbContext
            Dim reason As CDReasonForAmendment = db.GetReasonForAmendment(id)
            If IsNothing(reason) Then
                Return HttpNotFound()
            Else
                ' canDelete becomes false once any ward stock transaction references this reason.
                ' For example, a single transaction with CDReasonForAmendmentID 5 makes the count
                ' 1 for id 5.
                If db.WardStockTransactions.Count(Function(w) w.CDReasonForAmendmentID = id) > 0 Then
                    ViewBag.canDelete = False
                Else
                    ViewBag.canDelete = True
                End If

                Return PartialView(reason)
            End If
        End Using
    End Function

    ' POST: CDReasons/Edit/5
    <HttpPost()> _
    <ValidateAntiForgeryToken()> _
    Function Edit(reason As CDReasonForAmendment) As ActionResult
        Using db As New ApplicationDbContext

            Dim claimsIdentity = TryCast(User.Identity, ClaimsIdentity)
            Dim RoleClaim = claimsIdentity.Claims
            Dim permissions = RoleClaim.Where(Function(c) c.Type = "CDREASONSFORAMENDMENT").Select(Function(c) c.Value)

            ' Only the first claim of that type is compared. A user with no such claim gets
            ' Nothing, which differs from ADMIN, so that user is refused too.
            If permissions.FirstOrDefault <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                'User not authorised to edit reasons
            End If

            If ModelState.IsValid Then
                ' Marking the posted entity as Modified makes SaveChanges write all of its
                ' columns, not only the changed ones.
                db.Entry(reason).State = EntityState.Modified
                db.SaveChanges()
                Return Json(New With {.success = True}, JsonRequestBehavior.AllowGet)

            End If
            ' This is reached only when validation fails. The partial is shown again with its
            ' errors, so canDelete must be worked out again as in the GET.
            If db.WardStockTransactions.Count(Function(w) w.CDReasonForAmendmentID = reason.CDReasonForAmendmentID) > 0 Then
                ViewBag.canDelete = False
            Else
                ViewBag.canDelete = True
            End If

            Return PartialView(reason)
        End Using
    End Function

    Function Create() As ActionResult
        Using db As New ApplicationDbContext

            Dim claimsIdentity = TryCast(User.Identity, ClaimsIdentity)
            Dim RoleClaim = claimsIdentity.Claims
            Dim permissions = RoleClaim.Where(Function(c) c.Type = "CDREASONSFORAMENDMENT").Select(Function(c) c.Value)

            If permissions.FirstOrDefault <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                'User not authorised to edit reasons
            End If

            ' The record is saved before anyone edits it, so each Create call adds a row with
            ' these defaults even if it is never edited afterwards.
            Dim reason As New CDReasonForAmendment With {.ApplicableRegisters = CDReasonForAmendment.ApplicableRegister.Dispensary, .Description = "New Reason for Amendment/Removal/Destruction", .Type = CDReasonForAmendment.AmendmentType.Amendment}
            Try
                db.CDReasonsForAmendment.Add(reason)
                db.SaveChanges()

                ' Reloading by the generated key returns the stored record in the same form that
                ' Edit loads.
                reason = db.GetReasonForAmendment(reason.CDReasonForAmendmentID)

            Catch ex As Exception
                Try
                    ' The inner Try stops a failure in Elmah logging from replacing the BadRequest
                    ' response.
                    ErrorSignal.FromCurrentContext.Raise(ex)
                Catch ex2 As Exception

                End Try
                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            End Try

            ' A row created just now has no transactions referencing it yet, so deletion is
            ' allowed without counting.
            ViewBag.canDelete = True
            Return PartialView("Edit", reason)
        End Using
    End Function

    ' POST: CDReasons/Delete/5
    <ActionName("Delete")> _
    <HttpPost()> _
    <ValidateAntiForgeryToken()> _
    Function DeleteConfirmed(id As Integer) As ActionResult
        Using db As New ApplicationDbContext

            Dim claimsIdentity = TryCast(User.Identity, ClaimsIdentity)
            Dim RoleClaim = claimsIdentity.Claims
            Dim permissions = RoleClaim.Where(Function(c) c.Type = "CDREASONSFORAMENDMENT").Select(Function(c) c.Value)

            If permissions.FirstOrDefault <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                'User not authorised to edit reasons
            End If

            Dim reason As CDReasonForAmendment = db.GetReasonForAmendment(id)
            Try
                db.CDReasonsForAmendment.Remove(reason)
                db.SaveChanges()
                Return Json(New With {.success = True, .error = ""}, JsonRequestBehavior.AllowGet)
            Catch ex As Exception
                Try
                    ErrorSignal.FromCurrentContext.Raise(ex)
                Catch ex2 As Exception

                End Try
                ' Failures are reported in the JSON body rather than by status code, and the body
                ' carries the exception message.
                Return Json(New With {.success = False, .error = ex.Message}, JsonRequestBehavior.AllowGet)
            End Try
        End Using
    End Function

End Class
End Namespace
