Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Results
Imports PTS.Controllers.API
Imports DisplayResources = PTS.My.Resources.DisplayResources
Imports Status = PTSModels.Prescription.PrescriptionStatus

''' <summary>
''' The prescriptions API (api/prescriptions).
''' </summary>
<Collection("Database")>
Public Class PrescriptionsApiTests

    ''' <summary>
    ''' Each test gets a new instance, so every test starts signed in as the administrator, and it
    ''' runs apart from the other database-backed classes.
    ''' </summary>
    Public Sub New()
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
    End Sub

    ''' <summary>Books in (or starts) a prescription on Ward A for a new patient, or for the patient given.</summary>
    Friend Shared Function NewPrescription(Optional start As Boolean = False, Optional localId As String = Nothing) As PTSAPIResponse
        ' The local ID is eight random hex characters unless one is given. Each call is therefore
        ' a new patient, while a repeated localId reaches the same patient. The patient has two
        ' items, both dispensed, and one drug with ten doses on ward 1 and type 1.
        Dim p As New Prescription With {.OriginatingWardId = 1, .PrescriptionTypeId = 1, .RequestedBy = DatabaseFixture.AdminId,
            .Patients = New List(Of Patient) From {New Patient With {.Forename = "Ann", .FamilyName = "Smith", .DOB = New Date(1950, 1, 2), .NoOfItems = 2, .NoOfItemsDispensed = 2,
                .LocalID = If(localId, Guid.NewGuid.ToString("N").Substring(0, 8)), .Drugs = New List(Of PatientDrug) From {New PatientDrug With {.DrugID = "1001", .NoOfDoses = 10}}}}}
        ' With start set, the prescription is started rather than booked in; the tests below see
        ' Incomplete rather than Pending.
        Dim response = Api().PostPrescriptionWithCreationOptions(New PrescriptionWithCreationOptions With {.prescription = p, .start = start})
        ' Started prescriptions are passed to EventsApiTests.Queued before the response is
        ' returned.
        If start Then EventsApiTests.Queued(response.Prescription.PrescriptionId)
        Return response
    End Function

    Private Shared Function Api() As PrescriptionsController
        ' A fresh controller with the request and configuration that Web API response helpers
        ' read.
        Return New PrescriptionsController With {.Request = New HttpRequestMessage(), .Configuration = New HttpConfiguration()}
    End Function

    <Fact>
    Public Sub SuccessivePrescriptionsOfADispensaryGetSuccessiveTicketNumbers()
        Using db As New ApplicationDbContext
            ' PrintTickets is switched on for type 1 for this test only. The Finally block
            ' switches it off even when an assertion fails, because other tests share the row.
            db.Database.ExecuteSqlCommand("UPDATE PrescriptionTypes SET PrintTickets = 1 WHERE PrescriptionTypeID = 1")
        End Using
        Try
            Dim first = EventsApiTests.Stored(NewPrescription().Prescription.PrescriptionId).TicketNumber
            ' Two prescriptions are posted back to back: if the first gets ticket n, the second
            ' must get n + 1. The collection keeps other tests from posting in between.
            Assert.Equal(first + 1, EventsApiTests.Stored(NewPrescription().Prescription.PrescriptionId).TicketNumber)
        Finally
            Using db As New ApplicationDbContext
                db.Database.ExecuteSqlCommand("UPDATE PrescriptionTypes SET PrintTickets = 0 WHERE PrescriptionTypeID = 1")
            End Using
        End Try
    End Sub

    <Fact>
    Public Sub HelloWorldAndTheReferenceDataAnswer()
        Dim api = PrescriptionsApiTests.Api()
        Assert.StartsWith("Version:", api.HelloWorld().ResponseText)
        Assert.Equal("Discharge prescription", api.GetPrescriptionTypeDetails(1).Description)
        ' An order type that maps to no prescription type gives Nothing.
        Assert.Null(api.GetPrescriptionTypeDetailsFromOrderType("none", "none"))
        Assert.Equal("Main Pharmacy", api.GetDispensaryDetails(1).Description)
        Assert.Equal("Main Pharmacy", api.GetDispensaryDetailsFromEPrescribingID("MAIN").Description)
        Assert.Equal("Ward A", api.GetWardDetailsFromEPrescribingID("WA").Description)
        Assert.Equal("Paracetamol 500mg tablets", api.GetDrugDetails("1001").Description)
    End Sub

    <Fact>
    Public Sub PostedPrescriptionsAreBookedInOrStartedMergedForTheSamePatientAndRefusedForUnknownWards()
        Dim localId = Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim booked = NewPrescription(False, localId).Prescription
        Assert.Equal(Status.Pending, booked.Status)
        ' A second booking for the same local ID returns the first prescription's ID instead of
        ' creating a new one.
        Assert.Equal(booked.PrescriptionId, NewPrescription(False, localId).Prescription.PrescriptionId)
        Dim started = EventsApiTests.Stored(NewPrescription(True).Prescription.PrescriptionId)
        Assert.Equal(Status.Incomplete, started.Status)
        ' A started prescription carries exactly one event that is not waiting, and that event has
        ' activity 1.
        Assert.Equal(1, started.Events.Single(Function(e) Not e.IsWaiting).ActivityID)
        ' A drug-less request for a patient whose earlier one has changed type is a new prescription: the earlier items come off, and none is dispensed.
        Dim noDrug = Function(items As Integer) Api().PostPrescriptionWithCreationOptions(New PrescriptionWithCreationOptions With {.prescription = New Prescription With {.OriginatingWardId = 1, .PrescriptionTypeId = 2,
            .RequestedBy = DatabaseFixture.AdminId, .Patients = New List(Of Patient) From {New Patient With {.Forename = "Ann", .FamilyName = "Smith", .NationalID = "4010232137", .NoOfItems = items, .NoOfItemsDispensed = 0}}}}).Prescription.PrescriptionId
        ' noDrug posts a drug-less type 2 request for the patient with the given national ID, the
        ' given item count and none dispensed, and returns the prescription ID. The earlier
        ' request holds 1 item.
        Dim earlier = noDrug(1)
        Using db As New ApplicationDbContext
            ' Changing the earlier request's type directly in the database sets up the case
            ' described in the comment above.
            db.Prescriptions.Find(earlier).PrescriptionTypeId = 1
            db.SaveChanges()
        End Using
        ' Worked example: the later request asks for 3 items and the earlier one held 1, so the
        ' new prescription keeps 3 - 1 = 2, with 0 dispensed.
        Dim later = EventsApiTests.Stored(noDrug(3)).Patients.Single
        Assert.Equal({2, 0}, {later.NoOfItems, later.NoOfItemsDispensed})
        ' Ward 999 is unknown, so the request is refused without any other field being set.
        Dim unknown = Api().PostPrescriptionWithCreationOptions(New PrescriptionWithCreationOptions With {.prescription = New Prescription With {.OriginatingWardId = 999}})
        Assert.Equal("Unknown Ward", unknown.ResponseText)
        ' With no dispensary given, a ward served by two goes to the one offering the type.
        Dim otherId = SecondPharmacyOffering(1)
        Using db As New ApplicationDbContext
            db.WardDispensaries.Add(New WardDispensary With {.WardID = 1, .DispensaryID = otherId})
            db.SaveChanges()
        End Using
        Try
            ' The Finally block gives type 1 back to the main pharmacy and deletes the second one,
            ' even if this assertion fails.
            Assert.Equal(otherId, NewPrescription().Prescription.DispensaryId)
        Finally
            RemoveSecondPharmacy(otherId, 1)
        End Try
    End Sub

    ''' <summary>A second pharmacy that alone offers the type, which the main one (1) no longer does.</summary>
    Friend Shared Function SecondPharmacyOffering(typeId As Integer) As Integer
        Using db As New ApplicationDbContext
            Dim main = db.Dispensaries.Find(1)
            ' The new dispensary copies the main one's ticket format and default e-prescribing
            ' user, and is given only the requested type.
            Dim other = db.Dispensaries.Add(New Dispensary With {.Description = "Second pharmacy", .TicketNumberFormat = main.TicketNumberFormat, .DefaultEPrescribingUserID = main.DefaultEPrescribingUserID, .PrescriptionTypes = New List(Of PrescriptionType) From {db.PrescriptionTypes.Find(typeId)}})
            ' Taking the type away from dispensary 1 leaves the new dispensary as the only one
            ' offering it.
            main.PrescriptionTypes.Remove(db.PrescriptionTypes.Find(typeId))
            db.SaveChanges()
            ' The generated ID is read after SaveChanges has assigned it.
            Return other.DispensaryID
        End Using
    End Function

    ''' <summary>Gives the type back to the main pharmacy and removes the second, with its prescriptions and wards.</summary>
    Friend Shared Sub RemoveSecondPharmacy(otherId As Integer, typeId As Integer)
        Using db As New ApplicationDbContext
            ' All of these changes are saved by one SaveChanges, so a failure leaves the database
            ' as it was.
            db.Dispensaries.Find(1).PrescriptionTypes.Add(db.PrescriptionTypes.Find(typeId))
            ' The second dispensary's prescriptions and ward links are removed along with it.
            db.Prescriptions.RemoveRange(db.Prescriptions.Where(Function(p) p.DispensaryId = otherId))
            db.WardDispensaries.RemoveRange(db.WardDispensaries.Where(Function(w) w.DispensaryID = otherId))
            db.Dispensaries.Remove(db.Dispensaries.Find(otherId))
            db.SaveChanges()
        End Using
    End Sub

    <Fact>
    Public Sub PrescriptionsAreReadByIdPatientOrBagOnlyWithAUsersPassword()
        Dim localId = Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim id = NewPrescription(False, localId).Prescription.PrescriptionId
        ' The prescription is moved to Complete before it is put in a bag.
        Call New EventsController().ChangePrescriptionStatus(id, Status.Complete, DatabaseFixture.AdminId, Date.Now, Nothing)
        Dim bag As New Bag With {.Description = "Bag"}
        Using db As New ApplicationDbContext
            db.Bags.Add(bag)
            db.SaveChanges()
            ' The bag was saved first so that its generated BagID is known here.
            db.Prescriptions.Find(id).BagId = bag.BagID
            db.SaveChanges()
        End Using
        Dim api = PrescriptionsApiTests.Api()
        ' The right password returns the prescription. A wrong one gives the unknown-user text
        ' rather than an error.
        Assert.Equal(id, api.GetPrescription(id, "admin", "Admin#2026").Prescription.PrescriptionId)
        Assert.Equal(DisplayResources.UnknownUser, api.GetPrescription(id, "admin", "wrong").ResponseText)
        ' The patient and bag reads answer with action results: Ok with a list, Unauthorized for a
        ' wrong password and NotFound for an unknown bag.
        Dim byPatient = Assert.IsType(Of OkNegotiatedContentResult(Of List(Of SimplePrescriptionAPI)))(api.GetPrescriptionsForNationalOrLocalId(localId, "admin", "Admin#2026"))
        Assert.Equal(id, byPatient.Content.Single.PrescriptionId)
        Assert.IsType(Of UnauthorizedResult)(api.GetPrescriptionsForNationalOrLocalId(localId, "admin", "wrong"))
        Dim inBag = Assert.IsType(Of OkNegotiatedContentResult(Of List(Of SimplePrescriptionAPI)))(api.GetPrescriptionsInBag(bag.BagID, "admin", "Admin#2026"))
        Assert.Equal(id, inBag.Content.Single.PrescriptionId)
        Assert.IsType(Of NotFoundResult)(api.GetPrescriptionsInBag(999999, "admin", "Admin#2026"))
        EventsApiTests.RemoveBagsAndPharmacists()
    End Sub

    <Fact>
    Public Sub PublicStatusCheckNeedsThePatientsDateOfBirth()
        Dim id = NewPrescription().Prescription.PrescriptionId
        Dim api = PrescriptionsApiTests.Api()
        ' The public status check asks for the date of birth.
        Assert.Equal("DOB", api.GetSecurityCheckFieldForPrescription(id).ResponseScannerText)
        Assert.Equal(DisplayResources.UnknownPrescription, api.GetSecurityCheckFieldForPrescription(999999).ResponseText)
        ' The answer is the day and then the month of the birth date set in NewPrescription. So
        ' "02/01" passes, and "03/01", one day off, fails.
        Assert.Equal(id, api.GetPrescriptionStatus(id, "02/01").Prescription.PrescriptionId)
        Assert.Equal(DisplayResources.CheckValidationFailed, api.GetPrescriptionStatus(id, "03/01").ResponseText)
    End Sub

    <Fact>
    Public Sub PrintPrescriptionPrintsTheLabelsOfAKnownPrescription()
        Dim api = PrescriptionsApiTests.Api()
        Assert.Equal(DisplayResources.OK, api.PrintPrescription(NewPrescription().Prescription.PrescriptionId, 2).ResponseText)
        ' An unknown prescription gets a text reply rather than an exception.
        Assert.Equal("Invalid Prescription", api.PrintPrescription(999999, 2).ResponseText)
    End Sub

    <Fact>
    Public Sub StatusChangesByTheApiStartWithAScanAndLeaveCollectionToTheWard()
        Dim id = NewPrescription().Prescription.PrescriptionId
        Dim api = PrescriptionsApiTests.Api()
        ' Every change is made as admin at the current time; only the status differs.
        Dim change = Function(status As Status) New PrescriptionWithStatusChangeInfo With {.PrescriptionId = id, .Status = status, .StatusDate = Date.Now, .UserBarcode = "admin"}
        ' A pending prescription is started through the API.
        Assert.Equal(Status.Incomplete, api.ChangePrescriptionStatus(change(Status.Incomplete)).Prescription.Status)
        EventsApiTests.Queued(id)
        ' The API refuses to set Collected directly.
        Assert.Equal(DisplayResources.InvalidStatus, api.ChangePrescriptionStatus(change(Status.Collected)).ResponseText)
        ' Completing through the API leaves the prescription waiting for collection, as the next
        ' lines show, rather than Complete.
        Assert.Equal(HttpStatusCode.OK, api.ChangeMultiplePrescriptionStatus({change(Status.Complete)}.ToList).StatusCode)
        Dim p = EventsApiTests.Stored(id)
        Assert.Equal(Status.WaitingForCollection, p.Status)
        ' Even after the start and the completion, there is still only one non-waiting event, with
        ' activity 1.
        Assert.Equal(1, p.Events.Single(Function(e) Not e.IsWaiting).ActivityID)
    End Sub

    <Fact>
    Public Sub CostCentresAndDrugsAreAddedThenUpdated()
        Dim api = PrescriptionsApiTests.Api()
        ' The first call for an ID creates the record and the second call with the same ID updates
        ' it. The description read back is the last one written.
        Assert.StartsWith("Created", api.AddOrUpdateCostCentreDetails(New CostCentre With {.CostCentreID = "CC9", .Description = "Ward A"}).ResponseText)
        Assert.StartsWith("Updated", api.AddOrUpdateCostCentreDetails(New CostCentre With {.CostCentreID = "CC9", .Description = "Ward B"}).ResponseText)
        Assert.Equal("Ward B", api.GetCostCentreDetails("CC9").Description)
        Assert.StartsWith("Created", api.AddOrUpdateDrugDetails(New Drug With {.DrugID = "D009", .Description = "Ibuprofen"}).ResponseText)
        Assert.StartsWith("Updated", api.AddOrUpdateDrugDetails(New Drug With {.DrugID = "D009", .Description = "Ibuprofen 400mg"}).ResponseText)
        Assert.Equal("Ibuprofen 400mg", api.GetDrugDetails("D009").Description)
    End Sub

    <Fact>
    Public Sub ClosingTheDispensaryNeedsItClosedAndTheEndOfDayClaim()
        ' A bank holiday on today's date closes dispensary 1, which the final successful call
        ' needs.
        Dim holiday As New DispensaryBankHoliday With {.DispensaryID = 1, .Date = Date.Today}
        Using db As New ApplicationDbContext
            db.DispensaryBankHolidays.Add(holiday)
            db.SaveChanges()
        End Using
        Try
            Dim api = PrescriptionsApiTests.Api()
            ' An unknown dispensary, an unknown user and a user without the claim each get their
            ' own message.
            Assert.Equal("Invalid Dispensary", api.CloseDispensary(999, "admin").ResponseText)
            Assert.Equal("Invalid User", api.CloseDispensary(1, "nobody").ResponseText)
            Assert.Contains("does not have permission", api.CloseDispensary(1, EventsApiTests.WardNurse()).ResponseText)
            Assert.False(api.CloseDispensary(1, "admin").WasError)
        Finally
            Using db As New ApplicationDbContext
                ' The holiday is removed in a fresh context by marking the detached entity
                ' Deleted, which needs only its key.
                db.Entry(holiday).State = Data.Entity.EntityState.Deleted
                db.SaveChanges()
            End Using
        End Try
    End Sub

    <Fact>
    Public Sub CheckingAgainstTheQrCodeRecordsTheResultAndCollectsAMatch()
        Dim id = NewPrescription(True).Prescription.PrescriptionId
        ' A second prescription whose ID serves as a QR code that does not match.
        Dim other = NewPrescription().Prescription.PrescriptionId
        Dim api = PrescriptionsApiTests.Api()
        ' The QR code travels as activityId, and the target is always the started prescription.
        Dim check = Function(qr As Integer, quantity As Integer) api.CheckPrescriptionDetails(New PTSAPIEvent With {.targetId = id, .activityId = qr, .quantity = quantity, .userBarcode = "admin", .targetType = TargetTypes.Prescription, .dateRecorded = Date.Now})
        Assert.Contains("does not match", check(other, 1).ResponseText)
        ' A failed check does not collect the prescription.
        Assert.Null(EventsApiTests.Stored(id).Collected)
        Assert.EndsWith("Prescription Collected.", check(id, 1).ResponseText)
        Dim p = EventsApiTests.Stored(id)
        Assert.NotNull(p.Collected)
        ' Both checks are recorded as SYSCHECK notes. Sorting means the order in which they were
        ' written does not matter.
        Assert.Equal({"Check failed", "Check passed"}, p.PrescriptionNotes.Where(Function(n) n.Note.Text.StartsWith("SYSCHECK")).Select(Function(n) n.Note.AbbreviatedText).OrderBy(Function(t) t))
        ' A QR code that matches no prescription gets its own reply.
        Assert.Equal("Invalid Prescription Id(s)", check(999999, 1).ResponseText)
    End Sub

End Class
