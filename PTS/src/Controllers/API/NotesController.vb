Imports System.Data.Entity
Imports System.Net.Http
Imports System.Web.Http
Imports PTSModels
Imports DisplayResources = PTS.My.Resources.DisplayResources

Namespace Controllers.API
    ''' <summary>
    ''' API to manage Notes
    ''' Notes is used when an activity is recorded against a Prescription and a more detailed response other than scanning another prescription is required.
    ''' </summary>
    Partial Public Class NotesController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Returns a dictionary of any DisplayResources to be used in the UI
        ''' </summary>
        ''' <returns></returns>
        <System.Web.Http.Description.ApiExplorerSettings(IgnoreApi:=True)>
        <HttpGet()>
        Function GetDisplayResources() As System.Web.Mvc.JsonResult
            ' The list covers every public property that GetProperties returns on
            ' DisplayResources. They are read with a Nothing target, which is how Shared
            ' properties are read, and the loop below keeps only the String values.
            Dim properties As System.Reflection.PropertyInfo() = GetType(DisplayResources).GetProperties()

            ' Entries keep whatever order GetProperties returns, and the reflection API does not
            ' promise any particular order.
            Dim results = New List(Of DictionaryEntry)()

            For Each prop In properties
                ' A property whose value is Nothing, or is not a String, fails the TryCast and is
                ' left out of the result.
                Dim v = TryCast(prop.GetValue(Nothing, Nothing), String)
                If v IsNot Nothing Then
                    ' The value is read a second time rather than reusing v. Each entry pairs the
                    ' property name with its text, and the DictionaryEntry is serialised through
                    ' its Key and Value members.
                    results.Add(New DictionaryEntry(prop.Name, prop.GetValue(Nothing, Nothing)))

                End If
            Next
            ' AllowGet lets the JSON be returned to an HTTP GET, which this method is marked for.
            ' The content type and UTF-8 encoding are set explicitly on the result.
            Return New System.Web.Mvc.JsonResult() With {
                .Data = results,
                .JsonRequestBehavior = System.Web.Mvc.JsonRequestBehavior.AllowGet,
                .ContentType = "application/json",
                .ContentEncoding = System.Text.Encoding.UTF8
                }
        End Function

        ''' <summary>
        ''' Returns the details of a given note.
        ''' Not used by Dev team
        ''' </summary>
        ''' <param name="id">
        ''' The NoteId to look up
        ''' </param>
        ''' <returns></returns>
        <HttpGet()>
        Public Function GetNoteDetails(id As Integer) As Note
            ' The note is read inside a short-lived context that is disposed before the return, so
            ' the caller gets only what GetNote loaded.
            Dim n As Note
            Using db As New ApplicationDbContext
                n = db.GetNote(id)
            End Using
            Return n
        End Function

        ''' <summary>
        ''' Post a Note to create a Prescription Note
        ''' </summary>
        ''' <param name="recordedNote">
        ''' An recordedNote object:
        ''' <ul>
        ''' <li>recordedNote.userBarcode is the Local ID of the user in use</li>
        ''' <li>recordedNote.noteDate is the datetime the note was recorded.  If Nothing or omitted the datetime at the server is used</li>
        ''' <li>recordedNote.targetId is the PrescriptionID the note relates to</li>
        ''' <li>recordedNote.targetType is 1 (PrescriptionID) is the only allowed value</li>
        ''' <li>recordedNote.noteFreeText contains any comments from the user</li>
        ''' <li>recordedNote.DrugDispensedId contains any drug dispensed by the user, if required</li>
        ''' <li>recordedNote.DrugRequestedId contains any drug requested by the user, if required</li>
        ''' <li>recordedNote.signatureText contains the signature, if required. This is typed by the user</li>
        ''' </ul>
        ''' </param>
        ''' <returns></returns>
        <HttpPost()>
        Public Function PostNote(ByVal recordedNote As PTSAPINote) As PTSAPIResponse
            ' Passing Nothing as the prescription makes ProcessNote look the prescription up from
            ' targetId and treat the note as one that may change its status. updateUserViews keeps
            ' its default of True, so a successful note is broadcast to the homepage.
            Return NoteWithPrescription(recordedNote, Nothing)
        End Function
        ''' <summary>
        ''' Not used by Dev Team
        ''' Post Multiple Notes to Create Multiple Prescription Notes
        ''' </summary>
        ''' <param name="RecordedNotes">
        ''' A List of PTSAPINote object.  Each object within the list should comply with the same rules as the Note individual Note POST
        ''' </param>
        ''' <returns></returns>
        <System.Web.Http.Description.ApiExplorerSettings(IgnoreApi:=True)>
        <HttpPost()>
        Public Function PostMultipleNotes(ByVal RecordedNotes As List(Of PTSAPINote)) As List(Of PTSAPIResponse)
            ' Responses are collected in the same order as the posted notes. A refused note adds
            ' its error response and does not stop the batch, because NoteWithPrescription returns
            ' most failures instead of throwing.
            Dim responses As New List(Of PTSAPIResponse)
            Try
                ' If any call throws, or RecordedNotes is Nothing, the empty Catch below ends the
                ' loop. The responses gathered so far are returned, and later notes are not
                ' attempted.
                For Each recordedNote In RecordedNotes
                    responses.Add(NoteWithPrescription(recordedNote, Nothing))

                Next
            Catch ex As Exception
            End Try

            ' An empty input list gives an empty response list.
            Return responses
        End Function

        ''' <summary>
        ''' Not used by Dev Team
        ''' Post Multiple Notes to Create Multiple Prescription Notes
        ''' </summary>
        ''' <param name="RecordedNotes">
        ''' A List of PTSAPINote object.  Each object within the list should comply with the same rules as the individual Note POST
        ''' </param>
        ''' <returns>Returns a List of Object containing:
        ''' <ul>
        ''' <li>(0) Boolean value indicating if the posting of the note was successful(true) or failed (false)</li>
        ''' <li>(1) The prescriptionId of the Prescription the Note was posted against</li>
        ''' <li>(2) The noteId of the note posted</li>
        ''' </ul>
        ''' </returns>
        <System.Web.Http.Description.ApiExplorerSettings(IgnoreApi:=True)>
        <HttpPost()>
        Public Function PostMultipleNotesReturnNoteID(ByVal RecordedNotes As List(Of PTSAPINote)) As List(Of Object)
            ' Unlike PostMultipleNotes, this method adds only successful notes, so a refused note
            ' leaves no entry in the result.
            Dim response As New List(Of Object)
            Try
                For Each recordedNote In RecordedNotes
                    Dim res As New PTSAPIResponse
                    res = NoteWithPrescription(recordedNote, Nothing)
                    ' NoteID carries the posted NoteId of the note definition, not the
                    ' PrescriptionNoteID of the saved row. PrescriptionID is 0 when the response
                    ' has no prescription, which is what a bag target returns.
                    Dim obj = New With {.WasError = res.WasError, .PrescriptionID = If(res.Prescription Is Nothing, 0, res.Prescription.PrescriptionId), .NoteID = recordedNote.NoteId}
                    If res.WasError = False Then
                        response.Add(obj)
                    End If
                Next
            Catch ex As Exception
            End Try
            ' When nothing succeeded, including an empty list or a batch that threw on its first
            ' note, a single entry with WasError False and both ids 0 is returned. The list is
            ' therefore never empty.
            If response.Count = 0 Then
                Dim obj = New With {.WasError = False, .PrescriptionID = 0, .NoteID = 0}
                response.Add(obj)
            End If
            Return response
        End Function

        ''' <summary>
        ''' Post a Note to create a Prescription Note
        ''' </summary>
        ''' <param name="recordedNote">
        ''' An PTSAPIEvent object as [FromBody].  The following properties are allowed and/or required in the object:
        ''' <ul>
        ''' <li>recordedNote.userBarcode is the Local ID of a user</li>
        ''' <li>recordedNote.noteDate is the datetime the note was recorded.  If Nothing or omitted the datetime at the server is used</li>
        ''' <li>recordedNote.targetId is the PrescriptionID</li>
        ''' <li>recordedNote.targetType the (eventual) group type for ANV... targets can only ever be 1 (Prescription ID)</li>
        ''' <li>recordedNote.noteFreeText olds any comments from the user</li>
        ''' <li>recordedNote.DrugDispensedId contains any drug dispensed by the user, if required</li>
        ''' <li>recordedNote.DrugRequestedId contains any drug requested by the user, if required</li>
        ''' <li>recordedNote.signatureText contains the signature, if required</li>
        ''' </ul>
        ''' </param>
        ''' <param name="prescription">
        ''' Not used by Dev team.  This is used to allow non API callers to pass a prescription rather than retireve it from the database
        ''' </param>
        ''' <returns>A race object containing whether the Note posting was successful (or not) and a SimplePrescriptionAPI object relating to the prescription Note was posted against, a brief responseText and brief responseScannerText
        ''' </returns>
        ''' <param name="updateUserViews">Indicates if User Views should be updated on completion</param>
        <System.Web.Http.Description.ApiExplorerSettings(IgnoreApi:=True)>
        <HttpPut()>
        Public Function NoteWithPrescription(<FromBody()> ByVal recordedNote As PTSAPINote, ByVal prescription As Prescription, Optional updateUserViews As Boolean = True) As PTSAPIResponse
            'task list:
            'validate note
            'check user is allowed to record this note
            'if required record note against target

            If recordedNote.targetType <> TargetTypes.Prescription And recordedNote.targetType <> TargetTypes.Bag And recordedNote.targetType <> TargetTypes.None Then
                ' TargetTypes.None passes this first check and the user checks below, and is then
                ' turned away by Case Else with this same response.
                Return New PTSAPIResponse With {
                    .Prescription = Nothing,
                    .ResponseScannerText = DisplayResources.InvalidTargetTypeScanner,
                    .ResponseText = DisplayResources.InvalidTargetType,
                    .WasError = True
                }
            End If

            ' The default is written back into the caller's object. For a bag, every
            ' prescription's note therefore shares this one server time, and ProcessNote's own
            ' fallback to Date.Now is never reached from here.
            If IsNothing(recordedNote.dateRecorded) Then
                recordedNote.dateRecorded = Date.Now
            End If

            Using db As New ApplicationDbContext
                ' A barcode that matches no user gives Nothing, which CanUserRecordNote reports as
                ' an unknown user before it reads any claim.
                Dim usr As PTSUser = db.GetUserDetailsFromBarcode(recordedNote.userBarcode, False)
                Dim nt As Note = db.GetNote(recordedNote.NoteId)

                ' The permission check runs before anything is written. For a bag target it checks
                ' every prescription in the bag, so a single ward the user is not allocated to
                ' rejects the whole bag.
                Dim checkDelete As PTSAPIResponse = CanUserRecordNote(usr, nt, recordedNote.targetId, recordedNote.targetType)
                If checkDelete.WasError = True Then
                    'See if the error message relates to the user not being allocated to the ward and the note relates to Collection or Delivery, in which case the events API will have created the note so
                    ' just send the prescription details back to the mobile device
                    If nt.NoteType = Note.NoteTypes.Collection Or nt.NoteType = Note.NoteTypes.Delivery Then
                        ' The refusal reason is recognised by comparing ResponseText with the
                        ' UserNotAllocatedToWard text that CanUserRecordNote sets. Both places
                        ' depend on that exact resource string, so changing the message in one
                        ' breaks this match.
                        If checkDelete.ResponseText = DisplayResources.UserNotAllocatedToWard Then
                            Dim el As New EventsController
                            If recordedNote.targetType = TargetTypes.Prescription Then
                                ' For a single prescription, the message is recorded only when the
                                ' caller passed no prescription. The status given is Collected for
                                ' a Collection note and Delivered otherwise.
                                If IsNothing(prescription) Then
                                    prescription = db.GetPrescriptionDetails(recordedNote.targetId, "", False)
                                    el.RecordUserNotAllocatedToWardMessage(prescription, usr, IIf(nt.NoteType = Note.NoteTypes.Collection, Prescription.PrescriptionStatus.Collected, Prescription.PrescriptionStatus.Delivered))
                                End If
                            Else
                                ' For a bag, each prescription in it gets its own not-allocated
                                ' message. A bag lookup that returns Nothing records no message.
                                Dim prescriptions As List(Of Prescription) = db.GetPrescriptionsInBag(recordedNote.targetId, False)
                                If Not IsNothing(prescriptions) Then
                                    For Each prn In prescriptions
                                        el.RecordUserNotAllocatedToWardMessage(prn, usr, IIf(nt.NoteType = Note.NoteTypes.Collection, Prescription.PrescriptionStatus.Collected, Prescription.PrescriptionStatus.Delivered))
                                    Next
                                End If

                            End If
                        End If
                    End If
                    ' The refusal is returned whether or not a message was recorded above, so the
                    ' caller still sees the error.
                    Return checkDelete
                End If


                Select Case recordedNote.targetType
                    Case TargetTypes.Prescription
                        Try
                            ' ProcessNote validates, saves the note and runs its tasks. The user's
                            ' database Id, not the barcode, is stored as the author and later used
                            ' by CanUserDeleteNote for the own-notes rule.
                            Dim out As PTSAPIResponse = ProcessNote(usr.Id, recordedNote, prescription)
                            If out.WasError = False Then
                                ' Only successful notes are broadcast, and only when
                                ' updateUserViews is True. The bag branch reaches here through
                                ' PostNote, where it is always True.
                                If updateUserViews Then
                                    HomepageHub.EventRecorded(out)
                                End If
                            End If
                            Return out
                        Catch ex As Exception

                            ' Any exception from ProcessNote is logged to Elmah and turned into an
                            ' InvalidActivity response instead of propagating. ProcessNote commits
                            ' the note before its later steps, so the note may already be saved
                            ' when this response is returned.
                            Try
                                Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                            Catch exx As Exception
                                'Don't want an error logging the error to throw an error!
                            End Try

                            Return New PTSAPIResponse With {
                                .Prescription = Nothing,
                                .ResponseScannerText = DisplayResources.InvalidActivityScanner,
                                .ResponseText = DisplayResources.InvalidActivity,
                                .WasError = True
                            }
                        End Try
                    Case TargetTypes.Bag
                        ' The bag's prescriptions are fetched once. Each then gets its own note
                        ' through PostNote, which repeats the target type, user, permission and
                        ' data checks for that single prescription.
                        Dim pList As List(Of Prescription) = db.GetPrescriptionsInBag(recordedNote.targetId, True)
                        Try
                            For Each p In pList
                                Dim outResponses As PTSAPIResponse
                                ' The caller's recordedNote is rewritten in place. After the loop
                                ' its targetId is the last prescription handled and its targetType
                                ' is Prescription.
                                recordedNote.targetId = p.PrescriptionID
                                recordedNote.targetType = TargetTypes.Prescription

                                ' Each PostNote commits on its own. When one fails and its error
                                ' is returned, the notes already saved for earlier prescriptions
                                ' in the bag stay saved.
                                outResponses = PostNote(recordedNote)
                                If outResponses.WasError = True Then
                                    Return outResponses
                                End If
                            Next

                            ' An empty bag reaches this success response without recording any
                            ' note. The response carries no prescription, so bag callers get only
                            ' the text.
                            Return New PTSAPIResponse With {
                                .Prescription = Nothing,
                                .WasError = False,
                                .ResponseScannerText = String.Concat(DisplayResources.Add, " ", DisplayResources.Note, " ", DisplayResources.OK),
                                .ResponseText = String.Concat(DisplayResources.Add, " ", DisplayResources.Note, " ", DisplayResources.OK)
                            }

                        Catch ex As Exception
                            ' A bag lookup returning Nothing makes the For Each throw, and that
                            ' exception lands here as an invalid target type response.
                            Return New PTSAPIResponse With {
                                .Prescription = Nothing,
                                .ResponseScannerText = DisplayResources.InvalidTargetTypeScanner,
                                .ResponseText = DisplayResources.InvalidTargetType,
                                .WasError = True
                            }
                        End Try
                    Case Else
                        ' TargetTypes.None and any value the first check let through end here,
                        ' after the user and permission checks have already run.
                        Return New PTSAPIResponse With {
                            .Prescription = Nothing,
                            .ResponseScannerText = DisplayResources.InvalidTargetTypeScanner,
                            .ResponseText = DisplayResources.InvalidTargetType,
                            .WasError = True
                        }
                End Select

            End Using

        End Function

        ''' <summary>
        ''' Deletes an active (not deleted) Note that has been posted to a Prescription
        ''' </summary>
        ''' <param name="recordedEvent">
        ''' An PTSAPIEvent object.  The following properties are allowed:
        ''' <ul>
        ''' <li>recordedEvent.userBarcode is the Local ID of a user</li>
        ''' <li>recordedEvent.targetId is the PrescriptionID</li>
        ''' <li>recordedEvent.targetType should always be 1 (Prescription)</li>
        ''' <li>recordedEvent.activityId is the PrescriptionNoteID of the Note to be deleted, the PrescriptionNoteID of an active note can be obtained from the prescription details API</li>
        ''' <li>recordedEvent.noteDate is ignored</li>
        ''' <li>recordedEvent.quantity is ignored</li>
        ''' <li>recordedEvent.noteId is ignored</li>
        ''' </ul>
        ''' </param>
        ''' <returns>
        ''' Returns an PTSAPIResponse object containing
        ''' <ul>
        ''' <li>wasError : a Boolean value indicating if this request was successfully completed (false) or failed(true)</li>
        ''' <li>prescription : A SimplePrescriptionAPI object with the updated details of the Prescription the event was removed from</li>
        ''' <li>responseScannerBackColour: A three digit Hex colour code indicating the background colour (red especially) that can be used in any scanner display the App has</li>
        ''' <li>responseScannerText: A brief text response that can be used in any scanner display the App has</li>
        ''' <li>responseText: A more detailed text response that can be displayed to the user</li>
        ''' <li>responseBackColour: a three digit hex colour code indicating the background colour that can be used to indicate a good or bad response</li>
        ''' </ul>
        ''' </returns>
        <System.Web.Http.Description.ApiExplorerSettings(IgnoreApi:=True)>
        Public Function DeleteNote(ByVal recordedEvent As PTSAPIEvent) As PTSAPIResponse

            ' A single context serves the lookup, the delete, the status rebuild and the response,
            ' so the prescription re-read below comes from the same context that saved the delete.
            Using db As New ApplicationDbContext

                ' Only prescription targets are handled. Even when the request is refused, the
                ' response includes the prescription looked up by targetId.
                If recordedEvent.targetType <> TargetTypes.Prescription Then
                    Return New PTSAPIResponse With {
                            .Prescription = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(recordedEvent.targetId, "", False), "", True, "", False, False),
                            .ResponseScannerText = DisplayResources.InvalidTargetTypeScanner,
                            .ResponseText = DisplayResources.InvalidTargetType,
                            .WasError = True
                        }
                End If

                ' The note to delete is found among this prescription's notes by
                ' PrescriptionNoteID, taken from activityId. A missing prescription, or an id not
                ' on that prescription, falls through to the InvalidNote response at the end.
                Dim p As Prescription = db.GetPrescriptionDetails(recordedEvent.targetId, "", False)

                If Not IsNothing(p) Then
                    Dim prNote As PrescriptionNote = p.PrescriptionNotes.Where(Function(n) n.PrescriptionNoteID = recordedEvent.activityId).FirstOrDefault()
                    If Not IsNothing(prNote) Then
                        ' The user comes from the barcode. CanUserDeleteNote applies the
                        ' DELETENOTE claim and refuses notes whose patient messages are pending or
                        ' already sent.
                        Dim checkDelete As PTSAPIResponse = CanUserDeleteNote(usr:=db.GetUserDetailsFromBarcode(recordedEvent.userBarcode, False), note:=prNote)
                        If checkDelete.WasError = True Then
                            Return checkDelete
                        Else
                            Try
                                ' The type and suspend duration are read before the delete is
                                ' saved. They choose which status rebuild runs below and how far
                                ' the target completion time moves.
                                Dim nt As Note.NoteTypes = prNote.Note.NoteType
                                Dim sd As Integer = prNote.Note.SuspendDuration
                                ' The delete is committed at once, before the status rebuild,
                                ' which is saved by the second SaveChanges. An exception in
                                ' between leaves the note deleted and returns the system error
                                ' response.
                                db.Entry(prNote).State = EntityState.Deleted
                                db.SaveChanges()
                                'Check Prescription is in correct state and correct status
                                Select Case nt
                                    ' Deleting a cancellation clears Cancelled and CancelledBy,
                                    ' then rebuilds Status from what the prescription had reached
                                    ' before the cancellation.
                                    Case Note.NoteTypes.Cancellation,
                                        Note.NoteTypes.ErrorWithCancellation

                                        'Can assume when checking to cancel a drug that had been cancelled or completed prior to this note that all events have
                                        ' been lodged prior to this note, otherwise the cancel would not have been possible.
                                        Dim dRecorded As Date = prNote.DateRecorded

                                        ' The prescription is read again after the delete, so its
                                        ' remaining notes and events drive the rebuild.
                                        p = db.GetPrescriptionDetails(recordedEvent.targetId, "", False)
                                        p.Cancelled = Nothing
                                        p.CancelledBy = Nothing
                                        ' A Completed time equal to the cancellation's own time is
                                        ' treated as set by that cancellation and is cleared with
                                        ' it. When Completed is Nothing, neither this comparison
                                        ' nor the ElseIf below is true, so Status keeps its
                                        ' current value.
                                        If p.Completed = dRecorded Then
                                            p.Completed = Nothing
                                            Dim punch As PrescriptionNote
                                            p.CompletedBy = Nothing
                                            ' A prescription that was never started goes back to
                                            ' Pending. One already started takes its status from
                                            ' the newest note it still carries.
                                            If IsNothing(p.Started) Then
                                                p.Status = Prescription.PrescriptionStatus.Pending
                                            Else
                                                If Not IsNothing(p.PrescriptionNotes) Then
                                                    ' This picks the newest note by DateRecorded among
                                                    ' those the reloaded prescription carries. When the
                                                    ' notes collection is Nothing, Status is not set in
                                                    ' this branch.
                                                    punch = p.PrescriptionNotes.Select(Function(n) n).OrderByDescending(Function(a) a.DateRecorded).Take(1).FirstOrDefault()

                                                    If Not IsNothing(punch) Then
                                                        ' After a newest suspension, any event started later
                                                        ' means work resumed, giving Incomplete. No later
                                                        ' event means the prescription is still Suspended,
                                                        ' and a missing Events collection gives Pending.
                                                        If punch.Note.NoteType = Note.NoteTypes.ErrorWithSuspension Or punch.Note.NoteType = Note.NoteTypes.Suspension Then
                                                            If Not IsNothing(p.Events) Then
                                                                If Not IsNothing(p.Events.Where(Function(e) e.Started > punch.DateRecorded).FirstOrDefault()) Then
                                                                    p.Status = Prescription.PrescriptionStatus.Incomplete
                                                                Else
                                                                    p.Status = Prescription.PrescriptionStatus.Suspended
                                                                End If
                                                            Else
                                                                p.Status = Prescription.PrescriptionStatus.Pending
                                                            End If
                                                        Else
                                                            ' A newest note of any type other than a suspension
                                                            ' leaves a started prescription Incomplete.
                                                            p.Status = Prescription.PrescriptionStatus.Incomplete
                                                        End If
                                                    Else
                                                        ' An empty notes collection also leaves a started
                                                        ' prescription Incomplete.
                                                        p.Status = Prescription.PrescriptionStatus.Incomplete
                                                    End If
                                                End If
                                            End If

                                        ElseIf dRecorded > p.Completed Then
                                            ' When the cancellation came after completion, Status
                                            ' is restored from the furthest stage reached. Each
                                            ' later check overwrites the earlier one, so Delivered
                                            ' beats Collected, which beats Complete. For example,
                                            ' with Completed and Collected set but Delivered
                                            ' empty, the result is Collected.
                                            If Not IsNothing(p.Completed) Then
                                                p.Status = Prescription.PrescriptionStatus.Complete
                                            End If
                                            If Not IsNothing(p.Collected) Then
                                                p.Status = Prescription.PrescriptionStatus.Collected
                                            End If
                                            If Not IsNothing(p.Delivered) Then
                                                p.Status = Prescription.PrescriptionStatus.Delivered
                                            End If
                                        End If
                                        ' This marks the re-read prescription as modified so that
                                        ' the SaveChanges after the Select writes these fields.
                                        db.Entry(p).State = EntityState.Modified

                                    ' Deleting a suspension may pull the target completion time
                                    ' back, then rebuilds Status from the newest remaining note.
                                    Case Note.NoteTypes.Suspension,
                                        Note.NoteTypes.ErrorWithSuspension
                                        Dim d As Date = prNote.DateRecorded

                                        ' The prescription is read again so that later events and
                                        ' notes can be compared with the deleted suspension's time
                                        ' d.
                                        p = db.GetPrescriptionDetails(recordedEvent.targetId, "", False)

                                        ' The completion time is moved only when the deleted note
                                        ' carried a positive duration and the prescription's
                                        ' completion time is not fixed. A fixed time, or a
                                        ' duration of 0, leaves TargetCompletionTime unchanged.
                                        If sd > 0 And Not p.FixedCompletionTime Then
                                            ' evTime is the first event that started after the
                                            ' deleted suspension, and pnTime is the first later
                                            ' suspension note. Each is the first match in
                                            ' collection order, not necessarily the earliest by
                                            ' time.
                                            Dim evTime As [Event] = If(Not IsNothing(p.Events), p.Events.Where(Function(ev) ev.Started > d).FirstOrDefault, Nothing)
                                            Dim pnTime As PrescriptionNote = If(Not IsNothing(p.PrescriptionNotes), p.PrescriptionNotes.Where(Function(pn) pn.DateRecorded > d And (pn.Note.NoteType = Note.NoteTypes.ErrorWithSuspension Or pn.Note.NoteType = Note.NoteTypes.Suspension)).FirstOrDefault, Nothing)
                                            ' This decides how many minutes to take back. If there
                                            ' is no later item, or only a later event, the full
                                            ' duration is kept. If there is only a later
                                            ' suspension, sd is the minutes up to it. If there are
                                            ' both, sd is the minutes up to whichever came first.
                                            ' For example, a duration of 60 with an event 20
                                            ' minutes after and a suspension 45 minutes after
                                            ' gives 20.
                                            If IsNothing(evTime) And IsNothing(pnTime) Then
                                                'Do Nothing as the suspensions that need to be reversed have already completed
                                                sd = sd
                                            ElseIf IsNothing(evTime) And Not IsNothing(pnTime) Then
                                                sd = DateDiff(DateInterval.Minute, d, pnTime.DateRecorded)
                                            ElseIf Not IsNothing(evTime) And Not IsNothing(pnTime) Then
                                                'First check that the next event is actually past thethe next punchcard and 
                                                If evTime.Started < pnTime.DateRecorded Then
                                                    'Next event is before next punchcard
                                                    sd = DateDiff(DateInterval.Minute, d, evTime.Started)
                                                Else
                                                    sd = DateDiff(DateInterval.Minute, d, pnTime.DateRecorded)
                                                End If
                                            End If
                                            ' Adding 0 - sd subtracts sd minutes. With the example
                                            ' above, the target completion time moves 20 minutes
                                            ' earlier.
                                            p.TargetCompletionTime = DateAdd(DateInterval.Minute, 0 - sd, p.TargetCompletionTime)
                                        End If

                                        Dim punch As PrescriptionNote
                                        'and new status is result of last punchcard apart from the one deleted
                                        If Not IsNothing(p.PrescriptionNotes) Then
                                            ' This uses the same newest-note rule as the
                                            ' cancellation branch, but here a newest cancellation
                                            ' or cancellation-with-error note gives Cancelled.
                                            punch = p.PrescriptionNotes.Select(Function(n) n).OrderByDescending(Function(a) a.DateRecorded).Take(1).FirstOrDefault()


                                            If Not IsNothing(punch) Then
                                                If punch.Note.NoteType = Note.NoteTypes.Cancellation Or punch.Note.NoteType = Note.NoteTypes.ErrorWithCancellation Then
                                                    p.Status = Prescription.PrescriptionStatus.Cancelled
                                                ElseIf punch.Note.NoteType = Note.NoteTypes.ErrorWithSuspension Or punch.Note.NoteType = Note.NoteTypes.Suspension Then
                                                    ' For a newest suspension, an event started after it
                                                    ' gives Incomplete, no such event gives Suspended,
                                                    ' and a missing Events collection gives Pending.
                                                    If Not IsNothing(p.Events) Then
                                                        If Not IsNothing(p.Events.Where(Function(e) e.Started > punch.DateRecorded).FirstOrDefault()) Then
                                                            p.Status = Prescription.PrescriptionStatus.Incomplete
                                                        Else
                                                            p.Status = Prescription.PrescriptionStatus.Suspended
                                                        End If
                                                    Else
                                                        p.Status = Prescription.PrescriptionStatus.Pending
                                                    End If
                                                Else
                                                    ' For any other newest note, Status comes from the
                                                    ' timestamps. It starts at Incomplete or Pending
                                                    ' depending on Started, then is raised in turn by
                                                    ' Completed, Collected and Delivered, with the last
                                                    ' one set winning. For example, Started and
                                                    ' Completed set with Collected empty gives Complete.
                                                    If Not IsNothing(p.Started) Then
                                                        p.Status = Prescription.PrescriptionStatus.Incomplete
                                                    Else
                                                        p.Status = Prescription.PrescriptionStatus.Pending
                                                    End If
                                                    If Not IsNothing(p.Completed) Then
                                                        p.Status = Prescription.PrescriptionStatus.Complete
                                                    End If
                                                    If Not IsNothing(p.Collected) Then
                                                        p.Status = Prescription.PrescriptionStatus.Collected
                                                    End If
                                                    If Not IsNothing(p.Delivered) Then
                                                        p.Status = Prescription.PrescriptionStatus.Delivered
                                                    End If
                                                End If
                                            Else
                                                ' When no newest note is found, the same
                                                ' timestamp-derived status is used.
                                                If Not IsNothing(p.Started) Then
                                                    p.Status = Prescription.PrescriptionStatus.Incomplete
                                                Else
                                                    p.Status = Prescription.PrescriptionStatus.Pending
                                                End If
                                                If Not IsNothing(p.Completed) Then
                                                    p.Status = Prescription.PrescriptionStatus.Complete
                                                End If
                                                If Not IsNothing(p.Collected) Then
                                                    p.Status = Prescription.PrescriptionStatus.Collected
                                                End If
                                                If Not IsNothing(p.Delivered) Then
                                                    p.Status = Prescription.PrescriptionStatus.Delivered
                                                End If
                                            End If
                                        Else
                                            ' When there is no notes collection at all, the
                                            ' timestamp-derived status is used again.
                                            If Not IsNothing(p.Started) Then
                                                p.Status = Prescription.PrescriptionStatus.Incomplete
                                            Else
                                                p.Status = Prescription.PrescriptionStatus.Pending
                                            End If
                                            If Not IsNothing(p.Completed) Then
                                                p.Status = Prescription.PrescriptionStatus.Complete
                                            End If
                                            If Not IsNothing(p.Collected) Then
                                                p.Status = Prescription.PrescriptionStatus.Collected
                                            End If
                                            If Not IsNothing(p.Delivered) Then
                                                p.Status = Prescription.PrescriptionStatus.Delivered
                                            End If
                                        End If

                                End Select


                                ' This writes the rebuilt status and target time. Note types other
                                ' than cancellation and suspension skip the Select, so nothing
                                ' changes here for them.
                                db.SaveChanges()
                                ' The response re-reads the prescription so it shows the state
                                ' after the delete and rebuild. It is then broadcast through
                                ' HomepageHub like a recorded event.
                                Dim out As New PTSAPIResponse With {
                                    .Prescription = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(recordedEvent.targetId, "", False), "", True, "", False, False),
                                    .ResponseScannerText = DisplayResources.SuccessfullDeletionScanner,
                                    .ResponseText = DisplayResources.SuccessfullDeletion,
                                    .WasError = False
                                }

                                HomepageHub.EventRecorded(out)


                                Return out
                            Catch ex As Exception
                                Try
                                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                                Catch exx As Exception
                                    'Don't want an error logging the error to throw an error!
                                End Try
                                ' The exception's message is appended to the response text, and
                                ' the prescription is read again for the reply.
                                Return New PTSAPIResponse With {
                                    .Prescription = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(recordedEvent.targetId, "", False), "", True, "", False, False),
                                    .ResponseScannerText = DisplayResources.SystemErrorScanner,
                                    .ResponseText = String.Concat(DisplayResources.SystemError, ": ", ex.Message),
                                    .WasError = True
                                }

                            End Try
                        End If

                    End If
                End If

                ' This is reached only when the prescription, or the note on it, was not found.
                ' Every other path has already returned.
                Return New PTSAPIResponse With {
                    .Prescription = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(recordedEvent.targetId, "", False), "", True, "", False, False),
                    .ResponseScannerText = DisplayResources.InvalidNoteScanner,
                    .ResponseText = DisplayResources.InvalidNote,
                    .WasError = True
                }

            End Using
        End Function
        ''' <summary>
        ''' Not used by Dev Team
        ''' Returns a list of Notes which should be included in a status change notification indicating a prescription type has changed status.
        ''' It requires a prescriptyiontypeid and the status change that is expected from a Prescription.PrescriptionStatus enumeration
        ''' </summary>
        ''' <param name="prescriptiontypeid"></param>
        ''' <param name="status"></param>
        ''' <returns></returns>
        <HttpGet()>
        Public Function GetPrescriptionStatusChangeNotes(ByVal prescriptiontypeid As Integer, ByVal status As PrescriptionTypeNote.SendTriggers) As List(Of Note)
            Dim lst As List(Of Note) = Nothing

            Using db As New ApplicationDbContext
                ' The list is read and returned as the database call gives it, after the context
                ' is disposed.
                lst = db.getNotesForPrescriptionTypeSendTrigger(prescriptiontypeid, status)
            End Using
            Return lst
        End Function

        ''' <summary>
        ''' Not used by Dev team
        ''' </summary>
        ''' <param name="id"></param>
        ''' <param name="targetType"></param>
        ''' <param name="status"></param>
        ''' <returns></returns>
        <System.Web.Http.Description.ApiExplorerSettings(IgnoreApi:=True)>
        Public Function GetStatusChangeNotesForWardOrWardGroup(ByVal id As Integer, ByVal targetType As TargetTypes, ByVal status As PrescriptionTypeNote.SendTriggers, Optional ByVal userId As String = "") As List(Of Note)

#Disable Warning BC42376 ' Enumerator can be used in a 'For Each' statement only or moved into variable using 'For Each'.
            Using db As New ApplicationDbContext
                Dim lst As New List(Of Note)
                Dim prescriptions As IEnumerable(Of SimplePrescriptionAPI)
                ' A Collection trigger lists prescriptions waiting for collection on the ward or
                ' ward group, with no user filter. Any other trigger lists those waiting for
                ' delivery for one user.
                If status = PrescriptionTypeNote.SendTriggers.Collection Then
                    prescriptions = db.GetPrescriptionsOfStatusForWardOrWardGroup(id, targetType, Prescription.PrescriptionStatus.WaitingForCollection, "")
                Else
                    ' userId may hold either a barcode or a user Id. The barcode lookup is tried
                    ' first, and the Id lookup runs only when it finds nobody.
                    Dim u As PTSUser = db.GetUserDetailsFromBarcode(userId, False)
                    If IsNothing(u) Then
                        u = db.GetUserDetails(userId, False)
                    End If
                    ' An unknown user leaves prescriptions as Nothing, so the method returns an
                    ' empty list.
                    If IsNothing(u) Then
                        prescriptions = Nothing
                    Else
                        ' Delivery prescriptions are narrowed to the resolved user's Id.
                        prescriptions = db.GetPrescriptionsOfStatusForWardOrWardGroup(id, targetType, Prescription.PrescriptionStatus.WaitingForDelivery, u.Id)

                    End If
                End If
                If Not IsNothing(prescriptions) Then
                    For Each prN In prescriptions
                        ' Notes for each prescription's type and this trigger are merged, keeping
                        ' the first note seen per NoteID. For example, two prescriptions of the
                        ' same type yield their shared notes once, in first-seen order.
                        Dim N As List(Of Note) = db.getNotesForPrescriptionTypeSendTrigger(prN.TypeId, status)
                        If Not IsNothing(N) Then
                            For Each nItem In N
                                If IsNothing(lst.Find(Function(a) a.NoteID = nItem.NoteID)) Then
                                    lst.Add(nItem)
                                End If
                            Next
                        End If
                    Next
                End If

                Return lst
            End Using
#Enable Warning BC42376 ' Enumerator can be used in a 'For Each' statement only or moved into variable using 'For Each'.
        End Function


        ''' <summary>
        ''' Returns a brief message indicating if the User can delete the specified note from the specified Prescription
        ''' </summary>
        ''' <param name="usr">
        ''' A PTSUser object
        ''' </param>
        ''' <param name="note">
        ''' A Prescription_Note object containing the note that is trying to be deleted
        ''' </param>
        ''' <returns></returns>
        Private Function CanUserDeleteNote(ByVal usr As PTSUser, ByVal note As PrescriptionNote) As PTSAPIResponse
            CanUserDeleteNote = Nothing

            ' A barcode with no matching user is refused before any claim is read.
            If IsNothing(usr) Then
                Return New PTSAPIResponse With {
                    .Prescription = Nothing,
                    .ResponseScannerText = DisplayResources.UnknownUserScanner,
                    .ResponseText = DisplayResources.UnknownUser,
                    .WasError = True
                }
            End If

            'Users can ONLY delete notes they themselves recorded.
            'Given the volatility of the web service, the user running delete must be the same as the user running the note.
            'While some may argue that deleting Collection/Deliver/Deliver successful is wrong, these would only be inactivated if a user was ACTUALLY scanning the successful notes for delivery, the administrator can correctly the note if required.
            '2 check needed: does the user have permission to delete the note and if so was the note recorded by the same user
            Dim dbc = usr.Claims
            ' The first value of the DELETENOTE claim decides: "0" refuses, "1" allows only notes
            ' this user recorded, and "2" allows any note. A missing claim, or any other value,
            ' matches no Case and goes straight on to the message check.
            Select Case dbc.Where(Function(c) c.ClaimType = "DELETENOTE").Select(Function(c) c.ClaimValue).FirstOrDefault()
                Case "0"
                    Return New PTSAPIResponse With {
                        .Prescription = Nothing,
                        .ResponseScannerText = DisplayResources.InvalidUserScanner,
                        .ResponseText = DisplayResources.InvalidUser,
                        .WasError = True
                    }

                Case "1"
                    ' The user's Id is compared with the note's RecordedByID, the author that
                    ' ProcessNote saved.
                    If usr.Id <> note.RecordedByID Then
                        Return New PTSAPIResponse With {
                            .Prescription = Nothing,
                            .ResponseScannerText = DisplayResources.InvalidUserScanner,
                            .ResponseText = DisplayResources.InvalidUser,
                            .WasError = True
                        }
                    End If

                ' "2" places no author restriction, but the message check below still applies.
                Case "2"

            End Select


            ' A note whose patient e-mail or text is Pending or Sent cannot be deleted.
            ' NotApplicable, or any failure status on those two channels, allows the delete. Ward
            ' and dispensary statuses are not checked.
            If note.PatientEMailMessageStatus = PrescriptionNote.NoteMessageStatus.Pending Or note.PatientEMailMessageStatus = PrescriptionNote.NoteMessageStatus.Sent Or
                note.PatientTextMessageStatus = PrescriptionNote.NoteMessageStatus.Pending Or note.PatientTextMessageStatus = PrescriptionNote.NoteMessageStatus.Sent Then
                Return New PTSAPIResponse With {
                    .Prescription = Nothing,
                    .ResponseScannerText = DisplayResources.InvalidNoteScanner,
                    .ResponseText = DisplayResources.InvalidNote,
                    .WasError = True
                }
            End If

            ' Callers test only WasError, so the text here is not a display resource.
            Return New PTSAPIResponse With {
                .Prescription = Nothing,
                .ResponseScannerText = "",
                .ResponseText = "OK to delete",
                .WasError = False}


        End Function

        ''' <summary>
        ''' Returns a brief message indicating if the User can record the note specified against the Prescription Id
        ''' </summary>
        ''' <param name="usr">
        ''' A PTSUser object
        ''' </param>
        ''' <param name="recordedNote">
        ''' A Note object containing the the note to be recorded
        ''' </param>
        ''' <param name="Id">
        ''' The PrescriptionId which the note (if required) should be recorded against
        ''' </param>
        ''' <returns></returns>
        Private Function CanUserRecordNote(ByVal usr As PTSUser, ByVal recordedNote As Note, Optional ByVal Id As Integer = 0, Optional ByVal targetType As TargetTypes = TargetTypes.Prescription) As PTSAPIResponse
            CanUserRecordNote = Nothing

            ' A missing user is refused first, so the claim checks below always have a user to
            ' read.
            If IsNothing(usr) Then
                Return New PTSAPIResponse With {
                    .Prescription = Nothing,
                    .ResponseScannerText = DisplayResources.UnknownUserScanner,
                    .ResponseText = DisplayResources.UnknownUser,
                    .WasError = True
                }
            End If

            ' Collection needs a COLLECT claim and Delivery a DELIVER claim whose first value is
            ' the text "True". Anything else, including no claim at all, is refused, and the
            ' message names the user and the activity.
            If recordedNote.NoteType = Note.NoteTypes.Collection Or recordedNote.NoteType = Note.NoteTypes.Delivery Then 'The note is Collection or delivery
                If recordedNote.NoteType = Note.NoteTypes.Collection Then
                    Dim dbc = usr.Claims
                    If dbc.Where(Function(c) c.ClaimType = "COLLECT").Select(Function(c) c.ClaimValue).FirstOrDefault() = "True" Then
                    Else
                        Return New PTSAPIResponse With {
                            .Prescription = Nothing,
                            .ResponseScannerText = DisplayResources.InvalidUserScanner,
                            .ResponseText = DisplayResources.ActivityNoPermission.Replace("{0}", usr.Name).Replace("{1}", DisplayResources.Collection),
                            .WasError = True
                        }
                    End If
                ElseIf recordedNote.NoteType = Note.NoteTypes.Delivery Then
                    Dim dbc = usr.Claims
                    If dbc.Where(Function(c) c.ClaimType = "DELIVER").Select(Function(c) c.ClaimValue).FirstOrDefault() = "True" Then
                    Else
                        Return New PTSAPIResponse With {
                            .Prescription = Nothing,
                            .ResponseScannerText = DisplayResources.InvalidUserScanner,
                            .ResponseText = DisplayResources.ActivityNoPermission.Replace("{0}", usr.Name).Replace("{1}", DisplayResources.Delivery),
                            .WasError = True
                        }
                    End If
                End If
                ' The ward check runs only for a positive id. With the default of 0, the claim
                ' check alone decides.
                If Id > 0 Then
                    Dim pr As Prescription = Nothing
                    If targetType = TargetTypes.Prescription Then
                        Using db As New ApplicationDbContext
                            ' The prescription is read in its own context, separate from any
                            ' context the caller holds.
                            pr = db.GetPrescriptionDetails(Id, Nothing, False)
                        End Using
                        ' A prescription id that does not resolve is refused as invalid.
                        If IsNothing(pr) Then
                            Return New PTSAPIResponse With {
                                .Prescription = Nothing,
                                .ResponseScannerText = DisplayResources.InvalidPrescriptionScanner,
                                .ResponseText = DisplayResources.InvalidPrescription,
                                .WasError = True
                            }
                        Else
                            ' Dispensary staff pass when the prescription's current ward belongs
                            ' to any dispensary they are linked to. Other users need that ward
                            ' among their own ward allocations. Both refusals use
                            ' UserNotAllocatedToWard, which is the text NoteWithPrescription looks
                            ' for.
                            If usr.Claims.Where(Function(c) c.ClaimType = "DISPENSARYSTAFF").Select(Function(c) c.ClaimValue).FirstOrDefault() = "True" Then
                                ' Each of the user's dispensaries is paired with its wards, and
                                ' the pairs whose ward is the current ward are counted. Zero means
                                ' no dispensary covers that ward.
                                If usr.UserDispensaries.SelectMany(Function(d) d.Dispensary.Wards, Function(d, w) New With {d, w}).Where(Function(a) a.w.WardID = pr.CurrentWardId).Select(Function(a) a.w).Count = 0 Then
                                    Return New PTSAPIResponse With {
                                        .Prescription = Nothing,
                                        .ResponseScannerText = DisplayResources.InvalidUserScanner,
                                        .ResponseText = DisplayResources.UserNotAllocatedToWard,
                                        .WasError = True
                                    }
                                End If
                            ElseIf usr.UserWards.Where(Function(w) w.WardID = pr.CurrentWardId).Select(Function(w) w.Ward).Count = 0 Then
                                'Check that the Prescription is currently in a ward person has access to
                                Return New PTSAPIResponse With {
                                    .Prescription = Nothing,
                                    .ResponseScannerText = DisplayResources.InvalidUserScanner,
                                    .ResponseText = DisplayResources.UserNotAllocatedToWard,
                                    .WasError = True
                                }
                            End If
                        End If
                    ElseIf targetType = TargetTypes.Bag Then
                        Using db As New ApplicationDbContext
                            ' For a bag, every prescription is checked against the user's own
                            ' wards only, with no dispensary-staff route. The first prescription
                            ' outside them refuses the request, and an empty bag passes.
                            Dim p As List(Of Prescription) = db.GetPrescriptionsInBag(Id, True)
                            If Not IsNothing(p) Then

                                For Each pr2 In p
                                    If usr.UserWards.Where(Function(w) w.WardID = pr2.CurrentWardId).Select(Function(w) w.Ward).Count = 0 Then
                                        Return New PTSAPIResponse With {
                                                .Prescription = Nothing,
                                                .ResponseScannerText = DisplayResources.InvalidUserScanner,
                                                .ResponseText = DisplayResources.UserNotAllocatedToWard,
                                                .WasError = True
                                            }
                                    End If
                                Next
                            Else
                                ' A bag lookup returning Nothing is refused as an invalid bag.
                                Return New PTSAPIResponse With {
                                    .Prescription = Nothing,
                                    .ResponseScannerText = DisplayResources.InvalidBagScanner,
                                    .ResponseText = DisplayResources.InvalidBag,
                                    .WasError = True
                                }

                            End If
                        End Using
                    End If

                End If
            ElseIf recordedNote.NoteType = Note.NoteTypes.Other Then
                'Special case as UD notes can be made against a medication with no activity yet record so just need to
                'check if user has permission to do this as a generic note
                Return New PTSAPIResponse With {
                        .Prescription = Nothing,
                        .ResponseScannerText = "",
                        .ResponseText = "User can Scan",
                        .WasError = False
                    }
            Else
                'For all other user claims except the above 3 the user SHOULD have the Create a NOTE claim
                Dim dbc = usr.Claims
                ' Every note type other than Collection, Delivery and Other needs a CREATENOTES
                ' claim with the value "True". Other is allowed above with no claim check.
                If dbc.Where(Function(c) c.ClaimType = "CREATENOTES").Select(Function(c) c.ClaimValue).FirstOrDefault() <> "True" Then
                    Return New PTSAPIResponse With {
                            .Prescription = Nothing,
                            .ResponseScannerText = DisplayResources.InvalidUserScanner,
                            .ResponseText = DisplayResources.InvalidUser,
                            .WasError = True
                        }
                End If
            End If

            ' This is reached by Collection and Delivery notes that passed their checks, and by
            ' the other note types when the user holds CREATENOTES.
            Return New PTSAPIResponse With {
                .Prescription = Nothing,
                .ResponseScannerText = "",
                .ResponseText = "User can Scan",
                .WasError = False}
        End Function

        ''' <summary>
        ''' The prompts are checked in a fixed order, and only the first missing one is reported:
        ''' date, free text, signature, drug dispensed, drug requested. For example, a note needing
        ''' both free text and a signature with neither given gets FreeTextRequired alone. Text
        ''' fields are compared with "", which in Visual Basic is also true for Nothing.
        ''' </summary>
        Private Function DoesNoteContainAllRequiredData(ByVal basenote As Note, ByVal recordedNote As PTSAPINote) As PTSAPIResponse
            ' noteDate is tested only for Nothing, so any supplied value passes, whatever it is.
            If basenote.PromptForDateTime = True AndAlso IsNothing(recordedNote.noteDate) Then
                Return New PTSAPIResponse With {
                    .Prescription = Nothing,
                    .ResponseScannerText = "",
                    .ResponseText = DisplayResources.DateTimeRequired,
                    .WasError = True
                }
            ElseIf basenote.PromptForFreeText = True AndAlso recordedNote.noteFreeText = "" Then
                Return New PTSAPIResponse With {
                    .Prescription = Nothing,
                    .ResponseScannerText = "",
                    .ResponseText = DisplayResources.FreeTextRequired,
                    .WasError = True
                }
            ElseIf basenote.PromptForSignature = True AndAlso recordedNote.signatureText = "" Then
                Return New PTSAPIResponse With {
                                .Prescription = Nothing,
                                .ResponseScannerText = "",
                                .ResponseText = DisplayResources.SignatureRequired,
                                .WasError = True
                            }
            ElseIf basenote.PromptForDrugDispensed = True AndAlso recordedNote.DrugDispensedId = "" Then
                Return New PTSAPIResponse With {
                        .Prescription = Nothing,
                        .ResponseScannerText = "",
                        .ResponseText = DisplayResources.DrugDispensedRequired,
                        .WasError = True
                    }
            ElseIf basenote.PromptForDrugRequested = True AndAlso recordedNote.DrugRequestedId = "" Then
                Return New PTSAPIResponse With {
                        .Prescription = Nothing,
                        .ResponseScannerText = "",
                        .ResponseText = DisplayResources.DrugRequestedRequired,
                        .WasError = True
                    }
            End If

            ' The OK response carries no prescription, and ProcessNote looks only at WasError.
            Return New PTSAPIResponse With {
                .Prescription = Nothing,
                .ResponseScannerText = "",
                .ResponseText = "OK",
                .WasError = False
            }
        End Function

        ''' <summary>
        ''' This runs after the note is committed. It sends each message channel left Pending,
        ''' updates and broadcasts that channel's status, then applies the note's cancellation,
        ''' suspension, collection or delivery, and saves once at the end. Every exception is logged
        ''' and swallowed, so the response ProcessNote returns does not depend on what happens here.
        ''' </summary>
        Private Sub ProcessNoteTasks(ByVal PrescriptionNoteId As Integer, Optional ByVal changeStatus As Boolean = True)

            Try

                Using db As New ApplicationDbContext
                    ' The note is reloaded with its Note definition and SignatureUser included,
                    ' because the type, suspend duration and signer's name are all read below.
                    Dim pr As PrescriptionNote = db.PrescriptionNotes.Where(Function(n) n.PrescriptionNoteID = PrescriptionNoteId).Include(Function(a) a.Note).Include(Function(b) b.SignatureUser).FirstOrDefault()
                    Dim msg As String = pr.Text
                    ' The COMPANY setting is used only in the patient e-mail subject.
                    Dim phn As String = db.GetAppSetting("COMPANY")
                    Dim errorsend As String = ""
                    ' Each "|" in the text becomes the signature user's name. ProcessNote set the
                    ' signer to the recording user when none was given.
                    If msg.Contains("|") Then msg = msg.Replace("|", pr.SignatureUser.Name)
                    If Not IsNothing(pr) Then

                        ' The patient text is sent only when there is exactly one patient. A
                        ' missing patient collection gives SendFailedNoAddress, and any other
                        ' count leaves the status Pending.
                        If pr.PatientTextMessageStatus = PrescriptionNote.NoteMessageStatus.Pending Then
                            'Only one patient so handle that message
                            If Not IsNothing(pr.Prescription.Patients) Then
                                If pr.Prescription.Patients.Count = 1 Then
                                    'Send SMS to that patient
                                    If Not IsNothing(pr.Prescription.Patients.First.Mobile) Then
                                        ' SendText returns the new status. errorsend is read
                                        ' afterwards, and a non-empty value is logged to Elmah
                                        ' without stopping the other channels.
                                        pr.PatientTextMessageStatus = Messaging.SendText(pr.Prescription.Patients.First.Mobile, msg, errorsend)
                                        If errorsend <> "" Then
                                            Try
                                                Elmah.ErrorLog.GetDefault(Nothing).Log(New Elmah.Error(New Exception("Error sending text to Patient: " & errorsend)))
                                            Catch ex As Exception

                                            End Try

                                        End If
                                    Else
                                        ' A single patient with no mobile number is recorded as
                                        ' having no address.
                                        pr.PatientTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                                    End If
                                End If
                            Else
                                pr.PatientTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                            End If
                            ' Each channel's outcome is broadcast with the refreshed prescription.
                            ' WasError is True for any of the six failure statuses, and False for
                            ' Sent or any other status.
                            Dim n As New PTSAPIResponse With {
                              .Prescription = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(pr.PrescriptionID, "", False), "", True, "", False, False),
                                    .ResponseScannerText = "",
                                    .ResponseText = pr.PatientTextMessageStatus,
                                    .WasError = IIf(pr.PatientTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedInvalidNumber Or
                                    pr.PatientTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedInvalidEMail Or
                                    pr.PatientTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedProviderError Or
                                    pr.PatientTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress Or
                                    pr.PatientTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedAPISettingsError Or
                                    pr.PatientTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedOtherError, True, False)
                                }

                            HomepageHub.MessageStatusChanged(n)
                        End If

                        ' Ward texts go to every ward messaging recipient with a non-empty phone
                        ' number. c counts successful sends and e counts failures, and recipients
                        ' without a number count as neither.
                        If pr.WardTextMessageStatus = PrescriptionNote.NoteMessageStatus.Pending Then
                            'Handle text messages to the ward messanging list
                            Dim s As List(Of PTSUser) = db.GetWardMessagingRecipients(pr.Prescription.CurrentWardId)
                            Dim c As Integer = 0
                            Dim e As Integer = 0
                            Dim retval As PrescriptionNote.NoteMessageStatus
                            If Not IsNothing(s) Then
                                errorsend = ""
                                For Each u In s
                                    If u.PhoneNumber <> "" Then
                                        retval = Messaging.SendText(u.PhoneNumber, msg, errorsend)
                                        If retval = PrescriptionNote.NoteMessageStatus.Sent Then
                                            c += 1
                                        Else
                                            If errorsend <> "" Then
                                                Try
                                                    Elmah.ErrorLog.GetDefault(Nothing).Log(New Elmah.Error(New Exception("Error sending text to Ward Recipient: " & errorsend)))
                                                Catch ex As Exception

                                                End Try

                                            End If
                                            e += 1
                                        End If
                                    End If
                                Next

                                ' The tally works like this: nobody tried gives
                                ' SendFailedNoAddress, any success gives Sent, and all failed
                                ' gives the status of the last attempt. For example, three
                                ' recipients with one sent and two failed gives Sent, and two
                                ' failures give whatever the second returned.
                                If c = 0 And e = 0 Then
                                    pr.WardTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                                ElseIf c > 0 And e = 0 Then
                                    pr.WardTextMessageStatus = PrescriptionNote.NoteMessageStatus.Sent
                                ElseIf e > 0 And c = 0 Then
                                    pr.WardTextMessageStatus = retval
                                Else
                                    pr.WardTextMessageStatus = PrescriptionNote.NoteMessageStatus.Sent
                                End If
                            Else
                                ' A recipient list that is Nothing is treated as no address.
                                pr.WardTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                            End If

                            Dim n As New PTSAPIResponse With {
                               .Prescription = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(pr.PrescriptionID, "", False), "", True, "", False, False),
                                    .ResponseScannerText = "",
                                    .ResponseText = pr.WardTextMessageStatus,
                                    .WasError = IIf(pr.WardTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedInvalidNumber Or
                                    pr.WardTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedInvalidEMail Or
                                    pr.WardTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedProviderError Or
                                    pr.WardTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress Or
                                    pr.WardTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedAPISettingsError Or
                                    pr.WardTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedOtherError, True, False)
                                }

                            HomepageHub.MessageStatusChanged(n)
                        End If

                        ' The patient e-mail follows the same one-patient rule as the patient
                        ' text. The subject is the Message resource followed by the COMPANY
                        ' setting.
                        If pr.PatientEMailMessageStatus = PrescriptionNote.NoteMessageStatus.Pending Then
                            'Only one patient so handle that message
                            If Not IsNothing(pr.Prescription.Patients) Then
                                If pr.Prescription.Patients.Count = 1 Then
                                    'Send email to that patient
                                    If Not IsNothing(pr.Prescription.Patients.First.EMail) Then
                                        ' No error text comes back from SendEMail here, so a
                                        ' failure is recorded only as the status and nothing is
                                        ' logged.
                                        pr.PatientEMailMessageStatus = Messaging.SendEMail(pr.Prescription.Patients.First.EMail, String.Concat(DisplayResources.Message, phn), msg)
                                    Else
                                        pr.PatientEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                                    End If
                                End If
                            Else
                                pr.PatientEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                            End If
                            Dim n As New PTSAPIResponse With {
                            .Prescription = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(pr.PrescriptionID, "", False), "", True, "", False, False),
                                    .ResponseScannerText = "",
                                    .ResponseText = pr.PatientEMailMessageStatus,
                                    .WasError = IIf(pr.PatientEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedInvalidNumber Or
                                    pr.PatientEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedInvalidEMail Or
                                    pr.PatientEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedProviderError Or
                                    pr.PatientEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress Or
                                    pr.PatientEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedAPISettingsError Or
                                    pr.PatientEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedOtherError, True, False)
                            }

                            HomepageHub.MessageStatusChanged(n)
                        End If

                        If pr.WardEMailMessageStatus = PrescriptionNote.NoteMessageStatus.Pending Then
                            Dim subject As String = ""
                            If Not IsNothing(pr.Prescription.Patients) Then
                                If pr.Prescription.Patients.Count = 1 Then
                                    ' The ward e-mail subject names the dispensary and the
                                    ' patient. It then adds the local id with its LOCALID label
                                    ' or, when there is no local id, the national id with its
                                    ' NATIONALID label.
                                    subject = String.Concat(DisplayResources.Message, pr.Prescription.Dispensary.Description, ": ", pr.Prescription.Patients(0).FullName)
                                    If Not IsNothing(pr.Prescription.Patients(0).LocalID) Then
                                        subject = subject & " (" & db.AppSettings.Where(Function(a) a.AppSettingID = "LOCALID").Select(Function(a) a.Value).FirstOrDefault() & " " & pr.Prescription.Patients(0).LocalID & ")"
                                    Else
                                        If Not IsNothing(pr.Prescription.Patients(0).NationalID) Then
                                            subject = subject & " (" & db.AppSettings.Where(Function(a) a.AppSettingID = "NATIONALID").Select(Function(a) a.Value).FirstOrDefault() & " " & pr.Prescription.Patients(0).NationalID & ")"
                                        End If
                                    End If
                                Else
                                    ' Without exactly one patient the subject stays empty, so
                                    ' nothing is sent. Because the broadcast sits inside the If
                                    ' below, no status change is broadcast either.
                                    pr.WardEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                                End If
                            Else
                                pr.WardEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                            End If

                            If subject <> "" Then
                                ' Recipients without an e-mail address are skipped, and the tally
                                ' follows the same rules as the ward texts.
                                Dim s As List(Of PTSUser) = db.GetWardMessagingRecipients(pr.Prescription.CurrentWardId)
                                Dim c As Integer = 0
                                Dim e As Integer = 0
                                Dim retval As PrescriptionNote.NoteMessageStatus
                                If Not IsNothing(s) Then
                                    For Each u In s
                                        If u.Email <> "" Then
                                            retval = Messaging.SendEMail(u.Email, subject, msg)
                                            If retval = PrescriptionNote.NoteMessageStatus.Sent Then
                                                c += 1
                                            Else
                                                e += 1
                                            End If
                                        End If
                                    Next

                                    If c = 0 And e = 0 Then
                                        pr.WardEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                                    ElseIf c > 0 And e = 0 Then
                                        pr.WardEMailMessageStatus = PrescriptionNote.NoteMessageStatus.Sent
                                    ElseIf e > 0 And c = 0 Then
                                        pr.WardEMailMessageStatus = retval
                                    Else
                                        pr.WardEMailMessageStatus = PrescriptionNote.NoteMessageStatus.Sent
                                    End If
                                Else
                                    pr.WardEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                                End If

                                Dim n As New PTSAPIResponse With {
                        .Prescription = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(pr.PrescriptionID, "", False), "", True, "", False, False),
                                    .ResponseScannerText = "",
                                    .ResponseText = pr.WardEMailMessageStatus,
                                    .WasError = IIf(pr.WardEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedInvalidNumber Or
                                    pr.WardEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedInvalidEMail Or
                                    pr.WardEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedProviderError Or
                                    pr.WardEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress Or
                                    pr.WardEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedAPISettingsError Or
                                    pr.WardEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedOtherError, True, False)
                                }

                                HomepageHub.MessageStatusChanged(n)
                            End If
                        End If


                        ' Dispensary texts use the dispensary's messaging list. Here the tally is
                        ' set inside the loop after each recipient with a number, so the final
                        ' value reflects the counts at the last such recipient. With no numbered
                        ' recipient, the status stays Pending.
                        If pr.DispensaryTextMessageStatus = PrescriptionNote.NoteMessageStatus.Pending Then
                            'Handle text messages to the Dispensary Staff messanging list
                            Dim s As List(Of PTSUser) = db.GetDispensaryMessagingRecipients(pr.Prescription.DispensaryId)
                            Dim c As Integer = 0
                            Dim e As Integer = 0
                            Dim retval As PrescriptionNote.NoteMessageStatus

                            If Not IsNothing(s) Then
                                errorsend = ""
                                For Each u In s
                                    If u.PhoneNumber <> "" Then
                                        retval = Messaging.SendText(u.PhoneNumber, msg, errorsend)
                                        If retval = PrescriptionNote.NoteMessageStatus.Sent Then
                                            c += 1
                                        Else
                                            If errorsend <> "" Then
                                                Try
                                                    Elmah.ErrorLog.GetDefault(Nothing).Log(New Elmah.Error(New Exception("Error sending text to Dispensary Staff Recipient: " & errorsend)))
                                                Catch ex As Exception

                                                End Try

                                            End If
                                            e += 1
                                        End If
                                        If c = 0 And e = 0 Then
                                            pr.DispensaryTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                                        ElseIf c > 0 And e = 0 Then
                                            pr.DispensaryTextMessageStatus = PrescriptionNote.NoteMessageStatus.Sent
                                        ElseIf e > 0 And c = 0 Then
                                            pr.DispensaryTextMessageStatus = retval
                                        Else
                                            pr.DispensaryTextMessageStatus = PrescriptionNote.NoteMessageStatus.Sent
                                        End If
                                    End If
                                Next
                            Else
                                pr.DispensaryTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                            End If

                            Dim n As New PTSAPIResponse With {
                            .Prescription = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(pr.PrescriptionID, "", False), "", True, "", False, False),
                                    .ResponseScannerText = "",
                                    .ResponseText = pr.DispensaryTextMessageStatus,
                                    .WasError = IIf(pr.DispensaryTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedInvalidNumber Or
                                    pr.DispensaryTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedInvalidEMail Or
                                    pr.DispensaryTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedProviderError Or
                                    pr.DispensaryTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress Or
                                    pr.DispensaryTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedAPISettingsError Or
                                    pr.DispensaryTextMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedOtherError, True, False)
                                }

                            HomepageHub.MessageStatusChanged(n)

                        End If
                        ' Dispensary e-mails work the same way, with es keeping the most recent
                        ' failure so that an all-failed run records it. The subject is the Message
                        ' resource followed by the application title.
                        If pr.DispensaryEMailMessageStatus = PrescriptionNote.NoteMessageStatus.Pending Then
                            'Handle e-mail messages to the Dispensary staff messanging list
                            Dim s As List(Of PTSUser) = db.GetDispensaryMessagingRecipients(pr.Prescription.DispensaryId)
                            Dim c As Integer = 0
                            Dim e As Integer = 0
                            Dim retval As PrescriptionNote.NoteMessageStatus
                            Dim es As PrescriptionNote.NoteMessageStatus

                            Dim subject As String = String.Concat(DisplayResources.Message, DisplayResources.AppTitle)
                            If Not IsNothing(s) Then
                                For Each u In s
                                    If u.Email <> "" Then
                                        retval = Messaging.SendEMail(u.Email, subject, msg)
                                        If retval = PrescriptionNote.NoteMessageStatus.Sent Then
                                            c += 1
                                        Else
                                            e += 1
                                            es = retval
                                        End If
                                        If c = 0 And e = 0 Then
                                            pr.DispensaryEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                                        ElseIf c > 0 And e = 0 Then
                                            pr.DispensaryEMailMessageStatus = PrescriptionNote.NoteMessageStatus.Sent
                                        ElseIf e > 0 And c = 0 Then
                                            pr.DispensaryEMailMessageStatus = es
                                        Else
                                            pr.DispensaryEMailMessageStatus = PrescriptionNote.NoteMessageStatus.Sent
                                        End If
                                    End If
                                Next
                            Else
                                pr.DispensaryEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                            End If

                            Dim n As New PTSAPIResponse With {
                            .Prescription = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(pr.PrescriptionID, "", False), "", True, "", False, False),
                                    .ResponseScannerText = "",
                                    .ResponseText = pr.DispensaryEMailMessageStatus,
                                    .WasError = IIf(pr.DispensaryEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedInvalidNumber Or
                                    pr.DispensaryEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedInvalidEMail Or
                                    pr.DispensaryEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedProviderError Or
                                    pr.DispensaryEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedNoAddress Or
                                    pr.DispensaryEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedAPISettingsError Or
                                    pr.DispensaryEMailMessageStatus = PrescriptionNote.NoteMessageStatus.SendFailedOtherError, True, False)
                                }

                            HomepageHub.MessageStatusChanged(n)

                        End If

                        ' After messaging, the note's type decides the follow-on action. Each
                        ' action runs through EventsController using the recorder's barcode and
                        ' the note's recorded time.
                        If pr.Note.NoteType = Note.NoteTypes.Cancellation Or
                            pr.Note.NoteType = Note.NoteTypes.ErrorWithCancellation Then
                            'Cancel the Prescription
                            Dim el As New EventsController
                            ' GetBarcodeForUser turns the saved author Id back into a barcode for
                            ' the PTSAPIEvent, which identifies the user by barcode.
                            Dim UserBarcode As String = db.GetBarcodeForUser(pr.RecordedByID)
                            ' A cancellation is recorded as a prescription event with quantity 1
                            ' and activity 0.
                            el.RecordCancellation(New PTSAPIEvent With {
                                .activityId = 0,
                                .dateRecorded = pr.DateRecorded,
                                .quantity = 1,
                                .targetId = pr.PrescriptionID,
                                .targetType = TargetTypes.Prescription,
                                .userBarcode = UserBarcode
                            })
                        ElseIf pr.Note.NoteType = Note.NoteTypes.ErrorWithSuspension Or
                            pr.Note.NoteType = Note.NoteTypes.Suspension Then
                            'Suspend the Prescription
                            If pr.Prescription.Status = Prescription.PrescriptionStatus.Pending Or
                                pr.Prescription.Status = Prescription.PrescriptionStatus.Incomplete Or
                                pr.Prescription.Status = Prescription.PrescriptionStatus.Suspended Then
                                ' A suspension is applied only to prescriptions that are Pending,
                                ' Incomplete or already Suspended. The note's SuspendDuration is
                                ' sent as the quantity.
                                Dim el As New EventsController
                                Dim UserBarcode As String = db.GetBarcodeForUser(pr.RecordedByID)
                                Dim res As PTSAPIResponse = el.RecordSuspension(New PTSAPIEvent With {
                                             .activityId = 0,
                                             .dateRecorded = pr.DateRecorded,
                                             .quantity = pr.Note.SuspendDuration,
                                            .targetId = pr.PrescriptionID,
                                             .targetType = TargetTypes.Prescription,
                                             .userBarcode = UserBarcode
                                         })
                                ' The status, and the target completion time returned by
                                ' RecordSuspension, are copied into this context's copy of the
                                ' prescription, which the SaveChanges below writes.
                                pr.Prescription.Status = Prescription.PrescriptionStatus.Suspended
                                pr.Prescription.TargetCompletionTime = res.Prescription.TargetCompletionTime
                            End If
                        ElseIf changeStatus AndAlso pr.Note.NoteType = Note.NoteTypes.Collection Then
                            Dim el As New EventsController
                            ' Collection and Delivery notes change the status only when
                            ' changeStatus is True, which means ProcessNote was given no
                            ' prescription.
                            el.ChangePrescriptionStatus(pr.PrescriptionID, Prescription.PrescriptionStatus.Collected, pr.RecordedByID, pr.DateRecorded, Nothing, False, True, False, False, 0)
                        ElseIf changeStatus AndAlso pr.Note.NoteType = Note.NoteTypes.Delivery Then
                            Dim el As New EventsController
                            el.ChangePrescriptionStatus(pr.PrescriptionID, Prescription.PrescriptionStatus.Delivered, pr.RecordedByID, pr.DateRecorded, Nothing, False, True, False, False, 0)
                        End If

                        ' One save writes every message status set above, plus the prescription
                        ' fields changed in this context.
                        db.SaveChanges()
                    End If
                End Using
            Catch ex As Exception
                Try
                    ' The exception is logged through the current context's Elmah signal, and
                    ' nothing is rethrown to ProcessNote.
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch exx As Exception
                    'Don't want an error logging the error to throw an error!
                End Try
            End Try

        End Sub

        ''' <summary>
        ''' Not used by Dev team
        ''' </summary>
        ''' <param name="noteType"></param>
        ''' <param name="userId"></param>
        ''' <returns></returns>
        Public Function GetNotesByType(ByVal noteType As Note.NoteTypes, Optional ByVal minStatus As Prescription.PrescriptionStatus = Prescription.PrescriptionStatus.Delivered, Optional ByVal userId As String = "", Optional ByVal whichMenu As Note.MenuShown = Note.MenuShown.MobileApp) As List(Of Note)

            Using db As New ApplicationDbContext
                If userId <> "" Then
                    ' With a userId, the user's JobRoleID and the requested menu are used. Both
                    ' branches ask for View permission, and an unknown userId passes the default
                    ' value of JobRoleID.
                    Return db.GetNotesByType(noteType, minStatus, db.Users.Where(Function(u) u.Id = userId).Select(Function(u) u.JobRoleID).FirstOrDefault(), PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, whichMenu)
                Else
                    ' Without a userId, role 0 and the MobileApp menu are used, whatever whichMenu
                    ' says.
                    Return db.GetNotesByType(noteType, minStatus, 0, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, Note.MenuShown.MobileApp)
                End If
            End Using

        End Function

    End Class
End Namespace
