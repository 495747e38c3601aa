' Rebuilds the booking-in form after a regimen is chosen. Each item of the chosen regimen becomes
' one or more dated batches. Each batch's requested time is set to the dispensary's opening time
' for that weekday, or to the booking's own time when that day is the booking day and the
' dispensary is open then. The ViewBag lists and claim flags that the "Index" partial view reads
' are then refilled. What the dropdowns offer depends on whether the current user's
' DISPENSARYSTAFF claim is "True".
Imports System.Data.Entity
Imports System.Net
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.UI
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports PTS.Helpers
Imports PTSLookup
Imports PTSModels
Imports System.Windows.Forms
Imports System.Web.Script.Serialization

Namespace Controllers
Partial Public Class BookingInController
    Inherits Controller

    Function RegimenChanged(BookingInViewModel As BookingInViewModel) As ActionResult

        ' MVC HTML helpers prefer posted ModelState values over model properties, so clearing it
        ' lets the view show the rebuilt batches and dates.
        ModelState.Clear()

        ' Nothing here is checked until after the batches are built, because the batch loop never
        ' reads the user.
        Dim currentUser As PTSUser = db.GetUserDetails(User.Identity.GetUserId(), False)

        Dim pt As PrescriptionType = db.GetPrescriptionType(BookingInViewModel.PrescriptionTypeId)
        Dim currentDispensary As Dispensary = db.GetDispensary(BookingInViewModel.DispensaryId)

        ' The batch list is rebuilt from scratch, so batches from a previously selected regimen do
        ' not survive a change.
        If IsNothing(BookingInViewModel.Batches) Then
            BookingInViewModel.Batches = New List(Of RegimenItemViewModel)
        Else
            BookingInViewModel.Batches.Clear()
        End If

        For Each a As RegimenItem In db.GetRegimen(BookingInViewModel.selectedRegimenID).RegimenItems

            ' Both dates are offset by the item's Schedule in days. For example, Schedule 3 with a
            ' Monday 10:00 booking gives Thursday 10:00; the time of day is replaced below.
            Dim batch As RegimenItemViewModel = New RegimenItemViewModel With {
                .Doses = a.Doses, .DrugID = a.DrugID, .PrescriptionTypeID = a.PrescriptionTypeID, .Requested = DateAdd(DateInterval.Day, a.Schedule, BookingInViewModel.RequestedDateTime),
                    .TargetCompletionTime = DateAdd(DateInterval.Day, a.Schedule, BookingInViewModel.RequiredByDateTime), .ShowDoses = a.PrescriptionType.ShowDoseUnits
                }

            batch.Drug = db.Drugs.FirstOrDefault(Function(d) d.DrugID = batch.DrugID)

            Dim time As TimeSpan

            ' The DayOfWeek enum counts Sunday as 0, hence the Sunday case last.
            Select Case batch.Requested.DayOfWeek

                Case 1
                    time = currentDispensary.MondayOpeningTime
                Case 2
                    time = currentDispensary.TuesdayOpeningTime
                Case 3
                    time = currentDispensary.WednesdayOpeningTime
                Case 4
                    time = currentDispensary.ThursdayOpeningTime
                Case 5
                    time = currentDispensary.FridayOpeningTime
                Case 6
                    time = currentDispensary.SaturdayOpeningTime
                Case 0
                    time = currentDispensary.SundayOpeningTime
            End Select

            ' The opening time is overridden only when the batch falls on the booking's own date
            ' and the dispensary is open at the booked moment.
            If batch.Requested.Date = BookingInViewModel.RequestedDateTime.Date Then
                If currentDispensary.IsOpen(BookingInViewModel.RequestedDateTime) Then
                    time = BookingInViewModel.RequestedDateTime.TimeOfDay
                End If
            End If

            ' Only the date part survives. For example, Thursday 10:00 with a Thursday opening
            ' time of 09:00 becomes Thursday 09:00.
            batch.Requested = batch.Requested.Date + time
            BookingInViewModel.Batches.Add(batch)

            ' WeeklyRepititions counts all batches including the first. For example, 3 with Weekly
            ' gives the first batch plus ones 7 and 14 days later.
            If a.WeeklyRepititions > 1 Then
                Dim nextBatchDate As DateTime = batch.Requested
                For f = 1 To a.WeeklyRepititions - 1

                    Select Case a.RepetitionType

                        ' Each step is taken from the previous repeat. For Monthly, DateAdd clamps
                        ' to the month end, so 31 January goes to 28 or 29 February and then to 28
                        ' March.
                        Case RegimenItem.RepetitionTypes.Fortnightly
                            nextBatchDate = DateAdd(DateInterval.Day, 14, nextBatchDate)
                        Case RegimenItem.RepetitionTypes.Monthly
                            nextBatchDate = DateAdd(DateInterval.Month, 1, nextBatchDate)
                        Case RegimenItem.RepetitionTypes.Weekly
                            nextBatchDate = DateAdd(DateInterval.Day, 7, nextBatchDate)
                    End Select

                    ' Each repeat's TargetCompletionTime moves by the same step as its
                    ' Requested date.
                    Dim nextBatch As RegimenItemViewModel = New RegimenItemViewModel With {
                    .Doses = a.Doses, .DrugID = a.DrugID, .PrescriptionTypeID = a.PrescriptionTypeID, .Requested = nextBatchDate, .TargetCompletionTime = batch.TargetCompletionTime + (nextBatchDate - batch.Requested), .ShowDoses = a.PrescriptionType.ShowDoseUnits
                }
                    ' The drug is looked up by the first batch's DrugID, which is the same item's
                    ' drug.
                    nextBatch.Drug = db.Drugs.FirstOrDefault(Function(d) d.DrugID = batch.DrugID)

                    ' Repeats get the same weekday opening-time rule as the first batch.
                    Select Case nextBatch.Requested.DayOfWeek

                        Case 1
                            time = currentDispensary.MondayOpeningTime
                        Case 2
                            time = currentDispensary.TuesdayOpeningTime
                        Case 3
                            time = currentDispensary.WednesdayOpeningTime
                        Case 4
                            time = currentDispensary.ThursdayOpeningTime
                        Case 5
                            time = currentDispensary.FridayOpeningTime
                        Case 6
                            time = currentDispensary.SaturdayOpeningTime
                        Case 0
                            time = currentDispensary.SundayOpeningTime
                    End Select

                    ' A repeat can only take the booking's own time if it lands on the booking
                    ' date itself.
                    If nextBatch.Requested.Date = BookingInViewModel.RequestedDateTime.Date Then
                        If currentDispensary.IsOpen(BookingInViewModel.RequestedDateTime) Then
                            time = BookingInViewModel.RequestedDateTime.TimeOfDay
                        End If
                    End If
                    nextBatch.Requested = nextBatch.Requested.Date + time

                    BookingInViewModel.Batches.Add(nextBatch)
                Next
            End If

        Next

        ' An unresolved user gets a 400 response, and the batches just built are discarded.
        If IsNothing(currentUser) Then
            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If

        ' Claim values are compared as plain strings ("True", "ADMIN") further down.
        Dim isDSString As String = db.GetUserClaimValue(currentUser, "DISPENSARYSTAFF")
        Dim canAttach As Boolean = db.GetUserClaimValue(currentUser, "ATTACHMENTS") = "ADMIN"

        ViewBag.isDispensaryStaff = isDSString
        ViewBag.canAttach = canAttach
        ViewBag.createNotes = db.GetUserClaimValue(currentUser, "CREATENOTES")
        ViewBag.amendTargetTime = db.GetUserClaimValue(currentUser, "BOOKINTARGET")
        ViewBag.changeUser = db.GetUserClaimValue(currentUser, "BOOKINUSER")
        ViewBag.Dispensaries = New SelectList(db.GetDispensaryListForUser(currentUser.Id), "DispensaryID", "Description", BookingInViewModel.DispensaryId)
        ViewBag.Printers = New SelectList(db.GetPrintersForUser(currentUser.Id, -1, -1), "PrinterID", "Description", BookingInViewModel.PrinterId)
        ViewBag.CostCentres = New SelectList(db.GetCostCentres(False), "CostCentreID", "Description")

        If isDSString = "True" Then
            ' Staff may book on behalf of users linked to this dispensary who hold BOOKIN "True",
            ' are not templates, and are not currently locked out (no lockout, no end date, or an
            ' end date already past). Distinct on the Key anonymous type removes users repeated by
            ' multiple matching claims.
            ViewBag.Users = New SelectList((From u In currentDispensary.UserDispensaries
                                            From c In u.PTSUser.Claims Where c.ClaimType = "BOOKIN" And c.ClaimValue = "True" And u.PTSUser.IsTemplate = False AndAlso (Not u.PTSUser.LockoutEnabled OrElse (u.PTSUser.LockoutEnabled AndAlso (IsNothing(u.PTSUser.LockoutEndDateUtc) OrElse u.PTSUser.LockoutEndDateUtc < DateTime.UtcNow)))
                                            Order By u.PTSUser.Name
                                            Select New With {
                                                Key .value = u.PTSUser.Id,
                                                Key .text = u.PTSUser.Name
                                            } Distinct), "value", "text", BookingInViewModel.UserId)
        Else
            ' Non-staff can only book as themselves.
            Dim userList As New List(Of SelectListItem) From {
                New SelectListItem With {
                    .Value = currentUser.Id, .Text = currentUser.Name
                }
            }
            ViewBag.Users = New SelectList(userList, "value", "text", BookingInViewModel.UserId)
        End If

        ViewBag.NotesList = db.GetNotesByType(Note.NoteTypes.Other, Prescription.PrescriptionStatus.Pending, currentUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.ActionsMenu)
        Try
            ' The chosen type stays selected only when the selected user can create at least one
            ' regimen type there. The Catch rebuilds the same list with no selection.
            If Not (IsNothing(db.getPrescriptionTypeListForUser(BookingInViewModel.UserId, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, BookingInViewModel.DispensaryId).FirstOrDefault(Function(p) p.isRegimen))) Then
                ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(BookingInViewModel.UserId, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, BookingInViewModel.DispensaryId), "PrescriptionTypeID", "Description", BookingInViewModel.PrescriptionTypeId)
            Else

                ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(BookingInViewModel.UserId, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, BookingInViewModel.DispensaryId), "PrescriptionTypeID", "Description")
            End If
        Catch ex As Exception
            ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(BookingInViewModel.UserId, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, BookingInViewModel.DispensaryId), "PrescriptionTypeID", "Description")

        End Try

        ' Batch types use the logged-in user's id, not the booking's UserId.
        Dim batchTypes As List(Of PrescriptionType) = db.getPrescriptionTypeListForUser(User.Identity.GetUserId(), PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True,
        BookingInViewModel.DispensaryId).ToList()

        ' Walking backwards keeps RemoveAt from shifting items not yet visited, so regimen types
        ' are dropped and only single-batch types remain.
        For a As Integer = batchTypes.Count - 1 To 0 Step -1
            If batchTypes(a).isRegimen Then
                batchTypes.RemoveAt(a)
            End If
        Next

        ViewBag.BatchTypes = New SelectList(batchTypes, "PrescriptionTypeID", "Description")

        If isDSString = "True" Then
            ' Staff see the dispensary's open wards; other users see only their own open wards.
            ViewBag.Wards = New SelectList((From w In currentDispensary.Wards Where w.Ward.IsOpen Order By w.Ward.Description Select w.Ward), "WardID", "Description", BookingInViewModel.WardId)
        Else
            ViewBag.Wards = New SelectList((From w In currentUser.UserWards Where w.Ward.IsOpen Order By w.Ward.Description Select w.Ward), "WardID", "Description", BookingInViewModel.WardId)
        End If
        ViewBag.NoFocus = True
        ViewBag.postcodeAPIKey = db.GetAppSetting("GETADDAPI")

        ViewBag.Regimens = New SelectList(db.GetRegimensForUser(currentUser.Id), "RegimenID", "Description")
        ' Repeats were appended straight after their first batch, so the list is re-sorted. For
        ' example, item A at days 0 and 7 and item B at day 3 go from A0, A7, B3 to A0, B3, A7.
        BookingInViewModel.Batches = BookingInViewModel.Batches.OrderBy(Function(a) a.Requested).ToList()

        Dim contactList As String = ""
        ' These are the dispensaries reachable through the user's wards, each listed once.
        Dim dl = (From x In currentUser.UserWards From y In x.Ward.Dispensaries Select y).Distinct()

        For Each d As WardDispensary In dl
            If Not IsNothing(d.Dispensary.ContactInformation) AndAlso d.Dispensary.ContactInformation <> "" Then
                ' The description prefix is added only when more than one dispensary is reachable.
                ' dl.Count includes dispensaries with no contact text, so two dispensaries with
                ' only one contact still get the prefix.
                contactList += IIf(dl.Count = 1, "", d.Dispensary.Description & ": ") & d.Dispensary.ContactInformation & "<br/>"
            End If
        Next
        ' This strips the trailing five-character "<br/>" so the last entry has no break after it.
        If contactList.EndsWith("<br/>") Then
            contactList = Left(contactList, contactList.Length - 5)
        End If

        ViewBag.ContactDetails = contactList
        ' The partial view is returned so the form can be redrawn with the new batches in place.
        Return PartialView("Index", BookingInViewModel)

    End Function

End Class
End Namespace
