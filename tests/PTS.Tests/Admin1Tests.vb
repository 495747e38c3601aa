Imports PTS.Controllers
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Web.Mvc

''' <summary>
''' Administration, part 1: activities, job roles and AD groups, notes, prescription types, regimens,
''' cost centres, CD reasons and drugs, through their controllers as the administrator.
''' </summary>
<Collection("Database")>
Public Class Admin1Tests
    Private Const Staff As String = "TEMPLATE2" ' the pharmacy staff template holds no ADMIN claims

    ''' <summary>
    ''' The request carries a real URL and an optional query string, so actions that read request
    ''' values, such as oldid in the cost centre edits, see them. Each call replaces
    ''' HttpContext.Current for the thread, so a controller built earlier then runs against the
    ''' newer context.
    ''' </summary>
    Private Shared Function Signed(Of T As ControllerBase)(controller As T, Optional userId As String = DatabaseFixture.AdminId, Optional query As String = "") As T
        Dim principal = DatabaseFixture.SignIn(userId)
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://127.0.0.1/", query), New HttpResponse(New StringWriter())) With {.User = principal}
        Return DatabaseFixture.Prepare(controller)
    End Function

    Private Shared Function Model(Of T)(result As ActionResult) As T
        ' The cast throws if the action returned anything other than a PartialViewResult, such as
        ' a 403 status or a redirect, so a refused action fails the test at this point.
        Return DirectCast(DirectCast(result, PartialViewResult).Model, T)
    End Function

    Private Shared Function Succeeded(result As ActionResult) As Boolean
        ' Data is read late-bound, so it can be an anonymous object with a success member. A
        ' result that is not a JsonResult throws.
        Return CBool(DirectCast(result, JsonResult).Data.success)
    End Function

    Private Shared Function Keys(result As JsonResult) As List(Of String)
        ' Search results are read as a sequence of items with a Key member, read late-bound. The
        ' keys come back as strings in result order.
        Return CType(result.Data, IEnumerable).Cast(Of Object).Select(Function(kv) CStr(kv.Key)).ToList()
    End Function

    <Fact>
    Public Sub ActivitiesAreCreatedEditedSearchedLinkedToJobRolesAndDeleted()
        Dim c = Signed(New ActivitiesController())
        ' Create returns an activity whose id is already stored, so the edits and searches below
        ' can use it.
        Dim id = Model(Of Activity)(c.Create()).ActivityID
        Assert.True(Succeeded(c.Edit(New Activity With {.ActivityID = id, .Description = "Admin1 label check", .Colour = "00ff00", .PrescriptionRelated = True, .ChartOrder = 9})))
        Assert.Contains(id.ToString(), Keys(c.ActivitiesSearch("label check")))
        ' Two roles come back for ids 2 and 3, so the new activity starts linked to no job role.
        Assert.Equal(2, Model(Of List(Of JobRole))(c.AddJobRolesToActivity(id, "2,3")).Count)
        ' The chooser lists only roles not yet linked: role 1 is offered, role 2 is not.
        Dim remaining = Model(Of IEnumerable(Of JobRole))(c.GetJobRolesChooser(id)).Select(Function(r) r.JobRoleID).ToList()
        Assert.Contains(1, remaining)
        Assert.DoesNotContain(2, remaining)
        Assert.Equal({2}, Model(Of List(Of JobRole))(c.RemoveJobRolesFromActivity(id, 3)).Select(Function(r) r.JobRoleID))
        ' Only a tab filter that lists this activity itself, not one whose id merely contains it, keeps it.
        Dim canDelete = Function(values As String)
                            Using db As New ApplicationDbContext
                                db.HomepageTabFilters.RemoveRange(db.HomepageTabFilters.Where(Function(x) x.FieldToFilter = "ActivityId"))
                                db.HomepageTabFilters.Add(New HomepageTabFilter With {.HomepageTabID = 1, .TableToFilter = "Events", .FieldToFilter = "ActivityId", .Values = values, .FilterGroup = 1})
                                db.SaveChanges()
                            End Using
                            Return CBool(DirectCast(c.Edit(id), PartialViewResult).ViewBag.CanDelete)
                        End Function
        ' If the id is 15, the filter value is 152: it contains 15 as text but names a different
        ' activity, so the activity may still be deleted.
        Assert.True(canDelete(id & "2"))
        ' 1,15 lists the activity itself, so Edit withholds deletion.
        Assert.False(canDelete("1," & id))
        Using db As New ApplicationDbContext
            ' The filter is cleared again so the delete below can go ahead and later tests see no
            ' leftover filter.
            db.HomepageTabFilters.RemoveRange(db.HomepageTabFilters.Where(Function(x) x.FieldToFilter = "ActivityId"))
            db.SaveChanges()
        End Using
        Assert.True(Succeeded(c.DeleteConfirmed(id)))
        Using db As New ApplicationDbContext
            Assert.Null(db.GetActivity(id))
        End Using
    End Sub

    <Fact>
    Public Sub EditingAnActivityDeletedMeanwhileStoresItAsANewActivity()
        Dim c = Signed(New ActivitiesController())
        Dim id = Model(Of Activity)(c.Create()).ActivityID
        Assert.True(Succeeded(c.DeleteConfirmed(id)))
        ' Edit is given the id of a row that no longer exists. It stores the posted fields,
        ' including TargetElapsedMins, as a new activity with a new id rather than failing.
        Assert.True(Succeeded(c.Edit(New Activity With {.ActivityID = id, .Description = "Admin1 re-made", .ChartOrder = 3, .TargetElapsedMins = 7})))
        Using db As New ApplicationDbContext
            Dim made = db.Activities.Single(Function(a) a.Description = "Admin1 re-made")
            Assert.NotEqual(id, made.ActivityID)
            Assert.Equal(7, made.TargetElapsedMins)
            ' The re-made activity is removed here, because no other step deletes it.
            db.Activities.Remove(made)
            db.SaveChanges()
        End Using
    End Sub

    <Fact>
    Public Sub CostCentresAreCreatedEditedRenamedSearchedAndDeleted()
        Dim id = Model(Of CostCentre)(Signed(New CostCentresController()).Create()).CostCentreID
        ' The key itself can change, so the original key comes from the oldid query value. This
        ' first edit keeps the key and changes only the description.
        Assert.True(Succeeded(Signed(New CostCentresController(), query:="oldid=" & id).Edit(New CostCentre With {.CostCentreID = id, .Description = "Admin1 oncology", .Active = True})))
        ' This second edit renames the key. The Null checks below then show that no row remains
        ' under either the old or the new key.
        Assert.True(Succeeded(Signed(New CostCentresController(), query:="oldid=" & id).Edit(New CostCentre With {.CostCentreID = "ADM1ONC", .Description = "Admin1 oncology", .Active = True})))
        Dim c = Signed(New CostCentresController())
        Assert.Equal({"ADM1ONC"}, Keys(c.CostCentresSearch("admin1 onc")))
        Assert.True(Succeeded(c.DeleteConfirmed("ADM1ONC")))
        Using db As New ApplicationDbContext
            Assert.Null(db.GetCostCentre(id))
            Assert.Null(db.GetCostCentre("ADM1ONC"))
        End Using
    End Sub

    <Fact>
    Public Sub CDReasonsAreCreatedEditedSearchedAndDeletedOnlyWhenNoTransactionUsesThem()
        Dim c = Signed(New CDReasonsController())
        Dim id = Model(Of CDReasonForAmendment)(c.Create()).CDReasonForAmendmentID
        Assert.True(Succeeded(c.Edit(New CDReasonForAmendment With {.CDReasonForAmendmentID = id, .Description = "Admin1 broken ampoule", .Type = CDReasonForAmendment.AmendmentType.Destuction, .ApplicableRegisters = CDReasonForAmendment.ApplicableRegister.Both})))
        Assert.Equal({id.ToString()}, Keys(c.CDReasonsSearch("admin1 broken")))
        Using db As New ApplicationDbContext
            ' Ward stock item 9901 and a transaction that uses the new reason make the reason in
            ' use. The fixed id assumes no fixture row has it.
            db.Database.ExecuteSqlCommand("INSERT INTO WardStockItems (WardStockItemID, Type, WardID, DrugID, NoOfStockDoses, NoOfPatientDoses, NoOfTTODoses, CanBeOrdered) VALUES (9901, 0, 1, '1003', 0, 0, 0, 0)")
            db.Database.ExecuteSqlCommand("INSERT INTO WardStockTransactions (WardStockItemID, TransactionDate, TransactionType, InstigatorID, CDReasonForAmendmentID, RunningTotal) VALUES (9901, NOW(), 0, @p0, @p1, 0)", DatabaseFixture.AdminId, id)
        End Using
        Assert.False(DirectCast(c.Edit(id), PartialViewResult).ViewBag.canDelete)
        ' A fresh controller is used for the delete, which is refused while the transaction
        ' exists.
        Assert.False(Succeeded(Signed(New CDReasonsController()).DeleteConfirmed(id)))
        Using db As New ApplicationDbContext
            ' Transactions are deleted before their stock item, child rows first.
            db.Database.ExecuteSqlCommand("DELETE FROM WardStockTransactions WHERE WardStockItemID = 9901; DELETE FROM WardStockItems WHERE WardStockItemID = 9901")
        End Using
        Assert.True(Succeeded(Signed(New CDReasonsController()).DeleteConfirmed(id)))
    End Sub

    <Fact>
    Public Sub RegimensAreCreatedEditedSearchedGivenItemsAndDeleted()
        Dim c = Signed(New RegimensController())
        Dim id = Model(Of Regimen)(c.Create()).RegimenID
        Assert.True(Succeeded(c.Edit(New Regimen With {.RegimenID = id, .Description = "Admin1 methotrexate"})))
        Assert.Equal({id.ToString()}, Keys(c.RegimensSearch("admin1 metho")))
        ' The item form offers the prescription types, type 1 among them.
        Assert.Contains(CType(DirectCast(c.CreateRegimenItem(id), PartialViewResult).ViewBag.PrescriptionTypes, List(Of PrescriptionType)), Function(p) p.PrescriptionTypeID = 1)
        Dim items = Model(Of List(Of RegimenItem))(c.AddRegimenItemToRegimen(New RegimenItem With {.RegimenID = id, .PrescriptionTypeID = 1, .DrugID = "1001", .Doses = 2, .WeeklyRepititions = 4}))
        ' The returned item has its drug loaded, so the drug's description can be read straight
        ' away.
        Assert.Equal("Paracetamol 500mg tablets", items.Single().Drug.Description)
        Assert.Empty(Model(Of List(Of RegimenItem))(c.RemoveRegimenItemFromRegimen(id, items.Single().RegimenItemID)))
        ' A second item is left in place so the delete below must also remove the regimen's items.
        c.AddRegimenItemToRegimen(New RegimenItem With {.RegimenID = id, .PrescriptionTypeID = 1, .DrugID = "1002", .Doses = 1, .WeeklyRepititions = 1})
        Assert.True(Succeeded(c.DeleteConfirmed(id)))
        Using db As New ApplicationDbContext
            Assert.Null(db.GetRegimen(id))
            Assert.False(db.RegimenItems.Any(Function(i) i.RegimenID = id))
        End Using
    End Sub

    <Fact>
    Public Sub DrugsAreCreatedOrUpdatedEditedSearchedGivenBarcodesAndDeleted()
        Dim c = Signed(New DrugsController())
        Model(Of Drug)(c.Create("ADM1", "Admin1 cetirizine"))
        ' A second Create with an existing id updates that drug's description instead of failing.
        Assert.Equal("Admin1 cetirizine 10mg", Model(Of Drug)(c.Create("ADM1", "Admin1 cetirizine 10mg")).Description)
        Assert.True(Succeeded(c.Edit(New Drug With {.DrugID = "ADM1", .Description = "Admin1 cetirizine 10mg tablets", .ControlledDrug = Drug.ControlledDrugCategory.No_controlled_drug_status, .Strength = "10mg", .MinDoses = 1})))
        Assert.Equal({"ADM1"}, Keys(c.DrugsSearch("admin1 cetirizine")))
        Assert.Equal({"05000000000950"}, Model(Of List(Of GTIN))(c.AddGTINToDrug("ADM1", "05000000000950")).Select(Function(g) g.GTINID))
        ' Adding the same GTIN to the same drug again is answered with status 400.
        Assert.Equal(400, DirectCast(c.AddGTINToDrug("ADM1", "05000000000950"), HttpStatusCodeResult).StatusCode)
        ' The descriptions come back in the order asserted for the two ids given as one
        ' comma-separated list.
        Assert.Equal({"Admin1 cetirizine 10mg tablets", "Paracetamol 500mg tablets"}, Model(Of List(Of DrugFilter))(c.GetDrugFiltersFromIds("ADM1,1001", "1")).Select(Function(f) f.DrugDescription))
        Assert.Empty(Model(Of List(Of GTIN))(c.RemoveGTINFromDrug("ADM1", "05000000000950")))
        Assert.True(Succeeded(c.DeleteConfirmed("ADM1")))
        Using db As New ApplicationDbContext
            Assert.Null(db.GetDrug("ADM1"))
        End Using
    End Sub

    <Fact>
    Public Sub NotesAreCreatedValidatedByTypeEditedWithTheirPrescriptionNotesSearchedAndDeleted()
        Dim c = Signed(New NotesController())
        Dim note = Model(Of Note)(c.Create())
        Using db As New ApplicationDbContext
            ' A new note gets one role permission per template user's job role, no more and no
            ' fewer.
            Assert.Equal(db.Users.Where(Function(u) u.IsTemplate).Select(Function(u) u.JobRoleID).OrderBy(Function(r) r), note.NoteRolePermissions.Select(Function(p) p.JobRoleID).OrderBy(Function(r) r))
            ' Prescription 9901 and a note on it make the note in use. They also let the test see
            ' whether an edit of the note carries its icon and colour onto that prescription note.
            db.Database.ExecuteSqlCommand("INSERT INTO Prescriptions (PrescriptionId, Created, Requested, TargetCompletionTime, FixedCompletionTime, Status, OriginalDispensaryId, DispensaryId, PrinterId, PrescriptionTypeId, OriginalPrescriptionTypeId, OriginatingWardId, CurrentWardId) VALUES (9901, NOW(), NOW(), NOW(), 0, 1, 1, 1, 1, 1, 1, 1, 1)")
            db.Database.ExecuteSqlCommand("INSERT INTO PrescriptionNotes (PrescriptionID, NoteID, DateRecorded, DisplayOnLabel, DisplayOnTicket, FlagPatient, PatientTextMessageStatus, PatientEMailMessageStatus, WardTextMessageStatus, WardEMailMessageStatus, DispensaryTextMessageStatus, DispensaryEMailMessageStatus, Icon, IconColour) VALUES (9901, @p0, NOW(), 0, 0, 0, 0, 0, 0, 0, 0, 0, 'fa-comment', '428bca')", note.NoteID)
        End Using
        ' The builder keeps every permission row's id and sets each to View, so a successful edit
        ' updates the existing rows rather than adding new ones.
        Dim edited = Function(type As Note.NoteTypes, activity As Integer?, duration As Integer) New Note With {.NoteID = note.NoteID, .Text = "Admin1 refused at @", .AbbreviatedText = "Admin1 refused", .NoteType = type, .ErrorActivityID = activity, .SuspendDuration = duration, .Icon = "fa-ban", .IconColour = "cc0000", .NoteRolePermissions = note.NoteRolePermissions.Select(Function(p) New NoteRolePermission With {.NoteRolePermissionID = p.NoteRolePermissionID, .NoteID = p.NoteID, .JobRoleID = p.JobRoleID, .Permission = NoteRolePermission.NoteRolePermissions.View}).ToList()}
        ' A suspension note with a duration of 0 is refused with a SuspendDuration model error.
        Assert.True(DirectCast(Signed(New NotesController()).Edit(edited(Note.NoteTypes.Suspension, Nothing, 0)), PartialViewResult).ViewData.ModelState.ContainsKey("SuspendDuration"))
        ' An ErrorOnly note without an error activity is refused with an ErrorActivityID model
        ' error.
        Assert.True(DirectCast(Signed(New NotesController()).Edit(edited(Note.NoteTypes.ErrorOnly, Nothing, 0)), PartialViewResult).ViewData.ModelState.ContainsKey("ErrorActivityID"))
        Assert.True(Succeeded(Signed(New NotesController()).Edit(edited(Note.NoteTypes.ErrorOnly, 4, 0))))
        c = Signed(New NotesController())
        ' Deletion is withheld because the prescription note added above uses this note.
        Assert.False(DirectCast(c.Edit(note.NoteID), PartialViewResult).ViewBag.canDelete)
        Using db As New ApplicationDbContext
            Dim stored = db.GetNote(note.NoteID)
            Assert.Equal({4, 0}, {stored.ErrorActivityID.Value, stored.SuspendDuration})
            Assert.All(stored.NoteRolePermissions, Sub(p) Assert.Equal(NoteRolePermission.NoteRolePermissions.View, p.Permission))
            ' The edit rewrote the icon and colour on the existing prescription note as well.
            Assert.Equal("fa-ban cc0000", db.PrescriptionNotes.Where(Function(n) n.PrescriptionID = 9901).Select(Function(n) n.Icon & " " & n.IconColour).Single())
            db.Database.ExecuteSqlCommand("DELETE FROM PrescriptionNotes WHERE PrescriptionID = 9901; DELETE FROM Prescriptions WHERE PrescriptionId = 9901")
        End Using
        Assert.Equal({note.NoteID.ToString()}, Keys(c.NotesSearch("admin1 refused", False)))
        ' With the flag False, bagged matches nothing. With True it returns the fixture's note 2.
        Assert.Empty(Keys(c.NotesSearch("bagged", False)))
        Assert.Equal({"2"}, Keys(c.NotesSearch("bagged", True)))
        Assert.True(Succeeded(c.DeleteConfirm(note.NoteID)))
        Using db As New ApplicationDbContext
            Assert.False(db.NoteRolePermissions.Any(Function(p) p.NoteID = note.NoteID))
        End Using
    End Sub

    <Fact>
    Public Sub PrescriptionTypesAreCreatedEditedSearchedGivenSequenceDispensariesNotesAndMappingsAndDeleted()
        Dim printers As Dictionary(Of Integer, String)
        Using db As New ApplicationDbContext
            ' Adding a dispensary with a printer writes the type id into a printer's
            ' isAutomatedDefault list. The values are saved here so the end of the test can
            ' restore them.
            printers = db.DispensaryPrinters.ToDictionary(Function(p) p.DispensaryPrinterID, Function(p) p.isAutomatedDefault)
        End Using
        Dim c = Signed(New PrescriptionTypesController())
        Dim t = Model(Of PrescriptionType)(c.Create())
        Dim id = t.PrescriptionTypeID
        ' A new prescription type starts with activity 1 as its only scanning step, Main Pharmacy
        ' as its only dispensary, and one role permission per template user.
        Assert.Equal({1}, t.PrescriptionTypeScanningSequences.Select(Function(s) s.ActivityId))
        Assert.Equal({"Main Pharmacy"}, t.Dispensaries.Select(Function(d) d.Description))
        Using db As New ApplicationDbContext
            Assert.Equal(db.Users.Count(Function(u) u.IsTemplate), t.PrescriptionTypeRolePermissions.Count)
        End Using
        ' Every permission keeps its row id and is set to Hidden. The stored values are checked
        ' further down.
        Assert.True(Succeeded(c.Edit(New PrescriptionType With {.PrescriptionTypeID = id, .Description = "Admin1 clinic", .Abbreviation = "A1C", .ItemsDescription = "Items", .Active = True, .PublicStatusCheckSecurityField = "LocalId", .PrescriptionTypeRolePermissions = t.PrescriptionTypeRolePermissions.Select(Function(p) New PrescriptionTypeRolePermission With {.PrescriptionTypeRolePermissionID = p.PrescriptionTypeRolePermissionID, .PrescriptionTypeID = id, .JobRoleID = p.JobRoleID, .Permission = PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Hidden}).ToList()})))
        c = Signed(New PrescriptionTypesController())
        Assert.Contains(id.ToString(), Keys(c.PrescriptionTypesSearch("admin1 clinic")))
        Assert.True(c.CanAddActivityToSequence(id).Data.canAdd)
        Dim sequence = Model(Of List(Of PrescriptionTypeScanningSequence))(c.AddActivityToSequence(id, 4, 2, False, True))
        ' The returned sequence holds two entries. Ordered by Sequence, their ePrescribeCutOff
        ' flags read False then True.
        Assert.Equal({False, True}, sequence.OrderBy(Function(s) s.Sequence).Select(Function(s) s.ePrescribeCutOff))
        ' Activity 4, now in the sequence, is no longer offered.
        Assert.DoesNotContain(Model(Of IEnumerable(Of Activity))(c.GetPrescriptionTypeScanningSequencesChooser(id)), Function(a) a.ActivityID = 4)
        Assert.Single(Model(Of List(Of PrescriptionTypeScanningSequence))(c.RemoveActivityFromSequence(sequence.Single(Function(s) s.ActivityId = 4).PrescriptionTypeScanningSequenceId, id)))
        ' Removing dispensary 1 empties the list, so the next call re-adds it with printer 2.
        Assert.Empty(Model(Of List(Of Dispensary))(c.RemoveDispensaryFromPrescriptionType(1, id)))
        Assert.Contains("2", Model(Of List(Of SelectListItem))(c.GetDispensaryPrinterList(id, 1)).Select(Function(p) p.Value))
        Assert.Single(Model(Of List(Of Dispensary))(c.AddDispensaryToPrescriptionType(id, 1, 2)))
        Dim notes = Model(Of List(Of PrescriptionTypeNote))(c.AddNoteToPrescriptionType(id, 29, PrescriptionTypeNote.SendTriggers.Completion))
        Assert.Empty(Model(Of List(Of PrescriptionTypeNote))(c.RemoveNoteFromPrescriptionType(notes.Single().PrescriptionTypeNoteID, id)))
        Dim mappings = Model(Of List(Of EPrescribeOrderTypeMapping))(c.AddEPrescribeMappingToPrescriptionType(id, "CLIN", "A"))
        Assert.Empty(Model(Of List(Of EPrescribeOrderTypeMapping))(c.RemoveEPrescribeMappingFromPrescriptionType(mappings.Single().EPrescribeOrderTypeMappingID, id)))
        Using db As New ApplicationDbContext
            Dim stored = db.GetPrescriptionType(id)
            Assert.Equal("Admin1 clinic", stored.Description)
            Assert.All(stored.PrescriptionTypeRolePermissions, Sub(p) Assert.Equal(PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Hidden, p.Permission))
            ' Linking dispensary 1 with printer 2 put this type's id into the comma-separated
            ' isAutomatedDefault of the printer with PrinterID 2.
            Assert.Contains(id.ToString(), db.DispensaryPrinters.Single(Function(p) p.PrinterID = 2).isAutomatedDefault.Split(","c))
        End Using
        Assert.True(Succeeded(c.DeleteConfirm(id)))
        Using db As New ApplicationDbContext
            Assert.Null(db.GetPrescriptionType(id))
            ' Each printer's saved value is written back, so later tests see the fixture's printer
            ' defaults.
            db.DispensaryPrinters.ToList().ForEach(Sub(p) p.isAutomatedDefault = printers(p.DispensaryPrinterID))
            db.SaveChanges()
        End Using
    End Sub

    <Fact>
    Public Sub JobRolesAreCreatedFromATemplateEditedGivenActivitiesAppliedToUsersAndOtherRolesAndDeleted()
        Dim c = Signed(New JobRolesController())
        ' The new role is created from role 3 and then loaded with its claims for editing.
        Dim id = Model(Of JobRole)(c.Create(3)).JobRoleID
        Dim role = Model(Of JobRole)(c.Edit(id))
        ' The claims are copied with NOTES raised to ADMIN. The checks below find this value on
        ' the role's template user and, after reapplying, on a user of the role.
        Dim claims = role.Claims.Select(Function(x) New Microsoft.AspNet.Identity.EntityFramework.IdentityUserClaim With {.ClaimType = x.ClaimType, .ClaimValue = If(x.ClaimType = "NOTES", "ADMIN", x.ClaimValue)}).ToList()
        Assert.True(Succeeded(c.Edit(New JobRole With {.JobRoleID = id, .Description = "Admin1 porter", .Claims = claims, .NoteRolePermissions = Nothing, .PrescriptionTypeRolePermissions = Nothing})))
        c = Signed(New JobRolesController())
        Assert.Equal({id.ToString()}, Keys(c.JobrolesSearch("admin1 porter")))
        Assert.Contains(Model(Of IEnumerable(Of Activity))(c.GetActivitiesChooser(id)), Function(a) a.ActivityID = 4)
        ' The list shows every activity; only the role's own offer Remove.
        Dim removable = Function(html As String) Text.RegularExpressions.Regex.Matches(html, """activityId"":(\d+)").Cast(Of Text.RegularExpressions.Match).Select(Function(m) CInt(m.Groups(1).Value)).OrderBy(Function(a) a)
        Dim added = DatabaseFixture.Render(c, c.AddActivitiesToJobrole(id, "4,5"))
        Assert.Equal({4, 5}, removable(added))
        ' Five rows are counted after adding 4 and 5, because the list shows every activity and
        ' not only the role's.
        Assert.Equal(5, Text.RegularExpressions.Regex.Matches(added, "<tr").Count)
        Dim removed = DatabaseFixture.Render(c, c.RemoveActivityFromJobRole(id, 5))
        Assert.Equal({4}, removable(removed))
        ' A removed activity stays in the table, marked as not this role's.
        Assert.Contains("<td>Check</td><td class=""small"">not this role's</td>", removed)
        Using db As New ApplicationDbContext
            Assert.Equal({4}, db.GetJobRole(id).Activities.Select(Function(a) a.ActivityID).OrderBy(Function(a) a))
            ' The role's template user is TEMPLATE followed by the role id. It takes the role's
            ' description as its name and the role's claims.
            Dim template = db.GetUserDetails("TEMPLATE" & id)
            Assert.Equal("Admin1 porter", template.Name)
            Assert.Equal("ADMIN", db.GetUserClaimValue(template, "NOTES"))
            ' A user holding this role keeps Edit from offering deletion.
            db.Users.Add(New PTSUser With {.Id = "admin1-porter", .UserName = "admin1porter", .Name = "Admin1 porter", .JobRoleID = id, .SecurityStamp = "s"})
            db.SaveChanges()
        End Using
        Assert.False(DirectCast(c.Edit(id), PartialViewResult).ViewBag.canDelete)
        Assert.Equal({"admin1-porter"}, Model(Of IEnumerable(Of PTSUser))(c.GetUsersChooser(id.ToString())).Select(Function(u) u.Id))
        Assert.True(Succeeded(c.ReapplyRoles({"admin1-porter"}, True, True)))
        Dim other = Model(Of JobRole)(c.Create(2)).JobRoleID
        ' The first role's settings are applied to the other role. Afterwards the other role's
        ' template has DISPENSARYSTAFF set to False.
        Assert.True(Succeeded(Signed(New JobRolesController()).ResetRoles(id, True, True, {other})))
        Using db As New ApplicationDbContext
            Assert.Equal("ADMIN", db.GetUserClaimValue(db.GetUserDetails("admin1-porter"), "NOTES"))
            Assert.Equal("False", db.GetUserClaimValue(db.GetUserDetails("TEMPLATE" & other), "DISPENSARYSTAFF"))
            ' The user's claims and views are deleted before the user row itself, child rows
            ' first.
            db.Database.ExecuteSqlCommand("DELETE FROM AspNetUserClaims WHERE UserId = 'admin1-porter'; DELETE FROM UserViews WHERE PTSUserID = 'admin1-porter'; DELETE FROM AspNetUsers WHERE Id = 'admin1-porter'")
        End Using
        c = Signed(New JobRolesController())
        Assert.True(Succeeded(c.DeleteConfirmed(id)))
        Assert.True(Succeeded(c.DeleteConfirmed(other)))
        Using db As New ApplicationDbContext
            Assert.False(db.JobRoles.Any(Function(r) r.JobRoleID = id Or r.JobRoleID = other))
            ' Deleting a role also removed its template user.
            Assert.False(db.Users.Any(Function(u) u.Id = "TEMPLATE" & id))
        End Using
    End Sub

    <Fact>
    Public Sub ActiveDirectoryGroupsAreMappedToJobRolesOnceEachAndReorderedAndRemoved()
        Dim c = Signed(New JobRolesController())
        Assert.Equal(200, DirectCast(c.AddAD(New PTSActiveDirectoryToJobRoleMap With {.ADPrincipleName = "Admin1-Pharmacists", .Priority = 1, .JobRoleID = 2, .WardOrDispensaryIds = "1", .DefaultWardOrDispensaryID = 1}), HttpStatusCodeResult).StatusCode)
        Assert.Equal(200, DirectCast(c.AddAD(New PTSActiveDirectoryToJobRoleMap With {.ADPrincipleName = "Admin1-Nurses", .Priority = 2, .JobRoleID = 3, .WardOrDispensaryIds = "1,2", .DefaultWardOrDispensaryID = 2}), HttpStatusCodeResult).StatusCode)
        ' A second map for the same AD name is refused with 409, even with a different priority.
        Assert.Equal(409, DirectCast(c.AddAD(New PTSActiveDirectoryToJobRoleMap With {.ADPrincipleName = "Admin1-Nurses", .Priority = 3, .JobRoleID = 3, .WardOrDispensaryIds = "1", .DefaultWardOrDispensaryID = 1}), HttpStatusCodeResult).StatusCode)
        Dim maps = Model(Of List(Of PTSActiveDirectoryToJobRoleMap))(c.EditAD()).Where(Function(m) m.ADPrincipleName.StartsWith("Admin1")).ToList()
        Dim nurses = maps.Single(Function(m) m.JobRoleID = 3)
        ' The nurses map is given the pharmacists' priority. The order check below then expects
        ' Nurses ahead of Pharmacists.
        nurses.Priority = maps.Single(Function(m) m.JobRoleID = 2).Priority
        Assert.Equal(200, DirectCast(c.UpdateAD(nurses), HttpStatusCodeResult).StatusCode)
        ' Role 3's maps give the wards A and B, while role 2 gives the dispensary.
        Assert.Equal({"Ward A", "Ward B"}, CType(DirectCast(c.GetWardOrDispensaryListFromJobRole(3), JsonResult).Data, IEnumerable).Cast(Of Object).Select(Function(w) CStr(w.description)))
        Assert.Equal({"Main Pharmacy"}, CType(DirectCast(c.GetWardOrDispensaryListFromJobRole(2), JsonResult).Data, IEnumerable).Cast(Of Object).Select(Function(w) CStr(w.description)))
        Using db As New ApplicationDbContext
            Assert.Equal({"Admin1-Nurses", "Admin1-Pharmacists"}, db.PTSActiveDirectoryToJobRoleMaps.Where(Function(m) m.ADPrincipleName.StartsWith("Admin1")).OrderBy(Function(m) m.Priority).Select(Function(m) m.ADPrincipleName))
        End Using
        ' The maps come from EditAD, so each has its stored id for DeleteAD.
        For Each m In maps
            Assert.Equal(200, DirectCast(c.DeleteAD(m.PTSActiveDirectoryToJobRoleMapID), HttpStatusCodeResult).StatusCode)
        Next
    End Sub

    <Fact>
    Public Sub AUserWithoutTheAdminClaimIsRefusedAndNothingChanges()
        ' A refusal may come as a redirect to Index or as status 403. Either is accepted, and
        ' anything else fails the cast.
        Dim refused = Sub(result As ActionResult)
                          If TypeOf result Is RedirectToRouteResult Then
                              Assert.Equal("Index", DirectCast(result, RedirectToRouteResult).RouteValues("action"))
                          Else
                              Assert.Equal(403, DirectCast(result, HttpStatusCodeResult).StatusCode)
                          End If
                      End Sub
        ' Each action runs as the staff template user, with a fresh context per call.
        refused(Signed(New ActivitiesController(), Staff).Create())
        refused(Signed(New ActivitiesController(), Staff).AddJobRolesToActivity(1, "3"))
        refused(Signed(New CostCentresController(), Staff).Create())
        refused(Signed(New RegimensController(), Staff).Create())
        refused(Signed(New CDReasonsController(), Staff).Create())
        refused(Signed(New NotesController(), Staff).DeleteConfirm(27))
        refused(Signed(New PrescriptionTypesController(), Staff).DeleteConfirm(1))
        refused(Signed(New PrescriptionTypesController(), Staff).AddActivityToSequence(1, 2, 4, False, False))
        refused(Signed(New JobRolesController(), Staff).Create(2))
        refused(Signed(New JobRolesController(), Staff).ResetRoles(2, True, True, {3}))
        refused(Signed(New DrugsController(), Staff).DeleteConfirmed("1001"))
        Using db As New ApplicationDbContext
            Assert.NotNull(db.GetDrug("1001"))
            Assert.NotNull(db.GetNote(27))
            ' Type 1 still has three scanning steps, so the refused AddActivityToSequence added
            ' nothing.
            Assert.Equal(3, db.PrescriptionTypeScanningSequences.Count(Function(s) s.PrescriptionTypeId = 1))
            ' Activity 1 is still not linked to role 3, so AddJobRolesToActivity changed nothing
            ' either.
            Assert.DoesNotContain(db.GetActivity(1).JobRoles, Function(r) r.JobRoleID = 3)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutACDLicenceTheCDRegisterDrugSourcesAreHidden()
        Dim c = Signed(New PrescriptionTypesController())
        Dim edit = DirectCast(c.Edit(1), PartialViewResult)
        ' The model error makes the posted Edit take its invalid path. That path must rebuild the
        ' same view data as the GET.
        c.ModelState.AddModelError("Description", "required")
        Dim invalid = DirectCast(c.Edit(DirectCast(edit.Model, PrescriptionType)), PartialViewResult)
        For Each view In {edit, invalid}
            ' ViewBag.usingCDRegister is the string False, not a Boolean, with the fixture's
            ' settings.
            Assert.Equal("False", view.ViewBag.usingCDRegister)
            Dim sources = CType(view.ViewBag.mydrugSourceList, IEnumerable(Of SelectListItem)).Select(Function(s) s.Value).ToList()
            ' Both ward stock drug sources are missing from the list, while the dispensary stock
            ' source stays.
            Assert.DoesNotContain(CInt(PrescriptionType.DrugSourceLists.WardStockList).ToString(), sources)
            Assert.DoesNotContain(CInt(PrescriptionType.DrugSourceLists.WardStockListNoStockCheck).ToString(), sources)
            Assert.Contains(CInt(PrescriptionType.DrugSourceLists.DispensaryStockList).ToString(), sources)
        Next
    End Sub

End Class
