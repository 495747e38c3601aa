Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports PTS.Controllers.API
Imports DisplayResources = PTS.My.Resources.DisplayResources
Imports Status = PTSModels.Prescription.PrescriptionStatus

''' <summary>
''' The events API (api/events) on prescriptions made through the prescriptions API.
''' </summary>
<Collection("Database")>
Public Class EventsApiTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts signed in as the admin.
    ''' Controller calls then run as the admin unless a scan names another user by barcode.
    ''' </summary>
    Public Sub New()
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
    End Sub

    ''' <summary>A scan of a prescription; the activity id also names the bag, ward or dispensary.</summary>
    Friend Shared Function Scan(id As Integer, activityId As Integer, Optional user As String = "admin", Optional at As Date? = Nothing) As PTSAPIEvent
        ' When no time is given, the scan is stamped with Date.Now. Tests that later compare Ended
        ' times pass an explicit time so the expected value is known exactly.
        Return New PTSAPIEvent With {.userBarcode = user, .targetId = id, .targetType = TargetTypes.Prescription, .activityId = activityId, .dateRecorded = If(at, Date.Now)}
    End Function

    ''' <summary>
    ''' Each call opens its own context, so repeated polls read rows written since the last call
    ''' instead of entities an older context already holds.
    ''' </summary>
    Friend Shared Function Stored(id As Integer) As Prescription
        Using db As New ApplicationDbContext
            Return db.GetPrescriptionDetails(id)
        End Using
    End Function

    ''' <summary>Waits for a Start scan's work on the thread pool, which ends with the next step queued.</summary>
    Friend Shared Function Queued(id As Integer) As Boolean
        ' Polls the stored events until one is waiting, for up to 20 seconds. It returns False on
        ' timeout, so callers can assert the result or ignore it.
        Return Threading.SpinWait.SpinUntil(Function() Stored(id).Events.Any(Function(e) e.IsWaiting), 20000)
    End Function

    ''' <summary>A ward nurse of Ward B only, with the ward template's claims and no registration number.</summary>
    Friend Shared Function WardNurse() As String
        Using db As New ApplicationDbContext
            ' The nurse is created only the first time. Later calls find the existing user and
            ' just return its name, so any test can call this repeatedly.
            If Not db.Users.Any(Function(u) u.UserName = "wardnurse") Then
                Dim nurse As New PTSUser With {.UserName = "wardnurse", .Name = "Ward Nurse", .JobRoleID = 3, .SecurityStamp = "nurse"}
                ' nurse.Id is read before the user is saved, so the ward link and the copied
                ' claims rely on the id being set when the object is made.
                nurse.UserWards = New List(Of UserWard) From {New UserWard With {.PTSUserId = nurse.Id, .WardID = 2, .IsDefault = True}}
                ' Copies every claim of the TEMPLATE3 user, so the nurse gets that template's
                ' permissions. Single throws if the template user is missing.
                For Each c In db.Users.Include("Claims").Single(Function(u) u.Id = "TEMPLATE3").Claims.ToList
                    nurse.Claims.Add(New IdentityUserClaim With {.UserId = nurse.Id, .ClaimType = c.ClaimType, .ClaimValue = c.ClaimValue})
                Next
                db.Users.Add(nurse)
                db.SaveChanges()
            End If
        End Using
        ' The user name is what the scan helpers send as the user barcode.
        Return "wardnurse"
    End Function

    ''' <summary>Takes out the bags and responsible pharmacists a test made: the settings BAGS and RESPHARM follow them.</summary>
    Friend Shared Sub RemoveBagsAndPharmacists()
        Using db As New ApplicationDbContext
            ' Prescriptions' BagId is cleared and WardBags is emptied before Bags is deleted, so
            ' rows that point at bags are gone before the bags themselves.
            db.Database.ExecuteSqlCommand("UPDATE Prescriptions SET BagId = NULL; DELETE FROM WardBags; DELETE FROM Bags; DELETE FROM ResponsiblePharmacists;")
        End Using
    End Sub

    ''' <summary>
    ''' Makes a prescription through the prescriptions API helper; start is passed straight through
    ''' to it.
    ''' </summary>
    Private Shared Function NewId(Optional start As Boolean = False) As Integer
        Return PrescriptionsApiTests.NewPrescription(start).Prescription.PrescriptionId
    End Function

    <Fact>
    Public Sub ArchivingEndsTheOpenEventsOfFinishedPrescriptionsOnly()
        ' Both prescriptions get an open waiting event, but only done is marked complete. The
        ' archive must then close one event and leave the other open.
        Dim done = NewId(), open = NewId()
        Using db As New ApplicationDbContext
            For Each id In {done, open}
                ' Each event starts five minutes back and has no Ended value.
                db.Events.Add(New [Event] With {.PrescriptionID = id, .ActivityID = 4, .IsWaiting = True, .Started = Date.Now.AddMinutes(-5), .PTSUserID = DatabaseFixture.AdminId})
            Next
            db.Prescriptions.Find(done).Status = Status.Complete
            db.Prescriptions.Find(done).Completed = Date.Now
            ' Entity validation on save is switched off so these hand-made rows are saved without
            ' being checked.
            db.Configuration.ValidateOnSaveEnabled = False
            db.SaveChanges()
            Assert.True(db.ArchiveEvents(0))
        End Using
        ' The archived event's Ended is the prescription's Completed time, not the time the
        ' archive ran.
        Assert.Equal(Stored(done).Completed, Stored(done).Events.Single.Ended)
        Assert.Null(Stored(open).Events.Single.Ended)
    End Sub

    <Fact>
    Public Sub GetConnectionAnswersWithTheApplicationTitle()
        ' GetConnection needs no arguments and answers with the application title, not an error.
        Dim response = New EventsController().GetConnection()
        Assert.False(response.WasError)
        Assert.Equal(DisplayResources.AppTitle, response.ResponseText)
    End Sub

    ''' <summary>
    ''' Each scan closes the scanner's previous events on the thread pool, queues the next step after an instant one,
    ''' and completes the prescription when its last step ends. The scanner is a user of their own, whose scans alone
    ''' are their previous events.
    ''' </summary>
    <Fact>
    Public Sub ScansStartABookedInPrescriptionAndFollowTheSequence()
        ' other exists only to be scanned at minute 4. That scan by the same scanner closes the
        ' scanner's last open event on id.
        Dim id = NewId(), other = NewId()
        Using db As New ApplicationDbContext
            ' A new user with the TEMPLATE2 claims is created, so the events closed by each scan
            ' are only this test's own scans.
            Dim user As New PTSUser With {.UserName = "scanner", .Name = "Scanner", .JobRoleID = 2, .SecurityStamp = "scanner"}
            For Each c In db.Users.Include("Claims").Single(Function(u) u.Id = "TEMPLATE2").Claims.ToList
                user.Claims.Add(New IdentityUserClaim With {.UserId = user.Id, .ClaimType = c.ClaimType, .ClaimValue = c.ClaimValue})
            Next
            db.Users.Add(user)
            db.SaveChanges()
        End Using
        Dim events As New EventsController
        ' t is the current time cut to the whole minute, then moved back 10 minutes. For example,
        ' 14:37:45 gives TotalMinutes 877.75, Int gives 877, and 877 − 10 = 867, so t is 14:27:00.
        ' Offsets of 0 to 4 minutes stay in the past and carry no seconds, so stored times compare
        ' exactly.
        Dim t = Date.Now.Date.AddMinutes(Int(Date.Now.TimeOfDay.TotalMinutes) - 10)
        ' record sends a scan by the scanner at t plus the given number of minutes.
        Dim record = Function(target As Integer, activity As Integer, minute As Integer) events.RecordEvent(Scan(target, activity, "scanner", t.AddMinutes(minute)))
        ' ended returns the Ended of the one event of that activity with that waiting flag. Single
        ' throws if there are none or several, which also checks that scans made no duplicates.
        Dim ended = Function(activity As Integer, waiting As Boolean) Stored(id).Events.Single(Function(e) e.ActivityID = activity And e.IsWaiting = waiting).Ended
        ' Activity 4 scanned before the prescription is started is answered as pending and records
        ' nothing.
        Assert.Equal(DisplayResources.ActivityPending, record(id, 4, 0).ResponseText)
        ' Activity 1 at minute 1 starts the prescription, making it Incomplete.
        Assert.Equal(Status.Incomplete, record(id, 1, 1).Prescription.Status)
        ' The follow-up work for the start runs on the thread pool. The test waits until it has
        ' queued a waiting event.
        Assert.True(Queued(id))
        Assert.Null(ended(4, True))
        ' The start event is ended at its own scan time, minute 1, while the queued waiting event
        ' for activity 4 stays open.
        Assert.Equal(t.AddMinutes(1), ended(1, False).Value)
        ' Activity 5 is refused while activity 4 is the queued step.
        Assert.True(record(id, 5, 2).WasError)
        Assert.False(record(id, 4, 2).WasError)
        ' Ending the waiting event happens in the background. The test polls until its Ended
        ' equals minute 2; a null Ended never equals a date.
        Assert.True(Threading.SpinWait.SpinUntil(Function() t.AddMinutes(2).Equals(ended(4, True)), 20000))
        Assert.False(record(id, 5, 3).WasError)
        ' Scanning activity 5 at minute 3 closes the scanner's previous event, the scanned
        ' activity-4 event, at minute 3.
        Assert.True(Threading.SpinWait.SpinUntil(Function() t.AddMinutes(3).Equals(ended(4, False)), 20000))
        ' The activity-5 event is the scanner's latest, so it stays open.
        Assert.Null(ended(5, False))
        ' Scanning another prescription at minute 4 closes the activity-5 event on id. Because
        ' that is the last step, id is completed in the background.
        record(other, 1, 4)
        Assert.True(Threading.SpinWait.SpinUntil(Function() Stored(id).Status = Status.WaitingForCollection, 20000))
        Dim p = Stored(id)
        ' Started is the first start scan (minute 1). Completed is minute 4, when the last step
        ' ended, not when the completion ran.
        Assert.Equal({t.AddMinutes(1), t.AddMinutes(4)}, {p.Started.Value, p.Completed.Value})
        Assert.Equal(t.AddMinutes(4), ended(5, False).Value)
        ' In EventID order: the start, the queued waiting 4, the scanned 4, then 5. The pending
        ' and refused scans left no events.
        Assert.Equal({1, 4, 4, 5}, p.Events.OrderBy(Function(e) e.EventID).Select(Function(e) e.ActivityID))
    End Sub

    <Fact>
    Public Sub ScansOfUnknownUsersOrPrescriptionsOrWithoutTheClaimAreRefused()
        Dim id = NewId()
        Dim events As New EventsController
        ' An unknown user barcode is refused before the prescription is looked at.
        Assert.Equal(DisplayResources.UnknownUser, events.RecordEvent(Scan(id, 1, "nobody")).ResponseText)
        ' 999999 is an id no test creates, so the prescription is unknown.
        Assert.Equal(DisplayResources.UnknownPrescription, events.RecordEvent(Scan(999999, 1)).ResponseText)
        ' The nurse lacks the claim for this activity. The refusal text includes the user's name.
        Assert.Contains("Ward Nurse", events.RecordEvent(Scan(id, 4, WardNurse())).ResponseText)
        ' No refused scan wrote an event.
        Assert.Empty(Stored(id).Events)
    End Sub

    <Fact>
    Public Sub ResponsiblePharmacistStartsAndEndsAndNeedsARegistrationNumber()
        Dim events As New EventsController
        ' Builds a request in which the same user both records the entry and is the responsible
        ' pharmacist, at dispensary 1.
        Dim pharmacist = Function(user As String) New PTSAPIResponsiblePharmacist With {.responsiblePharmacistBarcode = user, .recordedByBarcode = user, .dispensaryId = 1, .dateResponsible = Date.Now}
        ' Checks, in a new context each time, for an open responsibility of the admin, meaning one
        ' with Ended still Nothing.
        Dim responsible = Function() New ApplicationDbContext().ResponsiblePharmacists.Any(Function(r) r.PTSUserID = DatabaseFixture.AdminId And r.Ended Is Nothing)
        Assert.False(events.RecordResponsiblePharmacist(pharmacist("admin")).WasError)
        Assert.True(responsible())
        Assert.Contains("no longer responsible", events.EndResponsiblePharmacist(pharmacist("admin")).ResponseText)
        Assert.False(responsible())
        ' The nurse has no registration number, so it cannot be made responsible.
        Assert.Equal(DisplayResources.CannotBeResponsible, events.RecordResponsiblePharmacist(pharmacist(WardNurse())).ResponseText)
        ' Removes the pharmacists this test made, so later tests start without them.
        RemoveBagsAndPharmacists()
    End Sub

    <Fact>
    Public Sub SuspendAndCancelNeedTheirClaims()
        Dim id = NewId()
        Dim events As New EventsController
        ' Without their claims, the nurse's suspension and cancellation are refused with different
        ' messages.
        Assert.Equal(DisplayResources.InvalidUserDispensary, events.RecordSuspension(Scan(id, 0, WardNurse())).ResponseText)
        Assert.Equal(DisplayResources.InvalidUser, events.RecordCancellation(Scan(id, 0, WardNurse())).ResponseText)
        ' The admin may suspend, and a suspended prescription can still be cancelled.
        Assert.Equal(Status.Suspended, events.RecordSuspension(Scan(id, 0)).Prescription.Status)
        Assert.Equal(DisplayResources.Cancelled, events.RecordCancellation(Scan(id, 0)).ResponseText)
        Dim p = Stored(id)
        Assert.Equal(Status.Cancelled, p.Status)
        ' Cancelling stamps the Cancelled time as well as the status.
        Assert.NotNull(p.Cancelled)
    End Sub

    <Fact>
    Public Sub WardAndDispensaryMovesAreAuditedAndOnlyFromTheUsersWards()
        Dim id = NewId()
        Dim events As New EventsController
        ' The nurse's ward change is refused. The refusal still leaves the "Ward not changed" note
        ' checked below.
        Assert.True(events.RecordWardChange(Scan(id, 2, WardNurse())).WasError)
        Assert.Equal("Ward changed", events.RecordWardChange(Scan(id, 2)).ResponseText)
        Assert.Equal("Dispensary changed", events.RecordDispensaryChange(Scan(id, 1)).ResponseText)
        Dim p = Stored(id)
        Assert.Equal(2, p.CurrentWardId)
        ' Each accepted move leaves one audit naming its field. The audits are sorted because the
        ' order they are read in is not fixed.
        Assert.Equal({"CurrentWardId", "DispensaryId"}, p.PrescriptionChangeAudits.Select(Function(a) a.FieldChanged).OrderBy(Function(f) f))
        Assert.Equal({"Ward changed", "Ward not changed"}, p.PrescriptionNotes.Where(Function(n) n.Text.StartsWith("Ward")).Select(Function(n) n.Text).OrderBy(Function(t) t))
    End Sub

    <Fact>
    Public Sub OnlyAFullyScannedPrescriptionGoesIntoABagForItsWard()
        Dim id = NewId()
        Dim bags As New List(Of Bag)
        Using db As New ApplicationDbContext
            For Each ward In {1, 2}
                ' Bags.Add returns the tracked bag, and its BagID is filled in by SaveChanges.
                ' That is why bags(i).BagID later holds the database id.
                bags.Add(db.Bags.Add(New Bag With {.Description = "Bag", .Wards = New List(Of Ward) From {db.Wards.Find(ward)}}))
            Next
            db.SaveChanges()
        End Using
        Dim events As New EventsController
        ' A prescription that has not started cannot be bagged.
        Assert.Equal(DisplayResources.InvalidStatusForBagging, events.AddToBag(Scan(id, bags(0).BagID)).ResponseText)
        events.RecordEvent(Scan(id, 1))
        ' Waits for the queued step so the activity-4 scan that follows is in sequence.
        Queued(id)
        events.RecordEvent(Scan(id, 4))
        ' After activity 4 but before activity 5, bagging is still refused.
        Assert.Equal(DisplayResources.InvalidStatusForBagging, events.AddToBag(Scan(id, bags(0).BagID)).ResponseText)
        events.RecordEvent(Scan(id, 5))
        ' bags(1) serves only ward 2, not the prescription's ward, so it is refused while bags(0)
        ' is accepted.
        Assert.Equal(DisplayResources.InvalidBag, events.AddToBag(Scan(id, bags(1).BagID)).ResponseText)
        Assert.Equal(DisplayResources.AddedToBag, events.AddToBag(Scan(id, bags(0).BagID)).ResponseText)
        Assert.Equal(bags(0).BagID, Stored(id).BagId)
        Assert.Equal(DisplayResources.RemovedFromBag, events.RemoveFromBag(Scan(id, bags(0).BagID)).ResponseText)
        events.AddToBag(Scan(id, bags(0).BagID))
        ' The bulk removal answers with one response per scan; here there is one scan, and it
        ' succeeds.
        Assert.False(events.RemoveMultiplePrescriptionsFromBag({Scan(id, bags(0).BagID)}.ToList).Single.WasError)
        Assert.Null(Stored(id).BagId)
        ' An unknown bag is made for the prescription's ward.
        Assert.Equal(DisplayResources.AddedToBag, events.AddToBag(Scan(id, 999999)).ResponseText)
        ' The new bag takes the scanned id as its BagID.
        Assert.Equal(999999, Stored(id).BagId)
        ' Clears the bags this test made, along with the prescriptions' links to them.
        RemoveBagsAndPharmacists()
    End Sub

    <Fact>
    Public Sub StatusChangesFollowTheTypeAndNeedTheNotesTheyPromptFor()
        ' Starts the prescription so its status can move forward from Incomplete.
        Dim id = NewId(True)
        Dim events As New EventsController
        ' change asks for a status on id as the admin, at the current time, with the given notes.
        Dim change = Function(status As Status, notes As List(Of PTSAPINote)) events.ChangePrescriptionStatus(id, status, DatabaseFixture.AdminId, Date.Now, notes)
        ' Asking for Complete leaves the prescription waiting for collection.
        Assert.Equal(Status.WaitingForCollection, change(Status.Complete, Nothing).Prescription.Status)
        Assert.Equal(Status.Incomplete, change(Status.Incomplete, Nothing).Prescription.Status)
        ' Going back to Incomplete clears Completed.
        Assert.Null(Stored(id).Completed)
        ' Completes the prescription again so Collected can be asked for next.
        change(Status.Complete, Nothing)
        ' The ^ in the text is replaced by the note's free text, so "the porter" gives "Collected
        ' by the porter".
        Dim prompting As New Note With {.Text = "Collected by ^", .AbbreviatedText = "Collected by", .NoteType = Note.NoteTypes.Collection}
        Using db As New ApplicationDbContext
            db.Notes.Add(prompting)
            ' Linking the note to type 1 with the collection trigger makes a collection of a type
            ' 1 prescription prompt for it.
            db.PrescriptionTypeNotes.Add(New PrescriptionTypeNote With {.PrescriptionTypeID = 1, .Note = prompting, .SendTrigger = PrescriptionTypeNote.SendTriggers.Collection})
            db.SaveChanges()
        End Using
        Try
            ' Without the prompted note, the collection is refused.
            Assert.Equal(DisplayResources.NoStatusChangeNotes, change(Status.Collected, Nothing).ResponseText)
            Dim given As New PTSAPINote With {.NoteId = prompting.NoteID, .noteFreeText = "the porter", .userBarcode = "admin", .targetType = TargetTypes.Prescription, .dateRecorded = Date.Now}
            ' With the note, Collected moves the prescription on to waiting for delivery.
            Assert.Equal(Status.WaitingForDelivery, change(Status.Collected, New List(Of PTSAPINote) From {given}).Prescription.Status)
            Assert.Equal(Status.Delivered, change(Status.Delivered, Nothing).Prescription.Status)
            Dim p = Stored(id)
            Assert.Contains(p.PrescriptionNotes, Function(n) n.Text = "Collected by the porter")
            Assert.NotNull(p.Delivered)
        Finally
            Using db As New ApplicationDbContext
                db.PrescriptionTypeNotes.RemoveRange(db.PrescriptionTypeNotes.Where(Function(n) n.NoteID = prompting.NoteID))
                db.SaveChanges()
            End Using
        End Try
    End Sub

    <Fact>
    Public Sub WardDeliveryDeliversThePrescriptionsTheUserTookForDelivery()
        Dim taken = NewId(True), started = NewId(True)
        Using db As New ApplicationDbContext
            ' taken is set directly as waiting for delivery and collected by the admin. started
            ' stays Incomplete.
            db.Database.ExecuteSqlCommand("UPDATE Prescriptions SET Status = @p0, CollectedBy = @p1 WHERE PrescriptionID = @p2", CInt(Status.WaitingForDelivery), DatabaseFixture.AdminId, taken)
        End Using
        ' Asks for ward 1's prescriptions to be set to Delivered by the admin.
        Dim response = New EventsController().ChangeWardOrWardGroupPrescriptionsStatus(1, EventsController.TargetTypes.Ward, Status.Delivered, "admin", Date.Now, Nothing, True)
        Assert.False(response.WasError)
        Assert.Equal(Status.Delivered, Stored(taken).Status)
        ' started was not taken for delivery, so it keeps its status.
        Assert.Equal(Status.Incomplete, Stored(started).Status)
    End Sub

    <Fact>
    Public Sub DispensedCountIsCorrectedAndSplitIntoAToFollowPrescription()
        Dim id = NewId(True)
        Dim events As New EventsController
        ' counts holds a single count for the prescription's one patient.
        Dim counts = Function(n As Integer) New PrescriptionWithToFollowInfo With {.PrescriptionId = id, .UserBarcode = "admin", .PrescriptionTypeId = 1, .NoOfItems = New List(Of Integer) From {n}}
        ' Refused while the patient still has drug rows. The same count is accepted once they are
        ' removed.
        Assert.True(events.ChangeNoOfItemsDispensed(counts(3)).WasError)
        Using db As New ApplicationDbContext
            db.PatientDrugs.RemoveRange(db.PatientDrugs.Where(Function(d) d.Patient.PrescriptionId = id))
            db.SaveChanges()
        End Using
        Assert.False(events.ChangeNoOfItemsDispensed(counts(3)).WasError)
        Assert.Equal(3, Stored(id).Patients.Single.NoOfItemsDispensed)
        ' Asking to move 4 when 3 are dispensed is refused.
        Assert.Equal(DisplayResources.TooManyItems, events.CreateToFollow(counts(4)).ResponseText)
        ' Moving 1 of the 3 splits them: 3 − 1 = 2 stay, and the to-follow gets 1.
        Dim toFollow = events.CreateToFollow(counts(1)).Prescription.PrescriptionId
        Assert.Equal(2, Stored(id).Patients.Single.NoOfItemsDispensed)
        Assert.Equal(1, Stored(toFollow).Patients.Single.NoOfItemsDispensed)
    End Sub

    <Fact>
    Public Sub DispensedCountIsRefusedForACancelledPrescriptionAndChangedForAPendingOne()
        ' Neither prescription has drugs, so the only difference between them is the cancellation.
        Dim pending = NewId(), cancelled = NewId()
        Using db As New ApplicationDbContext
            db.PatientDrugs.RemoveRange(db.PatientDrugs.Where(Function(d) d.Patient.PrescriptionId = pending Or d.Patient.PrescriptionId = cancelled))
            db.SaveChanges()
        End Using
        Dim events As New EventsController
        events.RecordCancellation(Scan(cancelled, 0))
        Dim counts = Function(id As Integer) New PrescriptionWithToFollowInfo With {.PrescriptionId = id, .UserBarcode = "admin", .PrescriptionTypeId = 1, .NoOfItems = New List(Of Integer) From {2}}
        ' The cancelled prescription is refused, while the pending one, which was never started,
        ' takes the new count.
        Assert.True(events.ChangeNoOfItemsDispensed(counts(cancelled)).WasError)
        Assert.False(events.ChangeNoOfItemsDispensed(counts(pending)).WasError)
        Assert.Equal(2, Stored(pending).Patients.Single.NoOfItemsDispensed)
    End Sub

    ''' <summary>A to-follow of a type printing when one is created gets its labels and ticket printed.</summary>
    <Fact>
    Public Sub AToFollowOfATypePrintingAtItsCreationHasItsLabelsPrinted()
        Dim id = NewId(True)
        Using db As New ApplicationDbContext
            db.PatientDrugs.RemoveRange(db.PatientDrugs.Where(Function(d) d.Patient.PrescriptionId = id))
            db.SaveChanges()
        End Using
        ' Makes to-follows print when they are created. The Finally block turns this back off for
        ' other tests.
        BookingInTests.PrintingAt(PrescriptionType.LabelPrintStatus.ToFollowCreation)
        ' Takes a snapshot of the print jobs and empties the rendered views, so only this test's
        ' output is checked.
        Dim before = LabelTests.Jobs()
        SiteViews.Rendered.Clear()
        Try
            Dim events As New EventsController
            Dim counts = Function(n As Integer) New PrescriptionWithToFollowInfo With {.PrescriptionId = id, .UserBarcode = "admin", .PrescriptionTypeId = 1, .NoOfItems = New List(Of Integer) From {n}}
            events.ChangeNoOfItemsDispensed(counts(2))
            Dim toFollow = Stored(events.CreateToFollow(counts(1)).Prescription.PrescriptionId)
            ' The to-follow's creation yields three new print jobs since the snapshot.
            Assert.Equal(3, LabelTests.JobsSince(before, 3).Length)
            ' Every rendered label carries the to-follow's formatted ticket number.
            Assert.All(SiteViews.Rendered, Sub(label) Assert.Contains("Discharge prescription " & toFollow.formattedTicketNumber, label))
        Finally
            BookingInTests.PrintingAt(Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The details page's chooser offers a patient with drugs through its drugs, each with its dispensed doses, which a
    ''' dose-unit type moves.
    ''' </summary>
    <Fact>
    Public Sub ToFollowByDrugMovesTheTickedDrugWithItsDispensedDoses()
        Dim id = NewId(True)
        Using db As New ApplicationDbContext
            ' Adds drug 1002 with all 3 of its doses dispensed, next to the prescription's drug
            ' 1001.
            db.PatientDrugs.Add(New PatientDrug With {.PatientID = db.Patients.Single(Function(p) p.PrescriptionId = id).PatientID, .DrugID = "1002", .NoOfDoses = 3, .NoOfDosesDispensed = 3})
            db.SaveChanges()
        End Using
        Dim home = Admin2Tests.Make(New HomeController)
        Dim chooser = DatabaseFixture.Render(home, home.GetMultiToFollowChooser(DatabaseFixture.AdminId, id))
        ' The patient's box is shown disabled because the patient is chosen through its drugs.
        Assert.Matches("name=""patientOrDrugIds"" value=""\d+"" data-items=""\d+"" disabled=", chooser)
        ' Reads the doses the chooser shows for drug 1002. The invariant culture parses the
        ' decimal point whatever the machine's culture.
        Dim doses = Decimal.Parse(Text.RegularExpressions.Regex.Match(chooser, "value=""1002"" data-items=""([\d.]+)""").Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
        ' ask moves n doses of drug 1002, chosen by drug id rather than patient id.
        Dim ask = Function(n As Integer) New EventsController().CreateToFollow(New PrescriptionWithToFollowInfo With {.PrescriptionId = id, .UserBarcode = "admin", .PrescriptionTypeId = 1,
            .usingDrugIds = True, .patientOrDrugIds = New List(Of Integer) From {1002}, .NoOfItems = New List(Of Integer) From {n}})
        ' More doses than the drug has are refused, though the prescription holds that many.
        Assert.Equal(DisplayResources.TooManyItems, ask(CInt(doses) + 1).ResponseText)
        ' Moving all the shown doses takes the whole drug out of the original prescription.
        Dim toFollow = ask(CInt(doses)).Prescription.PrescriptionId
        Assert.Equal({"1001"}, Stored(id).Patients.Single.Drugs.Select(Function(d) d.DrugID))
        Assert.Equal(3D, Stored(toFollow).Patients.Single.Drugs.Single(Function(d) d.DrugID = "1002").NoOfDosesDispensed)
    End Sub

    ''' <summary>
    ''' The details page's chooser sends one count for each patient in the prescription's order: a ticked patient's
    ''' dispensed items, 0 for one who stays.
    ''' </summary>
    <Fact>
    Public Sub ToFollowOfOneTickedPatientMovesThatPatientWithItsDispensedItems()
        Dim id = NewId()
        Using db As New ApplicationDbContext
            ' Adds a second patient with 3 items, 1 of them dispensed, after the one the helper
            ' created.
            db.Database.ExecuteSqlCommand("INSERT INTO Patients (PrescriptionId, Title, Gender, NoOfItems, NoOfItemsDispensed, Forename, FamilyName) VALUES (@p0, 0, 0, 3, 1, 'Bob', 'Jones')", id)
        End Using
        Dim home = Admin2Tests.Make(New HomeController)
        ' Captures each checkbox's id and item count, in page order.
        Dim boxes = Text.RegularExpressions.Regex.Matches(DatabaseFixture.Render(home, home.GetMultiToFollowChooser(DatabaseFixture.AdminId, id)), "name=""patientOrDrugIds"" value=""(\d+)"" data-items=""(\d+)""").Cast(Of Text.RegularExpressions.Match).ToList
        ' Sends the ticked ids, plus one count per box: the box's items if it is ticked, 0
        ' otherwise. Ticking only Jones gives the counts {0, 1}.
        Dim toFollow = Function(ticked As Text.RegularExpressions.Match(), typeId As Integer) New EventsController().CreateToFollow(New PrescriptionWithToFollowInfo With {.PrescriptionId = id, .UserBarcode = "admin", .PrescriptionTypeId = typeId,
            .patientOrDrugIds = ticked.Select(Function(m) CInt(m.Groups(1).Value)).ToList, .NoOfItems = boxes.Select(Function(m) If(ticked.Contains(m), CInt(m.Groups(2).Value), 0)).ToList})
        ' Moving every patient with type 1 is refused with the invalid-type message.
        Assert.Equal(DisplayResources.InvalidPrescription & " " & DisplayResources.Type, toFollow(boxes.ToArray, 1).ResponseText)
        ' Ticking only the second box, with type 2, moves that patient alone.
        Dim moved = Stored(toFollow({boxes(1)}, 2).Prescription.PrescriptionId)
        Assert.Equal("Jones", moved.Patients.Single.FamilyName)
        Assert.Equal(1, moved.Patients.Single.NoOfItemsDispensed)
        ' The original keeps its first patient.
        Assert.Equal("Smith", Stored(id).Patients.Single.FamilyName)
    End Sub

    <Fact>
    Public Sub TabListsAnswerTheirEventsAndPrescriptions()
        ' Starts a prescription so the admin has events to list.
        NewId(True)
        ' Tab 2 of the events lists the admin's events with their activity counts; tab 1 gives
        ' Nothing, while the prescriptions list for tab 1 is not empty.
        Assert.Contains(New EventsController().GetEvents(2, DatabaseFixture.AdminId), Function(e) e.PTSUserName = "Administrator" AndAlso e.NoOfActivities > 0)
        Assert.Null(New EventsController().GetEvents(1, DatabaseFixture.AdminId))
        Assert.NotEmpty(New PrescriptionsController().GetPrescriptions(1, DatabaseFixture.AdminId))
    End Sub

End Class
