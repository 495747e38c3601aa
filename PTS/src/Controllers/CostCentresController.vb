' Manages cost centres: search, an edit form, creation and deletion. The mutating actions (POST
' Edit, Create and Delete) first require the first COSTCENTRES claim to be "ADMIN" and otherwise
' redirect to Index. Edit and Create both return the Edit partial, and ViewBag.canDelete is true
' only when no patient references the cost centre. Save failures go to Elmah, and any failure of
' that logging is swallowed so that the original error is still reported to the client.
Imports System.Data.Entity
Imports System.Net
Imports System.Security.Claims
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports PTSModels
Imports Elmah
Imports System.Drawing.Imaging

Namespace Controllers

Public Class CostCentresController
    Inherits System.Web.Mvc.Controller

    ' GET: /CostCentres
    Function Index() As ActionResult
        Return View()
    End Function
    '
    ' GET: /CostCentres/
    Function CostCentresSearch(q As String) As JsonResult
        ' A q that is Nothing or empty returns Nothing instead of JSON.
        Using dbpatients As New ApplicationDbContext
            If Not q = "" Then
                Dim costcentres = dbpatients.SearchCostCentresForUser(User.Identity.GetUserId, q)
                Return Json(costcentres, JsonRequestBehavior.AllowGet)
            End If
            Return Nothing
        End Using
    End Function

    '
    ' GET: /CostCentre/Edit
    Function Edit(ByVal id As String) As ActionResult
        ' A missing id gives 400, and an unknown id gives 404.
        If IsNothing(id) Then
            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If
        Using db As New ApplicationDbContext
            Dim costcentre As CostCentre = db.GetCostCentre(id)
            If IsNothing(costcentre) Then
                Return HttpNotFound()
            End If
            ' Deletion is offered only when no patient row uses this cost centre.
            Dim c = (From p In db.Patients Where p.CostCentreID = id).Count
            If c > 0 Then
                ViewBag.canDelete = False
            Else
                ViewBag.canDelete = True
            End If
            Return PartialView(costcentre)
        End Using
    End Function

    '
    ' POST: /CostCentre/Edit
    <HttpPost(), ValidateAntiForgeryToken()>
    Function Edit(ByVal costcentre As CostCentre) As ActionResult
        Using db As New ApplicationDbContext
            Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
            ' With no COSTCENTRES claim, role is Nothing, which is not "ADMIN", so the user is
            ' redirected.
            Dim role = (From c In claims Where c.Type = "COSTCENTRES" Select c.Value).FirstOrDefault
            If Not role = "ADMIN" Then
                Return RedirectToAction("Index", "CostCentres")
            End If
            ' oldid is the key the record had before editing, read from the request; comparing it
            ' with the posted key decides between an update and a re-key.
            Dim oldid = Request("oldid")
            If ModelState.IsValid Then
                Try
                    ' A changed key is handled by inserting a new row and then deleting the old
                    ' one. If the new key is taken, a model error is added, the model's key goes
                    ' back to oldid, and Exit Try skips to re-rendering the form.
                    If Not (oldid = costcentre.CostCentreID) Then
                        Dim cc = db.GetCostCentre(costcentre.CostCentreID)
                        If Not IsNothing(cc) Then
                            ModelState.AddModelError("CostCentreID", "A Cost Centre with ID " & cc.CostCentreID & " already exists.")
                            costcentre.CostCentreID = oldid
                            Exit Try
                        End If
                        ModelState.Clear()
                        db.CostCentres.Add(New CostCentre() With {.CostCentreID = costcentre.CostCentreID, .Description = costcentre.Description, .Active = costcentre.Active})
                        db.SaveChanges()
                        ' The old row is removed only after the new row is saved, and only if the
                        ' old row still exists.
                        Dim ccd = db.GetCostCentre(oldid)
                        If Not IsNothing(ccd) Then
                            db.CostCentres.Remove(ccd)
                            db.SaveChanges()
                        End If
                    Else
                        ' With an unchanged key, the posted object is attached as Modified, so all
                        ' of its fields overwrite the stored row.
                        db.Entry(costcentre).State = EntityState.Modified
                        db.SaveChanges()
                    End If
                    ' Success returns JSON; a validation or save failure falls through and returns
                    ' the form with its errors.
                    Return Json(New With {.success = True}, JsonRequestBehavior.AllowGet)
                Catch ex As Exception
                    Try
                        ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch ex1 As Exception

                    End Try
                    ModelState.AddModelError("", ex.Message)
                End Try
            End If
            ' Counts patients again against the model's current key, which may have been reset to
            ' oldid above.
            Dim patientCount = (From p In db.Patients Where p.CostCentreID = costcentre.CostCentreID).Count
            If patientCount > 0 Then
                ViewBag.canDelete = False
            Else
                ViewBag.canDelete = True
            End If
            Return PartialView(costcentre)
        End Using
    End Function

    '
    ' GET: /CostCentre/Create
    Function Create() As ActionResult
        Using db As New ApplicationDbContext
            Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
            Dim role = (From c In claims Where c.Type = "COSTCENTRES" Select c.Value).FirstOrDefault
            If Not role = "ADMIN" Then
                Return RedirectToAction("Index", "CostCentres")
            End If
            ' The first candidate ID is the row count plus one, increased until no row has it. For
            ' example, with IDs "1", "2" and "4", the count is 3, so the candidate starts at 4,
            ' which is taken, and "5" is used.
            Dim ccid = db.CostCentres.Count + 1
            While True
                Dim t = db.GetCostCentre(CStr(ccid))
                If IsNothing(t) Then
                    Exit While
                End If
                ccid = ccid + 1
            End While
            ' The new row is saved at once, so the Edit form that follows works on an existing
            ' record.
            Dim costcentre = New CostCentre() With {.CostCentreID = ccid.ToString, .Description = My.Resources.DisplayResources._New & " " & My.Resources.DisplayResources.CostCentre}
            Try
                db.CostCentres.Add(costcentre)
                db.SaveChanges
                costcentre = db.GetCostCentre(costcentre.CostCentreID)
            Catch ex As Exception
                Try
                    ErrorSignal.FromCurrentContext.Raise(ex)
                Catch ex1 As Exception

                End Try
                ' A failed insert returns 400 instead of a form.
                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            End Try
            ' A newly created cost centre has no patients, so it can be deleted.
            ViewBag.canDelete = True
            Return PartialView("Edit", costcentre)
        End Using
    End Function

    ''' <summary>
    ''' If no row has the id, costcentre is Nothing and Remove throws inside the Try, so the client
    ''' gets success False with the exception's message.
    ''' </summary>
    <HttpPost(), ValidateAntiForgeryToken()>
    <ActionName("Delete")>
    Function DeleteConfirmed(ByVal id As String) As ActionResult
        Using db As New ApplicationDbContext
            Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
            Dim role = (From c In claims Where c.Type = "COSTCENTRES" Select c.Value).FirstOrDefault
            If Not role = "ADMIN" Then
                Return RedirectToAction("Index", "CostCentres")
            End If
            Dim costcentre As CostCentre = db.GetCostCentre(id)
            Try
                db.CostCentres.Remove(costcentre)
                db.SaveChanges()
                Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
            Catch ex As Exception
                Try
                    ErrorSignal.FromCurrentContext.Raise(ex)
                Catch ex1 As Exception

                End Try

                Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
            End Try
        End Using
    End Function
End Class
End Namespace
