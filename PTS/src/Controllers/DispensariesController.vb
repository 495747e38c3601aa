Imports System.Net
Imports System.Data.Entity
Imports System.Security.Claims
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity

Namespace Controllers

    ''' <summary>
    ''' Serves the dispensary administration screens: it reads and edits a dispensary's settings and
    ''' manages the printers, drugs, bank holidays, prescription types, wards and users linked to
    ''' it. Each action except Index opens its own ApplicationDbContext in a Using block and loads
    ''' the dispensary through GetDispensary. The write actions change a navigation collection, call
    ''' SaveChanges and render a list partial view from that same context, so the page can swap in
    ''' the refreshed fragment. Every action that changes data first reads the caller's DISPENSARIES
    ''' claim and returns 403 unless the value is ADMIN. Edit, its POST counterpart and Create fill
    ''' the same ViewBag entries (counts plus the user, prescription type and activity select lists)
    ''' for the shared Edit partial view. Exceptions caught in the try blocks are raised to Elmah
    ''' and turned into an HTTP status code or a JSON error.
    ''' </summary>
    Public Class DispensariesController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' Returns the default view with no model.
        ''' </summary>
        Function Index() As ActionResult
            Return View()
        End Function

        ''' <summary>
        ''' Returns dispensary matches for the search text q as JSON key/value pairs, scoped to the
        ''' signed-in user's id. Because of DenyGet, MVC refuses to serve this JSON to a plain GET
        ''' request, so callers have to POST.
        ''' </summary>
        Function DispensariesSearch(q As String) As JsonResult
            Using db As New PTSModels.ApplicationDbContext()
                ' VB compares Nothing as equal to "", so a missing q also takes the Else branch.
                ' Returning Nothing from an action makes MVC send an empty response rather than an
                ' empty JSON array.
                If q <> "" Then
                    Dim kvps As IEnumerable(Of KeyValuePair(Of String, String)) = db.SearchDispensariesForUser(User.Identity.GetUserId, q)
                    Return Json(kvps, JsonRequestBehavior.DenyGet)
                Else
                    Return Nothing
                End If

            End Using
        End Function

        ' View for Dispensary
        ' GET: Admin/Dispensary/Edit/5
        Public Function Edit(ByVal id As Integer?) As ActionResult
            ' id is nullable so that a route without an id still binds; that case is rejected with
            ' 400 before any database work.
            If IsNothing(id) Then
                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            End If
            Using ctx As New PTSModels.ApplicationDbContext
                ' GetDispensary can yield Nothing, as the check below shows, and that becomes 404.
                Dim dispensary As PTSModels.Dispensary = ctx.GetDispensary(id)
                If IsNothing(dispensary) Then
                    Return HttpNotFound()
                End If
                ' canDelete is True only when no prescription row carries this DispensaryId; it is
                ' handed to the view through ViewBag.
                If ctx.Prescriptions.Where(Function(p) p.DispensaryId = id).Count > 0 Then
                    ViewBag.canDelete = False
                Else
                    ViewBag.canDelete = True
                End If
                ' Walks backwards so that RemoveAt does not shift the indexes still to be visited.
                ' Template users are removed from the in-memory collection only: this action never
                ' calls SaveChanges, so their links stay in the database.
                For i = dispensary.UserDispensaries.Count() - 1 To 0 Step -1
                    If dispensary.UserDispensaries(i).PTSUser.IsTemplate Then
                        dispensary.UserDispensaries.RemoveAt(i)
                    End If
                Next
                ' These three counts cover whole tables and are not filtered by this dispensary.
                ViewBag.noOfPrescriptionTypes = ctx.PrescriptionTypes.Count
                ViewBag.noOfPrinters = ctx.Printers.Count
                ViewBag.noOfWards = ctx.Wards.Count
                ' Produces one row per matching claim and excludes template users, so a user
                ' holding two DISPENSARYSTAFF=True claims would be counted twice.
                ViewBag.noOfUsers = (From u In ctx.Users
                                     From c In u.Claims
                                     Where (c.ClaimType = "DISPENSARYSTAFF" And c.ClaimValue = "True" And u.IsTemplate = False)).Count
                ' Builds the list of this dispensary's staff who have a non-empty EPrescribingID,
                ' with value = user Id and text = Name. It calls GetDispensary again instead of
                ' using the trimmed collection above, which is why the Where repeats the
                ' IsTemplate filter.
                ViewBag.Users = New SelectList((From u In ctx.GetDispensary(id).UserDispensaries
                                                From c In u.PTSUser.Claims
                                                Where c.ClaimType = "DISPENSARYSTAFF" And c.ClaimValue = "True" And u.PTSUser.EPrescribingID <> "" And Not u.PTSUser.IsTemplate
                                                Select value = u.PTSUser.Id, text = u.PTSUser.Name).ToList, "value", "text")
                ' Lists the prescription types linked to this dispensary, reached through each
                ' type's Dispensaries collection (a many-to-many relationship).
                ViewBag.PrescriptionTypes = New SelectList((From p In ctx.PrescriptionTypes
                                             From d In p.Dispensaries
                                             Where (d.DispensaryID = id)
                                             Select value = p.PrescriptionTypeID, text = p.Description).ToList(), "value", "text")
                ' Lists only activities flagged Instant that are not PrescriptionRelated, across
                ' all dispensaries.
                ViewBag.Activities = New SelectList((From a In ctx.Activities Where a.Instant = True And a.PrescriptionRelated = False
                                        Select value = a.ActivityID, text = a.Description).ToList(), "value", "text")

                ' The raw CDLICKEY app setting is passed to the view unchanged as UsingCDRegister.
                ViewBag.UsingCDRegister = ctx.GetAppSetting("CDLICKEY")
                ' Rendered as a partial view so the caller can place it inside an existing page.
                Return PartialView(dispensary)
            End Using
        End Function

        ' POST: Admin/Dispensary/Edit/5
        <System.Web.Mvc.HttpPost>
        <ValidateAntiForgeryToken()>
        Function Edit(dispensary As PTSModels.Dispensary) As ActionResult

            ' The admin check below reads only the first DISPENSARIES claim. When that claim is
            ' absent, FirstOrDefault yields Nothing, which VB compares as "", so the request is
            ' refused with 403.
            Using ctx As New PTSModels.ApplicationDbContext
                ' Return a HttpStatusCode Forbidden if not an admin user
                If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "DISPENSARIES").Select(Function(c) c.Value).FirstOrDefault) <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If
                ' A valid model is attached as Modified, which makes EF write every scalar column
                ' from the posted object; a field the form does not post is saved with its bound
                ' default. On success the client gets JSON success instead of HTML.
                If ModelState.IsValid Then
                    ctx.Entry(dispensary).State = EntityState.Modified
                    ctx.SaveChanges()
                    Return Json(New With {.success = True}, JsonRequestBehavior.DenyGet)
                End If

                ' From here on the model failed validation. The same ViewBag data as the GET Edit
                ' is rebuilt so the form can be shown again with its errors.
                If ctx.Prescriptions.Where(Function(p) p.DispensaryId = dispensary.DispensaryID).Count > 0 Then
                    ViewBag.canDelete = False
                Else
                    ViewBag.canDelete = True
                End If

                ViewBag.noOfPrescriptionTypes = ctx.PrescriptionTypes.Count
                ViewBag.noOfPrinters = ctx.Printers.Count
                ViewBag.noOfWards = ctx.Wards.Count
                ViewBag.noOfUsers = (From u In ctx.Users
                                     From c In u.Claims
                                     Where (c.ClaimType = "DISPENSARYSTAFF" And c.ClaimValue = "True" And u.IsTemplate = False)).Count
                ViewBag.Users = New SelectList((From u In ctx.GetDispensary(dispensary.DispensaryID).UserDispensaries
                                                From c In u.PTSUser.Claims
                                                Where c.ClaimType = "DISPENSARYSTAFF" And c.ClaimValue = "True" And u.PTSUser.EPrescribingID <> "" And Not u.PTSUser.IsTemplate
                                                Select value = u.PTSUser.Id, text = u.PTSUser.Name).ToList, "value", "text")
                ViewBag.PrescriptionTypes = New SelectList((From p In ctx.PrescriptionTypes
                                             From d In p.Dispensaries
                                             Where (d.DispensaryID = dispensary.DispensaryID)
                                             Select value = p.PrescriptionTypeID, text = p.Description).ToList(), "value", "text")
                ViewBag.Activities = New SelectList((From a In ctx.Activities Where a.Instant = True And a.PrescriptionRelated = False
                                        Select value = a.ActivityID, text = a.Description).ToList(), "value", "text")

                ViewBag.UsingCDRegister = ctx.GetAppSetting("CDLICKEY")

                ' The posted model's navigation collections are replaced by those of the stored
                ' dispensary, so the partial view lists the saved printers, prescription types,
                ' users and wards. o is only read; nothing is saved after this point.
                Dim o As PTSModels.Dispensary = ctx.GetDispensary(dispensary.DispensaryID)
                dispensary.DispensaryPrinters = o.DispensaryPrinters
                dispensary.PrescriptionTypes = o.PrescriptionTypes
                dispensary.UserDispensaries = o.UserDispensaries
                dispensary.Wards = o.Wards
                o = Nothing
                Return PartialView(dispensary)

            End Using
        End Function

        ' Get list of printers for adding to Dispensary
        Public Function GetDispensaryPrintersChooser(dispensaryId As Integer, userId As String) As PartialViewResult
            ' Renders the printer picker with whatever getRemainingPrintersForDispensary returns
            ' for this dispensary. The picker also receives the dispensary id through ViewBag.
            Using ctx As New PTSModels.ApplicationDbContext
                Dim remPrinters As IEnumerable(Of PTSModels.Printer) = ctx.getRemainingPrintersForDispensary(dispensaryId)
                ViewBag.DispensaryId = dispensaryId
                Return PartialView("ChooseDispensaryPrintersList", remPrinters)
            End Using
        End Function

        ' Get list of drugs for adding to Dispensary
        Public Function GetDispensaryDrugsChooser(dispensaryId As Integer, userId As String) As PartialViewResult
            Using ctx As New PTSModels.ApplicationDbContext
                ' Supplies the drug picker with the list getRemainingDrugsForDispensary returns
                ' for this dispensary.
                Dim remDrugs As IEnumerable(Of PTSModels.Drug) = ctx.getRemainingDrugsForDispensary(dispensaryId)
                Return PartialView("ChooseDispensaryDrugsList", remDrugs)
            End Using
        End Function

        ' Get list of Bank Holidays for adding to Dispensary
        Public Function GetDispensaryBankHolidayChooser(dispensaryId As Integer, userId As String) As PartialViewResult
            Using ctx As New PTSModels.ApplicationDbContext
                ' The bank holiday picker is rendered with no model; the date is chosen in the
                ' view and sent to AddBankHolidayToDispensary.
                Return PartialView("ChooseDispensaryBankHoliday")
            End Using
        End Function

        ' Get list of Prescription Types for adding to Dispensary
        Public Function GetDispensaryPrescriptionTypesChooser(dispensaryId As Integer, userId As String) As PartialViewResult
            Using ctx As New PTSModels.ApplicationDbContext
                ' Supplies the prescription type picker with the list
                ' getRemainingPrescriptionTypesForDispensary returns.
                Dim remPrescriptionTypes As IEnumerable(Of PTSModels.PrescriptionType) = ctx.getRemainingPrescriptionTypesForDispensary(dispensaryId)
                Return PartialView("ChooseDispensaryPrescriptionTypesList", remPrescriptionTypes)
            End Using
        End Function

        ' Get list of Wards for adding to Dispensary
        Public Function GetDispensaryWardsChooser(dispensaryId As Integer, userId As String) As PartialViewResult
            Using ctx As New PTSModels.ApplicationDbContext
                ' Supplies the ward picker with the list getRemainingWardsForDispensary returns.
                Dim remWards As IEnumerable(Of PTSModels.Ward) = ctx.getRemainingWardsForDispensary(dispensaryId)
                Return PartialView("ChooseDispensaryWardsList", remWards)
            End Using
        End Function

        ' Get list of Users for adding to Dispensary
        Public Function GetDispensaryUsersChooser(dispensaryId As Integer, userId As String) As PartialViewResult
            Using ctx As New PTSModels.ApplicationDbContext
                ' Supplies the user picker with the list getRemainingUsersForDispensary returns.
                Dim remUsers As IEnumerable(Of PTSModels.PTSUser) = ctx.getRemainingUsersForDispensary(dispensaryId)
                Return PartialView("ChooseDispensaryUsersList", remUsers)
            End Using
        End Function

        ' Create Dispensary
        ' GET: Admin/Dispensary/create/5
        Function Create() As ActionResult
            ' Creates, saves and reloads a new dispensary with default settings, then renders it
            ' in the Edit partial view so an admin can adjust it straight away.
            Using ctx As New PTSModels.ApplicationDbContext
                Dim vbDispensary As PTSModels.Dispensary
                ' Return a HttpStatusCode Forbidden if not an admin user
                If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "DISPENSARIES").Select(Function(c) c.Value).FirstOrDefault) <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                ' Returns 400 once one more row would exceed MaxDispensaries. For example, with a
                ' maximum of 3, three existing rows give 3 + 1 > 3 and creation stops, while two
                ' existing rows allow one more.
                If ctx.Dispensaries.Count + 1 > PTSModels.PTSHelpers.MaxDispensaries Then
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If

                ' Defaults: every day, weekends included, opens at 09:00 and closes at 17:30.
                ' Tickets use format "#", start at 1 and reset daily. Description joins the _New
                ' and Dispensary display resources with a space. The e-prescribing fields start
                ' empty.
                vbDispensary = New PTSModels.Dispensary With {
                    .AvgWaitLastHourOnly = True,
                    .ClearBookedInBy = False,
                    .Description = My.Resources.DisplayResources._New & " " & My.Resources.DisplayResources.Dispensary,
                    .DuplicateCheckDuration = 120,
                    .ShowOnLogin = True,
                    .FridayClosingTime = New TimeSpan(17, 30, 0),
                    .FridayOpeningTime = New TimeSpan(9, 0, 0),
                    .MinimumWait = 20,
                    .MondayClosingTime = New TimeSpan(17, 30, 0),
                    .MondayOpeningTime = New TimeSpan(9, 0, 0),
                    .SaturdayClosingTime = New TimeSpan(17, 30, 0),
                    .SaturdayOpeningTime = New TimeSpan(9, 0, 0),
                    .ShowResponsiblePharmacist = True,
                    .SundayClosingTime = New TimeSpan(17, 30, 0),
                    .SundayOpeningTime = New TimeSpan(9, 0, 0),
                    .ThursdayClosingTime = New TimeSpan(17, 30, 0),
                    .ThursdayOpeningTime = New TimeSpan(9, 0, 0),
                    .TicketNumberFormat = "#",
                    .TicketNumberResetDuration = PTSModels.Dispensary.ResetDuration.Daily,
                    .TicketNumbersSpanTypes = False,
                    .TicketNumberStart = 1,
                    .TuesdayClosingTime = New TimeSpan(17, 30, 0),
                    .TuesdayOpeningTime = New TimeSpan(9, 0, 0),
                    .UseQRCodes = False,
                    .WednesdayClosingTime = New TimeSpan(17, 30, 0),
                    .WednesdayOpeningTime = New TimeSpan(9, 0, 0),
                    .DefaultEPrescribingUserID = "",
                    .DefaultEPrescribingPrescriptionTypeID = Nothing,
                    .EPrescribingID = "",
                    .UsingCDKeyHandovers = False
                }

                ' After SaveChanges the new row's DispensaryID is filled in, so the dispensary can
                ' be fetched again through GetDispensary and the view gets it in the same shape as
                ' Edit does.
                Try
                    ctx.Dispensaries.Add(vbDispensary)
                    ctx.SaveChanges()
                    vbDispensary = ctx.GetDispensary(vbDispensary.DispensaryID)
                Catch ex As Exception
                    ' Logging errors are swallowed here so that an Elmah failure cannot replace
                    ' the intended status code; the same nested pattern recurs in every catch
                    ' below.
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch iex As Exception
                        ' do nothing, likely issue with elma/sql
                    End Try
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End Try

                ' These queries mirror Edit's, but here the staff count and the user list have no
                ' IsTemplate filter.
                ViewBag.noOfPrescriptionTypes = ctx.PrescriptionTypes.Count
                ViewBag.noOfPrinters = ctx.Printers.Count
                ViewBag.noOfWards = ctx.Wards.Count
                ViewBag.noOfUsers = (From u In ctx.Users
                                     From c In u.Claims
                                     Where (c.ClaimType = "DISPENSARYSTAFF" And c.ClaimValue = "True")).Count
                ' Reads the reloaded entity's UserDispensaries rather than querying the context,
                ' so only links already present on that entity appear.
                ViewBag.Users = New SelectList((From u In vbDispensary.UserDispensaries
                                                From c In u.PTSUser.Claims
                                                Where c.ClaimType = "DISPENSARYSTAFF" And c.ClaimValue = "True" And u.PTSUser.EPrescribingID <> ""
                                                Select value = u.PTSUser.Id, text = u.PTSUser.Name).ToList, "value", "text")
                ViewBag.PrescriptionTypes = New SelectList((From p In ctx.PrescriptionTypes
                                             From d In p.Dispensaries
                                             Where (d.DispensaryID = vbDispensary.DispensaryID)
                                             Select value = p.PrescriptionTypeID, text = p.Description).ToList(), "value", "text")
                ViewBag.Activities = New SelectList((From a In ctx.Activities Where a.Instant = True And a.PrescriptionRelated = False
                                        Select value = a.ActivityID, text = a.Description).ToList(), "value", "text")

                ' Names the Edit view explicitly, because by default the view would be chosen by
                ' this action's name.
                Return PartialView("Edit", vbDispensary)
            End Using
        End Function

        ' POST: Admin/Dispensary/Delete/5
        <ActionName("Delete")>
        <HttpPost()>
        <ValidateAntiForgeryToken()>
        Public Function DeleteConfirmed(id As Long) As ActionResult
            ' ActionName maps POST Delete to this method. The reply is JSON carrying success and
            ' error; error holds the exception message when removal or saving fails.
            Using ctx As New PTSModels.ApplicationDbContext
                ' Return a HttpStatusCode Forbidden if not an admin user
                If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "DISPENSARIES").Select(Function(c) c.Value).FirstOrDefault) <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                ' The dispensary is loaded outside the Try, but Remove and SaveChanges run inside
                ' it, so their failures come back as success = False rather than as a status code.
                Dim dispensary As PTSModels.Dispensary = ctx.GetDispensary(id)

                Try
                    ctx.Dispensaries.Remove(dispensary)
                    ctx.SaveChanges()
                    Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.DenyGet)
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch iex As Exception
                        ' do nothing, likely issue with elma/sql
                    End Try
                    Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.DenyGet)
                End Try

            End Using
        End Function

        ' POST: Dispensary/AddPrintersToDispensary
        <HttpPost()>
        Function AddPrintersToDispensary(dispensaryId As Integer, printerId As Integer, prescriptionTypeIds As String) As ActionResult
            ' Links one printer to the dispensary. It can also record a comma-separated list of
            ' prescription type ids in the link's isAutomatedDefault text, and then strips those
            ' ids from the dispensary's other printer links.
            Using ctx As New PTSModels.ApplicationDbContext

                ' Return a HttpStatusCode Forbidden if not an admin user
                If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "DISPENSARIES").Select(Function(c) c.Value).FirstOrDefault) <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim dispensary As PTSModels.Dispensary = ctx.GetDispensary(dispensaryId)
                ' Stays empty when no ids are sent, so nothing is filtered from the other printers
                ' in that case.
                Dim vbPrescriptionTypeIDs As Integer() = New Integer() {}

                Try

                    ' An unknown printerId adds no link, yet the method still saves and returns
                    ' the current printer list.
                    If Not IsNothing(ctx.GetPrinter(printerId)) Then
                        ' Integer.Parse runs before the Add, so a part that is not a number, as in
                        ' "3,,5", ends in the catch with 500 before any link is added or saved.
                        If prescriptionTypeIds <> "" AndAlso Not IsNothing(prescriptionTypeIds) Then
                            vbPrescriptionTypeIDs = Split(prescriptionTypeIds, ",").Select(Function(b) Integer.Parse(b)).ToArray
                            ' The posted string itself is stored, not the parsed array, so later
                            ' splits read exactly the text the client sent.
                            dispensary.DispensaryPrinters.Add(New PTSModels.DispensaryPrinter With {.DispensaryID = dispensaryId, .PrinterID = printerId, .isAutomatedDefault = prescriptionTypeIds})
                        Else
                            dispensary.DispensaryPrinters.Add(New PTSModels.DispensaryPrinter With {.DispensaryID = dispensaryId, .PrinterID = printerId, .isAutomatedDefault = ""})
                        End If
                    End If

                    ' Saved before the cleanup, which finds the other links by PrinterID <>
                    ' printerId and so leaves the new link untouched.
                    ctx.SaveChanges()

                    ' Update all other printers that contain the selected PrescriptionTypes, ensuring PrescriptionType are unique
                    If prescriptionTypeIds <> "" AndAlso Not IsNothing(prescriptionTypeIds) Then
                        Dim printers As List(Of PTSModels.DispensaryPrinter) = (From d In ctx.Dispensaries
                                                                                From p In d.DispensaryPrinters
                                                                                Where d.DispensaryID = dispensaryId And p.PrinterID <> printerId
                                                                                Select p).ToList
                        ' Example: posting 2,5 for the new printer turns another link's "1,2,3"
                        ' into "1,3" and its "5" into "". The posted ids then remain only on the
                        ' new printer's link.
                        For Each p As PTSModels.DispensaryPrinter In printers
                            ' Empty values are skipped because Split on "" gives one empty part
                            ' that Integer.Parse would reject; a Nothing value also compares equal
                            ' to "" here.
                            If p.isAutomatedDefault <> "" Then
                                Dim pthIDs As Integer() = Split(p.isAutomatedDefault, ",").Select(Function(b) Integer.Parse(b)).ToArray
                                p.isAutomatedDefault = String.Join(",", pthIDs.Where(Function(x) Not vbPrescriptionTypeIDs.Contains(x)).ToArray)
                            End If
                        Next
                        ctx.SaveChanges()
                    End If

                    ' The PrintersList partial is built from the dispensary as GetDispensary
                    ' returns it after both saves.
                    dispensary = ctx.GetDispensary(dispensaryId)


                    Return PartialView("PrintersList", dispensary.DispensaryPrinters.ToList)
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch iex As Exception
                        ' do nothing, likely issue with elma/sql
                    End Try
                    Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                End Try

            End Using
        End Function

        ' POST: Dispensary/RemovePrinterFromDispensary
        <HttpPost()>
        Function RemovePrinterFromDispensary(dispensaryId As Integer, printerId As Integer) As ActionResult
            Using ctx As New PTSModels.ApplicationDbContext

                ' Return a HttpStatusCode Forbidden if not an admin user
                If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "DISPENSARIES").Select(Function(c) c.Value).FirstOrDefault) <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim dispensary As PTSModels.Dispensary = ctx.GetDispensary(dispensaryId)
                ' The link is found by the pair of dispensary and printer. No match gives 400; a
                ' failed save gives 500.
                Dim dispensaryPrinter As PTSModels.DispensaryPrinter = (From p In ctx.DispensaryPrinters Where p.DispensaryID = dispensaryId And p.PrinterID = printerId).FirstOrDefault
                If Not IsNothing(dispensaryPrinter) Then
                    Try
                        ctx.DispensaryPrinters.Remove(dispensaryPrinter)
                        ctx.SaveChanges()
                    Catch ex As Exception
                        Try
                            Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                        Catch iex As Exception
                            ' do nothing, likely issue with elma/sql
                        End Try
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    End Try
                Else
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If

                ' The list is read from the dispensary loaded before the removal, within the same
                ' context.
                Return PartialView("PrintersList", dispensary.DispensaryPrinters.ToList)
            End Using
        End Function

        ' GET: Dispensary/FilterDrugsList
        Function FilterDrugsList(dispensaryid As Integer, searchtext As String) As ActionResult
            ' Filters this dispensary's drugs in memory by a case-insensitive substring of the
            ' drug Description. For example, "para" matches a description containing "PARA", since
            ' both sides are upper-cased.
            Using ctx As New PTSModels.ApplicationDbContext

                Try
                    Dim dispensary As PTSModels.Dispensary = ctx.GetDispensary(dispensaryid)
                    If IsNothing(dispensary) Then
                        Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
                    End If
                    Dim DispensaryDrugs As List(Of PTSModels.DispensaryDrug)
                    If searchtext <> "" Then
                        DispensaryDrugs = dispensary.Drugs.Where(Function(d) d.Drug.Description.ToUpper.Contains(searchtext.ToUpper)).ToList
                    Else
                        ' With no search text (VB treats Nothing as "") the dispensary's own Drugs
                        ' list is used as it is.
                        DispensaryDrugs = dispensary.Drugs
                    End If

                    ' An empty result, from no matches or a dispensary without drugs, returns 404
                    ' rather than an empty list, so a 404 here can mean nothing matched.
                    If DispensaryDrugs.Count = 0 Then Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
                    Return PartialView("DrugsList", DispensaryDrugs)
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch iex As Exception
                        ' do nothing, likely issue with elma/sql
                    End Try
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End Try

            End Using
        End Function

        ' POST: Dispensary/AddDrugsToDispensary
        <HttpPost()>
        Function AddDrugsToDispensary(dispensaryId As Integer, drugIds As String) As ActionResult
            ' Splits drugIds on commas and links each id that matches a drug; ids with no matching
            ' drug are skipped without error. Nothing here checks for an existing link, so a
            ' repeated or already linked id is added as a new DispensaryDrug, and every addition
            ' goes into one SaveChanges.
            Using ctx As New PTSModels.ApplicationDbContext

                ' Return a HttpStatusCode Forbidden if not an admin user
                If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "DISPENSARIES").Select(Function(c) c.Value).FirstOrDefault) <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim dispensary As PTSModels.Dispensary = ctx.GetDispensary(dispensaryId)

                Try
                    Dim vbDrugIDs As String() = Split(drugIds, ",")
                    For x = 0 To vbDrugIDs.Length - 1
                        Dim DrugId As String = vbDrugIDs(x)
                        ' Each posted id costs one query against Drugs.
                        Dim drug As PTSModels.Drug = (From dr In ctx.Drugs
                                                      Where dr.DrugID = DrugId
                                                      ).FirstOrDefault
                        If Not IsNothing(drug) Then dispensary.Drugs.Add(New PTSModels.DispensaryDrug With {.DispensaryID = dispensary.DispensaryID, .DrugID = drug.DrugID})
                        drug = Nothing
                    Next
                    ctx.SaveChanges()

                    ' Re-enter the DispensaryDrugs into the dispensary object to refresh
                    ViewBag.dispensaryId = dispensaryId
                    ' Renders from dispensary.Drugs, which now holds the links just added.
                    Return PartialView("DrugsList", dispensary.Drugs.ToList)
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch iex As Exception
                        ' do nothing, likely issue with elma/sql
                    End Try
                    Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                End Try

            End Using
        End Function

        ' POST: Dispensary/RemoveDrugFromDispensary
        <HttpPost()>
        Function RemoveDrugFromDispensary(dispensaryDrugId As Integer) As ActionResult
            Using ctx As New PTSModels.ApplicationDbContext

                ' Return a HttpStatusCode Forbidden if not an admin user
                If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "DISPENSARIES").Select(Function(c) c.Value).FirstOrDefault) <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                ' The link is looked up by its own id. The owning dispensary is loaded only when
                ' the link exists, and before the delete, so the partial view can list the
                ' remaining drugs.
                Dim dispensaryDrug As PTSModels.DispensaryDrug = (From p In ctx.DispensaryDrugs Where p.DispensaryDrugID = dispensaryDrugId).FirstOrDefault
                Dim dispensary As PTSModels.Dispensary = If(IsNothing(dispensaryDrug), Nothing, ctx.GetDispensary(dispensaryDrug.DispensaryID))
                If Not IsNothing(dispensaryDrug) Then
                    Try
                        ctx.DispensaryDrugs.Remove(dispensaryDrug)
                        ctx.SaveChanges()
                    Catch ex As Exception
                        Try
                            Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                        Catch iex As Exception
                            ' do nothing, likely issue with elma/sql
                        End Try
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    End Try
                Else
                    ' An unknown dispensaryDrugId returns 400, and the dispensary is never used.
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If

                Return PartialView("DrugsList", dispensary.Drugs.ToList)
            End Using
        End Function

        ' POST: Dispensary/AddBankHolidayToDispensary
        <HttpPost()>
        Function AddBankHolidayToDispensary(dispensaryId As Integer, BankHoliday As Date) As ActionResult
            Using ctx As New PTSModels.ApplicationDbContext

                ' Return a HttpStatusCode Forbidden if not an admin user
                If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "DISPENSARIES").Select(Function(c) c.Value).FirstOrDefault) <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                ' The posted date is added as it is; no check is made for a date already on this
                ' dispensary.
                Dim dispensary As PTSModels.Dispensary = ctx.GetDispensary(dispensaryId)

                Try
                    dispensary.BankHolidays.Add(New PTSModels.DispensaryBankHoliday With {.DispensaryID = dispensary.DispensaryID, .Date = BankHoliday})
                    ctx.SaveChanges()

                    ' Re-enter the DispensaryBankHolidays into the dispensary object to refresh
                    ViewBag.dispensaryId = dispensaryId
                    ' Renders from dispensary.BankHolidays, which now includes the new entry.
                    Return PartialView("BankHolidaysList", dispensary.BankHolidays.ToList)
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch iex As Exception
                        ' do nothing, likely issue with elma/sql
                    End Try
                    Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                End Try

            End Using
        End Function

        ' POST: Dispensary/RemoveBankHolidayFromDispensary
        <HttpPost()>
        Function RemoveBankHolidayFromDispensary(dispensaryBankHolidayId As Integer) As ActionResult
            Using ctx As New PTSModels.ApplicationDbContext

                ' Return a HttpStatusCode Forbidden if not an admin user
                If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "DISPENSARIES").Select(Function(c) c.Value).FirstOrDefault) <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                ' Follows the same flow as RemoveDrugFromDispensary: the holiday row is found by
                ' its own id, its dispensary is loaded for the reply, and an unknown id gives 400.
                Dim dispensaryBankHolidayDrug As PTSModels.DispensaryBankHoliday = (From p In ctx.DispensaryBankHolidays Where p.DispensaryBankHolidayID = dispensaryBankHolidayId).FirstOrDefault
                Dim dispensary As PTSModels.Dispensary = If(IsNothing(dispensaryBankHolidayDrug), Nothing, ctx.GetDispensary(dispensaryBankHolidayDrug.DispensaryID))
                If Not IsNothing(dispensaryBankHolidayDrug) Then
                    Try
                        ctx.DispensaryBankHolidays.Remove(dispensaryBankHolidayDrug)
                        ctx.SaveChanges()
                    Catch ex As Exception
                        Try
                            Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                        Catch iex As Exception
                            ' do nothing, likely issue with elma/sql
                        End Try
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    End Try
                Else
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If

                ' The list is read from the dispensary loaded before the delete.
                Return PartialView("BankHolidaysList", dispensary.BankHolidays.ToList)
            End Using
        End Function

        ' POST: Dispensary/AddPrescriptionTypesToDispensary
        <HttpPost()>
        Function AddPrescriptionTypesToDispensary(dispensaryId As Integer, prescriptionTypeIds As String) As ActionResult
            Using ctx As New PTSModels.ApplicationDbContext

                ' Return a HttpStatusCode Forbidden if not an admin user
                If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "DISPENSARIES").Select(Function(c) c.Value).FirstOrDefault) <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim dispensary As PTSModels.Dispensary = ctx.GetDispensary(dispensaryId)

                Try
                    ' Each part is converted to Integer implicitly. A part that is not a number
                    ' throws and reaches the catch before SaveChanges, so for example "4,x" adds
                    ' type 4 in memory, fails on "x" and saves nothing.
                    Dim vbPrescriptionTypeIds As String() = Split(prescriptionTypeIds, ",")
                    For x = 0 To vbPrescriptionTypeIds.Length - 1
                        Dim PrescriptionTypeId As Integer = vbPrescriptionTypeIds(x)
                        Dim prescriptionType As PTSModels.PrescriptionType = (From pr In ctx.PrescriptionTypes
                                                      Where pr.PrescriptionTypeID = PrescriptionTypeId
                                                      ).FirstOrDefault
                        ' The PrescriptionType entity itself goes into the many-to-many
                        ' collection, while drugs and wards use their own link entities.
                        If Not IsNothing(prescriptionType) Then dispensary.PrescriptionTypes.Add(prescriptionType)
                        prescriptionType = Nothing
                    Next
                    ctx.SaveChanges()

                    ' Re-enter the DispensaryDrugs into the dispensary object to refresh
                    ViewBag.dispensaryId = dispensaryId
                    Return PartialView("PrescriptionTypesList", dispensary.PrescriptionTypes.ToList)
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch iex As Exception
                        ' do nothing, likely issue with elma/sql
                    End Try
                    Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                End Try

            End Using
        End Function

        ' POST: Dispensary/RemovePrescriptionTypeFromDispensary
        <HttpPost()>
        Function RemovePrescriptionTypeFromDispensary(dispensaryId As Integer, prescriptionTypeId As Integer) As ActionResult
            Using ctx As New PTSModels.ApplicationDbContext

                ' Return a HttpStatusCode Forbidden if not an admin user
                If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "DISPENSARIES").Select(Function(c) c.Value).FirstOrDefault) <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim dispensary As PTSModels.Dispensary = ctx.GetDispensary(dispensaryId)

                If Not IsNothing(dispensary) Then
                    Try
                        ' Removing a type from the many-to-many collection deletes only the join
                        ' row, not the prescription type. For a type not linked, Find returns
                        ' Nothing and List.Remove(Nothing) returns False, so nothing changes and
                        ' the current list is returned.
                        dispensary.PrescriptionTypes.Remove(dispensary.PrescriptionTypes.Find(Function(a) a.PrescriptionTypeID = prescriptionTypeId))
                        ctx.SaveChanges()
                    Catch ex As Exception
                        Try
                            Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                        Catch iex As Exception
                            ' do nothing, likely issue with elma/sql
                        End Try
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    End Try
                Else
                    ' An unknown dispensaryId returns 400.
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If

                ViewBag.dispensaryId = dispensaryId
                Return PartialView("PrescriptionTypesList", dispensary.PrescriptionTypes.ToList)
            End Using
        End Function

        ' POST: Dispensary/AddWardsToDispensary
        <HttpPost()>
        Function AddWardsToDispensary(dispensaryId As Integer, wardIds As String) As ActionResult
            Using ctx As New PTSModels.ApplicationDbContext

                ' Return a HttpStatusCode Forbidden if not an admin user
                If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "DISPENSARIES").Select(Function(c) c.Value).FirstOrDefault) <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim dispensary As PTSModels.Dispensary = ctx.GetDispensary(dispensaryId)

                Try
                    Dim vbWardIDs = Split(wardIds, ",")
                    For x = 0 To vbWardIDs.Length - 1
                        ' The implicit conversion works as in AddPrescriptionTypesToDispensary:
                        ' one part that is not a number aborts the whole request with 500 before
                        ' anything is saved.
                        Dim WardId As Integer = vbWardIDs(x)
                        Dim ward As PTSModels.Ward = (From wa In ctx.Wards
                                                      Where wa.WardID = WardId
                                                      ).FirstOrDefault
                        ' isAutomatedDefault is True only when the dispensary has no wards at the
                        ' moment of the Add. Because each Add raises the count, a dispensary with
                        ' no wards that is posted 7,9 marks ward 7 True and ward 9 False.
                        If Not IsNothing(ward) Then dispensary.Wards.Add(New PTSModels.WardDispensary With {.Ward = ward, .WardID = ward.WardID, .DispensaryID = dispensary.DispensaryID, .isAutomatedDefault = IIf(dispensary.Wards.Count = 0, True, False)})
                        ward = Nothing
                    Next
                    ctx.SaveChanges()

                    ' Re-enter the WardDispensaries into the dispensary object to refresh
                    ViewBag.dispensaryId = dispensaryId
                    Return PartialView("WardsList", dispensary.Wards.ToList)
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch iex As Exception
                        ' do nothing, likely issue with elma/sql
                    End Try
                    Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                End Try

            End Using
        End Function

        ' POST: Dispensary/RemoveWardFromDispensary
        <HttpPost()>
        Function RemoveWardFromDispensary(dispensaryId As Integer, wardId As Integer) As ActionResult
            Using ctx As New PTSModels.ApplicationDbContext

                ' Return a HttpStatusCode Forbidden if not an admin user
                If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "DISPENSARIES").Select(Function(c) c.Value).FirstOrDefault) <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim dispensary As PTSModels.Dispensary = ctx.GetDispensary(dispensaryId)

                If Not IsNothing(dispensary) Then
                    Try
                        ' Marks the WardDispensary link itself as Deleted, leaving the Ward row in
                        ' place; the link is found by WardID within this dispensary only.
                        ctx.Entry(dispensary.Wards.Find(Function(a) a.WardID = wardId)).State = EntityState.Deleted
                        ctx.SaveChanges()
                    Catch ex As Exception
                        Try
                            Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                        Catch iex As Exception
                            ' do nothing, likely issue with elma/sql
                        End Try
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    End Try
                Else
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If

                ViewBag.dispensaryId = dispensaryId
                ' The list is read from the dispensary loaded before the delete.
                Return PartialView("WardsList", dispensary.Wards.ToList)
            End Using
        End Function

        ' POST: Dispensary/AddUsersToDispensary
        <HttpPost()>
        Function AddUsersToDispensary(dispensaryId As Integer, userIds As String, isDefault As Boolean, displayOnHomepage As Boolean) As ActionResult
            Using ctx As New PTSModels.ApplicationDbContext

                ' Return a HttpStatusCode Forbidden if not an admin user
                If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "DISPENSARIES").Select(Function(c) c.Value).FirstOrDefault) <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim dispensary As PTSModels.Dispensary = ctx.GetDispensary(dispensaryId)

                Try
                    Dim vbUserIDs = Split(userIds, ",")
                    For Each u As String In vbUserIDs
                        ' GetUserDetails loads each posted user; unknown ids are skipped. As with
                        ' drugs, an existing link is not checked for, so a user already linked
                        ' here gets a second link.
                        Dim starterUser = ctx.GetUserDetails(u, False)
                        If Not IsNothing(starterUser) Then
                            dispensary.UserDispensaries.Add(New PTSModels.UserDispensary With {.DispensaryID = dispensaryId, .isDefault = isDefault, .PTSUserId = u, .displayOnHomepage = displayOnHomepage})
                            ' isDefault clears the flag on the user's links to other dispensaries,
                            ' so this dispensary becomes their only default; the DispensaryID test
                            ' keeps the new link's flag. Example: a user whose default is
                            ' dispensary 2, added to 5 with isDefault, ends with 2 = False and 5 =
                            ' True.
                            If isDefault Then
                                For Each ud In starterUser.UserDispensaries
                                    If ud.DispensaryID <> dispensaryId Then ud.isDefault = False
                                Next
                            End If
                        End If
                        starterUser = Nothing
                    Next
                    ctx.SaveChanges()

                    ' Re-enter the UserDispensaries into the dispensary object to refresh
                    ViewBag.dispensaryId = dispensaryId
                    ' Renders from dispensary.UserDispensaries, which now holds the new links.
                    Return PartialView("UsersList", dispensary.UserDispensaries.ToList)
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch iex As Exception
                        ' do nothing, likely issue with elma/sql
                    End Try
                    Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                End Try

            End Using
        End Function

        ' POST: Dispensary/RemoveUserFromDispensary
        <HttpPost()>
        Function RemoveUserFromDispensary(dispensaryId As Integer, userDispensaryId As Integer) As ActionResult
            Using ctx As New PTSModels.ApplicationDbContext

                ' Return a HttpStatusCode Forbidden if not an admin user
                If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "DISPENSARIES").Select(Function(c) c.Value).FirstOrDefault) <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim dispensary As PTSModels.Dispensary = ctx.GetDispensary(dispensaryId)

                If Not IsNothing(dispensary) Then
                    Try
                        ' Find searches only this dispensary's links, so an id that belongs to
                        ' another dispensary gives Nothing, and reading ud.PTSUserId then fails
                        ' into the catch as 500.
                        Dim ud As PTSModels.UserDispensary = dispensary.UserDispensaries.Find(Function(a) a.UserDispensaryID = userDispensaryId)

                        Dim av As PTSModels.PTSUser = ctx.GetUserDetails(ud.PTSUserId, False)
                        ' The count covers the user's links across all dispensaries: a user linked
                        ' to 2 and 5 can be removed from 5, but a user linked only to 5 gets 409.
                        If av.UserDispensaries.Count = 1 Then
                            ' Halt removing the user from the dispensary if this is their only dispensary
                            Return New HttpStatusCodeResult(HttpStatusCode.Conflict)
                        End If
                        ' When the removed link was the default, the first other link in the
                        ' user's collection becomes the default, so the user keeps one. Which one
                        ' that is depends only on the collection's order.
                        If ud.isDefault Then
                            For Each x In av.UserDispensaries
                                If x.UserDispensaryID <> userDispensaryId Then x.isDefault = True : Exit For
                            Next
                        End If

                        ' The default handover and the delete are written in one SaveChanges.
                        ctx.Entry(ud).State = EntityState.Deleted
                        ctx.SaveChanges()

                    Catch ex As Exception
                        Try
                            Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                        Catch iex As Exception
                            ' do nothing, likely issue with elma/sql
                        End Try
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    End Try
                Else
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If

                ViewBag.dispensaryId = dispensaryId
                ' The list is read from the dispensary loaded before the delete.
                Return PartialView("UsersList", dispensary.UserDispensaries.ToList)
            End Using
        End Function

    End Class

End Namespace
