Imports System.Net.Http
Imports System.Web.Http
Imports PTS.Controllers.API
Imports DisplayResources = PTS.My.Resources.DisplayResources
Imports Status = PTSModels.Prescription.PrescriptionStatus

''' <summary>
''' The notes API (api/notes).
''' </summary>
<Collection("Database")>
Public Class NotesApiTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test here starts signed in as the
    ''' administrator. The "Database" collection stops these tests from running at the same time as
    ''' the other classes that share the test database.
    ''' </summary>
    Public Sub New()
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
    End Sub

    ''' <summary>
    ''' Each call returns a fresh controller. It is given a request and a configuration because Web
    ''' API needs both when a member builds an HTTP response.
    ''' </summary>
    Private Shared Function Api() As NotesController
        Return New NotesController With {.Request = New HttpRequestMessage(), .Configuration = New HttpConfiguration()}
    End Function

    ''' <summary>
    ''' Builds a note posting aimed at a prescription. The user barcode defaults to "admin"; a
    ''' barcode that no user has, such as "nobody", draws the unknown-user reply.
    ''' </summary>
    Private Shared Function NoteFor(id As Integer, noteId As Integer, Optional user As String = "admin") As PTSAPINote
        Return New PTSAPINote With {.NoteId = noteId, .targetId = id, .targetType = TargetTypes.Prescription, .userBarcode = user}
    End Function

    <Fact>
    Public Sub DisplayResourcesAndNoteDetailsAreRead()
        ' The resources come back as key/value entries, and the AppTitle entry must carry the same
        ' text as the compiled resource.
        Dim resources = DirectCast(Api().GetDisplayResources().Data, List(Of DictionaryEntry))
        Assert.Contains(resources, Function(e) CStr(e.Key) = "AppTitle" AndAlso CStr(e.Value) = DisplayResources.AppTitle)
        ' Reads note 29 from the seeded data by its ID.
        Assert.Equal("Patient to be contacted", Api().GetNoteDetails(29).Text)
    End Sub

    <Fact>
    Public Sub NotesArePostedSinglyManyOrToABagWithWhatTheyPromptFor()
        Dim id = PrescriptionsApiTests.NewPrescription().Prescription.PrescriptionId
        Call New EventsController().ChangePrescriptionStatus(id, Status.Complete, DatabaseFixture.AdminId, Date.Now, Nothing)
        Dim api = NotesApiTests.Api()
        ' Notes are posted against a prescription that was already moved to Complete.
        Assert.False(api.PostNote(NoteFor(id, 29)).WasError)
        ' Both notes of one call must succeed, and each is counted from its own result.
        Assert.Equal(2, api.PostMultipleNotes({NoteFor(id, 29), NoteFor(id, 29)}.ToList).Where(Function(r) Not r.WasError).Count)
        Assert.Equal(id, api.PostMultipleNotesReturnNoteID({NoteFor(id, 29)}.ToList).Single.PrescriptionID)
        Assert.Equal(DisplayResources.UnknownUser, api.PostNote(NoteFor(id, 29, "nobody")).ResponseText)
        Dim prompting As New Note With {.Text = "Seen by ^", .AbbreviatedText = "Seen by", .NoteType = Note.NoteTypes.Other}
        Dim bag As New Bag With {.Description = "Bag"}
        Using db As New ApplicationDbContext
            db.Notes.Add(prompting)
            db.Bags.Add(bag)
            db.SaveChanges()
            ' The bag is saved first so that its generated BagID exists before the prescription is
            ' pointed at it.
            db.Prescriptions.Find(id).BagId = bag.BagID
            db.SaveChanges()
        End Using
        ' The caret in the note's text asks for free text, so posting the note with none is
        ' refused.
        Assert.Equal(DisplayResources.FreeTextRequired, api.PostNote(NoteFor(id, prompting.NoteID)).ResponseText)
        Dim toBag = NoteFor(bag.BagID, prompting.NoteID)
        toBag.targetType = TargetTypes.Bag
        toBag.noteFreeText = "the doctor"
        ' Aimed at the bag, the note reaches the prescription in it, and the free text fills the
        ' caret. For example, "Seen by ^" with "the doctor" is stored as "Seen by the doctor".
        Assert.False(api.NoteWithPrescription(toBag, Nothing).WasError)
        Dim notes = EventsApiTests.Stored(id).PrescriptionNotes
        ' Worked count: one row from the single post, two from the multiple post and one from the
        ' post that returns IDs give four. The unknown user's post adds none.
        Assert.Equal(4, notes.Where(Function(n) n.NoteID = 29).Count)
        Assert.Contains(notes, Function(n) n.Text = "Seen by the doctor")
        EventsApiTests.RemoveBagsAndPharmacists()
    End Sub

    <Fact>
    Public Sub DeletingASuspensionNoteResumesThePrescriptionForUsersWithTheClaim()
        Dim id = PrescriptionsApiTests.NewPrescription(True).Prescription.PrescriptionId
        Dim api = NotesApiTests.Api()
        ' Posting note 28 on a started prescription suspends it, as the next assertion checks.
        api.PostNote(NoteFor(id, 28))
        Dim p = EventsApiTests.Stored(id)
        Assert.Equal(Status.Suspended, p.Status)
        ' The note row to delete is found in the snapshot read before any deletion, and its
        ' PrescriptionNoteID is sent as the activity ID. The refused first call leaves that
        ' snapshot still valid for the second.
        Dim delete = Function(user As String) api.DeleteNote(New PTSAPIEvent With {.targetId = id, .targetType = TargetTypes.Prescription, .userBarcode = user,
                                                                              .activityId = p.PrescriptionNotes.Single(Function(n) n.NoteID = 28).PrescriptionNoteID})
        ' The ward nurse is refused, so the note stays in place for the administrator's deletion
        ' on the next line.
        Assert.Equal(DisplayResources.InvalidUser, delete(EventsApiTests.WardNurse()).ResponseText)
        Assert.Equal(DisplayResources.SuccessfullDeletion, delete("admin").ResponseText)
        p = EventsApiTests.Stored(id)
        ' Deleting the suspension note takes the prescription back to Incomplete.
        Assert.Equal(Status.Incomplete, p.Status)
        Assert.DoesNotContain(p.PrescriptionNotes, Function(n) n.NoteID = 28)
    End Sub

    <Fact>
    Public Sub NoteListsFollowTheTypeTheWardAndTheStatus()
        Dim id = PrescriptionsApiTests.NewPrescription(True).Prescription.PrescriptionId
        Call New EventsController().ChangePrescriptionStatus(id, Status.Complete, DatabaseFixture.AdminId, Date.Now, Nothing)
        Dim api = NotesApiTests.Api()
        Dim ids = Function(notes As List(Of Note)) notes.Select(Function(n) n.NoteID)
        ' For ward 1 with the collection trigger, only note 33 is returned, whether it is asked
        ' for by prescription type or by ward.
        Assert.Equal({33}, ids(api.GetPrescriptionStatusChangeNotes(1, PrescriptionTypeNote.SendTriggers.Collection)))
        Assert.Equal({33}, ids(api.GetStatusChangeNotesForWardOrWardGroup(1, TargetTypes.Ward, PrescriptionTypeNote.SendTriggers.Collection, "admin")))
        ' Note 29 is offered for cancelled prescriptions but not for delivered ones.
        Assert.Contains(29, ids(api.GetNotesByType(Note.NoteTypes.Other, Status.Cancelled, DatabaseFixture.AdminId)))
        Assert.DoesNotContain(29, ids(api.GetNotesByType(Note.NoteTypes.Other, Status.Delivered, DatabaseFixture.AdminId)))
    End Sub

End Class
