Imports System.Web.Mvc
Imports System.Net
Imports PTSModels
Imports PTS.My.Resources
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity
Imports System.Security.Claims
Imports Elmah

Namespace Controllers
Public Class RegimensController
    Inherits System.Web.Mvc.Controller

    ' GET: /Regimens
    Function Index() As ActionResult
        Return View()
    End Function

    ''' <summary>
    ''' Returns a JsonResult containing IEnumerable of KeyValuePairs 
    ''' </summary>
    ''' <param name="q">Search string provided by Select2 dropdown</param>
    ''' <returns>JsonResult containing IEnumerable of KeyValuePairs</returns>
    Function RegimensSearch(q As String) As JsonResult
        Using db As New ApplicationDbContext
            ' VB string comparison treats Nothing as "", so both a missing and an empty q end here
            ' with no JSON.
            If q <> "" Then
                ' Matches are limited to regimens the signed-in user may see, by user id.
                Dim l As IEnumerable(Of KeyValuePair(Of String, String)) = db.SearchRegimensForUser(User.Identity.GetUserId(), q)
                Return Json(l, JsonRequestBehavior.AllowGet)
            Else
                ' MVC turns a Nothing result into an empty response.
                Return Nothing
            End If
        End Using
    End Function

    ' GET: Regimens/Edit/5
    Function Edit(id As Integer?) As ActionResult
        ' A missing id gives 400, an unknown id gives 404.
        If IsNothing(id) Then
            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If
        Using db As New ApplicationDbContext
            Dim regimen As Regimen = db.GetRegimen(id)
            If IsNothing(regimen) Then
                Return HttpNotFound()
            End If
            ViewBag.canDelete = True
            Return PartialView(regimen)
        End Using
    End Function

    ' POST: Regimens/Edit/5
    <HttpPost()>
    <ValidateAntiForgeryToken()>
    Public Function Edit(ByVal regimen As Regimen) As ActionResult
        Using db As New ApplicationDbContext
            ' Only a "REGIMENS" claim whose value is exactly "ADMIN" passes; with no such claim
            ' FirstOrDefault gives Nothing, which VB compares as "" and so redirects.
            If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "REGIMENS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN") Then
                Return RedirectToAction("Index", "Regimens")
            End If

            ' A valid model returns JSON, an invalid one re-renders the editor, so the client must
            ' tell the two response types apart.
            If (ModelState.IsValid) Then
                ' Marking the whole entity Modified writes every mapped column from the posted
                ' values, not just the changed ones.
                db.Entry(regimen).State = EntityState.Modified
                db.SaveChanges()
                Return Json(New With {.success = True}, JsonRequestBehavior.AllowGet)
            End If

            ViewBag.canDelete = True
            Return PartialView(regimen)
        End Using
    End Function

    ' GET: Regimens/Create
    Function Create() As ActionResult
        Using db As New ApplicationDbContext
            If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "REGIMENS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN") Then
                Return RedirectToAction("Index", "Regimens")
            End If

            'Create new Regimen with default description and save to DB
            Dim newRegimen As New Regimen With {
                .Description = DisplayResources._New & " " & DisplayResources.Regimen
            }
            Try
                db.Regimens.Add(newRegimen)
                db.SaveChanges()

                ' SaveChanges fills RegimenID with the key the database assigned, so the reload
                ' finds the row just inserted.
                newRegimen = db.GetRegimen(newRegimen.RegimenID)
            Catch ex As Exception
                Try
                    ' Signal Elmah for error logging
                    ErrorSignal.FromCurrentContext.Raise(ex)
                Catch exi As Exception
                    ' Suppress signalling failure
                End Try
                ' The exception is logged above; the client only gets a 400 with no detail.
                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            End Try

            ' Send the user to the editor with the new Regimen so that the description may be changed
            ViewBag.canDelete = True
            Return PartialView("Edit", newRegimen)
        End Using
    End Function

    ' POST: Regimens/Delete/5
    <HttpPost()>
    <ValidateAntiForgeryToken()>
    <ActionName("Delete")>
    Function DeleteConfirmed(id As Long) As ActionResult
        Using db As New ApplicationDbContext
            If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "REGIMENS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN") Then
                Return RedirectToAction("Index", "Regimens")
            End If

            Dim regimen As Regimen = db.GetRegimen(id)

            ' Delete all RegimenItems in Regimen from db
            Try
                Using tx = db.Database.BeginTransaction()
                Dim regimenItemsToDelete As List(Of RegimenItem) = db.RegimenItems.Where(Function(i) i.RegimenID = id).ToList()
                ' The items are marked deleted and saved before the regimen is removed, so no
                ' RegimenItem row still carries this RegimenID when the regimen row goes.
                For i As Integer = regimenItemsToDelete.Count - 1 To 0 Step -1
                    db.Entry(regimenItemsToDelete.Item(i)).State = Entity.EntityState.Deleted
                Next
                db.SaveChanges()

                ' Delete the Regimen from db
                db.Regimens.Remove(regimen)
                db.SaveChanges()
                tx.Commit()
                End Using

                ' The client reads success from the JSON body; failures below also answer with
                ' HTTP 200 and put the exception message in error.
                Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
            Catch ex As Exception
                Try
                    ' Signal Elmah for error logging
                    ErrorSignal.FromCurrentContext.Raise(ex)
                Catch exi As Exception
                    ' Suppress signalling failure
                End Try
                Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
            End Try
        End Using
    End Function


    Function CreateRegimenItem(regimenId As Integer) As ActionResult
        'Retrieve list of possible PrescriptionTypes
        Using db As New ApplicationDbContext
            ' Types flagged isRegimen are left out, so a regimen cannot be offered as an item of
            ' another regimen.
            ViewBag.PrescriptionTypes = db.getPrescriptionTypeListForUser(User.Identity.GetUserId(), PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True).Where(Function(r) r.isRegimen = False).ToList()

            ViewBag.regimenId = regimenId
            Return PartialView("CreateRegimenItem")
        End Using
    End Function


    ''' <summary>
    ''' Adds the RegimenItem to its Regimen 
    ''' and then reloads the regimenItems partial view. 
    ''' </summary>
    ''' <param name="regimenItem">RegimenItem to be added to Regimen</param>
    ''' <returns>PartialViewResult of RegimenItems table</returns>
    <HttpPost()>
    <ValidateAntiForgeryToken()>
    Function AddRegimenItemToRegimen(ByVal regimenItem As RegimenItem) As ActionResult
        Using db As New ApplicationDbContext
            If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "REGIMENS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN") Then
                ' These item actions answer 403 instead of redirecting, since the caller expects a
                ' partial view or a status code.
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            ' Get the Regimen from the Db
            Dim regimen As Regimen = db.GetRegimen(regimenItem.RegimenID)

            If Not IsNothing(regimen) Then
                ' Add the RegimenItem to its Regimen
                regimen.RegimenItems.Add(regimenItem)
            Else
                Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
            End If

            ' Adding through the tracked regimen's collection makes SaveChanges insert the new
            ' RegimenItem.
            db.SaveChanges()

            ' Get the Regimen from the Db so that we have the database RegimenItemIDs
            regimen = db.GetRegimen(regimenItem.RegimenID)

            ViewBag.regimenId = regimen.RegimenID

            Return PartialView("RegimenItemsList", regimen.RegimenItems.ToList())
        End Using

    End Function

    ''' <summary>
    ''' Removes the RegimenItem from the Regimen and returns the 
    ''' updated ListView for RegimenItems in the Regimen
    ''' </summary>
    ''' <param name="regimenId">ID of regimen</param>
    ''' <param name="regimenItemId">Database ID of regimen item (RegimenItem)</param>
    ''' <returns>PartialViewResult of RegimenItems table</returns>
    <HttpPost()>
    <ValidateAntiForgeryToken()>
    Function RemoveRegimenItemFromRegimen(regimenId As Integer, regimenItemId As Integer) As ActionResult
        Using db As New ApplicationDbContext
            If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "REGIMENS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN") Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            ' Get RegimenItem from database
            Dim regimenItem As RegimenItem = db.RegimenItems.FirstOrDefault(Function(r) r.RegimenItemID = regimenItemId)

            If Not IsNothing(regimenItem) Then
                ' Mark regimen item as deleted and save
                Try
                    ' A failed delete answers 500 and the list is not reloaded.
                    db.Entry(regimenItem).State = EntityState.Deleted
                    db.SaveChanges()
                Catch ex As Exception
                    Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                End Try
            Else
                ' An item id not found in the database answers 400.
                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            End If

            ' Get the Regimen from the Db so that the RegimenItems are refreshed
            Dim regimen As Regimen = db.GetRegimen(regimenId)

            ViewBag.regimenId = regimen.RegimenID

            Return PartialView("RegimenItemsList", regimen.RegimenItems.ToList())
        End Using
    End Function

End Class
End Namespace
