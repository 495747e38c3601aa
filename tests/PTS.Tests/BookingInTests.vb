Imports System.Web
Imports System.Web.Mvc
Imports PTS.Controllers

<Collection("Database")>
Public Class BookingInTests

    Public Sub New()
        StandIns.Ensure()
    End Sub

    ''' <summary>
    ''' Each call signs in as the administrator and gives a fresh controller.
    ''' </summary>
    Private Shared Function BookingIn() As BookingInController
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
        Return DatabaseFixture.Prepare(New BookingInController())
    End Function

    ''' <summary>
    ''' Builds the model the booking-in page posts: dispensary 1, ward 1, printer 2 and the
    ''' administrator. It is required two hours after now and delivered four hours after now.
    ''' Calling it with no patients gives an empty list, which booking in refuses.
    ''' </summary>
    Private Shared Function Form(typeId As Integer, ParamArray patients As PatientViewModel()) As BookingInViewModel
        Return New BookingInViewModel With {.PrescriptionTypeId = typeId, .DispensaryId = 1, .WardId = 1, .PrinterId = 2, .UserId = DatabaseFixture.AdminId,
            .RequestedDateTime = Date.Now, .StartedDateTime = Date.Now, .RequiredByDateTime = Date.Now.AddHours(2), .DeliveredByDateTime = Date.Now.AddHours(4), .Patients = patients.ToList}
    End Function

    ''' <summary>
    ''' The lookup runs inside an ODBC settings scope, the mode in which the patient import writes
    ''' patients the lookup can then find. The scope ends before the drugs are set.
    ''' </summary>
    Private Shared Function Looked(localId As String, Optional drug As String = "1001") As PatientViewModel
        Dim p As PatientViewModel
        Using New SettingsScope(StandIns.Odbc)
            ' Only the first patient of the returned model is used.
            p = CType(BookingIn().patientIdLookup(localId, PTSPatientLookup.PatientLookup.PatientIdTypes.Local, 1, 1).Data, BookingInViewModel).Patients(0)
        End Using
        ' Passing Nothing keeps the patient as looked up, without drugs. The duplicate checks and
        ' the missing-drug refusal use that form.
        If drug IsNot Nothing Then p.Drugs = New List(Of PatientDrugViewModel) From {New PatientDrugViewModel With {.DrugID = drug, .NoOfDoses = 1, .NoOfDosesDispensed = 1}}
        Return p
    End Function

    Private Shared Function Notification(result As ActionResult) As String
        ' A refused booking comes back as the re-rendered partial view with a notification in
        ' ViewBag. A successful one redirects instead.
        Return Assert.IsType(Of PartialViewResult)(result).ViewBag.Notification
    End Function

    <Fact>
    Public Sub OpeningBookingInGivesTheFormWithTheUsersDefaults()
        Dim view = Assert.IsType(Of PartialViewResult)(BookingIn().Index())
        Dim m = Assert.IsType(Of BookingInViewModel)(view.Model)
        ' With no arguments, the form opens on dispensary 1, type 1 and ward 1, with one blank
        ' patient.
        Assert.Equal({1, 1, 1}, {m.DispensaryId, m.PrescriptionTypeId, m.WardId})
        Assert.Single(m.Patients)
        Assert.Contains(CType(view.ViewBag.Users, SelectList), Function(u) u.Value = DatabaseFixture.AdminId)
    End Sub

    <Fact>
    Public Sub BookingInOpensOnADispensaryAndTypeTheUserMayUseOrSaysThereIsNone()
        ' Opens the form as the given user, asking for the given default type. Type 0 asks for
        ' none.
        Dim opened = Function(userId As String, typeId As Integer) Admin2Tests.Make(New BookingInController, userId).Index(defaultprescriptiontypeId:=typeId)
        ' A ward user none of whose wards is the default has no dispensary.
        Dim wardUser As PTSUser = Assert.IsType(Of PartialViewResult)(Admin2Tests.Make(New UsersController).Create(3, "1", "1", "Ward#2026b")).Model
        Using db As New ApplicationDbContext
            ' The new user's single ward link is made non-default.
            db.UserWards.Single(Function(w) w.PTSUserId = wardUser.Id).IsDefault = False
            db.SaveChanges()
        End Using
        ' With no default ward, the result is plain content: the localized message wrapped in html
        ' tags, not a form.
        Assert.Equal("<html>" & PTS.My.Resources.DisplayResources.CannotDetermineDispensary & "</html>", Assert.IsType(Of ContentResult)(opened(wardUser.Id, 0)).Content)
        ' Pharmacy staff who may create only type 2, which only a second pharmacy offers.
        Dim otherId = PrescriptionsApiTests.SecondPharmacyOffering(2)
        Dim permission = Sub(p As PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions)
                             Using db As New ApplicationDbContext
                                 ' Changes role permission row 2 and saves at once. Finally
                                 ' restores it to Create, so later tests see the seeded
                                 ' permission.
                                 db.PrescriptionTypeRolePermissions.Find(2).Permission = p
                                 db.SaveChanges()
                             End Using
                         End Sub
        permission(PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View)
        Try
            Dim m = CType(Assert.IsType(Of PartialViewResult)(opened("TEMPLATE2", 0)).Model, BookingInViewModel)
            Assert.Equal({otherId, 2}, {m.DispensaryId, m.PrescriptionTypeId})
            ' Asked for type 1, which they may not create at their own dispensary, the form opens without a type.
            m = CType(Assert.IsType(Of PartialViewResult)(opened("TEMPLATE2", 1)).Model, BookingInViewModel)
            Assert.Equal({1, 0}, {m.DispensaryId, m.PrescriptionTypeId})
        Finally
            permission(PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create)
            PrescriptionsApiTests.RemoveSecondPharmacy(otherId, 2)
        End Try
    End Sub

    <Fact>
    Public Sub RepeatingAPrescriptionFillsTheFormsPatientsFromItsOwn()
        Dim id = PrescriptionsApiTests.NewPrescription().Prescription.PrescriptionId
        Using db As New ApplicationDbContext
            ' Validation is turned off so the extra patient saves with only the fields set here.
            db.Configuration.ValidateOnSaveEnabled = False
            db.Patients.Add(New Patient With {.PrescriptionId = id, .Forename = "Bob", .FamilyName = "Smith", .NoOfItems = 1})
            ' Cost centres are switched on, so the copied patient's cost centre is shown and can
            ' be checked as empty. Finally switches them off again.
            db.PrescriptionTypes.Find(1).ShowCostCentres = True
            db.SaveChanges()
        End Using
        Try
            ' Type 1 books in one patient, so the first fills the form; it has no cost centre.
            Dim p = CType(Assert.IsType(Of PartialViewResult)(BookingIn().Index(repeatPrescriptionId:=id)).Model, BookingInViewModel).Patients.Single
            ' The expected patient is the prescription's original one, not the one added above,
            ' with its single drug.
            Assert.Equal({"Ann", "Smith", Nothing, "1001"}, {p.Forename, p.FamilyName, p.CostCentre, p.Drugs.Single.DrugID})
        Finally
            Using db As New ApplicationDbContext
                db.PrescriptionTypes.Find(1).ShowCostCentres = False
                db.SaveChanges()
            End Using
        End Try
    End Sub

    <Fact>
    Public Sub BookingInAPatientFromThePasCreatesThePrescriptionWithItsTicketAndStartEvent()
        ' Before booking, the local id is not a duplicate. After booking, looking it up again
        ' reports a duplicate of the same type.
        Assert.Equal(PatientViewModel.Duplicates.NotADuplicate, Looked("H100004", Nothing).Duplicate)
        Dim p = Looked("H100004")
        Assert.Equal("Derek Dyer", p.Forename & " " & p.FamilyName)
        Dim result = Assert.IsType(Of RedirectToRouteResult)(BookingIn().Index(Form(1, p)))
        Assert.Contains("created successfully", CStr(result.RouteValues("notification")))
        Using db As New ApplicationDbContext
            Dim saved = db.Prescriptions.Include("Patients.Drugs").Include("Events").Single(Function(x) x.Patients.Any(Function(a) a.LocalID = "H100004"))
            ' The saved ticket number is 0, and exactly one event is not waiting: the start event,
            ' with activity 1.
            Assert.Equal(0, saved.TicketNumber)
            Assert.Equal("1001", saved.Patients.Single.Drugs.Single.DrugID)
            Assert.Equal(1, saved.Events.Single(Function(e) Not e.IsWaiting).ActivityID)
        End Using
        Assert.Equal(PatientViewModel.Duplicates.DuplicateSameType, Looked("H100004", Nothing).Duplicate)
    End Sub

    <Fact>
    Public Sub BookingInRefusesAMissingPatientOrDrugAndAWrongPassword()
        ' A blank patient counts as no patient, the same as an empty list.
        Assert.Contains("Must provide details of at least one patient", Notification(BookingIn().Index(Form(1, New PatientViewModel))))
        Assert.Contains("Must provide details of at least one patient", Notification(BookingIn().Index(Form(1))))
        ' A looked-up patient with no drugs passes the patient check but fails the drug check.
        Assert.Contains("Must provide details of at least one drug", Notification(BookingIn().Index(Form(1, Looked("H100001", Nothing)))))
        Using db As New ApplicationDbContext
            ' Type 1 is made to require a password. A wrong one is refused with a notification,
            ' and the administrator's own password books in. Finally turns the requirement off.
            db.PrescriptionTypes.Find(1).requiresPassword = True
            db.SaveChanges()
        End Using
        Try
            Dim f = Form(1, Looked("H100001"))
            f.Password = "wrong"
            Assert.Contains("Invalid Password", Notification(BookingIn().Index(f)))
            f.Password = "Admin#2026"
            Assert.IsType(Of RedirectToRouteResult)(BookingIn().Index(f))
        Finally
            Using db As New ApplicationDbContext
                db.PrescriptionTypes.Find(1).requiresPassword = False
                db.SaveChanges()
            End Using
        End Try
    End Sub

    <Fact>
    Public Sub ARegimenBooksInAsItsBatchesDatedFromTheOpeningTimes()
        ' The form the page posts for regimen 1 on Sunday 12:00, with the batches RegimenChanged adds.
        Dim regimen = Function(localId As String)
                          Dim f = Form(2, Looked(localId, Nothing))
                          f.RequestedDateTime = New Date(2026, 12, 13, 12, 0, 0)
                          f.RequiredByDateTime = f.RequestedDateTime.AddHours(2)
                          f.selectedRegimenID = 1
                          ' RegimenChanged rebuilds the model with one batch per dose of the
                          ' regimen.
                          Dim r = Assert.IsType(Of BookingInViewModel)(Assert.IsType(Of PartialViewResult)(BookingIn().RegimenChanged(f)).Model)
                          ' isRegimin is set on the rebuilt model before it goes to Index.
                          r.isRegimin = True
                          Return r
                      End Function
        Dim m = regimen("H100003")
        ' Sunday 12:00 is open, so the first batch keeps its time; the others take their weekday's opening time.
        Assert.Equal({"13 12:00 1001", "14 08:00 1002", "20 09:00 1001", "27 09:00 1001"}, m.Batches.Select(Function(b) b.Requested.ToString("dd HH:mm ") & b.DrugID))
        Assert.IsType(Of RedirectToRouteResult)(BookingIn().Index(m))
        Using db As New ApplicationDbContext
            Dim parent = db.Prescriptions.Single(Function(x) x.PrescriptionTypeId = 2 AndAlso x.Patients.Any(Function(a) a.LocalID = "H100003"))
            ' Booking in creates one child prescription per batch, each pointing at the regimen's
            ' type-2 parent.
            Assert.Equal(4, db.Prescriptions.Count(Function(x) x.ParentPrescriptionID = parent.PrescriptionID))
        End Using
        ' A batch that is refused (its drug discontinued meanwhile) is reported, not passed over.
        m = regimen("H100002")
        Using db As New ApplicationDbContext
            db.Drugs.Find("1002").Discontinued = True
            db.SaveChanges()
        End Using
        Try
            Dim result = Assert.IsType(Of RedirectToRouteResult)(BookingIn().Index(m))
            Assert.Contains("all drugs being added are discontinued", CStr(result.RouteValues("notification")))
        Finally
            Using db As New ApplicationDbContext
                db.Drugs.Find("1002").Discontinued = False
                db.SaveChanges()
            End Using
        End Try
    End Sub

    <Fact>
    Public Sub TheFormIsRebuiltAndItsFragmentsServed()
        ' Changing to type 2 marks the form as a regimen and keeps one patient.
        Dim m = CType(Assert.IsType(Of PartialViewResult)(BookingIn().PrescriptionTypeChanged(Form(2))).Model, BookingInViewModel)
        Assert.True(m.isRegimin)
        Assert.Single(m.Patients)
        Assert.Equal("Index", Assert.IsType(Of PartialViewResult)(BookingIn().DispensaryChanged(Form(1))).ViewName)
        ' A new GUID serves as the field prefix, and the added patient comes with national id
        ' shown and a drug list.
        Dim patient = CType(BookingIn().AddPatient(1, 1, Guid.NewGuid.ToString).Model, PatientViewModel)
        Assert.True(patient.ShowNationalID AndAlso patient.Drugs IsNot Nothing)
        ' The drug row is named under "Patients[0]" and carries the requested drug id.
        Assert.Equal("1002", CType(BookingIn().AddDrug("1002", Guid.NewGuid.ToString, "Patients[0]", PrescriptionType.DrugEntry.SingleDrug, 1).Model, PatientDrugViewModel).DrugID)
        Assert.Equal(28, CType(BookingIn().AddNote(28, "").Model, NoteViewModel).NoteId)
        Assert.Equal("NotesList", BookingIn().ReloadNotes(PrescriptionTypeNote.SendTriggers.Creation, "", 1).ViewName)
        ' ReloadPrintButton returns the barcode type as an Integer. Type 1 prints no labels by
        ' default, so the result is None.
        Assert.Equal(CInt(BookingInViewModel.BarcodeTypes.None), BookingIn().ReloadPrintButton(PrescriptionTypeNote.SendTriggers.Creation, 1, 1))
        Assert.True(BookingIn().ShowDosesForPrescriptionType(1))
        Assert.Equal("Amoxicillin 250mg capsules", CType(BookingIn().DrugSearch("amox", 1, 1).Data, IEnumerable(Of KeyValuePair(Of String, String))).Single.Value)
    End Sub

    <Fact>
    Public Sub SwitchingStartReloadsTheTypesStartNotesAndABarcodeByQrSettingAndLabelStatus()
        Using db As New ApplicationDbContext
            ' Type 1 gets creation note 29 and start note 28. It prints one label, at status
            ' Incomplete.
            db.PrescriptionTypeNotes.Add(New PrescriptionTypeNote With {.PrescriptionTypeID = 1, .NoteID = 29, .SendTrigger = PrescriptionTypeNote.SendTriggers.Creation})
            db.PrescriptionTypeNotes.Add(New PrescriptionTypeNote With {.PrescriptionTypeID = 1, .NoteID = 28, .SendTrigger = PrescriptionTypeNote.SendTriggers.Start})
            db.PrescriptionTypes.Find(1).PrintLabels = 1
            db.PrescriptionTypes.Find(1).PrintLabelStatus = PrescriptionType.LabelPrintStatus.Incomplete
            db.SaveChanges()
        End Using
        ' Local helpers reload the note ids and the barcode type for a trigger on type 1 at
        ' dispensary 1.
        Dim notes = Function(t As PrescriptionTypeNote.SendTriggers) CType(BookingIn().ReloadNotes(t, "", 1).Model, List(Of NoteViewModel)).Select(Function(n) n.NoteId)
        Dim barcode = Function(t As PrescriptionTypeNote.SendTriggers) CType(BookingIn().ReloadPrintButton(t, 1, 1), BookingInViewModel.BarcodeTypes)
        Try
            ' The start trigger lists the creation note as well as its own, in that order. The
            ' creation trigger lists only 29.
            Assert.Equal({29, 28}, notes(PrescriptionTypeNote.SendTriggers.Start))
            Assert.Equal({29}, notes(PrescriptionTypeNote.SendTriggers.Creation))
            ' Labels printed when started: none for booking in alone, the dispensary's kind when started.
            Assert.Equal(BookingInViewModel.BarcodeTypes.None, barcode(PrescriptionTypeNote.SendTriggers.Creation))
            Assert.Equal(BookingInViewModel.BarcodeTypes.Normal, barcode(PrescriptionTypeNote.SendTriggers.Start))
            Using db As New ApplicationDbContext
                ' With QR codes on at the dispensary and the label status Pending, labels are due
                ' at booking in, and they are QR.
                db.Dispensaries.Find(1).UseQRCodes = True
                db.PrescriptionTypes.Find(1).PrintLabelStatus = PrescriptionType.LabelPrintStatus.Pending
                db.SaveChanges()
            End Using
            Assert.Equal(BookingInViewModel.BarcodeTypes.QR, barcode(PrescriptionTypeNote.SendTriggers.Creation))
        Finally
            Using db As New ApplicationDbContext
                ' Cleanup removes type 1 notes with ids below 30, which covers both notes added
                ' here.
                db.PrescriptionTypeNotes.RemoveRange(db.PrescriptionTypeNotes.Where(Function(n) n.PrescriptionTypeID = 1 AndAlso n.NoteID < 30))
                db.Dispensaries.Find(1).UseQRCodes = False
                db.PrescriptionTypes.Find(1).PrintLabels = 0
                db.PrescriptionTypes.Find(1).PrintLabelStatus = Nothing
                db.SaveChanges()
            End Using
        End Try
    End Sub

    <Fact>
    Public Sub EachStartTypeOpensTheFormWithItsOwnStartChoiceWhicheverWayItIsReachedAndChangingTheTypeKeepsTheNoteLists()
        ' Casts a ViewBag note list and projects its ids, so lists are compared by id.
        Dim ids = Function(list As Object) CType(list, List(Of Note)).Select(Function(n) n.NoteID)
        Dim open As Boolean
        Using db As New ApplicationDbContext
            ' IsOpen is read at test time, so the IfDispensaryIsOpen case expects BookinAndStart
            ' only while dispensary 1 is open.
            open = db.Dispensaries.Find(1).IsOpen
        End Using
        Dim bookInAndStart = BookingInViewModel.StartTypes.BookinAndStart, bookIn = BookingInViewModel.StartTypes.Bookin
        Try
            ' Each tuple pairs a start setting for type 1 with the start type the form must open
            ' with.
            For Each c In {(PrescriptionType.EPrescribeStartTypes.Never, bookIn), (PrescriptionType.EPrescribeStartTypes.Always, bookInAndStart),
                           (PrescriptionType.EPrescribeStartTypes.IfDispensaryIsOpen, If(open, bookInAndStart, bookIn))}
                Using db As New ApplicationDbContext
                    db.PrescriptionTypes.Find(1).EPrescribeStartType = c.Item1
                    db.SaveChanges()
                End Using
                ' All three ways of reaching the form must give the same start type.
                Dim views = {BookingIn().Index(), BookingIn().PrescriptionTypeChanged(Form(1)), BookingIn().DispensaryChanged(Form(1))}.Select(Function(v) Assert.IsType(Of PartialViewResult)(v)).ToList
                For Each view In views
                    Assert.Equal(c.Item2, CType(view.Model, BookingInViewModel).StartType)
                Next
                ' Changing the type offers the note lists that opening the page does.
                If c.Item1 = PrescriptionType.EPrescribeStartTypes.Always Then
                    ' The suspend list must be non-empty, so the comparisons that follow are not
                    ' made between two empty lists.
                    Assert.NotEmpty(ids(views(0).ViewBag.Suspendlist))
                    Assert.Equal(ids(views(0).ViewBag.NotesList), ids(views(1).ViewBag.NotesList))
                    Assert.Equal(ids(views(0).ViewBag.Suspendlist), ids(views(1).ViewBag.Suspendlist))
                End If
            Next
        Finally
            Using db As New ApplicationDbContext
                ' Restores the setting that the IfDispensaryIsOpen case leaves in place.
                db.PrescriptionTypes.Find(1).EPrescribeStartType = PrescriptionType.EPrescribeStartTypes.IfDispensaryIsOpen
                db.SaveChanges()
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' Type 1 printing two labels and a ticket at the given status (Nothing: none, and its address label again), and a new
    ''' patient of its own for each booking.
    ''' </summary>
    Friend Shared Function PrintingAt(status As PrescriptionType.LabelPrintStatus?) As PatientViewModel
        Using db As New ApplicationDbContext
            Dim t = db.PrescriptionTypes.Find(1)
            ' Two labels and one ticket when a status is given, none otherwise.
            t.PrintLabels = If(status.HasValue, 2, 0)
            t.PrintTickets = If(status.HasValue, 1, 0)
            t.ShowAddress = Not status.HasValue
            t.PrintLabelStatus = status
            db.SaveChanges()
        End Using
        ' The local id is "L" followed by 8 hex characters of a new GUID. Each booking therefore
        ' gets its own patient, and the Single lookups by LocalID find only its prescription.
        Return New PatientViewModel With {.LocalID = "L" & Guid.NewGuid.ToString("N").Substring(0, 8), .Forename = "Lena", .FamilyName = "Label",
            .Drugs = New List(Of PatientDrugViewModel) From {New PatientDrugViewModel With {.DrugID = "1001", .NoOfDoses = 1, .NoOfDosesDispensed = 1}}}
    End Function

    ''' <summary>Each label and the ticket is a job of the label printer's queue, showing the type, ticket, patient and ward.</summary>
    <Fact>
    Public Sub AStartedBookingPrintsTheLabelsAndTicketOfATypePrintingWhenStarted()
        Dim p = PrintingAt(PrescriptionType.LabelPrintStatus.Incomplete)
        ' The printer's job list is taken before booking, and the rendered labels are cleared.
        ' Both counts then cover only this booking.
        Dim before = LabelTests.Jobs()
        SiteViews.Rendered.Clear()
        Try
            Assert.IsType(Of RedirectToRouteResult)(BookingIn().Index(Form(1, p)))
            Using db As New ApplicationDbContext
                Dim saved = db.Prescriptions.Include("CurrentWard").Single(Function(x) x.Patients.Any(Function(a) a.LocalID = p.LocalID))
                Assert.Equal(Prescription.PrescriptionStatus.Incomplete, saved.Status)
                Assert.NotNull(saved.LabelPrinted)
                ' 2 labels + 1 ticket = 3 jobs and 3 rendered labels.
                Assert.Equal(3, LabelTests.JobsSince(before, 3).Length)
                Assert.Equal(3, SiteViews.Rendered.Count)
                ' Each rendering shows the type with the ticket number, the patient's name and the
                ' current ward. Exactly one of them also carries the ticket label, so that one is
                ' the ticket.
                Assert.All(SiteViews.Rendered, Sub(label) Assert.All({"Discharge prescription " & saved.formattedTicketNumber, "Lena Label", saved.CurrentWard.Description}, Sub(part) Assert.Contains(part, label)))
                Assert.Single(SiteViews.Rendered, Function(label) label.Contains(PTS.My.Resources.DisplayResources.TicketNo & " " & saved.formattedTicketNumber))
            End Using
        Finally
            ' Resets type 1 to print nothing and to show the address again.
            PrintingAt(Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub APendingBookingAsksTheBrowserForEachLabelOnce()
        Dim f = Form(1, PrintingAt(PrescriptionType.LabelPrintStatus.Pending))
        ' Booked in without starting, on printer 1, at the Pending label status.
        f.StartType = BookingInViewModel.StartTypes.Bookin
        f.PrinterId = 1
        Try
            ' The redirect carries the prescription id as printingPrescriptionId, which must be
            ' digits only.
            Dim printing = CStr(Assert.IsType(Of RedirectToRouteResult)(BookingIn().Index(f)).RouteValues("printingPrescriptionId"))
            Assert.Matches("^[0-9]+$", printing)
        Finally
            PrintingAt(Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' A minimal posted file holding the UTF-8 bytes of a string. ContentLength is the byte count,
    ''' not the character count.
    ''' </summary>
    Private Class Upload
        Inherits HttpPostedFileBase
        Private ReadOnly data As Byte()
        Sub New(content As String)
            data = Text.Encoding.UTF8.GetBytes(content)
        End Sub
        Public Overrides ReadOnly Property ContentLength As Integer
            Get
                Return data.Length
            End Get
        End Property
        Public Overrides ReadOnly Property InputStream As IO.Stream
            Get
                ' Each read gets a new stream positioned at the start of the data.
                Return New IO.MemoryStream(data)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The import writes each line after the header to the PAS in ODBC mode, where the booking-in look-up then finds it;
    ''' in DEMO mode it writes nothing.
    ''' </summary>
    <Fact>
    Public Sub PatientImportWritesEachLineForTheLookUp()
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
        Dim controller = DatabaseFixture.Prepare(New PatientImportController())
        ' Joins fields with tabs. Lines are joined with CRLF, and the header line comes first.
        Dim line = Function(fields As String()) String.Join(vbTab, fields)
        Dim file = String.Join(vbCrLf, line({"NationalID", "Forename", "FamilyName", "LocalID"}), line({"943 476 5811", "Gina", "Grey", "h400001"}), line({"", "Harry", "Hill", "H400002"}))
        ' Outside ODBC mode nothing is written, so the result reports 0 of the 2 data lines.
        controller.Index(New Upload(file))
        Assert.Contains("Successfully imported 0 / 2 records", CStr(controller.ViewBag.Result))
        Using New SettingsScope(StandIns.Odbc)
            controller.Index(New Upload(file))
            ' Inside the scope both lines are imported. The second has an empty national id.
            Assert.Contains("Successfully imported 2 / 2 records", CStr(controller.ViewBag.Result))
            ' A line for a known local ID updates that patient; a line without one writes nothing.
            Assert.True(PTSPatientLookup.PatientLookup.ImportOrUpdatePatient(line({"9434765829", "Harriet", "Hill", "H400002"}), vbTab))
            Assert.False(PTSPatientLookup.PatientLookup.ImportOrUpdatePatient(line({"9434765837", "Ida", "Ince"}), vbTab))
        End Using
        ' These lookups open their own ODBC scope. The upper-case "H400001" finds the line written
        ' as "h400001".
        Dim gina = Looked("H400001", Nothing), harriet = Looked("H400002", Nothing)
        ' The spaced national id from the file comes back without spaces, and the second patient
        ' shows the values from the update.
        Assert.Equal({"Gina", "Grey", "9434765811", "Harriet", "Hill", "9434765829"}, {gina.Forename, gina.FamilyName, gina.NationalID, harriet.Forename, harriet.FamilyName, harriet.NationalID})
        controller.Index(Nothing)
        ' With no file, the result reports that none was selected.
        Assert.Contains("No File Selected!", CStr(controller.ViewBag.Result))
    End Sub
End Class
