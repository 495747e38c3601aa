Imports System.Data.Entity
Imports System.Net
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity.EntityFramework

''' <summary>
''' The homepage's jobs through HomeController: a prescription's details and their edit with its change
''' audit, activities, notes, status changes, bags and wards, search, the tabs and widgets, attachments,
''' regimen items and the test pages; then the rules they rest on (required notes, claims, refusals).
''' </summary>
<Collection("Database")>
Public Class HomeTests
    ''' <summary>
    ''' The user id that Home, Listed, NewTab and the status calls default to, so any call made
    ''' without a user acts as the seeded administrator.
    ''' </summary>
    Private Const Admin = DatabaseFixture.AdminId

    ''' <summary>
    ''' The sign-in comes before the controller is built, so the controller that
    ''' DatabaseFixture.Prepare returns sees that user. Most tests build a new controller for each
    ''' action call; the details test keeps one so that it can read the ViewBag that Details filled.
    ''' </summary>
    Private Shared Function Home(Optional userId As String = Admin) As HomeController
        DatabaseFixture.SignIn(userId)
        Return DatabaseFixture.Prepare(New HomeController())
    End Function

    ''' <summary>A prescription (a discharge one, type 1, unless given) for Ann Homer with one drug, on the ward given.</summary>
    Private Shared Function NewPrescription(Optional status As Prescription.PrescriptionStatus = Prescription.PrescriptionStatus.Pending, Optional wardId As Integer = 1, Optional typeId As Integer = 1) As Integer
        Using db As New ApplicationDbContext
            ' Mod binds tighter than &, so the local id is "HT" followed by the clock ticks modulo
            ' 100000 (ticks ending in 12345 give "HT12345"). Prescriptions made one after another
            ' therefore usually get different local ids. Every prescription made here shares
            ' ticket number 77 and the same patient name, which the search test relies on.
            Dim p As New Prescription With {.TicketNumber = 77, .Requested = Date.Now, .RequestedBy = Admin, .TargetCompletionTime = Date.Now.AddHours(1), .Status = status,
                .OriginalDispensaryId = 1, .DispensaryId = 1, .PrinterId = 1, .PrescriptionTypeId = typeId, .OriginalPrescriptionTypeId = typeId, .OriginatingWardId = wardId, .CurrentWardId = wardId,
                .Patients = New List(Of Patient) From {New Patient With {.Forename = "Ann", .FamilyName = "Homer", .LocalID = "HT" & Date.Now.Ticks Mod 100000, .NoOfItems = 1, .Mobile = Nothing, .EMail = Nothing,
                    .Drugs = New List(Of PatientDrug) From {New PatientDrug With {.DrugID = "1001"}}}}}
            ' Entity Framework validation is switched off for this save, so fields the test leaves
            ' unset cannot fail SaveChanges.
            db.Configuration.ValidateOnSaveEnabled = False
            db.Prescriptions.Add(p)
            db.SaveChanges()
            ' SaveChanges has filled in the generated key, so the id returned here is the new
            ' row's id.
            Return p.PrescriptionID
        End Using
    End Function

    ''' <summary>
    ''' Reads the prescription back through GetPrescriptionDetails on a new context, so assertions
    ''' see what was stored rather than what a controller's own context still tracks.
    ''' </summary>
    Private Shared Function Stored(id As Integer) As Prescription
        Using db As New ApplicationDbContext
            Return db.GetPrescriptionDetails(id, "", True)
        End Using
    End Function

    ''' <summary>
    ''' Reads a named property of a JsonResult's anonymous Data by reflection. A result that is not
    ''' a JsonResult fails the cast, and a missing name leaves GetProperty with Nothing. The Object
    ''' it returns is handed straight to assertions such as Assert.True and converted at run time.
    ''' </summary>
    Private Shared Function Field(json As ActionResult, name As String) As Object
        Dim data = DirectCast(json, JsonResult).Data
        Return data.GetType().GetProperty(name).GetValue(data)
    End Function

    ''' <summary>A view for the user of a new tab of the style given, with its filters and sorts.</summary>
    Private Shared Function NewTab(style As HomepageTab.TabStyles, filters As HomepageTabFilter(), Optional sorts As HomepageTabSort() = Nothing, Optional userId As String = Admin) As UserView
        Using db As New ApplicationDbContext
            ' If(sorts, {}) gives the tab an empty sort list when none is passed. The tab and the
            ' view are added in one context and saved together.
            Dim tab = db.HomepageTabs.Add(New HomepageTab With {.Description = "Test tab", .TabStyle = style, .HomepageTabFilters = filters.ToList, .HomepageTabSorts = If(sorts, {}).ToList})
            Dim view = db.UserViews.Add(New UserView With {.PTSUserID = userId, .HomepageTab = tab, .TabIndex = 9})
            db.SaveChanges()
            ' The returned view keeps its HomepageTab reference after the context is disposed, and
            ' later code reads view.HomepageTab.TabStyle through it.
            Return view
        End Using
    End Function

    ''' <summary>Takes the test tabs off their users, whose home pages list their views.</summary>
    Private Shared Sub RemoveTabs()
        Using db As New ApplicationDbContext
            ' Only the user views whose tab is described as "Test tab" are removed. The tabs and
            ' their filters stay in the database.
            db.UserViews.RemoveRange(db.UserViews.Where(Function(v) v.HomepageTab.Description = "Test tab"))
            db.SaveChanges()
        End Using
    End Sub

    Private Shared Function F(field As String, values As String, Optional group As Integer = 1, Optional exclude As Boolean = False) As HomepageTabFilter
        ' Values holds a comma-separated list, as the tests show with "0, 1", "{DEFAULT}" or
        ' "{TODAY:-10},{TODAY:-5}". Filters share a group unless group is given, and exclude turns
        ' a filter into a "not in" filter.
        Return New HomepageTabFilter With {.TableToFilter = "Prescriptions", .FieldToFilter = field, .Values = values, .FilterGroup = group, .Exclude = exclude}
    End Function

    ''' <summary>The prescriptions api/prescriptions/GetPrescriptions lists for the user's view.</summary>
    Private Shared Function Listed(view As UserView, Optional userId As String = Admin) As List(Of SimplePrescriptionAPI)
        ' The API controller is called directly after signing in, so these rows come from the same
        ' GetPrescriptions path the home page uses, keyed by the view and user ids.
        DatabaseFixture.SignIn(userId)
        Return New PTS.Controllers.API.PrescriptionsController().GetPrescriptions(view.UserViewID, userId).ToList
    End Function

    Private Shared Sub SetFilters(view As UserView, ParamArray filters As HomepageTabFilter())
        Using db As New ApplicationDbContext
            ' Replaces every filter on the view's tab in one SaveChanges: the old rows are removed
            ' and the new ones added, while the sorts stay as they were.
            db.HomepageTabFilters.RemoveRange(db.HomepageTabFilters.Where(Function(x) x.HomepageTabID = view.HomepageTabID))
            For Each x In filters
                ' Each new filter is pinned to the tab here, because F builds filters with no tab
                ' id.
                x.HomepageTabID = view.HomepageTabID
                db.HomepageTabFilters.Add(x)
            Next
            db.SaveChanges()
        End Using
    End Sub

    ''' <summary>A ward nurse: not dispensary staff, on ward 1 only, without the cancel claim, who may only view attachments.</summary>
    Private Shared Function Nurse() As String
        Using db As New ApplicationDbContext
            ' Looks the user up by name first, so every test that calls Nurse shares one user
            ' instead of adding duplicates.
            Dim u = db.Users.FirstOrDefault(Function(x) x.UserName = "homenurse")
            If u IsNot Nothing Then Return u.Id
            u = New PTSUser With {.UserName = "homenurse", .Name = "Home Nurse", .JobRoleID = 3, .LockoutEnabled = True}
            For Each c In {"DISPENSARYSTAFF=False", "CANCEL=False", "ATTACHMENTS=VIEW", "RECORDACTIVITY=True"}
                ' Each "TYPE=VALUE" string is split at "=", so "ATTACHMENTS=VIEW" becomes claim
                ' type ATTACHMENTS with value VIEW.
                u.Claims.Add(New IdentityUserClaim With {.ClaimType = c.Split("="c)(0), .ClaimValue = c.Split("="c)(1)})
            Next
            ' Ward 1 is the nurse's only ward and her default, which is why prescriptions on ward
            ' 2 are hidden from her or refused to her.
            u.UserWards = New List(Of UserWard) From {New UserWard With {.WardID = 1, .IsDefault = True}}
            db.Configuration.ValidateOnSaveEnabled = False
            db.Users.Add(u)
            db.SaveChanges()
            Return u.Id
        End Using
    End Function

    <Fact>
    Public Sub DetailsShowsThePrescriptionWithItsListsAndRefusesAnUnknownOne()
        Dim id = NewPrescription()
        Dim controller = Home()
        ' Details with an id answers with a partial view whose model is that prescription.
        Dim view = Assert.IsType(Of PartialViewResult)(controller.Details(id))
        Assert.Equal(id, DirectCast(view.Model, Prescription).PrescriptionID)
        Assert.True(controller.ViewBag.canedit)
        ' The ward list offers exactly Ward A and then Ward B, in that order.
        Assert.Equal({"Ward A", "Ward B"}, DirectCast(controller.ViewBag.currentwards, SelectList).Select(Function(i) i.Text))
        ' The cancel list has to contain note 27 exactly once.
        Assert.Single(DirectCast(controller.ViewBag.cancellist, List(Of Note)).Where(Function(n) n.NoteID = 27))
        ' A fresh controller is used for the unknown id, and it answers with 400 rather than an
        ' empty view.
        Assert.Equal(400, DirectCast(Home().Details(999999), HttpStatusCodeResult).StatusCode)
        ' The nurse gets an answer for this prescription, which is on ward 1, her own ward.
        Assert.False(Home(Nurse()).Details(id) Is Nothing)
    End Sub

    <Fact>
    Public Sub SavingDetailsChangesThePrescriptionAndPatientAndAuditsEachChange()
        Dim id = NewPrescription()
        Dim edited As Prescription
        Using db As New ApplicationDbContext
            ' AsNoTracking plus Include loads a detached graph of prescription, patients and
            ' drugs, so the Details post receives objects that no context tracks, much like a form
            ' post would.
            edited = db.Prescriptions.AsNoTracking().Include("Patients.Drugs").First(Function(p) p.PrescriptionID = id)
        End Using
        edited.TargetCompletionTime = edited.TargetCompletionTime.AddHours(2)
        edited.Patients(0).Forename = "Anne"
        edited.Patients(0).Drugs(0).NoOfDoses = 3
        ' This overload takes the edited prescription and returns Json with a success flag.
        Assert.True(Field(Home().Details(edited), "success"))
        Dim saved = Stored(id)
        Assert.Equal("Anne", saved.Patients(0).Forename)
        ' The drug's dose change is saved, yet the next assertion expects exactly two audits, so
        ' no audit entry is expected for the drug row.
        Assert.Equal(3D, saved.Patients(0).Drugs(0).NoOfDoses)
        ' The audits are sorted before they are compared, so the order in which they were written
        ' doesn't matter.
        Assert.Equal({"Patient.Forename", "Prescription.TargetCompletionTime"}, saved.PrescriptionChangeAudits.Select(Function(a) a.EntityChanged & "." & a.FieldChanged).OrderBy(Function(s) s))
        ' An id with no stored row is refused through the "errors" property rather than "success".
        Assert.Equal("Unknown Prescription", Field(Home().Details(New Prescription With {.PrescriptionID = 999999}), "errors"))
    End Sub

    ''' <summary>The type's notes at "Nothing to Dispense" are recorded, once, when the details are saved with nothing dispensed.</summary>
    <Fact>
    Public Sub SavingDetailsWithNothingDispensedRecordsTheTypesNothingToDispenseNotes()
        Dim id = NewPrescription()
        Dim edited As Prescription
        Using db As New ApplicationDbContext
            edited = db.Prescriptions.AsNoTracking().Include("Patients.Drugs").First(Function(p) p.PrescriptionID = id)
            ' Adds a note to type 1, the type NewPrescription uses, that is sent on the
            ' NothingToDispense trigger.
            db.PrescriptionTypeNotes.Add(New PrescriptionTypeNote With {.PrescriptionTypeID = 1, .NoteID = 34, .SendTrigger = PrescriptionTypeNote.SendTriggers.NothingToDispense})
            db.SaveChanges()
        End Using
        Try
            ' Setting the dispensed count to zero is what makes this a save with nothing
            ' dispensed.
            edited.Patients(0).Drugs(0).NoOfDosesDispensed = 0
            Assert.True(Field(Home().Details(edited), "success"))
            ' A second save records it no second time.
            Assert.True(Field(Home().Details(edited), "success"))
            Using db As New ApplicationDbContext
                Assert.Equal(1, db.PrescriptionNotes.Count(Function(n) n.PrescriptionID = id And n.NoteID = 34))
            End Using
        Finally
            Using db As New ApplicationDbContext
                ' Removes every type note with this trigger, the one added above included, so
                ' later tests don't pick it up.
                db.Database.ExecuteSqlCommand("DELETE FROM PrescriptionTypeNotes WHERE SendTrigger = @p0", PrescriptionTypeNote.SendTriggers.NothingToDispense)
            End Using
        End Try
    End Sub

    <Fact>
    Public Sub RecordingAnActivityStartsThePrescription()
        Dim id = NewPrescription()
        ' RecordEvent answers with Data equal to True on success.
        Assert.Equal(True, DirectCast(Home().RecordEvent(id, 1), JsonResult).Data)
        Dim p = Stored(id)
        ' Recording the activity moves the prescription from Pending, as NewPrescription made it,
        ' to Incomplete.
        Assert.Equal(Prescription.PrescriptionStatus.Incomplete, p.Status)
        ' Exactly one event that is not waiting is stored, and it carries the recorded activity.
        Assert.Equal(1, p.Events.Single(Function(e) Not e.IsWaiting).ActivityID)
    End Sub

    <Fact>
    Public Sub NotesAreRecordedOnOneOrManyPrescriptionsAndDeleted()
        Dim a = NewPrescription(), b = NewPrescription()
        Assert.Equal(True, DirectCast(Home().RecordNote(a, 29, "Patient to be contacted"), JsonResult).Data)
        ' Prescription a now has the note twice, once from each call, and b has it once.
        Assert.Equal(True, DirectCast(Home().RecordNoteForMultiplePrescriptions({a, b}, 29, "Patient to be contacted"), JsonResult).Data)
        Dim notes = Stored(a).PrescriptionNotes.Where(Function(n) n.NoteID = 29).ToList
        Assert.Equal(2, notes.Count)
        Assert.Single(Stored(b).PrescriptionNotes, Function(n) n.NoteID = 29)
        Assert.True(Field(Home().DeleteNote(a, notes(0).PrescriptionNoteID), "success"))
        Assert.Single(Stored(a).PrescriptionNotes, Function(n) n.NoteID = 29)
        ' Deleting the same note a second time fails, because it is already gone.
        Assert.False(Field(Home().DeleteNote(a, notes(0).PrescriptionNoteID), "success"))
        ' Note 29 gives Nothing here, while note 33, once changed to prompt for text, gives a
        ' partial view in the collection test.
        Assert.Null(Home().GetNoteHTML(29, a))
    End Sub

    <Fact>
    Public Sub StatusChangesForOneOrManyPrescriptions()
        Dim a = NewPrescription(), b = NewPrescription(), c = NewPrescription()
        ' The status asked for is Complete, but the answer and the stored row both show
        ' WaitingForCollection, so the controller moves the prescription on from the status
        ' requested.
        Dim r = Home().ChangePrescriptionStatus(a, Prescription.PrescriptionStatus.Complete, Date.Now, Admin)
        Assert.True(Field(r, "success"))
        Assert.Equal(Prescription.PrescriptionStatus.WaitingForCollection, Field(r, "status"))
        Assert.Equal(Prescription.PrescriptionStatus.WaitingForCollection, Stored(a).Status)
        ' The multiple-prescription form returns a typed AM result whose success field is read
        ' directly instead of through reflection.
        Assert.True(DirectCast(Home().ChangePrescriptionStatusForMultiplePrescriptions({b, c}, Prescription.PrescriptionStatus.Cancelled, Date.Now, Admin).Data, AM(Of Boolean, String)).success)
        Assert.All({b, c}, Sub(id) Assert.Equal(Prescription.PrescriptionStatus.Cancelled, Stored(id).Status))
        ' repeatPrescriptionStatus is called on the prescription that was just moved on.
        Assert.True(Field(Home().repeatPrescriptionStatus(a), "success"))
    End Sub

    <Fact>
    Public Sub CollectionNeedsTheNotesItPromptsFor()
        Dim original As String
        Using db As New ApplicationDbContext ' the seeded collection note, made to prompt for a text
            ' The seeded text is kept so that the Finally block can put it back whatever the
            ' assertions do.
            original = db.Database.SqlQuery(Of String)("SELECT Text FROM Notes WHERE NoteID = 33").First()
            ' Appending " ^" to the note is what turns it into a note that prompts for text.
            db.Database.ExecuteSqlCommand("UPDATE Notes SET Text = CONCAT(Text, ' ^') WHERE NoteID = 33")
        End Using
        Try
            Dim id = NewPrescription(Prescription.PrescriptionStatus.WaitingForCollection)
            ' Asking for the Collection trigger's notes gives exactly one prompt, note 33.
            Dim prompts = Assert.IsType(Of PartialViewResult)(Home().GetStatusNotes(id, PrescriptionTypeNote.SendTriggers.Collection))
            Dim note = Assert.Single(DirectCast(prompts.Model, List(Of PTSAPINote)))
            Assert.Equal(33, note.NoteId)
            Assert.IsType(Of PartialViewResult)(Home().GetNoteHTML(33, id))
            Assert.IsType(Of PartialViewResult)(Home().GetStatusNotesForMultiplePrescriptions({id}, PrescriptionTypeNote.SendTriggers.Collection))
            ' Collecting without the prompted note is refused, and the status stays
            ' WaitingForCollection.
            Dim refused = Home().ChangePrescriptionStatus(id, Prescription.PrescriptionStatus.Collected, Date.Now, Admin)
            Assert.False(Field(refused, "success"))
            Assert.Equal(Prescription.PrescriptionStatus.WaitingForCollection, Stored(id).Status)
            ' The free text is filled in on the same PTSAPINote object the prompt returned, and
            ' that object is passed back with the status change.
            note.noteFreeText = "at the desk"
            Assert.True(Field(Home().ChangePrescriptionStatus(id, Prescription.PrescriptionStatus.Collected, Date.Now, Admin, New List(Of PTSAPINote) From {note}), "success"))
            Dim p = Stored(id)
            Assert.Equal(Prescription.PrescriptionStatus.WaitingForDelivery, p.Status) ' collected, and the type records delivery
            ' The stored note carries the text that was entered.
            Assert.Contains(p.PrescriptionNotes, Function(n) n.NoteID = 33 AndAlso n.Text.Contains("at the desk"))
        Finally
            Using db As New ApplicationDbContext
                db.Database.ExecuteSqlCommand("UPDATE Notes SET Text = @p0 WHERE NoteID = 33", original)
            End Using
        End Try
    End Sub

    <Fact>
    Public Sub AUserWithoutTheClaimCannotCancelMoveOrHandleAttachments()
        ' The prescription is on ward 2, which is not among the nurse's wards.
        Dim user = Nurse(), id = NewPrescription(wardId:=2)
        Assert.False(Field(Home(user).ChangePrescriptionStatus(id, Prescription.PrescriptionStatus.Cancelled, Date.Now, user), "success"))
        ' Moving it to her own ward 1 is refused as well, and the stored ward stays 2.
        Assert.False(DirectCast(Home(user).ChangeWard(id, 1).Data, AM(Of Boolean, String)).success)
        Dim p = Stored(id)
        Assert.Equal(Prescription.PrescriptionStatus.Pending, p.Status)
        Assert.Equal(2, p.CurrentWardId)
        ' The nurse, who can only view attachments, gets 401 from the upload.
        Assert.Equal(401, DirectCast(Home(user).UploadFileToPrescription(id), HttpStatusCodeResult).StatusCode)
        ' The administrator gets 404 rather than 401 from the same call, so the 401 above is the
        ' claim refusal and not a general failure.
        Assert.Equal(404, DirectCast(Home().UploadFileToPrescription(id), HttpStatusCodeResult).StatusCode)
    End Sub

    <Fact>
    Public Sub WardMovesForOneOrManyPrescriptionsAreAudited()
        Dim a = NewPrescription(), b = NewPrescription()
        Assert.True(DirectCast(Home().ChangeWard(a, 2).Data, AM(Of Boolean, String)).success)
        Assert.True(DirectCast(Home().ChangeWardForMultiplePrescriptions({b}, 2).Data, AM(Of Boolean, String)).success)
        Dim p = Stored(a)
        Assert.Equal(2, p.CurrentWardId)
        ' The audit's new value is the ward's description, "Ward B", not its id 2.
        Assert.Contains(p.PrescriptionChangeAudits, Function(x) x.FieldChanged = "CurrentWardId" AndAlso x.NewValue = "Ward B")
        Assert.Equal(2, Stored(b).CurrentWardId)
    End Sub

    <Fact>
    Public Sub OnlyReadyPrescriptionsOfTheBagsTypesAndWardGoIntoIt()
        Using db As New ApplicationDbContext
            ' Raw SQL creates bag 901 and links it to ward 1 and to prescription type 1, the ward
            ' and type that NewPrescription uses by default.
            db.Database.ExecuteSqlCommand("INSERT INTO Bags (BagID, Description, Disposable) VALUES (901, 'Ward A tote', 0); INSERT INTO WardBags VALUES (1, 901); INSERT INTO BagPrescriptionTypes VALUES (901, 1)")
        End Using
        Try
            ' ready passes every rule. cancelled differs from it only in its status, and elsewhere
            ' (made on the next line) only in its ward.
            Dim ready = NewPrescription(Prescription.PrescriptionStatus.WaitingForCollection), cancelled = NewPrescription(Prescription.PrescriptionStatus.Cancelled)
            Dim elsewhere = NewPrescription(Prescription.PrescriptionStatus.WaitingForCollection, 2)
            Assert.True(DirectCast(Home().AddToBag(901, ready).Data, AM(Of Boolean, String)).success)
            ' A successful add stores the bag id on the prescription itself.
            Assert.Equal(901, Stored(ready).BagId)
            Assert.False(DirectCast(Home().AddToBag(901, cancelled).Data, AM(Of Boolean, String)).success)
            Assert.False(DirectCast(Home().AddToBag(901, elsewhere).Data, AM(Of Boolean, String)).success)
            Assert.Null(Stored(elsewhere).BagId)
            Assert.True(DirectCast(Home().RemoveFromBag(ready).Data, AM(Of Boolean, String)).success)
            Assert.Null(Stored(ready).BagId)
            ' The result of this re-add is not checked; it only puts the prescription back into
            ' the bag so that the removal for multiple prescriptions has something to remove.
            Home().AddToBag(901, ready)
            Assert.True(DirectCast(Home().RemoveFromBagForMultiplePrescriptions({ready}).Data, AM(Of Boolean, String)).success)
            Assert.Null(Stored(ready).BagId)
        Finally
            Using db As New ApplicationDbContext
                ' Bag references are cleared first, then the link rows, then the bag, so that no
                ' foreign key still points at a row being deleted.
                db.Database.ExecuteSqlCommand("UPDATE Prescriptions SET BagId = NULL WHERE BagId = 901; DELETE FROM BagPrescriptionTypes WHERE Bag_BagID = 901; DELETE FROM WardBags WHERE Bag_BagID = 901; DELETE FROM Bags WHERE BagID = 901")
            End Using
        End Try
    End Sub

    <Fact>
    Public Sub SearchFindsByNameAndTicket()
        Dim id = NewPrescription()
        ' The search matches the family name every prescription made here shares. Earlier runs'
        ' prescriptions match too, so the test checks only that this one is among the results.
        Dim found = DirectCast(Assert.IsType(Of PartialViewResult)(Home().PrescriptionSearch("Homer")).Model, List(Of SimplePrescriptionAPI))
        Assert.Contains(found, Function(p) p.PrescriptionId = id)
        ' "77" is the ticket number NewPrescription gives, so searching by it finds the
        ' prescription as well.
        Assert.Contains(DirectCast(DirectCast(Home().PrescriptionSearch("77"), PartialViewResult).Model, List(Of SimplePrescriptionAPI)), Function(p) p.PrescriptionId = id)
        Assert.DoesNotContain(DirectCast(DirectCast(Home().PrescriptionSearch("Nobody"), PartialViewResult).Model, List(Of SimplePrescriptionAPI)), Function(p) p.PrescriptionId = id)
    End Sub

    <Fact>
    Public Sub TabsShowTheirHeaderCountEventsAndPrescriptions()
        Dim id = NewPrescription()
        ' The recorded activity makes the prescription Incomplete and gives the administrator an
        ' activity for the events list.
        Home().RecordEvent(id, 1)
        Assert.Contains("PRESCRIPTIONS", Home().LoadHeader(1).ToUpper)
        Dim events = DirectCast(Home().LoadEvents(5), PartialViewResult)
        Assert.Equal("EventSearchResultsList", events.ViewName)
        Assert.True(DirectCast(events.Model, IEnumerable(Of EventSearchResult)).Single(Function(e) e.PTSUserName = "Administrator").NoOfActivities > 0)
        ' The page count comes from the first, unpaged call and is then used to fetch every page.
        Dim pages = CInt(Assert.IsType(Of PartialViewResult)(Home().LoadPrescriptions(1, Nothing)).ViewBag.pagecount)
        ' Pages are numbered from 1, and the rows of all of them are joined so that the new
        ' prescription is found whichever page it lands on.
        Dim all = Enumerable.Range(1, pages).SelectMany(Function(page) DirectCast(DirectCast(Home().LoadPrescriptions(1, Nothing, page), PartialViewResult).Model, IEnumerable(Of SimplePrescriptionAPI))).ToList
        ' The row's group header follows the status the activity gave it.
        Assert.Equal("Incomplete", all.Single(Function(p) p.PrescriptionId = id).GroupHeader)
        ' The tab count equals the number of rows over all pages, so counting and paging agree.
        Assert.Equal(all.Count, Home().GetTabCount(1))
        Assert.Equal(id, DirectCast(Home().LoadPrescription(id, HomepageTab.TabStyles.Standard, True).Model, SimplePrescriptionAPI).PrescriptionId)
    End Sub

    <Fact>
    Public Sub ANewTabGivenToAUserListsThePrescriptionsOfTheUsersDefaultDispensary()
        Dim id = NewPrescription()
        ' The tab is made through the admin controller and its id is read late-bound from the
        ' anonymous Json data.
        Dim tabId As Integer = DirectCast(Admin2Tests.Make(New PTS.Controllers.HomepageTabsController).AddHomepageTab(""), JsonResult).Data.homepageTabId
        Dim user As PTSUser = DirectCast(Admin2Tests.Make(New PTS.Controllers.UsersController).Create(2, "1", "1", "Tabs#2026n"), PartialViewResult).Model
        Admin2Tests.Make(New PTS.Controllers.UsersController).AddUserViewToUser(user.Id, tabId)
        ' The user view that AddUserViewToUser created is looked up by user and tab id, because
        ' the call doesn't return it.
        Dim viewId = New ApplicationDbContext().UserViews.Single(Function(v) v.PTSUserID = user.Id And v.HomepageTabID = tabId).UserViewID
        Dim listed = Assert.IsType(Of PartialViewResult)(Home(user.Id).LoadPrescriptions(viewId, Nothing))
        ' The view's name is "Standard", the tab style of a newly made tab.
        Assert.Equal("Standard", listed.ViewName)
        ' The tab was given no filters here, yet the new prescription, which is on dispensary 1,
        ' is listed for the new user.
        Assert.Contains(DirectCast(listed.Model, IEnumerable(Of SimplePrescriptionAPI)), Function(p) p.PrescriptionId = id)
    End Sub

    <Fact>
    Public Sub TabFiltersGroupsSortsAndPagesChooseTheRows()
        ' a is Pending on ward 1, b is Incomplete on ward 2, and c is Complete on ward 1.
        Dim a = NewPrescription(), b = NewPrescription(Prescription.PrescriptionStatus.Incomplete, wardId:=2), c = NewPrescription(Prescription.PrescriptionStatus.Complete)
        ' Group 1 keeps the statuses in the list and excludes ward 2. The one sort groups the rows
        ' by ward id in descending order.
        Dim view = NewTab(HomepageTab.TabStyles.MobileApp, {F("Status", "0, 1"), F("CurrentWardId", "2", exclude:=True)},
                          {New HomepageTabSort With {.FieldToSort = "CurrentWardId", .SortIndex = 1, .SortDirection = "DESC", .IsGrouping = True}})
        Dim ids = Function(v As UserView, u As String) Listed(v, u).Select(Function(p) p.PrescriptionId).ToList
        ' a passes both filters. b is on the excluded ward, and c's status is not in the list.
        Assert.Contains(a, ids(view, Admin))
        Assert.DoesNotContain(b, ids(view, Admin))
        Assert.DoesNotContain(c, ids(view, Admin))
        ' A second filter group is an alternative; the first group's rows stay.
        SetFilters(view, F("Status", "0,1"), F("CurrentWardId", "2", exclude:=True), F("PrescriptionId", c & "," & b, 2), F("Status", "3", 2))
        ' Within group 2 both filters must hold. c passes both, while b matches the id filter but
        ' fails the status filter, so only a and c of the three appear.
        Assert.Equal({a, c}, ids(view, Admin).Where(Function(i) {a, b, c}.Contains(i)).OrderBy(Function(i) i).ToArray)
        ' The user's default ward and today's requests, or waiting for an activity; rows grouped by ward, Ward B first.
        SetFilters(view, F("CurrentWardId", "{DEFAULT}"), F("Requested", "{TODAY}"), F("ActivityId", "4:1", 2), F("PrescriptionId", b.ToString, 2))
        ' Before the waiting event, b fails group 1 on its ward and group 2 on the activity
        ' filter.
        Assert.DoesNotContain(b, ids(view, Admin))
        Using db As New ApplicationDbContext
            ' Adding a waiting event for activity 4 is what lets b pass group 2.
            db.Events.Add(New [Event] With {.PrescriptionID = b, .ActivityID = 4, .IsWaiting = True, .Started = Date.Now, .PTSUserID = Admin})
            db.SaveChanges()
        End Using
        Dim rows = Listed(view)
        ' The ward 1 rows keep a before c.
        Assert.Equal({a, c}, rows.Where(Function(p) p.WardId = 1).Select(Function(p) p.PrescriptionId).Where(Function(i) {a, c}.Contains(i)).ToArray)
        ' With ward id sorted descending, Ward B's group (id 2) comes before Ward A's (id 1).
        Assert.Equal({"Ward B", "Ward A"}, rows.Select(Function(p) p.GroupHeader).Distinct.ToArray)
        Assert.Equal(b, rows.First.PrescriptionId)
        Assert.Equal("WardDescription", rows.First.GroupingProperty)
        ' Every prescription here was requested now, so a range from ten to five days back matches
        ' none of them, and the count agrees.
        SetFilters(view, F("Requested", "{TODAY:-10},{TODAY:-5}"))
        Assert.Empty(Listed(view))
        Assert.Equal(0, Home().GetTabCount(view.UserViewID))
        ' Pages of the tab's order; a ward nurse sees only her ward's prescriptions.
        SetFilters(view, F("PrescriptionId", $"{a},{b},{c}"))
        Assert.Equal(3, Home().GetTabCount(view.UserViewID))
        Using db As New ApplicationDbContext
            ' In the tab's ward-descending order the rows are b, then a, then c. The trailing 2
            ' and 1 give a single row, and that row is a, the second.
            Assert.Equal(a, db.GetPrescriptionsForHomepageTab(view.HomepageTabID, Admin, view.HomepageTab.TabStyle, False, 2, 1).Single.PrescriptionId)
        End Using
        Dim nurseView = NewTab(HomepageTab.TabStyles.MobileApp, {F("PrescriptionId", $"{a},{b},{c}")}, userId:=Nurse())
        ' The nurse's tab names all three prescriptions, but she sees only a and c, the ward 1
        ' ones.
        Assert.Equal({a, c}, Listed(nurseView, nurseView.PTSUserID).Select(Function(p) p.PrescriptionId).OrderBy(Function(i) i).ToArray)
        RemoveTabs()
    End Sub

    <Fact>
    Public Sub GroupHeadersShowTheAverageWaitAndTheRunSheetListsDeliveries()
        Dim quick = NewPrescription(Prescription.PrescriptionStatus.Complete), slow = NewPrescription(Prescription.PrescriptionStatus.Complete)
        Dim delivery = NewPrescription(Prescription.PrescriptionStatus.WaitingForDelivery)
        Using db As New ApplicationDbContext
            ' Each prescription completes five minutes ago and starts 10 or 30 minutes before its
            ' completion.
            For Each w In {New With {.Id = quick, .Mins = 10}, New With {.Id = slow, .Mins = 30}}
                Dim p = db.Prescriptions.Find(w.Id)
                p.Completed = Date.Now.AddMinutes(-5)
                p.Started = p.Completed.Value.AddMinutes(-w.Mins)
            Next
            db.Configuration.ValidateOnSaveEnabled = False
            db.SaveChanges()
        End Using
        Dim view = NewTab(HomepageTab.TabStyles.DispensaryDisplay, {F("PrescriptionId", $"{quick},{slow},{delivery}")},
                          {New HomepageTabSort With {.FieldToSort = "Status", .SortIndex = 1, .SortDirection = "ASC", .IsGrouping = True}})
        ' The group's header row is the one marked "*Header1*" whose patient text is the group's
        ' status.
        Dim header = Listed(view).First(Function(p) p.TypeDescription = "*Header1*" AndAlso p.PatientDescription = "Complete")
        ' The header ends with the group's average wait: (10 + 30) / 2 gives 20 minutes, shown as
        ' 00:20:00.
        Assert.EndsWith("|00:20:00", header.LastActivity)
        Dim sheet = DirectCast(Assert.IsType(Of ViewResult)(Home().PrintDeliveryManifest(view.UserViewID)).Model, DataSet).Tables(0)
        ' The run sheet's first table lists only the prescription waiting for delivery, not the
        ' two complete ones.
        Assert.Equal({delivery}, sheet.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Prescription"))).ToArray)
        ' The dispensary display's message says what the prescriptions wait for.
        Using db As New ApplicationDbContext
            ' A waiting event on a new incomplete prescription gives the message something to
            ' report.
            db.Events.Add(New [Event] With {.PrescriptionID = NewPrescription(Prescription.PrescriptionStatus.Incomplete), .ActivityID = 4, .IsWaiting = True, .Started = Date.Now, .PTSUserID = Admin})
            db.SaveChanges()
        End Using
        ' The message text starts its list with "Waiting for dispense: ". With the last argument 0
        ' instead of 3, the widgets test gets an empty text.
        Assert.Contains("Waiting for dispense: ", Field(Home().GetMessage(Admin, StatusScreenMessage.MessageTypes.Staff, 1, 3), "messagetext"))
        RemoveTabs()
    End Sub

    <Fact>
    Public Sub WidgetsMenuAndDefaultDispensary()
        Dim controller = Home()
        Assert.Contains(DirectCast(controller.LoadRxCompletedToday(Admin).Model, List(Of KeyValuePair(Of String, Integer))), Function(k) k.Key.StartsWith("Main Pharmacy"))
        Assert.NotNull(controller.LoadRXAverageWaitsToday(Admin).Model)
        Assert.NotNull(controller.LoadRxAverageWaitsLastHour(Admin).Model)
        Assert.NotNull(controller.LoadRXActivityRadar(Admin).Model)
        Assert.Contains(DirectCast(DirectCast(controller.GetResponsiblePharmacistChooser(Admin, 1), PartialViewResult).Model, List(Of PTSUser)), Function(u) u.Id = Admin)
        ' No responsible pharmacist has been set, so the status screen gets an empty string.
        Assert.Equal("", controller.LoadResponsiblePharmacistForStatusScreen(Admin))
        Assert.Equal("", Field(controller.GetMessage(Admin, StatusScreenMessage.MessageTypes.Staff, 1, 0), "messagetext"))
        Dim menu = DirectCast(controller.loadActionsMenu("Home").Model, ActionsMenu)
        ' The administrator may both cancel and book in.
        Assert.True(menu.cancelOK AndAlso menu.bookinOK)
        Assert.Contains(menu.cancelList, Function(n) n.NoteID = 27)
        Assert.True(Field(controller.ChangeUsersDefaultDispensary(Admin, 1), "success"))
        ' An unknown dispensary is reported under "error", while Details uses "errors".
        Assert.Equal("Invalid Dispensary", Field(controller.ChangeUsersDefaultDispensary(Admin, 99), "error"))
    End Sub

    <Fact>
    Public Sub AttachmentsAreReadAndDeleted()
        Dim id = NewPrescription()
        Using db As New ApplicationDbContext
            db.PrescriptionAttachments.Add(New PrescriptionAttachment With {.PrescriptionID = id, .PTSUserID = Admin, .FileName = "a.txt", .MimeType = "text/plain", .Data = {65, 66}})
            db.SaveChanges()
        End Using
        Dim file = Stored(id).Attachments.Single()
        ' The stored bytes come back unchanged in a FileContentResult.
        Assert.Equal({65, 66}, DirectCast(Home().LoadFile(file.PrescriptionAttachmentID), FileContentResult).FileContents)
        ' A user who may only view attachments gets 401 on delete.
        Assert.Equal(401, DirectCast(Home(Nurse()).DeleteFile(file.PrescriptionAttachmentID), HttpStatusCodeResult).StatusCode)
        ' A successful delete answers with the prescription's remaining attachments, which are now
        ' none.
        Assert.Empty(DirectCast(DirectCast(Home().DeleteFile(file.PrescriptionAttachmentID), PartialViewResult).Model, List(Of PrescriptionAttachment)))
    End Sub

    <Fact>
    Public Sub RegimenItemsDrugRowsAndToFollowChoosers()
        Dim regimen As PrescriptionType
        Using db As New ApplicationDbContext
            ' Type 1 is loaded without tracking, so the Add below inserts it as a new row, a
            ' regimen copy of type 1, and SaveChanges gives that copy its own id, which
            ' NewPrescription then uses.
            regimen = db.PrescriptionTypes.AsNoTracking().First(Function(p) p.PrescriptionTypeID = 1)
            regimen.isRegimen = True
            db.PrescriptionTypes.Add(regimen)
            db.SaveChanges()
        End Using
        Dim id = NewPrescription(typeId:=regimen.PrescriptionTypeID)
        Dim model = DirectCast(Home().AddRegimenItemChooser(id).Model, RegimenItemViewModel)
        ' Each regimen item is made as a child prescription of type 1 with drug 1002.
        model.PrescriptionTypeID = 1
        model.DrugID = "1002"
        ' The same item twice makes two children: a regimen item is not merged into a duplicate.
        For Each i In {1, 2}
            Assert.Equal(200, DirectCast(Home().AddRegimenItemToPrescription(id, model), HttpStatusCodeResult).StatusCode)
        Next
        Using db As New ApplicationDbContext
            Assert.Equal(2, db.Prescriptions.Count(Function(p) p.ParentPrescriptionID = id))
            Assert.Equal({"1002", "1002"}, db.Prescriptions.Where(Function(p) p.ParentPrescriptionID = id).SelectMany(Function(p) p.Patients).SelectMany(Function(p) p.Drugs).Select(Function(d) d.DrugID))
        End Using
        ' The third argument is the form field prefix for the new drug row, here the second drug
        ' of the first patient.
        Dim row = Home().AddDrug("1003", Stored(id).Patients(0).PatientID, "Patients[0].Drugs[1]")
        Assert.Equal("1003", DirectCast(row.Model, PatientDrug).DrugID)
        ' The to-follow chooser's model is the prescription asked for.
        Assert.Equal(id, DirectCast(Home().GetMultiToFollowChooser(Admin, id).Model, Prescription).PrescriptionID)
    End Sub

    <Fact>
    Public Sub AboutTestPagesAndRunSheet()
        Dim about = Home().About()
        Assert.Equal("Demo Hospital Pharmacy", about.ViewData("Organisation"))
        ' The logged-on user is shown as the display name followed by the user name in brackets.
        Assert.Equal("Administrator (admin)", about.ViewData("LoggedOnUser"))
        Assert.IsType(Of ViewResult)(Home().TestDisplay())
        Assert.NotNull(DirectCast(Home().TestScanner(), ViewResult).ViewBag.events)
        Assert.IsType(Of ViewResult)(Home().EventRecorded())
        ' This run sheet is rendered with the "deliveryRunSheet" view.
        Assert.Equal("deliveryRunSheet", DirectCast(Home().PrintDeliveryManifest(1), ViewResult).ViewName)
    End Sub

End Class
