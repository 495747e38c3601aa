' Serves the admin screens for notes, returning partial views and JSON rather than full pages.
' Create builds a default note, saves it with one role permission per template user, reloads it
' through GetNote and renders it in the Edit partial, so every new note exists in the database
' before the form opens. The Edit GET, Edit POST and Create actions fill the same ViewBag
' dropdowns (activities, noteTypeList, and canDelete in both Edit actions). Edit POST applies
' per-type rules, then saves the note, its permissions and the icon fields copied to linked
' prescription notes. Delete removes the permissions before the note, and the remaining actions
' feed search results, the icon picker and the note builder.
Imports System.Data.Entity
Imports System.Net
Imports System.Web.Mvc
Imports System.Web.Mvc.Html
Imports System.Web.Hosting
Imports Microsoft.AspNet.Identity
Imports Elmah
Imports PTSModels

Namespace Controllers
Public Class NotesController
    Inherits System.Web.Mvc.Controller

    ' GET: /Notes
    Function Index() As ActionResult
        Return View()
    End Function


    ''' <summary>
    ''' Loads a Create Action which in turn will load the edit action, setting the values for the add action.
    ''' Used to create a note which is not a "system" note. System notes, such as "Rx Merge" are only created
    ''' by the system and can not be manually created or deleted.
    ''' </summary>
    ''' <returns></returns>
    ''' 
    'GET: Notes/Create
    Function Create() As ActionResult
        ' Only the first claim of type NOTES is compared; a user with no such claim gets Nothing,
        ' which is not "ADMIN", and so receives 403.
        Using db As New ApplicationDbContext

            'Only admin can create
            If Not (CType(User.Identity, System.Security.Claims.ClaimsIdentity)).Claims _
    .Where(Function(c) c.Type = "NOTES") _
        .Select(Function(c) c.Value).FirstOrDefault = "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            'Load up the new note
            Dim note As Note = Nothing
            Try
                note = New Note With {
                    .Text = String.Concat(My.Resources.DisplayResources._New, " ", My.Resources.DisplayResources.Note),
                    .AbbreviatedText = String.Concat(My.Resources.DisplayResources._New, " ", My.Resources.DisplayResources.Note),
                    .DisplayOnLabel = True,
                    .DisplayOnTicket = False,
                    .FlagPatient = Note.PatientFlagTypes.None,
                    .ErrorActivityID = Nothing,
                    .ErrorActivity = Nothing,
                    .Icon = "fa-comment",
                    .IconColour = "428bca",
                    .NoteMinPrescriptionDisplayStatus = Nothing,
                    .NoteType = Note.NoteTypes.Other,
                    .SendDispensaryEMailMessage = False,
                    .SendDispensaryTextMessage = False,
                    .SendPatientEMailMessage = False,
                    .SendPatientTextMessage = False,
                    .SendWardEMailMessage = False,
                    .SendWardTextMessage = False,
                    .SuspendDuration = 0}
            Catch ex As Exception
            End Try

            'Add the role Permissions
            Try
                ' Each template user yields one permission row for its JobRoleID, so two template
                ' users with the same role give two rows. A template user whose DISPENSARYSTAFF
                ' claim is "True" gives View, and any other value or no claim gives Create.
                Dim jobRoleList As List(Of PTSUser) = db.Users.Where(Function(t) t.IsTemplate = True).ToList()
                For Each user As PTSModels.PTSUser In jobRoleList
                    'Create the note role permission from all of the users
                    note.NoteRolePermissions.Add(New NoteRolePermission With {
                        .JobRoleID = user.JobRoleID,
                        .Permission = If(user.Claims.Where(Function(c) c.ClaimType = "DISPENSARYSTAFF").Select(Function(c) c.ClaimValue).FirstOrDefault = "True", PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create),
                        .NoteID = note.NoteID
                    })
                Next


                ' The note and its permission collection are added together, so one SaveChanges
                ' writes both.
                db.Notes.Add(note)
                db.SaveChanges()

                'Updates note to a cached version (which includes NoteRolePermission).
                'Note cannot be cached before the db.SaveChanges() or NoteRolePermission keys will not be set
                note = db.GetNote(note.NoteID)
            Catch ex As Exception
                ' Failures are logged and an error status is returned, so the form never opens with
                ' an unsaved note. Logging errors are swallowed so they cannot replace the original failure.
                Try
                   ErrorSignal.FromCurrentContext.Raise(ex)
                Catch exx As Exception
                End Try
                ' Returning here stops the Edit partial from opening when the insert failed.
                Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
            End Try

            ' Only activities that are both prescription-related and shown on error recordings are
            ' offered in the dropdown.
            Dim activities As List(Of Activity) = db.Activities.Where(Function(a) a.PrescriptionRelated = True And a.ShowOnErrorRecordings = True).ToList

            'Update any linked activity on the note now that we have one!
            If Not IsNothing(note.ErrorActivityID) Then
                ' A new note has no ErrorActivityID, so Create always takes the outer Else branch
                ' and nothing is preselected.
                If activities.Contains(note.ErrorActivity) Then
                    ViewBag.activities = New SelectList(activities, "ActivityID", "Description", note.ErrorActivityID)
                Else
                    ViewBag.activities = New SelectList(activities, "ActivityID", "Description", "")
                End If
            Else
                ViewBag.activities = New SelectList(activities, "ActivityID", "Description", "")
            End If

            ' GetSelectList gives string values, and VB compares them with 6 numerically, so only
            ' the entry whose value is "6" is dropped.
            Dim noteTypes = EnumHelper.GetSelectList(GetType(Note.NoteTypes)).Where(Function(e) e.Value <> 6) 'Exclude the system note

            ViewBag.noteTypeList = noteTypes

            Return PartialView("Edit", note)
        End Using

    End Function

    ''' <summary>
    ''' Loads an edit Action
    ''' </summary>
    ''' <param name="id">An int? nullable value of the note ID</param>
    ''' <returns></returns>
    'GET: Notes/Edit/id
    Function Edit(ByVal id As Integer?) As ActionResult
        ' A missing id gives 400, and an id with no matching note gives 404.
        If IsNothing(id) Then
            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If

        Using db As New ApplicationDbContext()

            Dim note As Note = db.GetNote(id)
            If IsNothing(note) Then
                Return HttpNotFound()
            End If

            ' Deletion is offered only when no PrescriptionNote references this note; one linked
            ' prescription is enough to hide it.
            If db.PrescriptionNotes.Where(Function(p) p.NoteID = id).Count > 0 Then
                ViewBag.canDelete = False
            Else
                ViewBag.canDelete = True
            End If

            Dim activities As List(Of Activity) = db.Activities.Where(Function(a) a.PrescriptionRelated = True And a.ShowOnErrorRecordings = True).ToList

            'Update any linked activity on the note now that we have one!
            If Not IsNothing(note.ErrorActivityID) Then
                ' The activity is preselected only when the note's ErrorActivity is found in the
                ' filtered list; otherwise the list opens with no selection.
                If activities.Contains(note.ErrorActivity) Then
                    ViewBag.activities = New SelectList(activities, "ActivityID", "Description", note.ErrorActivityID)
                Else
                    ViewBag.activities = New SelectList(activities, "ActivityID", "Description", "")
                End If
            Else
                ViewBag.activities = New SelectList(activities, "ActivityID", "Description", "")
            End If

            Dim noteTypes = EnumHelper.GetSelectList(GetType(Note.NoteTypes)).Where(Function(e) e.Value <> 6) 'Exclude the system note

            ViewBag.noteTypeList = noteTypes

            Return PartialView(note)
        End Using

    End Function

    ''' <summary>
    ''' Saves the changes made to a note
    ''' </summary>
    ''' <param name="note">A note object posted form the client</param>
    ''' <returns></returns>
    <ValidateAntiForgeryToken()> _
    <HttpPost()> _
    <ValidateInput(False)> _
    Function Edit(note As Note) As ActionResult
        ' ValidateInput(False) lets posted fields contain markup without request validation
        ' rejecting them.
        Using db As New ApplicationDbContext
            'Only admin can edit
            If Not (CType(User.Identity, System.Security.Claims.ClaimsIdentity)).Claims _
                .Where(Function(c) c.Type = "NOTES") _
                    .Select(Function(c) c.Value).FirstOrDefault = "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
            ' The type rules run only when binding succeeded, and they can add errors that the
            ' second IsValid check below picks up.
            If ModelState.IsValid Then
                'Make sure we are not blocking anything
                If note.NoteType = Note.NoteTypes.Cancellation Or note.NoteType = Note.NoteTypes.Other Then
                    ' Cancellation and Other notes neither suspend nor record an error, so both
                    ' fields are cleared whatever was posted.
                    note.SuspendDuration = 0
                    note.ErrorActivityID = Nothing
                    note.ErrorActivity = Nothing
                ElseIf note.NoteType = Note.NoteTypes.ErrorOnly Or note.NoteType = Note.NoteTypes.ErrorWithCancellation Then
                    note.SuspendDuration = 0
                    If IsNothing(note.ErrorActivityID) Then
                        ' A missing activity becomes 0 so the check below treats "not chosen" and
                        ' "chosen as 0" the same, and both add an ErrorActivityID error.
                        note.ErrorActivityID = 0
                    End If
                    If note.ErrorActivityID = 0 Then
                        ModelState.AddModelError("ErrorActivityID", My.Resources.DisplayResources.MustChooseErrorActivity)
                    End If
                ElseIf note.NoteType = Note.NoteTypes.ErrorWithSuspension Then
                    ' ErrorWithSuspension requires an activity but leaves SuspendDuration as
                    ' posted, unlike the error-only types, which zero it.
                    If IsNothing(note.ErrorActivityID) Then
                        note.ErrorActivityID = 0
                    End If
                    If note.ErrorActivityID = 0 Then
                        ModelState.AddModelError("ErrorActivityID", My.Resources.DisplayResources.MustChooseErrorActivity)
                    End If
                ElseIf note.NoteType = Note.NoteTypes.Suspension Then
                    note.ErrorActivityID = Nothing
                    note.ErrorActivity = Nothing
                    ' Example: a Suspension note posted with no duration is set to 0, gets a
                    ' SuspendDuration error, and the form is re-rendered instead of saved.
                    If IsNothing(note.SuspendDuration) Then
                        note.SuspendDuration = 0
                    End If
                    If note.SuspendDuration = 0 Then
                        ModelState.AddModelError("SuspendDuration", My.Resources.DisplayResources.MustChooseSuspendDuration)
                    End If
                End If
            End If

            ' On success the action returns JSON, and on failure it returns the partial with
            ' errors, so callers must handle both shapes.
            If ModelState.IsValid Then

                'Mark the role permissions as modified
                If Not IsNothing(note.NoteRolePermissions) Then
                    For Each rp As NoteRolePermission In note.NoteRolePermissions
                        ' The posted note is detached, so each permission is attached as Modified
                        ' and updated in place rather than inserted.
                        db.Entry(rp).State = EntityState.Modified
                    Next
                End If
                db.Entry(note).State = EntityState.Modified

                ' With change detection off, only entries explicitly marked Modified are saved,
                ' which is why each PrescriptionNote below is marked after its icon fields are
                ' set.
                db.Configuration.AutoDetectChangesEnabled = False

                Dim associatedNotes As IQueryable(Of PrescriptionNote) = db.PrescriptionNotes.Where(Function(n) n.NoteID = note.NoteID)
                If Not IsNothing(associatedNotes) Then
                    ' Enumerating the query loads every prescription note using this note, and
                    ' each one gets the note's current icon and colour.
                    For Each n As PrescriptionNote In associatedNotes
                        n.Icon = note.Icon
                        n.IconColour = note.IconColour
                        db.Entry(n).State = EntityState.Modified
                    Next
                End If

                db.SaveChanges()

                Return Json(New With {.success = True}, JsonRequestBehavior.AllowGet)
            End If

            ' The lookups below match those in the Edit GET action, so the re-rendered form has
            ' the same dropdowns and delete state.
            If db.PrescriptionNotes.Where(Function(p) p.NoteID = note.NoteID).Count > 0 Then
                ViewBag.canDelete = False
            Else
                ViewBag.canDelete = True
            End If


            Dim activities As List(Of Activity) = db.Activities.Where(Function(a) a.PrescriptionRelated = True And a.ShowOnErrorRecordings = True).ToList

            'Update any linked activity on the note now that we have one!
            If Not IsNothing(note.ErrorActivityID) Then
                If activities.Contains(note.ErrorActivity) Then
                    ViewBag.activities = New SelectList(activities, "ActivityID", "Description", note.ErrorActivityID)
                Else
                    ViewBag.activities = New SelectList(activities, "ActivityID", "Description", "")
                End If
            Else
                ViewBag.activities = New SelectList(activities, "ActivityID", "Description", "")
            End If

            Dim noteTypes = EnumHelper.GetSelectList(GetType(Note.NoteTypes)).Where(Function(e) e.Value <> 6) 'Exclude the system note

            ViewBag.noteTypeList = noteTypes


            ' The posted permissions are given their JobRole from GetJobRole before the form is
            ' re-rendered.
            For Each rp As NoteRolePermission In note.NoteRolePermissions
                rp.JobRole = db.GetJobRole(rp.JobRoleID, False)
            Next

            Return PartialView(note)
        End Using
    End Function

    ''' <summary>
    ''' Performs the deletion of a note
    ''' </summary>
    ''' <param name="id">id of the note to delete</param>
    ''' <returns></returns>
    <ValidateAntiForgeryToken()> _
    <HttpPost()> _
    <ActionName("Delete")> _
    Function DeleteConfirm(ByVal id As Integer) As ActionResult

        Using db As New ApplicationDbContext

            'Only admin can delete
            If Not (CType(User.Identity, System.Security.Claims.ClaimsIdentity)).Claims _
.Where(Function(c) c.Type = "NOTES") _
    .Select(Function(c) c.Value).FirstOrDefault = "ADMIN" Then
                ' The same NOTES claim check as Create and Edit POST guards deletion.
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            Dim note As Note = db.GetNote(id)

            Try
                'Delete the role permissions
                If Not IsNothing(note.NoteRolePermissions) Then
                    ' Walking backwards keeps the indexes valid if marking an entry Deleted takes
                    ' it out of the collection.
                    For i As Integer = note.NoteRolePermissions.Count - 1 To 0 Step -1
                        Dim notePermission = note.NoteRolePermissions(i)
                        db.Entry(notePermission).State = EntityState.Deleted
                    Next
                End If

                ' Permissions are marked Deleted before the note is removed, so one SaveChanges
                ' deletes both.
                db.Notes.Remove(note)
                db.SaveChanges()

                Dim msg As String = ""
                Return Json(New With {.success = True, .error = msg}, JsonRequestBehavior.AllowGet)
            Catch ex As Exception
                Try
                    ErrorSignal.FromCurrentContext.Raise(ex)
                Catch exx As Exception
                End Try
                ' Failures come back as JSON with success False and the exception message, rather
                ' than as an HTTP error status.
                Return Json(New With {.success = False, .error = ex.Message}, JsonRequestBehavior.AllowGet)
            End Try
        End Using
    End Function
    Public Function NotesSearch(q As String, showSystem As Boolean) As JsonResult
        Using db As New ApplicationDbContext
            ' In VB a Nothing string equals "", so both a missing and an empty query return
            ' Nothing without searching.
            If q <> "" Then
                ' Results are scoped to the signed-in user's id, and showSystem is passed through
                ' unchanged.
                Dim results = db.SearchNotesForUser(User.Identity.GetUserId, q, showSystem)

                Return Json(results, JsonRequestBehavior.AllowGet)
            Else
                Return Nothing
            End If
        End Using
    End Function
    Public Function LoadIconPicker(noteid As Integer) As PartialViewResult

        Using db As New ApplicationDbContext
            ' The note supplies the current icon and colour, which the picker view gets as its
            ' preselected values.
            Dim note As Note = db.GetNote(noteid)

            Dim split As Char() = vbCrLf

            'Set the values for the dropdowns
            ViewBag.IconColour = note.IconColour
            ViewBag.Icon = note.Icon

            Dim txtIcons As String = ""
            ' Both list files are read from disk on every call, and each line is one entry.
            Using iconsReader As System.IO.StreamReader = System.IO.File.OpenText(HostingEnvironment.MapPath("~/Content/Iconlist.txt"))
                txtIcons = iconsReader.ReadToEnd.ToString()
            End Using

            ' Splitting on CRLF and then dropping whitespace-only lines means blank or
            ' space-filled lines never become options.
            Dim iconArray As String() = txtIcons.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)

            Dim icons = iconArray.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).ToArray()


            Dim txtIconColours As String = ""
            Using iconColoursReader As System.IO.StreamReader = System.IO.File.OpenText(HostingEnvironment.MapPath("~/Content/IconColours.txt"))
                txtIconColours = iconColoursReader.ReadToEnd.ToString()
            End Using

            Dim iconColourArray As String() = txtIconColours.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)

            Dim iconColours = iconColourArray.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).ToArray()

            ViewBag.Icons = icons
            ViewBag.IconColours = iconColours

            Return PartialView("~/Views/Shared/EditorTemplates/IconPicker.vbhtml", note)

        End Using
    End Function

    Public Function LoadNoteBuilder(Optional text As String = "") As PartialViewResult

        Using db As New ApplicationDbContext

            ' The optional text is passed as the view model, so calling with no argument opens the
            ' builder with an empty string.
            Return PartialView("~/Views/Shared/EditorTemplates/NoteBuilder.vbhtml", text)

        End Using
    End Function
End Class
End Namespace
