Imports PTSModels
Imports System.Data.Entity
Imports System.Net
Imports System.Web.Mvc
Imports Elmah
Imports System.Security.Claims
Imports Microsoft.AspNet.Identity

Namespace Controllers
''' <summary>
''' Serves drug records through MVC actions: JSON search, an edit form and its save,
''' create-or-rename, delete, adding and removing GTIN codes, and a filter list built from
''' comma-separated IDs. Each action opens its own ApplicationDbContext and disposes it before
''' returning. Every write action first reads the "DRUGS" claim and answers 403 unless its first
''' value is "ADMIN". Index, DrugsSearch, the GET Edit and GetDrugFiltersFromIds skip that check.
''' Edit, Create and the GTIN actions return partial views (Edit or DrugGTINList), so a page can
''' swap in the refreshed fragment.
''' </summary>
Public Class DrugsController
    Inherits System.Web.Mvc.Controller

    ' GET: /Drugs
    Function Index() As ActionResult
        Return View()
    End Function

    ''' <summary>
    ''' Return a set of drug codes and descriptions that can be used by the search box.
    ''' </summary>
    Function DrugsSearch(q As String) As JsonResult
        Using db = New PTSModels.ApplicationDbContext


                ' VB treats Nothing as equal to "", so a missing or empty query skips the search
                ' and the action returns Nothing rather than an empty JSON array.
                If q <> "" Then
                ' The search is scoped to the current user's ID, reads from the drugs table and
                ' asks for all controlled-drug categories and both ward stock kinds.
                Dim data = db.SearchDrugsForUser(User.Identity.GetUserId, q, PrescriptionType.DrugSourceLists.DrugsTable, True, 0, 0, CInt(Drug.ControlledDrugCategory.All), PrescriptionType.WardDrugStocks.Both)
                    Return Json(data, JsonRequestBehavior.AllowGet)
                End If
        End Using
        Return Nothing
    End Function
    ''' <summary>
    ''' View a drug description and edit it
    ''' </summary>
    Function Edit(id As String) As ActionResult
        If IsNothing(id) Then Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)

        Using db = New PTSModels.ApplicationDbContext
            Dim drug = db.GetDrug(id)
            If IsNothing(drug) Then Return HttpNotFound()
            ' Deletion is offered only when no PatientDrugs row references this drug; the partial
            ' view reads canDelete.
            If db.PatientDrugs.Count(Function(p) p.DrugID = id) > 0 Then
                ViewBag.canDelete = False
            Else
                ViewBag.canDelete = True
            End If
            ' The count is handed to the view separately from the drug model.
            ViewBag.noOfGTINs = drug.GTINs.Count
            Return PartialView(drug)
        End Using
    End Function

    ''' <summary>
    ''' Saves edit to the drug object
    ''' </summary>
    <HttpPost()>
    <ValidateAntiForgeryToken()>
    Function Edit(drug As PTSModels.Drug) As ActionResult
        Using db = New PTSModels.ApplicationDbContext
            'Only admin users are allowed to create/edit drugs
            Dim claims As ClaimsIdentity = TryCast(User.Identity, ClaimsIdentity)
            ' FirstOrDefault gives Nothing when the user has no DRUGS claim, and Nothing <>
            ' "ADMIN" is True, so such users also get 403; only the first DRUGS claim is compared.
            If claims.Claims.Where(Function(c) c.Type = "DRUGS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)

            If ModelState.IsValid Then
                ' Missing DoseUnits and Strength are stored as empty strings rather than nulls.
                If IsNothing(drug.DoseUnits) Then drug.DoseUnits = ""
                If IsNothing(drug.Strength) Then drug.Strength = ""
                ' Attaching the posted object as Modified writes every scalar property exactly as
                ' it was posted, without loading the stored row first.
                db.Entry(drug).State = EntityState.Modified
                db.SaveChanges()
                Return Json(New With {.success = True}, JsonRequestBehavior.AllowGet)
            Else
                ' On a validation failure the form is re-rendered, and here canDelete comes from
                ' PrescriptionNotes references (dispensed or requested), whereas the GET Edit
                ' checks PatientDrugs.
                If db.PrescriptionNotes.Count(Function(p) p.DrugDispensedID = drug.DrugID Or p.DrugRequestedID = drug.DrugID) > 0 Then
                    ViewBag.canDelete = False
                Else
                    ViewBag.canDelete = True
                End If
                ' GTINs are not part of the posted form, so they are reloaded from the stored drug
                ' to fill the list and its count.
                drug.GTINs = db.GetDrug(drug.DrugID).GTINs
                ViewBag.noOfGTINs = drug.GTINs.Count
                Return PartialView(drug)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Create a new drug. 
    ''' </summary>
    <HttpPost()>
    <ValidateAntiForgeryToken()>
    Function Create(drugID As String, description As String) As ActionResult
        Using db = New PTSModels.ApplicationDbContext
            'Only admin users are allowed to create/edit drugs
            Dim claims As ClaimsIdentity = TryCast(User.Identity, ClaimsIdentity)
            If claims.Claims.Where(Function(c) c.Type = "DRUGS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)

            ' An existing ID only gets its description replaced; a new ID creates a drug with
            ' defaults: Schedule 3 no-register category, "doses" units, "?" strength, not
            ' discontinued, witness required.
            Dim drug As PTSModels.Drug = db.GetDrug(drugID)
            If IsNothing(drug) Then
                drug = New PTSModels.Drug With {
                    .DrugID = drugID,
                    .Description = description,
                    .ControlledDrug = PTSModels.Drug.ControlledDrugCategory.Schedule_3_CD_No_Register,
                    .Discontinued = False,
                    .DoseUnits = "doses",
                    .Strength = "?",
                    .RequiresWitness = True
                }
                db.Drugs.Add(drug)
            Else
                drug.Description = description
                db.Entry(drug).State = EntityState.Modified
            End If

            Try
                db.SaveChanges()
                ' Re-reading after the save makes the Edit view show the stored state; if
                ' SaveChanges throws, this is skipped and the unsaved in-memory drug is shown
                ' instead.
                drug = db.GetDrug(drugID)
            Catch ex As Exception
                Try
                    ' A failure to log is swallowed so the action still returns its view.
                    ErrorSignal.FromCurrentContext().Raise(ex)
                Catch : End Try
            End Try

            Return PartialView("Edit", drug)
        End Using
    End Function

    ''' <summary>
    ''' Delete a drug if nothing uses it 
    ''' </summary>
    <HttpPost()>
    <ValidateAntiForgeryToken()>
    <ActionName("Delete")>
    Function DeleteConfirmed(id As String) As ActionResult
        'Only admin users are allowed to create/edit drugs
        Dim claims As ClaimsIdentity = TryCast(User.Identity, ClaimsIdentity)
        ' Here the claim check runs before any context is opened.
        If claims.Claims.Where(Function(c) c.Type = "DRUGS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)

        Using db As New ApplicationDbContext
            Dim drug As Drug = db.GetDrug(id)
            Try
                ' Any exception from Remove or SaveChanges is logged and returned as success False
                ' with the exception message, instead of an HTTP error code.
                db.Drugs.Remove(drug)
                db.SaveChanges()
                Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
            Catch ex As Exception
                Try
                    ErrorSignal.FromCurrentContext().Raise(ex)
                Catch : End Try
                Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
            End Try
        End Using
    End Function

#Region "Drug GTINs"

    ''' <summary>
    ''' Adds a GTIN to a drug and displays the drug's GTINs.
    ''' </summary>
    <HttpPost()>
    <ValidateAntiForgeryToken()>
    Function AddGTINToDrug(drugID As String, GTIN As String) As ActionResult
        Using db = New ApplicationDbContext()
            'Only admin users are allowed to create/edit drugs
            Dim claims As ClaimsIdentity = TryCast(User.Identity, ClaimsIdentity)
            If claims.Claims.Where(Function(c) c.Type = "DRUGS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)

            Dim drug As Drug = db.GetDrug(drugID)
            ' The GTIN is looked up across all drugs, so a code already assigned to any drug gives
            ' 400 before the target drug is even checked.
            Dim drugGTIN As PTSModels.GTIN = db.GTINs.FirstOrDefault(Function(g) g.GTINID = GTIN)

            If IsNothing(drugGTIN) Then
                ' The new GTIN's Description is simply the code itself.
                drugGTIN = New PTSModels.GTIN With {
                    .Description = GTIN,
                    .DrugID = drugID,
                    .GTINID = GTIN
                }
            Else : Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            End If

            If Not IsNothing(drug) Then
                ' Adding to the tracked drug's collection is what makes SaveChanges insert the new
                ' GTIN row.
                drug.GTINs.Add(drugGTIN)
                db.SaveChanges()
            Else
                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            End If

            Return PartialView("DrugGTINList", drug.GTINs.ToList)
        End Using
    End Function

    ''' <summary>
    ''' Removes a GTIN from a drug and displays the drug's remaining GTINs.
    ''' </summary>
    <HttpPost()>
    <ValidateAntiForgeryToken()>
    Function RemoveGTINFromDrug(drugID As String, GTIN As String) As ActionResult
        Using db = New ApplicationDbContext()
            'Only admin users are allowed to create/edit drugs
            Dim claims As ClaimsIdentity = TryCast(User.Identity, ClaimsIdentity)
            If claims.Claims.Where(Function(c) c.Type = "DRUGS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)

            Dim drug As Drug = db.GetDrug(drugID)
            If Not IsNothing(drug) Then
                Try
                    ' Find searches only this drug's loaded GTINs; if the code is not among them,
                    ' Entry receives Nothing and throws, which ends in the catch and a 500.
                    db.Entry(drug.GTINs.Find(Function(a) a.GTINID = GTIN)).State = EntityState.Deleted
                    db.SaveChanges()
                Catch ex As Exception
                    Try
                        ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch : End Try
                    Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                End Try
            Else : Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            End If
            ' The returned list is the drug's collection after the deleted GTIN has been saved.
            Return PartialView("DrugGTINList", drug.GTINs.ToList)
        End Using
    End Function

#End Region


    Function GetDrugFiltersFromIds(DrugIds As String, UniqueID As String) As PartialViewResult
        Try
            ' Empty items from leading, trailing or doubled commas are skipped; for example
            ' "A,,B," yields "A", "", "B", "" and only two lookups. A null DrugIds throws here and
            ' lands in the catch.
            Dim drugIDsArray As String() = DrugIds.Split(","c)
            Dim drugFilters As New List(Of DrugFilter)
            For Each item As String In drugIDsArray
                If item <> "" Then
                    ' A fresh context is opened per ID, and an unknown ID adds Nothing to the list
                    ' because FirstOrDefault finds no row.
                    Using db = New PTSModels.ApplicationDbContext
                        drugFilters.Add(db.Drugs.Where(Function(d) d.DrugID = item).Select(Function(x) New DrugFilter With {
                                  .DrugID = x.DrugID,
                                  .DrugDescription = x.Description
                              }).FirstOrDefault)
                    End Using
                End If
            Next
            ' UniqueID is passed through to the partial view unchanged.
            ViewBag.UniqueID = UniqueID
            Return PartialView("DrugFilterList", drugFilters)
        Catch ex As Exception
            ' Any failure renders the same partial view with no model at all.
            Return PartialView("DrugFilterList")
        End Try
    End Function

End Class

End Namespace
