Imports System.Data.Entity
Imports System.Net
Imports System.Web.Mvc
Imports PTSModels
Imports PTS.Models
Imports PTS.Controllers.API
Imports System.IO
Imports Elmah
Imports PTS.Helpers
Imports Microsoft.AspNet.Identity
Imports System.Text.RegularExpressions


Namespace Controllers
    Partial Public Class BookingInController
        Inherits System.Web.Mvc.Controller

        '
        ' POST: /BookingIn/Index 
        ' Creates & Processes patientDetails
        <Authorize()>
        <HttpPost()>
        <ValidateInput(False)>
        Function Index(ByVal BookingInViewModel As BookingInViewModel) As ActionResult

            ' Handles the booking-in form post. It drops blank patient rows, enforces the
            ' prescription type's patient, drug, ward-stock and password rules, and shifts past
            ' request times to now. It then builds one Prescription per patient or one shared
            ' Prescription, posts each through the prescriptions API controller, and adds regimen
            ' batch children and repeat notes. Results are written as PNotify JavaScript into
            ' ViewBag.Notification, with non-fatal warnings gathered in Notification first.
            ' Success redirects to Index with form defaults and label print data; any rejection or
            ' exception jumps to StupidModelStateErrorDance, which rebuilds the lists and
            ' re-renders the submitted model.
            Dim prescriptionApi As New API.PrescriptionsController
            ' Used only to attach the explanatory note to the original prescription when this
            ' booking repeats an earlier one.
            Dim noteApi As New API.NotesController
            ' Keeps the first patient row if the blank-row sweep removes it, so the "at least one
            ' patient" error can put one row back on the form instead of showing none.
            Dim tmpPatient As PatientViewModel = Nothing
            ' Assigned from the posted dispensary before prescriptions are built, and loaded again
            ' from the same id when the view is rebuilt.
            Dim clDisp As Dispensary
            ' Passed to every PostPrescription call. Each prescription built from the form sets it
            ' from StartType. The regimen batch loop sets it to False, and because the variable is
            ' shared, that False stays for any later prescription posted from colPres in the same
            ' request.
            Dim allnew As Boolean = True
            ' May be Nothing; the label code treats that as a device scanner. If it is Nothing
            ' when the view has to be redisplayed, the method returns 400 Bad Request instead.
            Dim userDetails As PTSUser = db.GetUserDetails(User.Identity.GetUserId, False)
            ' Collects HTML warning fragments that do not stop the booking: stock shortfalls on
            ' no-stock-check types, and failures of regimen batch posts. Any text here turns the
            ' success message into a "created with warnings" message.
            Dim Notification As String = ""

            '###### Store controller and Model in if the Modelstate is valid ###

            If ModelState.IsValid Then


                '## If no patients is passed by the view, create a patient list object##
                If IsNothing(BookingInViewModel.Patients) Then
                    ' Guarantees a list so the Count checks, loops and the restore of tmpPatient
                    ' below never run against Nothing.
                    BookingInViewModel.Patients = New List(Of PatientViewModel)
                End If

                '## Check if no patient has informations ##
                For i As Integer = BookingInViewModel.Patients.Count - 1 To 0 Step -1
                    ' Walks backwards so removing a row never shifts an index the loop has yet to
                    ' visit.
                    Dim p As PatientViewModel = BookingInViewModel.Patients(i)
                    ' Nothing is treated as empty, so a row is a removal candidate only when
                    ' NationalID, LocalID, Forename and FamilyName are all empty or missing. Other
                    ' fields such as DOB or Address do not save a row.
                    If IIf(p.NationalID Is Nothing, "", p.NationalID) & IIf(p.LocalID Is Nothing, "", p.LocalID) & IIf(p.Forename Is Nothing, "", p.Forename) & IIf(p.FamilyName Is Nothing, "", p.FamilyName) = "" Then
                        ' A blank row is removed unless the check below decides to keep it.
                        Dim remPatient As Boolean = True
                        ' When the form hides all four identity fields, a blank row is the normal
                        ' case. If the type allows drug entry, the row is kept only when it
                        ' carries at least one drug. If the type has no drug entry, the row is
                        ' kept anyway, so an anonymous booking still has a patient.
                        If p.ShowNationalID = False And p.ShowLocalID = False And p.ShowForename = False And p.ShowFamilyname = False Then
                            If p.ShowDrugs > PrescriptionType.DrugEntry.NoDrug Then
                                If IsNothing(p.Drugs) OrElse p.Drugs.Count = 0 Then
                                    remPatient = True
                                Else
                                    remPatient = False
                                End If
                            Else
                                remPatient = False
                            End If
                        End If
                        ' If any identity field is shown, a blank row is always removed here.
                        If remPatient = True Then
                            ' Because the loop runs backwards, row 0 is the last one visited, so
                            ' at this point every other row has already been checked.
                            If i = 0 Then
                                tmpPatient = BookingInViewModel.Patients(0)
                            End If
                            ' Removes by reference. This is the same object as index i, so the
                            ' backward walk stays consistent.
                            BookingInViewModel.Patients.Remove(p)
                        End If
                    End If
                Next

                '## Lets make sure that we've entered a patient and a drug is required by the presc type ##
                Dim pt As PrescriptionType = db.GetPrescriptionType(BookingInViewModel.PrescriptionTypeId)
                ' The patient, drug and ward-stock checks only run for types that require
                ' patients. A type with zero NoOfPatientsForBookingIn skips all of them and goes
                ' straight to the password check.
                If pt.NoOfPatientsForBookingIn > 0 Then

                    ' The count is taken after blank rows are removed. A form holding only empty
                    ' rows therefore fails here, even though rows were submitted.
                    If BookingInViewModel.Patients.Count = 0 Then
                        ' ViewBag.Notification holds JavaScript source, not plain text.
                        ' NotificationText escapes the description so it can sit inside the
                        ' single-quoted title literal.
                        ViewBag.Notification = "new PNotify({
                         title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & " NOT created!',
                         text: 'Error booking-in: Must provide details of at least one patient' ,
                         icon: 'glyphicon glyphicon-warning-sign',
                         type: 'error',
                         buttons: {sticker: false}
                         });"
                        ' Puts the removed first row back so the re-rendered form still has a
                        ' patient row to fill in.
                        If Not IsNothing(tmpPatient) Then BookingInViewModel.Patients.Add(tmpPatient)

                        ' Jumps past all prescription creation to the view rebuild. Nothing has
                        ' been posted or saved at this point.
                        GoTo StupidModelStateErrorDance
                    End If

                    ' Drug presence and stock are only checked when the type uses single or
                    ' multiple drug entry. Types with other DrugEntry values accept bookings with
                    ' no drugs.
                    If pt.ShowDrugs = PrescriptionType.DrugEntry.SingleDrug Or pt.ShowDrugs = PrescriptionType.DrugEntry.MultipleDrugs Then
                        '## Check that all patients has a drug ##
                        Dim drugCount As Integer = 0
                        ' Totals drugs across all patients. The check therefore passes as soon as
                        ' any one patient has a drug; for example, three patients with 0, 2 and 0
                        ' drugs give a total of 2.
                        For Each p As PatientViewModel In BookingInViewModel.Patients
                            If Not IsNothing(p.Drugs) Then
                                drugCount += p.Drugs.Count
                            End If
                        Next
                        ' Rejects the booking only when no patient at all has a drug, or every
                        ' Drugs list is Nothing or empty.
                        If drugCount = 0 Then
                            ViewBag.Notification = "new PNotify({
                                     title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & " NOT created!',
                                     text: 'Error booking-in: Must provide details of at least one drug' ,
                                     icon: 'glyphicon glyphicon-warning-sign',
                                     type: 'error',
                                     buttons: {sticker: false}
                                     });"

                            GoTo StupidModelStateErrorDance
                        End If

                        'Amend doses if CDL is exceeded and inform user
                        Dim dosecap As String = ""
                        ' The whole ward-stock check is gated by the CDLICKEY app setting, whose
                        ' value is used directly as the condition.
                        If db.GetAppSetting("CDLICKEY") Then
                            For Each pt1 As PatientViewModel In BookingInViewModel.Patients
                                If Not IsNothing(pt1.Drugs) Then
                                    For Each pd As PatientDrugViewModel In pt1.Drugs
                                        If Not IsNothing(pd) Then
                                            ' Matches stock by the posted dispensary and the drug.
                                            ' A drug with no WardStockItem for that dispensary is
                                            ' not stock-checked at all.
                                            Dim wsi As WardStockItem = db.WardStockItems.Where(Function(d) d.DispensaryID = BookingInViewModel.DispensaryId And d.DrugID = pd.DrugID).FirstOrDefault
                                            If Not IsNothing(wsi) Then
                                                ' Stock at or below zero. What happens depends on
                                                ' the type's DrugSourceList: WardStockList stops the
                                                ' booking, WardStockListNoStockCheck only warns, and
                                                ' any other source list lets the drug through
                                                ' silently.
                                                If wsi.NoOfStockDoses <= 0 Then
                                                    If Not IsNothing(pt) Then
                                                        ' Hard stop: with an empty ward-stock list the
                                                        ' booking is refused. The dispensary description is
                                                        ' inserted unencoded after the HTML-encoded drug
                                                        ' description.
                                                        If pt.DrugSourceList = PrescriptionType.DrugSourceLists.WardStockList Then
                                                            ViewBag.Notification = "new PNotify({
                                                                     title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & " NOT created!',
                                                                     text: 'Error booking-in:<br/><br/>" & Server.HtmlEncode(wsi.Drug.Description) & " is not in Stock.<br/><br/>Please contact " & db.GetDispensary(BookingInViewModel.DispensaryId).Description & " if you require this drug.<br/>',
                                                                     icon: 'glyphicon glyphicon-warning-sign',
                                                                     type: 'error',
                                                                     buttons: {sticker: false}
                                                                     });"
                                                            GoTo StupidModelStateErrorDance
                                                        ElseIf pt.DrugSourceList = PrescriptionType.DrugSourceLists.WardStockListNoStockCheck Then
                                                            ' Non-blocking warning. Notification is assigned
                                                            ' rather than appended, so if several drugs are
                                                            ' short, only the last message survives into the
                                                            ' final notification.
                                                            Notification = Server.HtmlEncode(wsi.Drug.Description) & " is not in Stock; supply may be delayed.<br/><br/>Please contact " & db.GetDispensary(BookingInViewModel.DispensaryId).Description & " to confirm when it will be supplied.<br/>"
                                                        End If
                                                    Else
                                                        ' When there is no prescription type object, an
                                                        ' out-of-stock drug is refused in the same way as
                                                        ' for WardStockList.
                                                        ViewBag.Notification = "new PNotify({
                                                                     title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & " NOT created!',
                                                                     text: 'Error booking-in:<br/><br/>" & Server.HtmlEncode(wsi.Drug.Description) & " is not in Stock.<br/><br/>Please contact " & db.GetDispensary(BookingInViewModel.DispensaryId).Description & " if you require this drug.<br/>',
                                                                     icon: 'glyphicon glyphicon-warning-sign',
                                                                     type: 'error',
                                                                     buttons: {sticker: false}
                                                                     });"
                                                        GoTo StupidModelStateErrorDance
                                                    End If
                                                ElseIf wsi.NoOfStockDoses < pd.NoOfDosesDispensed Then
                                                    If Not IsNothing(pt) Then
                                                        ' Unless the type skips stock checks, the requested
                                                        ' doses are capped to the stock on the view model
                                                        ' itself, and a line is added to dosecap. With stock
                                                        ' 5 and 8 requested, NoOfDosesDispensed becomes 5.
                                                        ' PTSHelpers.GetPlural chooses the unit wording for
                                                        ' the count.
                                                        If pt.DrugSourceList <> PrescriptionType.DrugSourceLists.WardStockListNoStockCheck Then
                                                            pd.NoOfDosesDispensed = wsi.NoOfStockDoses
                                                            dosecap = dosecap & "<br/>" & db.GetDispensary(BookingInViewModel.DispensaryId).Description & " only has " & wsi.NoOfStockDoses & " " & PTSHelpers.GetPlural(wsi.Drug.DoseUnits.ToString, "doses", wsi.NoOfStockDoses) & " of " & Server.HtmlEncode(wsi.Drug.Description) & " in stock.<br/>"
                                                        Else
                                                            ' For no-stock-check types the requested quantity is
                                                            ' left unchanged, and only a warning replaces
                                                            ' Notification.
                                                            Notification = db.GetDispensary(BookingInViewModel.DispensaryId).Description & " only has " & wsi.NoOfStockDoses & " " & PTSHelpers.GetPlural(wsi.Drug.DoseUnits.ToString, "doses", wsi.NoOfStockDoses) & " of " & Server.HtmlEncode(wsi.Drug.Description) & " in stock. Please contact " & db.GetDispensary(BookingInViewModel.DispensaryId).Description & " to confirm when it will be supplied.<br/>"
                                                        End If
                                                    Else
                                                        ' Without a type object, the cap is applied in the
                                                        ' same way as for checked types.
                                                        pd.NoOfDosesDispensed = wsi.NoOfStockDoses
                                                        dosecap = dosecap & "<br/>" & db.GetDispensary(BookingInViewModel.DispensaryId).Description & " only has " & wsi.NoOfStockDoses & " " & PTSHelpers.GetPlural(wsi.Drug.DoseUnits.ToString, "doses", wsi.NoOfStockDoses) & " of " & Server.HtmlEncode(wsi.Drug.Description) & " in stock.<br/>"
                                                    End If
                                                End If
                                            End If
                                        End If

                                    Next
                                End If

                            Next

                            ' Any capped dose stops the booking with a warning. The capped
                            ' quantities stay in the re-rendered model, so submitting again books
                            ' the amended amounts, and that second pass finds no shortfall to cap.
                            If Not dosecap = "" Then
                                ViewBag.Notification = "new PNotify({
                                                             title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & " NOT created!',
                                                             text: 'Book-in warning: Requested Doses have been amended:<br/>" & dosecap & "<br/><br/>If you are happy with the amended quantity please re-enter your username and password (if required) and book-in again, otherwise, contact " & db.GetDispensary(BookingInViewModel.DispensaryId).Description & " if you require more doses of this drug.' ,
                                                             icon: 'glyphicon glyphicon-warning-sign',
                                                             type: 'warning',
                                                             buttons: {sticker: false}
                                                             });"
                                ' Nothing has been created yet; the form is shown again with the
                                ' amended doses.
                                GoTo StupidModelStateErrorDance
                            End If
                        End If
                    End If
                End If

                '####### Check the Password ####### (MUST DO THIS BEFORE BOOKIN A PRESCRIPTION AS IT IS EASY TO THROW AN ERROR)
                If pt.requiresPassword = True Then
                    ' The password is checked for the user selected on the form
                    ' (BookingInViewModel.UserId), which can differ from the signed-in user. It
                    ' runs after the stock checks and before any prescription is built or posted,
                    ' so a wrong password leaves nothing created.
                    If Not checkPassword(db.GetUserDetails(BookingInViewModel.UserId, False), BookingInViewModel.Password) Then
                        ViewBag.Notification = "new PNotify({
                                     title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & " NOT created!',
                                     text: 'Error booking-in: Invalid Password' ,
                                     icon: 'glyphicon glyphicon-warning-sign',
                                     type: 'error',
                                     buttons: {sticker: false}
                                     });"
                        ' Cleared so the rejected password is not sent back in the re-rendered
                        ' form.
                        BookingInViewModel.Password = ""
                        GoTo StupidModelStateErrorDance
                    End If
                End If

                '## If a prescription is requested in advance we need to offset datetimes to the future based upon the diff ##
                Dim nTimeDiff As Long = 0
                ' Only past request times produce an offset. For example, requested 09:00 when it
                ' is now 09:10 gives nTimeDiff = 600 seconds. A future request time leaves the
                ' offset at 0, so all times stay as entered.
                If BookingInViewModel.RequestedDateTime < Date.Now Then
                    nTimeDiff = DateDiff(DateInterval.Second, BookingInViewModel.RequestedDateTime, Date.Now)
                End If

                '## Update date times based upon offset ##
                BookingInViewModel.RequestedDateTime = DateAdd(DateInterval.Second, nTimeDiff, BookingInViewModel.RequestedDateTime)
                ' The same offset is applied to all four times, so their spacing is kept: with a
                ' 600-second offset, a required-by time of 10:00 becomes 10:10, while the
                ' requested time becomes now.
                BookingInViewModel.StartedDateTime = DateAdd(DateInterval.Second, nTimeDiff, BookingInViewModel.StartedDateTime)
                BookingInViewModel.RequiredByDateTime = DateAdd(DateInterval.Second, nTimeDiff, BookingInViewModel.RequiredByDateTime)
                BookingInViewModel.DeliveredByDateTime = DateAdd(DateInterval.Second, nTimeDiff, BookingInViewModel.DeliveredByDateTime)


                ' Used as-is only by the single-prescription branch; the split branch replaces it
                ' with a new object for each patient.
                Dim oPat As New Prescription
                ' Every prescription here is posted in order by the loop inside the Try below.
                ' Nothing is saved while this list is being built.
                Dim colPres As New List(Of Prescription)

                ' Also supplies the Dispensary navigation for staff bookings and the dispensary
                ' used for ticket numbers and regimen target times.
                clDisp = db.GetDispensary(BookingInViewModel.DispensaryId)
                ' Fetched once before the split loop. The split branch then counts up locally from
                ' this number, while the single-prescription branch asks GetNextTicketNumber
                ' again.
                Dim NoOfTickets As Integer = db.GetNextTicketNumber(clDisp, pt)


                ' SplitMultiplePatients gives one prescription per patient. Otherwise all patients
                ' share one prescription, which may have no patients at all when none were
                ' required.
                If pt.SplitMultiplePatients Then
                    '## Split Multiple Patients for each prescription)
                    For Each p As PatientViewModel In BookingInViewModel.Patients
                        '## store prescription details in an object. For each prescription type, create a new prescription  ##
                        oPat = New Prescription
                        ' Every field here is rebuilt from the posted form for each patient; only
                        ' Patients and the ticket number differ between the prescriptions.
                        With oPat

                            '## General Values ##
                            .BagId = Nothing
                            ' A new booking starts with no bag assigned.
                            .Bagged = Nothing
                            .BaggedBy = Nothing

                            ' Current and originating ward both start as the booking ward. The
                            ' ward entity is loaded as well as its id.
                            .CurrentWardId = BookingInViewModel.WardId

                            .CurrentWard = db.Wards.Where(Function(w) w.WardID = BookingInViewModel.WardId).FirstOrDefault

                            ' Dispensary, original dispensary and printer are filled only when the
                            ' user's DISPENSARYSTAFF claim equals the exact string "True". Any
                            ' other user gets id 0 and no entity. userDetails is passed to the
                            ' claim lookup even when it is Nothing.
                            .DispensaryId = If(db.GetUserClaimValue(userDetails, "DISPENSARYSTAFF") = "True", BookingInViewModel.DispensaryId, 0)
                            .Dispensary = If(db.GetUserClaimValue(userDetails, "DISPENSARYSTAFF") = "True", clDisp, Nothing)
                            ' Records the dispensary at creation, following the same staff-only
                            ' rule as DispensaryId.
                            .OriginalDispensaryId = If(db.GetUserClaimValue(userDetails, "DISPENSARYSTAFF") = "True", BookingInViewModel.DispensaryId, 0)
                            .OriginatingWardId = BookingInViewModel.WardId
                            .OriginatingWard = db.Wards.Where(Function(w) w.WardID = BookingInViewModel.WardId).FirstOrDefault
                            ' Type and original type start equal, so the booking-time type is kept
                            ' even if PrescriptionTypeId changes later.
                            .PrescriptionTypeId = BookingInViewModel.PrescriptionTypeId
                            .OriginalPrescriptionTypeId = BookingInViewModel.PrescriptionTypeId
                            .PrescriptionType = pt

                            ' The printer follows the same DISPENSARYSTAFF rule; the entity is
                            ' looked up by the posted PrinterId.
                            .PrinterId = If(db.GetUserClaimValue(userDetails, "DISPENSARYSTAFF") = "True", BookingInViewModel.PrinterId, 0)
                            .Printer = If(db.GetUserClaimValue(userDetails, "DISPENSARYSTAFF") = "True", db.Printers.Where(Function(pr) pr.PrinterID = BookingInViewModel.PrinterId).FirstOrDefault, Nothing)
                            ' Uses the request time after the past-time offset has been applied.
                            .Requested = BookingInViewModel.RequestedDateTime
                            .RequestedBy = BookingInViewModel.UserId

                            ' StartType 1 stamps the start time and starting user and sets the
                            ' status to Incomplete. Any other StartType leaves the prescription
                            ' Pending with no start details. allnew mirrors this choice for
                            ' PostPrescription.
                            If BookingInViewModel.StartType = 1 Then
                                .Started = BookingInViewModel.StartedDateTime
                                .StartedBy = BookingInViewModel.UserId
                                .Status = Prescription.PrescriptionStatus.Incomplete
                                allnew = True
                            Else
                                .Status = Prescription.PrescriptionStatus.Pending
                                allnew = False
                            End If
                            ' Starts from the shifted required-by time. Suspension notes may
                            ' extend it below.
                            .TargetCompletionTime = BookingInViewModel.RequiredByDateTime
                            If Not IsNothing(BookingInViewModel.RepeatDate) Then
                                .RepeatDate = BookingInViewModel.RepeatDate
                            Else
                                .RepeatDate = Nothing
                            End If
                            '## Suspend times based on notes ##
                            If Not IsNothing(BookingInViewModel.Notes) Then
                                ' Each booked note is loaded. A Suspension or ErrorWithSuspension
                                ' note adds its SuspendDuration in minutes, unless the note text
                                ' contains "[CHANGEREQUIREDDATE]". Two 30-minute suspensions move
                                ' 10:10 to 11:10. Only this split branch applies the extension;
                                ' the single-prescription branch does not.
                                For Each bookedNote In BookingInViewModel.Notes
                                    Dim SuspendType As Note = db.GetNote(bookedNote.NoteId)
                                    If SuspendType.NoteType = Note.NoteTypes.Suspension Or SuspendType.NoteType = Note.NoteTypes.ErrorWithSuspension Then
                                        If Not bookedNote.Text.Contains("[CHANGEREQUIREDDATE]") Then
                                            .TargetCompletionTime = DateAdd(DateInterval.Minute, SuspendType.SuspendDuration, .TargetCompletionTime)
                                        End If
                                    End If
                                Next
                            End If
                            ' The delivery target is never extended by suspension notes.
                            .TargetDeliveryTime = BookingInViewModel.DeliveredByDateTime

                            ' Assigned before the counter moves on, so the first patient gets the
                            ' fetched number.
                            .TicketNumber = NoOfTickets
                            If Not IsNothing(NoOfTickets) Then
                                ' The counter advances only for types that print tickets. With 41
                                ' fetched and three patients, the tickets are 41, 42 and 43; when
                                ' PrintTickets is 0, all three share 41.
                                If pt.PrintTickets > 0 Then
                                    NoOfTickets += 1
                                End If
                            End If

                            '## create a list object within the current prescription for patients, so we can then add the patient and data ##
                            .Patients = New List(Of Patient)

                            '## Reset patients list ... ##
                            .Patients = New List(Of Patient)

                            '## Create a patient object for current prescription ##
                            Dim pat As New Patient
                            ' Copies the identity, contact and count fields one-to-one from the
                            ' form row into a new Patient entity.
                            With pat
                                .DOB = p.DOB
                                .EMail = p.EMail
                                .Address = p.Address
                                .FamilyName = p.FamilyName
                                .Forename = p.Forename
                                .Gender = p.Gender
                                .LocalID = p.LocalID
                                .NationalID = p.NationalID
                                .Mobile = p.Mobile
                                .NoOfItems = p.NoOfItems
                                .NoOfItemsDispensed = p.NoOfItemsDispensed
                                .Title = p.Title
                                .VisitNumber = p.VisitNumber
                                ' The form's CostCentre value is stored as the patient's
                                ' CostCentreID.
                                .CostCentreID = p.CostCentre

                                '## Get drug information if prescription has a drug ##
                                If Not IsNothing(p.Drugs) Then
                                    ' A Drugs list is created only when the form row has one, so a
                                    ' drugless row leaves Patient.Drugs at whatever the new entity
                                    ' holds.
                                    .Drugs = New List(Of PatientDrug)
                                    For Each d As PatientDrugViewModel In p.Drugs
                                        ' NoOfDoses and NoOfDosesDispensed both take the form's
                                        ' NoOfDosesDispensed, which may already have been capped
                                        ' by the stock check. PatientID is read from the unsaved
                                        ' Patient, and each drug gets a fresh GUID string as
                                        ' uniqueDrugID.
                                        .Drugs.Add(New PatientDrug With {.NoOfDoses = d.NoOfDosesDispensed, .NoOfDosesDispensed = d.NoOfDosesDispensed, .DrugID = d.DrugID, .PatientID = pat.PatientID, .uniqueDrugID = Guid.NewGuid.ToString, .DoseFrequency = d.DoseFrequency})
                                    Next
                                End If
                            End With

                            '## Add the current prescription object to our prescription collection so it can be sent to the api object
                            'to post the data to the api ##
                            oPat.Patients.Add(pat)
                            ' One prescription per patient, each with exactly one Patient.
                            colPres.Add(oPat)

                        End With
                    Next
                Else
                    '## Store prescription details in an object. We are assuming that there is one patient only ##
                    With oPat

                        '## General Values ##
                        .BagId = Nothing
                        .Bagged = Nothing
                        .BaggedBy = Nothing

                        ' Single-prescription branch: the header fields follow the same rules as
                        ' the split branch above.
                        .CurrentWardId = BookingInViewModel.WardId
                        .CurrentWard = db.Wards.Where(Function(w) w.WardID = BookingInViewModel.WardId).FirstOrDefault

                        ' As in the split branch, non-staff users get dispensary id 0 and no
                        ' Dispensary.
                        .DispensaryId = If(db.GetUserClaimValue(userDetails, "DISPENSARYSTAFF") = "True", BookingInViewModel.DispensaryId, 0)
                        .Dispensary = If(db.GetUserClaimValue(userDetails, "DISPENSARYSTAFF") = "True", clDisp, Nothing)

                        .OriginalDispensaryId = If(db.GetUserClaimValue(userDetails, "DISPENSARYSTAFF") = "True", BookingInViewModel.DispensaryId, 0)
                        .OriginatingWardId = BookingInViewModel.WardId
                        .OriginatingWard = db.Wards.Where(Function(w) w.WardID = BookingInViewModel.WardId).FirstOrDefault

                        .PrescriptionTypeId = BookingInViewModel.PrescriptionTypeId
                        .OriginalPrescriptionTypeId = BookingInViewModel.PrescriptionTypeId

                        .PrescriptionType = pt
                        .PrinterId = If(db.GetUserClaimValue(userDetails, "DISPENSARYSTAFF") = "True", BookingInViewModel.PrinterId, 0)
                        .Printer = If(db.GetUserClaimValue(userDetails, "DISPENSARYSTAFF") = "True", db.Printers.Where(Function(pr) pr.PrinterID = BookingInViewModel.PrinterId).FirstOrDefault, Nothing)

                        .Requested = BookingInViewModel.RequestedDateTime
                        .RequestedBy = BookingInViewModel.UserId

                        ' Same StartType rule as the split branch: 1 means started and Incomplete,
                        ' anything else means Pending.
                        If BookingInViewModel.StartType = 1 Then
                            .Started = BookingInViewModel.StartedDateTime
                            .StartedBy = BookingInViewModel.UserId
                            .Status = Prescription.PrescriptionStatus.Incomplete
                            allnew = True
                        Else
                            .Status = Prescription.PrescriptionStatus.Pending
                            allnew = False
                        End If
                        If Not IsNothing(BookingInViewModel.RepeatDate) Then
                            .RepeatDate = BookingInViewModel.RepeatDate
                        Else
                            .RepeatDate = Nothing
                        End If
                        ' Required-by is used as shifted. Suspension notes are not added here,
                        ' unlike the split branch.
                        .TargetCompletionTime = BookingInViewModel.RequiredByDateTime

                        .TargetDeliveryTime = BookingInViewModel.DeliveredByDateTime

                        ' Asks for a ticket number again instead of using NoOfTickets fetched
                        ' above.
                        .TicketNumber = db.GetNextTicketNumber(clDisp, pt)


                        '## create a list object within the current prescription for patients, so we can then add the patient and data ##
                        .Patients = New List(Of Patient)


                        ' Every remaining patient row becomes a Patient on this one prescription.
                        ' An empty list gives a prescription with no patients.
                        For Each p As PatientViewModel In BookingInViewModel.Patients
                            '## Create a patient object for current prescription ##
                            Dim pat As New Patient
                            With pat
                                .DOB = p.DOB
                                .EMail = p.EMail
                                .Address = p.Address
                                .FamilyName = p.FamilyName
                                .Forename = p.Forename
                                .Gender = p.Gender
                                .LocalID = p.LocalID
                                .NationalID = p.NationalID
                                .Mobile = p.Mobile
                                .NoOfItems = p.NoOfItems
                                .NoOfItemsDispensed = p.NoOfItemsDispensed
                                .Title = p.Title
                                .VisitNumber = p.VisitNumber
                                .CostCentreID = p.CostCentre

                                '## Get drug information if prescription has a drug ##
                                If Not IsNothing(p.Drugs) Then
                                    .Drugs = New List(Of PatientDrug)
                                    For Each d As PatientDrugViewModel In p.Drugs
                                        ' Drugs are mapped the same way as in the split branch,
                                        ' including the capped dose count and a new GUID per drug.
                                        .Drugs.Add(New PatientDrug With {.NoOfDoses = d.NoOfDosesDispensed, .NoOfDosesDispensed = d.NoOfDosesDispensed, .DrugID = d.DrugID, .PatientID = pat.PatientID, .uniqueDrugID = Guid.NewGuid.ToString, .DoseFrequency = d.DoseFrequency})
                                    Next
                                End If
                            End With
                            oPat.Patients.Add(pat)
                        Next
                        ' colPres holds exactly one prescription in this branch.
                        colPres.Add(oPat)

                    End With
                End If


                '#### In a Try/Catch to Log any errors in Elmah ####
                Try

                    '#### Create an empty label list ####
                    Dim labels As New List(Of Integer)
                    ' Label data is kept in parallel lists. Each accepted label adds one entry to
                    ' labels, cands, chtns, hasBloods, labstyles and nopis together, so index i
                    ' refers to the same label in all of them. The redirect reads only index 0 of
                    ' the flag lists.
                    Dim cands As New List(Of Boolean)
                    Dim chtns As New List(Of Boolean)
                    Dim hasBloods As New List(Of Boolean)
                    Dim labstyles As New List(Of PrescriptionType.LabelStyles)
                    Dim nopis As New List(Of Integer)

                    ' May be Nothing when no printer was chosen. Labels are only collected when it
                    ' exists, so a non-empty labels list means pri is set when the redirect reads
                    ' it.
                    Dim pri As Printer = db.GetPrinter(BookingInViewModel.PrinterId)
                    Dim lco As New LabelController

                    '#### create an empty prescription object
                    Dim temppres As New Prescription

                    '## create a prescription id list
                    Dim prescids As New List(Of Integer)
                    '#### Loop through the collection of prescriptions and send to the API ####
                    For Each pres As Prescription In colPres

                        '###### Post the current Prescription to the API - we need to store
                        'the response in a PTSAPIResponse var so we 
                        'can examine the response sent back from the API
                        Dim result As PTSAPIResponse = prescriptionApi.PostPrescription(pres, allnew, BookingInViewModel.Notes, True)

                        '### if the response from the API is an error, get it ###
                        'and Display the error in a notification message
                        If result.WasError Then
                            ' A failed post sets the error notification, and the loop continues
                            ' with the next prescription. A later success in the same loop
                            ' replaces this message with its own.
                            ViewBag.Notification = "new PNotify({
                                 title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & " NOT created!',
                                 text: 'Error booking-in: " & result.ResponseText & "' ,
                                 icon: 'glyphicon glyphicon-warning-sign',
                                 type: 'error',
                                 buttons: {sticker: false}
                                 });"
                        Else

                            '### If the presciption is a regimin then we need to create a repeat prescription for each day

                            '######## Previously created prescription successfully. Lets now create the 2nd prescription ############
                            ' if we have a group of batches for a regimen. If we do then open a new prescription
                            If BookingInViewModel.isRegimin Then
                                ' For a regimen, each batch becomes a Pending child of the
                                ' prescription just posted. This runs for every successfully
                                ' posted main prescription, so in split mode each patient's
                                ' prescription gets its own full set of batch children.
                                For Each batch In BookingInViewModel.Batches
                                    temppres = New Prescription
                                    With temppres
                                        ' Links the child to the main prescription by the id
                                        ' returned from the API.
                                        .ParentPrescriptionID = result.Prescription.PrescriptionId
                                        '## General Values ##
                                        .BagId = Nothing
                                        .Bagged = Nothing
                                        .BaggedBy = Nothing

                                        .CurrentWardId = BookingInViewModel.WardId
                                        .CurrentWard = db.Wards.Where(Function(w) w.WardID = BookingInViewModel.WardId).FirstOrDefault

                                        .DispensaryId = If(db.GetUserClaimValue(userDetails, "DISPENSARYSTAFF") = "True", BookingInViewModel.DispensaryId, 0)
                                        .Dispensary = If(db.GetUserClaimValue(userDetails, "DISPENSARYSTAFF") = "True", clDisp, Nothing)

                                        .OriginalDispensaryId = If(db.GetUserClaimValue(userDetails, "DISPENSARYSTAFF") = "True", BookingInViewModel.DispensaryId, 0)
                                        .OriginatingWardId = BookingInViewModel.WardId
                                        .OriginatingWard = db.Wards.Where(Function(w) w.WardID = BookingInViewModel.WardId).FirstOrDefault
                                        ' Each batch carries its own prescription type, and that
                                        ' type is loaded for the child and for its target times.
                                        .PrescriptionTypeId = batch.PrescriptionTypeID
                                        .OriginalPrescriptionTypeId = batch.PrescriptionTypeID
                                        .PrescriptionType = db.GetPrescriptionType(batch.PrescriptionTypeID)
                                        .PrinterId = If(db.GetUserClaimValue(userDetails, "DISPENSARYSTAFF") = "True", BookingInViewModel.PrinterId, 0)
                                        .Printer = If(db.GetUserClaimValue(userDetails, "DISPENSARYSTAFF") = "True", db.Printers.Where(Function(pr) pr.PrinterID = BookingInViewModel.PrinterId).FirstOrDefault, Nothing)

                                        ' Uses the batch's own request time, which the past-time
                                        ' offset does not change.
                                        .Requested = batch.Requested
                                        .RequestedBy = BookingInViewModel.UserId
                                        .Status = Prescription.PrescriptionStatus.Pending
                                        ' Batch children are always posted with allnew False.
                                        allnew = False

                                        ' Targets come from PTSHelpers.CalcTargetDateTime, using
                                        ' the batch request time, the batch type and the booking
                                        ' dispensary, rather than the times entered on the form.
                                        .TargetCompletionTime = PTSHelpers.CalcTargetDateTime(batch.Requested, .PrescriptionType, clDisp, "TargetCompletionTime")
                                        .TargetDeliveryTime = PTSHelpers.CalcTargetDateTime(batch.Requested, .PrescriptionType, clDisp, "TargetDeliveryTime")

                                        ' Each child gets a fresh ticket number for its own type.
                                        .TicketNumber = db.GetNextTicketNumber(clDisp, .PrescriptionType)

                                        '## create a list object within the current prescription for patients, so we can then add the patient and data ##
                                        .Patients = New List(Of Patient)

                                        ' Every patient on the form is copied onto every batch
                                        ' child, whether or not the main prescription was split.
                                        For Each p1 As PatientViewModel In BookingInViewModel.Patients
                                            '## Create a patient object for current prescription ##
                                            Dim pat As New Patient
                                            With pat
                                                .DOB = p1.DOB
                                                .EMail = p1.EMail
                                                .Address = p1.Address
                                                .FamilyName = p1.FamilyName
                                                .Forename = p1.Forename
                                                .Gender = p1.Gender
                                                .LocalID = p1.LocalID
                                                .NationalID = p1.NationalID
                                                .Mobile = p1.Mobile
                                                .NoOfItems = p1.NoOfItems
                                                .NoOfItemsDispensed = p1.NoOfItemsDispensed
                                                .Title = p1.Title
                                                .VisitNumber = p1.VisitNumber
                                                .CostCentreID = p1.CostCentre

                                                '## Get drug information if prescription has a drug ##

                                                .Drugs = New List(Of PatientDrug)

                                                ' Each patient gets exactly one drug from the batch,
                                                ' with batch.Doses for both counts and no
                                                ' DoseFrequency.
                                                .Drugs.Add(New PatientDrug With {.NoOfDoses = batch.Doses, .NoOfDosesDispensed = batch.Doses, .DrugID = batch.DrugID, .PatientID = pat.PatientID, .uniqueDrugID = Guid.NewGuid.ToString})

                                            End With
                                            .Patients.Add(pat)

                                        Next
                                    End With

                                    ' Batches are posted one by one. An error response or an
                                    ' exception adds an encoded line to Notification and moves on,
                                    ' so one failed batch does not stop the others or undo the
                                    ' main prescription.
                                    Try
                                        Dim result1 As PTSAPIResponse = prescriptionApi.PostPrescription(temppres, allnew, BookingInViewModel.Notes, True)
                                        If result1.WasError Then Notification &= Server.HtmlEncode(result1.ResponseText) & "<br/>"
                                    Catch ex As Exception
                                        Notification &= Server.HtmlEncode(ex.Message) & "<br/>"
                                        Try
                                            ' Logging goes through Elmah's ErrorSignal. Its own
                                            ' failures are swallowed so they cannot stop the
                                            ' booking.
                                            ErrorSignal.FromCurrentContext().Raise(ex)
                                        Catch ex2 As Exception
                                            '## Do not raise an error ##
                                        End Try
                                    End Try


                                Next
                            End If
                            ' Recorded only after a successful post, including any batch posting
                            ' above.
                            prescids.Add(result.Prescription.PrescriptionId)

                            ' A positive RepeatedPrescriptionId means this booking repeats an
                            ' earlier prescription, which gets a note and loses its SYSREPEATDATE
                            ' note.
                            If BookingInViewModel.RepeatedPrescriptionId > 0 Then
                                '## Add a note to the original presc to explain that the repeat presc was booked in ##
                                Dim NoteBookInExplanation As Note = db.GetSystemNote(ApplicationDbContext.SystemNotes.SYSREPEAT)
                                ' Looked up here, but only used when the SYSREPEAT note exists.
                                Dim NoteOpenExplanation As Note = db.GetSystemNote(ApplicationDbContext.SystemNotes.SYSREPEATDATE)
                                If Not IsNothing(NoteBookInExplanation) Then
                                    ' The note text is AbbreviatedText with placeholders filled
                                    ' in: {0} becomes the request date (dd MMM yyyy), {1} the
                                    ' request time (HH:mm), and {2} " Id: " followed by the new
                                    ' id, e.g. " Id: 1234". In split mode this runs for each
                                    ' posted prescription, so the original receives one note per
                                    ' new prescription.
                                    noteApi.PostNote(New PTSAPINote With {.dateRecorded = Date.Now, .Note = NoteBookInExplanation, .NoteId = NoteBookInExplanation.NoteID, .targetId = BookingInViewModel.RepeatedPrescriptionId, .Text = NoteBookInExplanation.AbbreviatedText.Replace("{0}", BookingInViewModel.RequestedDateTime.ToString("dd MMM yyyy")).Replace("{1}", BookingInViewModel.RequestedDateTime.ToString("HH:mm")).Replace("{2}", " Id: " & result.Prescription.PrescriptionId), .targetType = TargetTypes.Prescription, .userBarcode = userDetails.UserName})
                                    ' Removes the SYSREPEATDATE note from the original
                                    ' prescription and saves at once. Later passes in the same
                                    ' request find nothing left to delete.
                                    Dim pn As PrescriptionNote = db.PrescriptionNotes.Where(Function(n) n.PrescriptionID = BookingInViewModel.RepeatedPrescriptionId And n.NoteID = NoteOpenExplanation.NoteID).FirstOrDefault
                                    If Not IsNothing(pn) Then
                                        db.Entry(pn).State = EntityState.Deleted
                                        db.SaveChanges()
                                    End If
                                End If
                            End If

                            ' The type's description is read again from the database and
                            ' HTML-encoded for the message body.
                            Dim SourceTypeString As String = db.PrescriptionTypes.Where(Function(t) t.PrescriptionTypeID = BookingInViewModel.PrescriptionTypeId).Select(Function(t) t.Description).FirstOrDefault
                            SourceTypeString = Server.HtmlEncode(SourceTypeString)

                            '### Now generate alert depending on whether the p/t is single or multiple patients###
                            If Notification <> "" Then
                                ' With several patients, the message is a count when they were
                                ' split and a single multi-patient link when they were not.
                                If BookingInViewModel.Patients.Count > 1 Then
                                    '## Multiple Patients ##
                                    If colPres.Count > 1 Then
                                        '## Multiple instances of prescription ##

                                        ViewBag.Notification = "new PNotify({
                                            title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & "s created!',
                                            text: '" & colPres.Count.ToString & " " & SourceTypeString & "s created with warnings:<br/><br/>" & Notification & "',
                                            icon: 'glyphicon glyphicon-ok',
                                            type: 'error',
                                            buttons: {sticker: false}
                                            });"
                                    Else
                                        '## Single Instance of presc ##
                                        ViewBag.Notification = "new PNotify({
                                            title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & " " & result.Prescription.PrescriptionId & " created!',
                                            text: 'Multi-patient " & SourceTypeString & " created with warnings:<br/><br/>" & Notification & "<br/><br/>Click <a href=""#"" onclick=""showPrescriptionDetails(" & result.Prescription.PrescriptionId & ");return false;"">here</a> to view.',
                                            icon: 'glyphicon glyphicon-ok',
                                            type: 'error',
                                            buttons: {sticker: false}
                                            });"
                                    End If

                                Else
                                    '## Single patient only ###
                                    If BookingInViewModel.Patients.Count = 0 Then
                                        '##### No Patients ###
                                        ViewBag.Notification = "new PNotify({
                                            title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & " " & result.Prescription.PrescriptionId & " created!',
                                            text: '" & SourceTypeString & " created with warnings:<br/><br/>" & Notification & "<br/><br/>Click <a href=""#"" onclick=""showPrescriptionDetails(" & result.Prescription.PrescriptionId & ");return false;"">here</a> to view.',
                                            icon: 'glyphicon glyphicon-ok',
                                            type: 'error',
                                            buttons: {sticker: false}
                                            });"

                                    Else

                                        '##### Single Patient ####
                                        Dim patname As String = Server.HtmlEncode(BookingInViewModel.Patients(0).FullName)

                                        ' An empty encoded FullName falls back to the generic
                                        ' message without a name.
                                        If patname = "" Then
                                            '### No Patient Information ###
                                            ViewBag.Notification = "new PNotify({
                                        title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & " " & result.Prescription.PrescriptionId & " created!',
                                        text: '" & SourceTypeString & " created with warnings:<br/><br/>" & Notification & "<br/><br/>Click <a href=""#"" onclick=""showPrescriptionDetails(" & result.Prescription.PrescriptionId & ");return false;"">here</a> to view.',
                                        icon: 'glyphicon glyphicon-ok',
                                        type: 'error',
                                        buttons: {sticker: false}
                                        });"
                                        Else
                                            '### Patient Information ###
                                            ViewBag.Notification = "new PNotify({
                                    title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & " " & result.Prescription.PrescriptionId & " created!',
                                    text: '" & SourceTypeString & " for " & patname & " created with warninings:<br/><br/>" & Notification & "<br/><br/>Click <a href=""#"" onclick=""showPrescriptionDetails(" & result.Prescription.PrescriptionId & ");return false;"">here</a> to view.',
                                    icon: 'glyphicon glyphicon-ok',
                                    type: 'error',
                                    buttons: {sticker: false}
                                    });"
                                        End If
                                    End If
                                End If
                            Else
                                '## There are no errors associated with this prescription##
                                If BookingInViewModel.Patients.Count > 1 Then
                                    '## Multiple Patients ##
                                    '## Multiple instances of prescription ##
                                    If colPres.Count > 1 Then
                                        ' No warnings: the same branch structure as above, but
                                        ' using the success style.
                                        ViewBag.Notification = "new PNotify({
                                            title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & "s created!',
                                            text: '" & colPres.Count.ToString & " " & SourceTypeString & "s created successfully.',
                                            icon: 'glyphicon glyphicon-ok',
                                            type: 'success',
                                            buttons: {sticker: false}
                                            });"
                                    Else
                                        '## Single Instance of presc ##
                                        ViewBag.Notification = "new PNotify({
                                            title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & " " & result.Prescription.PrescriptionId & " created!',
                                            text: 'Multi-patient " & SourceTypeString & " created successfully.<br/><br/>Click <a href=""#"" onclick=""showPrescriptionDetails(" & result.Prescription.PrescriptionId & ");return false;"">here</a> to view.',
                                            icon: 'glyphicon glyphicon-ok',
                                            type: 'success',
                                            buttons: {sticker: false}
                                            });"
                                    End If
                                Else
                                    '## Single patient only ###
                                    If BookingInViewModel.Patients.Count = 0 Then
                                        '##### No Patients ###
                                        ViewBag.Notification = "new PNotify({
                                            title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & " " & result.Prescription.PrescriptionId & " created!',
                                            text: '" & SourceTypeString & " created successfully.<br/><br/>Click <a href=""#"" onclick=""showPrescriptionDetails(" & result.Prescription.PrescriptionId & ");return false;"">here</a> to view.',
                                            icon: 'glyphicon glyphicon-ok',
                                            type: 'success',
                                            buttons: {sticker: false}
                                            });"

                                    Else
                                        '##### Single Patient ####
                                        Dim patname As String = Server.HtmlEncode(BookingInViewModel.Patients(0).FullName)

                                        ' As above, a nameless single patient gets the generic
                                        ' message.
                                        If patname = "" Then
                                            '### No Patient Information ###
                                            ViewBag.Notification = "new PNotify({
                                        title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & " " & result.Prescription.PrescriptionId & " created!',
                                        text: '" & SourceTypeString & " created successfully.<br/><br/>Click <a href=""#"" onclick=""showPrescriptionDetails(" & result.Prescription.PrescriptionId & ");return false;"">here</a> to view.',
                                        icon: 'glyphicon glyphicon-ok',
                                        type: 'success',
                                        buttons: {sticker: false}
                                        });"
                                        Else
                                            '### Patient Information ###
                                            ViewBag.Notification = "new PNotify({
                                    title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & " " & result.Prescription.PrescriptionId & " created!',
                                    text: '" & SourceTypeString & " for " & patname & " created successfully.<br/><br/>Click <a href=""#"" onclick=""showPrescriptionDetails(" & result.Prescription.PrescriptionId & ");return false;"">here</a> to view.',
                                    icon: 'glyphicon glyphicon-ok',
                                    type: 'success',
                                    buttons: {sticker: false}
                                    });"
                                        End If
                                    End If
                                End If
                            End If

                            ' Both branches collect label data in the same way. Only a signed-in
                            ' user also has the booking UserId cleared first. Labels are collected
                            ' only when the printer path is "LOCAL", compared case-insensitively.
                            If IsNothing(userDetails) Then
                                '## It is a device scanner so look for the label in the database ##
                                If Not IsNothing(pri) Then
                                    If pri.Path.ToUpper = "LOCAL" Then
                                        Dim address As String = ""
                                        ' Takes the first patient address of the saved
                                        ' prescription from the database. Any exception, or no
                                        ' patient, leaves it empty, which turns off the address
                                        ' flag.
                                        Try

                                            '## Determine if an address is required and get it from the DB if so ##

                                            address = (From p As Prescription In db.Prescriptions
                                                       From a As Patient In p.Patients
                                                       Where p.PrescriptionID = result.Prescription.PrescriptionId
                                                       Select patAddress = a.Address).FirstOrDefault


                                        Catch
                                            address = ""
                                        End Try


                                        ' Maps the saved status to a label flag: Pending
                                        ' prescriptions test the Pending flag, and every other
                                        ' status tests the Incomplete flag.
                                        Dim hasNotes As PrescriptionType.LabelPrintStatus = PrescriptionType.LabelPrintStatus.Incomplete
                                        If result.Prescription.Status = PTSModels.Prescription.PrescriptionStatus.Pending Then
                                            hasNotes = PrescriptionType.LabelPrintStatus.Pending
                                        End If


                                        '## Only add labels based on info the p/t should have printed ##
                                        If pt.PrintLabelStatus.GetValueOrDefault.HasFlag(hasNotes) Then
                                            ' Adds a label when the type's PrintLabelStatus
                                            ' includes that flag. A type with no PrintLabelStatus
                                            ' is tested using the enum's default value.
                                            labels.Add(result.Prescription.PrescriptionId)
                                            ' The ticket flag is true when the saved prescription
                                            ' has a non-empty ticket number.
                                            cands.Add(IIf(result.Prescription.TicketNumber <> "", True, False))
                                            ' The notes flag is true when there is more than one
                                            ' note, or when any note text contains "[IDQR]".
                                            chtns.Add(IIf(result.Prescription.Notes.Count > 1 OrElse result.Prescription.Notes.Where(Function(n) n.Text.Contains("[IDQR]")).Count > 0, True, False))
                                            hasBloods.Add(IIf(address <> "", True, False))
                                            labstyles.Add(pt.LabelStyle)
                                            nopis.Add(result.Prescription.NoOfItems)

                                        End If

                                        '## Now check if the presc is open and print out open labels too ##
                                        If result.Prescription.Status = PTSModels.Prescription.PrescriptionStatus.Incomplete And pt.PrintLabelStatus.GetValueOrDefault.HasFlag(PrescriptionType.LabelPrintStatus.Pending) Then
                                            labels.Add(result.Prescription.PrescriptionId)
                                            cands.Add(IIf(result.Prescription.TicketNumber <> "", True, False))
                                            chtns.Add(IIf(result.Prescription.Notes.Count > 1 OrElse result.Prescription.Notes.Where(Function(n) n.Text.Contains("[IDQR]")).Count > 0, True, False))
                                            hasBloods.Add(IIf(address <> "", True, False))
                                            labstyles.Add(pt.LabelStyle)
                                            nopis.Add(result.Prescription.NoOfItems)
                                        End If
                                    End If
                                End If

                            Else
                                '## if using prescription type permissions and PTS staff clear the userid so they don't have to enter their password to re-assign to patient ##
                                If Not IsNothing(clDisp) Then
                                    ' ClearBookedInBy on the dispensary, or a password-protected
                                    ' type, blanks the booking user. The redirect then preselects
                                    ' no user, so the next booking has to pick one again.
                                    If clDisp.ClearBookedInBy = True Then
                                        BookingInViewModel.UserId = ""
                                    ElseIf Not IsNothing(pt) Then
                                        If pt.requiresPassword = True Then
                                            BookingInViewModel.UserId = ""
                                        End If
                                    End If
                                End If
                                '##### Print Labels ##
                                If Not IsNothing(pri) Then
                                    ' Same label collection as the scanner branch above.
                                    If pri.Path.ToUpper = "LOCAL" Then
                                        Dim address As String = ""
                                        Try

                                            '## Determine if an address is required and get it from the DB if so ##

                                            address = (From p As Prescription In db.Prescriptions
                                                       From a As Patient In p.Patients
                                                       Where p.PrescriptionID = result.Prescription.PrescriptionId
                                                       Select patAddress = a.Address).FirstOrDefault


                                        Catch
                                            address = ""
                                        End Try


                                        Dim hasNotes As PrescriptionType.LabelPrintStatus = PrescriptionType.LabelPrintStatus.Incomplete
                                        If result.Prescription.Status = PTSModels.Prescription.PrescriptionStatus.Pending Then
                                            hasNotes = PrescriptionType.LabelPrintStatus.Pending
                                        End If

                                        '## Only add labels based on info the p/t should have printed ##
                                        If pt.PrintLabelStatus.GetValueOrDefault.HasFlag(hasNotes) Then
                                            ' Same six parallel adds as the scanner branch,
                                            ' keeping the lists aligned.
                                            labels.Add(result.Prescription.PrescriptionId)
                                            cands.Add(IIf(result.Prescription.TicketNumber <> "", True, False))
                                            chtns.Add(IIf(result.Prescription.Notes.Count > 1 OrElse result.Prescription.Notes.Where(Function(n) n.Text.Contains("[IDQR]")).Count > 0, True, False))
                                            hasBloods.Add(IIf(address <> "", True, False))
                                            labstyles.Add(pt.LabelStyle)
                                            nopis.Add(result.Prescription.NoOfItems)

                                        End If

                                        '## Now check if the presc is open and print out open labels too ##
                                        If result.Prescription.Status = PTSModels.Prescription.PrescriptionStatus.Incomplete And pt.PrintLabelStatus.GetValueOrDefault.HasFlag(PrescriptionType.LabelPrintStatus.Pending) Then
                                            ' Same second-label rule for Incomplete prescriptions
                                            ' whose type also flags Pending.
                                            labels.Add(result.Prescription.PrescriptionId)
                                            cands.Add(IIf(result.Prescription.TicketNumber <> "", True, False))
                                            chtns.Add(IIf(result.Prescription.Notes.Count > 1 OrElse result.Prescription.Notes.Where(Function(n) n.Text.Contains("[IDQR]")).Count > 0, True, False))
                                            hasBloods.Add(IIf(address <> "", True, False))
                                            labstyles.Add(pt.LabelStyle)
                                            nopis.Add(result.Prescription.NoOfItems)
                                        End If
                                    End If
                                End If

                            End If
                        End If

                    Next


                    '## if the user is logged in - lets set their Dispensary to default the same as the booking in location ##
                    If Not IsNothing(userDetails) Then

                        ' The user's default dispensary id, or 0 when no default is marked.
                        Dim defdids = userDetails.UserDispensaries.Where(Function(d) d.isDefault).Select(Function(d) d.DispensaryID).FirstOrDefault
                        ' Booking at the default dispensary resets the type and ward to the user's
                        ' defaults, falling back to 0 when unset. Any other dispensary clears
                        ' both. These values become the redirect's default selections.
                        If BookingInViewModel.DispensaryId = defdids Then
                            If IsNothing(userDetails.DefaultBookinPrescriptionTypeID) Then
                                BookingInViewModel.PrescriptionTypeId = 0
                                BookingInViewModel.PrescriptionType = Nothing
                            Else
                                '## if it matchs then lets get the default Pres type ##

                                BookingInViewModel.PrescriptionTypeId = userDetails.DefaultBookinPrescriptionTypeID.Value
                                BookingInViewModel.PrescriptionType = db.GetPrescriptionType(userDetails.DefaultBookinPrescriptionTypeID.Value)
                            End If
                            If IsNothing(userDetails.DefaultBookinWardID) Then
                                BookingInViewModel.WardId = 0
                            Else
                                BookingInViewModel.WardId = userDetails.DefaultBookinWardID.Value
                            End If
                        Else
                            BookingInViewModel.PrescriptionTypeId = 0
                            BookingInViewModel.PrescriptionType = Nothing
                            BookingInViewModel.WardId = 0
                        End If

                    End If


                    ' Redirect arguments: labels add printing values, but only index 0 of each
                    ' flag list is sent. prescids add attachmentPrescriptionId as a comma-joined
                    ' list, e.g. "101,102". The notification script travels as a route value.
                    If labels.Count > 0 Then
                        If prescids.Count > 0 Then

                            ' pri is set here because labels are only collected when a printer
                            ' exists.
                            Return RedirectToAction("Index", New With {.defaultDispensaryId = BookingInViewModel.DispensaryId, .defaultwardId = BookingInViewModel.WardId, .defaultprinterId = BookingInViewModel.PrinterId, .defaultprescriptiontypeId = BookingInViewModel.PrescriptionTypeId, .printingPrescriptionId = String.Join(",", labels), .printingPrinterId = pri.PrinterID, .printingPrinterPath = pri.Path, .printingBarcodeType = CInt(BookingInViewModel.DefaultBarcodeType), .printingPrintTicket = cands(0), .printingPrintNotes = chtns(0), .printingPrintAddress = hasBloods(0), .printingLabelQuantity = nopis(0), .printingLabelStyle = labstyles(0), .notification = ViewBag.Notification, .selectedUserId = If(IsNothing(userDetails), "", BookingInViewModel.UserId), .attachmentPrescriptionId = String.Join(",", prescids)})
                        Else

                            Return RedirectToAction("Index", New With {.defaultDispensaryId = BookingInViewModel.DispensaryId, .defaultwardId = BookingInViewModel.WardId, .defaultprinterId = BookingInViewModel.PrinterId, .defaultprescriptiontypeId = BookingInViewModel.PrescriptionTypeId, .printingPrescriptionId = String.Join(",", labels), .printingPrinterId = pri.PrinterID, .printingPrinterPath = pri.Path, .printingBarcodeType = CInt(BookingInViewModel.DefaultBarcodeType), .printingPrintTicket = cands(0), .printingPrintNotes = chtns(0), .printingPrintAddress = hasBloods(0), .printingLabelQuantity = nopis(0), .printingLabelStyle = labstyles(0), .notification = ViewBag.Notification, .selectedUserId = If(IsNothing(userDetails), "", BookingInViewModel.UserId)})

                        End If

                    Else
                        ' No labels: only form defaults, the notification and, when something was
                        ' created, the attachment ids are sent.
                        If prescids.Count > 0 Then
                            Return RedirectToAction("Index", New With {.defaultDispensaryId = BookingInViewModel.DispensaryId, .defaultwardId = BookingInViewModel.WardId, .defaultprinterId = BookingInViewModel.PrinterId, .defaultprescriptiontypeId = BookingInViewModel.PrescriptionTypeId, .notification = ViewBag.Notification, .selectedUserId = If(IsNothing(userDetails), "", BookingInViewModel.UserId), .attachmentPrescriptionId = String.Join(",", prescids)})
                        Else
                            Return RedirectToAction("Index", New With {.defaultDispensaryId = BookingInViewModel.DispensaryId, .defaultwardId = BookingInViewModel.WardId, .defaultprinterId = BookingInViewModel.PrinterId, .defaultprescriptiontypeId = BookingInViewModel.PrescriptionTypeId, .notification = ViewBag.Notification, .selectedUserId = If(IsNothing(userDetails), "", BookingInViewModel.UserId)})
                        End If
                    End If

                Catch ex As Exception
                    ' An exception is logged to Elmah, and its own logging failure is ignored.
                    ' Prescriptions posted before the exception stay created, while the form is
                    ' shown again with a "NOT created" message.
                    Try
                        ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch ex2 As Exception
                        '## Do not raise an error ##
                    End Try
                    ViewBag.Notification = "new PNotify({
                         title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & " NOT created!',
                         text: 'Error booking-in: " & ex.Message & "' ,
                         icon: 'glyphicon glyphicon-warning-sign',
                         type: 'error',
                         buttons: {sticker: false}
                         });"

                    ' Shows the form again with the exception message.
                    GoTo StupidModelStateErrorDance

                End Try

            Else

                ' Flattens every model error into one line each, encoding each through
                ' NotificationText and joining them with "<br/>".
                Dim ErrorMessage As String = String.Join("<br/>", ModelState.Values.SelectMany(Function(e) e.Errors).Select(Function(er) NotificationText(er.ErrorMessage)))
                ' Apostrophes are also removed from the joined messages.
                ErrorMessage = ErrorMessage.Replace("'", "")
                ViewBag.Notification = "new PNotify({
                         title: '" & NotificationText(BookingInViewModel.PrescriptionDescription) & " NOT created!',
                         text: 'Please fix the following errors in order to create this " & NotificationText(BookingInViewModel.PrescriptionDescription) & ":<br/>" & ErrorMessage & "',
                         icon: 'glyphicon glyphicon-remove',
                         type: 'error',
                         buttons: {sticker: false}
                         });"
                ' For password-protected types, both the user and the password are blanked on an
                ' invalid post.
                If BookingInViewModel.requiresPassword = True Then
                    BookingInViewModel.UserId = ""
                    BookingInViewModel.Password = ""
                End If
            End If

' The only route to the rendered view: reached by an invalid model and by every GoTo above. The
' code below rebuilds every ViewBag list the form needs.
StupidModelStateErrorDance:

            '### If we have got this far we will display a view ###

            '#### Get current providers based on userid ####
            Dim dispensaryStaff As String
            Dim bookinuser As Boolean
            Dim canAttach As Boolean
            ' Without a signed-in user the form cannot be rebuilt, so a scanner request gets 400.
            If IsNothing(userDetails) Then
                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            Else

                dispensaryStaff = db.GetUserClaimValue(userDetails, "DISPENSARYSTAFF")
                ' The BOOKINUSER claim string is converted to Boolean when assigned.
                bookinuser = db.GetUserClaimValue(userDetails, "BOOKINUSER")
                ' Attachments are enabled only for the exact claim value "ADMIN".
                canAttach = If(db.GetUserClaimValue(userDetails, "ATTACHMENTS") = "ADMIN", True, False)

                '#### Dispensarys are set as manually entering the userid before this view is called
                ViewBag.isDispensaryStaff = dispensaryStaff
                ViewBag.createNotes = db.GetUserClaimValue(userDetails, "CREATENOTES")
                ViewBag.canAttach = canAttach
                ViewBag.amendTargetTime = db.GetUserClaimValue(userDetails, "BOOKINTARGET")
                ViewBag.changeUser = db.GetUserClaimValue(userDetails, "BOOKINUSER")

                ' The posted dispensary id drives the dispensary, type and ward lists below.
                Dim temp As Integer = BookingInViewModel.DispensaryId

                clDisp = db.GetDispensary(temp)

                ' Dispensary staff choose from all their dispensaries; other users see only the
                ' posted one.
                If dispensaryStaff = "True" Then
                    '## Get all dispensaries for current provider ##
                    ViewBag.Dispensaries = New SelectList(db.GetDispensaryListForUser(userDetails.Id), "DispensaryID", "Description", BookingInViewModel.DispensaryId)
                Else
                    Dim tmpds As New List(Of Dispensary)
                    tmpds.Add(clDisp)
                    ViewBag.Dispensaries = New SelectList(tmpds, "DispensaryID", "Description", temp)
                End If

                ViewBag.CostCentres = New SelectList(db.GetCostCentres(False), "CostCentreID", "Description")

                ' With BOOKINUSER, the user list holds everyone with a BOOKIN claim of "True" who
                ' is not a template and not locked out (lockout off, or ended before now in UTC).
                ' Staff draw these from the dispensary's users; others from users sharing any of
                ' their wards. Distinct removes repeats from several claims or wards.
                If bookinuser Then
                    If dispensaryStaff = "True" Then
                        '### Dispensary ###
                        ViewBag.Users = New SelectList((From u In clDisp.UserDispensaries
                                                        From c In u.PTSUser.Claims
                                                        Where c.ClaimType = "BOOKIN" And c.ClaimValue = "True" And u.PTSUser.IsTemplate = False AndAlso (Not u.PTSUser.LockoutEnabled OrElse (u.PTSUser.LockoutEnabled AndAlso (IsNothing(u.PTSUser.LockoutEndDateUtc) OrElse u.PTSUser.LockoutEndDateUtc < Date.UtcNow)))
                                                        Order By u.PTSUser.Name
                                                        Select New With {.value = u.PTSUser.Id, .text = u.PTSUser.Name}).Distinct, "value", "text")
                    Else
                        '### GP ###
                        ViewBag.Users = New SelectList((From u In userDetails.UserWards.Select(Function(x) x.Ward)
                                                        From c In u.UserWards
                                                        From claims In c.PTSUser.Claims
                                                        Where claims.ClaimType = "BOOKIN" And claims.ClaimValue = "True" And c.PTSUser.IsTemplate = False AndAlso (Not c.PTSUser.LockoutEnabled OrElse (c.PTSUser.LockoutEnabled AndAlso (IsNothing(c.PTSUser.LockoutEndDateUtc) OrElse c.PTSUser.LockoutEndDateUtc < Date.UtcNow)))
                                                        Order By c.PTSUser.Name
                                                        Select New With {.value = c.PTSUser.Id, .text = c.PTSUser.Name}).Distinct, "value", "text")

                    End If

                Else
                    '#### We are logged in just return current user ###
                    Dim opts As New List(Of SelectListItem)
                    ' Without BOOKINUSER, the only choice is the signed-in user.
                    opts.Add(New SelectListItem With {.Value = userDetails.Id, .Text = userDetails.Name})
                    ViewBag.Users = New SelectList(opts, "value", "text", userDetails.Id)
                End If

                ' Whatever user was posted or cleared above, the redisplayed form preselects the
                ' signed-in user.
                BookingInViewModel.UserId = userDetails.Id

                If Not IsNothing(BookingInViewModel.PrescriptionTypeId) Then
                    ' A positive type id reloads the type and filters printers by it; otherwise -1
                    ' is passed for printers.
                    If CInt(BookingInViewModel.PrescriptionTypeId) > 0 Then
                        BookingInViewModel.PrescriptionType = db.GetPrescriptionType(BookingInViewModel.PrescriptionTypeId)
                        '## Printers ##
                        ViewBag.Printers = New SelectList(db.GetPrintersForUser(userDetails.Id, BookingInViewModel.DispensaryId, BookingInViewModel.PrescriptionTypeId), "PrinterID", "Description", BookingInViewModel.PrinterId)
                    Else
                        ViewBag.Printers = New SelectList(db.GetPrintersForUser(userDetails.Id, BookingInViewModel.DispensaryId, -1), "PrinterID", "Description", BookingInViewModel.PrinterId)
                    End If
                Else
                    ViewBag.Printers = New SelectList(db.GetPrintersForUser(userDetails.Id, BookingInViewModel.DispensaryId, -1), "PrinterID", "Description", BookingInViewModel.PrinterId)
                End If


                '#### Display or hide DoseUnits based upon prescriptiontypes config ####
                Try
                    ' When PrescriptionType is Nothing, e.g. after a zero type id, the exception
                    ' is swallowed and neither show flag is set.
                    If BookingInViewModel.PrescriptionType.ShowDoseUnits Then
                        ViewBag.ShowDoseUnits = "true"
                    Else
                        ViewBag.ShowDoseUnits = "false"
                    End If

                    '##### Display or Hide Dose Frequency ###
                    If BookingInViewModel.PrescriptionType.ShowDoseFrequency Then
                        ViewBag.ShowDoseFrequency = "true"
                    Else
                        ViewBag.ShowDoseFrequency = "false"
                    End If
                Catch ex As Exception

                End Try


                '#### Populate notes object ####
                If BookingInViewModel.StartType = 1 Then
                    '## Only add notes if we are in requested mode and not pending
                    ViewBag.NotesList = db.GetNotesByType(Note.NoteTypes.Other, Prescription.PrescriptionStatus.Incomplete, userDetails.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.Details)
                    ' Note and suspension lists exist only for StartType 1, filtered by job role
                    ' and create permission.
                    ViewBag.Suspendlist = db.GetNotesByType(Note.NoteTypes.Suspension, Prescription.PrescriptionStatus.Incomplete, userDetails.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.Details)
                End If

                ' Types the user may create at this dispensary, with the posted type selected.
                ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(userDetails.Id, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, temp), "PrescriptionTypeID", "Description", BookingInViewModel.PrescriptionTypeId)


                ' Same query as the type list; regimen types are then removed backwards so indices
                ' stay valid, leaving only types usable as batches.
                Dim batchTypes As List(Of PrescriptionType) = db.getPrescriptionTypeListForUser(User.Identity.GetUserId, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, temp).ToList
                '### OK we have a list of prescriptiontypes for the current user. Now we need to remove all the regimin presc from the list

                For i As Integer = batchTypes.Count - 1 To 0 Step -1
                    If batchTypes(i).isRegimen Then
                        batchTypes.RemoveAt(i)
                    End If
                Next

                ViewBag.BatchTypes = New SelectList(batchTypes, "PrescriptionTypeID", "Description")
                '#### Populate the currenttype object ####
                If Not IsNothing(BookingInViewModel.Notes) Then
                    If BookingInViewModel.Notes.Count > 0 Then
                        ' Reloads each booked note's Note entity so the form can display it.
                        For Each n In BookingInViewModel.Notes
                            n.Note = db.GetNote(n.NoteId)
                        Next
                    End If
                End If
                ' Staff see the dispensary's open wards; others see their own open wards. Both
                ' lists are sorted by description.
                If dispensaryStaff = "True" Then
                    '### Dispensary staff give all dispensaries for the admin dispensary for this filtered dispensaries wards for the loc/sdim filter. Every ward has the same filter
                    'in its tag
                    ViewBag.Wards = New SelectList((From w In clDisp.Wards
                                                    Where w.Ward.IsOpen = True
                                                    Order By w.Ward.Description
                                                    Select w.Ward), "WardID", "Description", BookingInViewModel.WardId)
                Else
                    '### GP ####
                    ViewBag.Wards = New SelectList((From w In userDetails.UserWards Where w.Ward.IsOpen = True
                                                   Order By w.Ward.Description Select w.Ward),
                                                   "WardID", "Description", BookingInViewModel.WardId)
                End If
                ' The GETADDAPI app setting is handed to the view.
                ViewBag.postcodeAPIKey = db.GetAppSetting("GETADDAPI")

                '### get any regimens that the user can see
                ViewBag.Regimens = New SelectList(db.GetRegimensForUser(userDetails.Id), "RegimenID", "Description")

                'Get all dispensaries for which contact info is not null and collate as a string
                Dim ContactDetails As String = ""
                ' Distinct dispensaries across the user's wards. Their description prefixes the
                ' contact text only when there is more than one, e.g. "A: info1<br/>B: info2".
                ' Empty or missing contact information is skipped.
                Dim gps = userDetails.UserWards.SelectMany(Function(x) x.Ward.Dispensaries).Distinct
                For Each d In gps
                    If Not IsNothing(d.Dispensary.ContactInformation) Then
                        If d.Dispensary.ContactInformation <> "" Then
                            ContactDetails += IIf(gps.Count = 1, "", d.Dispensary.Description & ": ") & d.Dispensary.ContactInformation & "<br/>"
                        End If
                    End If
                Next
                If ContactDetails.EndsWith("<br/>") = True Then
                    ' Drops the five characters of the trailing "<br/>".
                    ContactDetails = Left(ContactDetails, ContactDetails.Length - 5)
                End If

                ViewBag.ContactDetails = ContactDetails

                If Not IsNothing(BookingInViewModel.Patients) Then
                    For Each p As PatientViewModel In BookingInViewModel.Patients
                        If Not IsNothing(p.Drugs) Then
                            For Each d As PatientDrugViewModel In p.Drugs
                                ' Reloads each Drug entity so the form can show drug details for
                                ' the posted rows.
                                d.Drug = db.GetDrug(d.DrugID)
                            Next
                        End If
                    Next
                End If
            End If


            ' Renders the form partial with the model as submitted, including any amended doses.
            Return PartialView("Index", BookingInViewModel)

        End Function
        '#### END ####

        Private Function NotificationText(ByVal value As String) As String
            ' HTML-encodes the text so markup shows as text, then escapes the result for a
            ' JavaScript string, so quotes or line breaks cannot end the single-quoted PNotify
            ' literals.
            Return System.Web.HttpUtility.JavaScriptStringEncode(Server.HtmlEncode(value))
        End Function

    End Class

End Namespace
