' Applies a requested status change to a prescription entity in memory. It stamps or clears the
' started, completed, collected, delivered and bag fields, closes open events, and recalculates
' the target completion time through calcPrescriptionTargetCompletionTime. Depending on the
' status, it posts notes through an API.NotesController, choosing for each send trigger between
' notes supplied with the request and the prescription type's configured defaults. Cancellation
' cascades down to child prescriptions, and completing the last open child cascades up to the
' parent, both by calling the method again. It then builds a PTSAPIResponse with collection status
' text, queues HL7 and Renrario work on the thread pool, pushes a homepage hub update and can
' print labels.
Imports System.Web.Http
Imports System.Collections.Generic
Imports PagedList
Imports PTSModels
Imports System.Data.Entity
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports Swashbuckle.Swagger.Annotations
Imports PTS.Controllers
Imports System.Linq.Dynamic
Imports System.Linq.Expressions
Imports System.Threading

Partial Public Class EventsController
    Inherits System.Web.Http.ApiController
#Region "General Routines - Used by all API commands"
    ''' <summary>
    ''' Private helper for the API commands; NonAction keeps Web API routing from exposing it as an
    ''' action. The status argument is the requested status, and the stored one can differ:
    ''' Collected becomes WaitingForDelivery when the type records delivery, and Complete becomes
    ''' WaitingForCollection when the type records collection. SuspendDuration is only forwarded to
    ''' calcPrescriptionTargetCompletionTime. sendTriggerNotes carries note values supplied by the
    ''' caller, matched to configured notes by NoteId. With a null prescription nothing is changed
    ''' and an error response is returned.
    ''' </summary>
    <NonAction>
    Private Function ChangePrescriptionStatus(ByRef prescription As Prescription, ByVal status As Prescription.PrescriptionStatus, ByVal statusDate As Date, ByVal userId As String, Optional ByVal SuspendDuration As Integer = 0, Optional ByVal sendTriggerNotes As List(Of PTSAPINote) = Nothing, Optional ByVal printLabels As Boolean = False, Optional bypassRequiredNotes As Boolean = False, Optional ByVal DontUseAutomatedDefault As Boolean = False) As PTSAPIResponse
        Dim responseText As String = ""
        Dim returnValue As PTSAPIResponse
        ' Set only when this call is the one that first stamps Completed, in the Collected and
        ' Delivered cases. Completion-trigger notes are then sent only on that first stamping, not
        ' on later status changes through those cases.
        Dim sendCompletedNotes As Boolean = False
        ' Set in the Delivered case only when Collected was still empty, meaning the prescription
        ' reached Delivered without a separate collection step; it then triggers the collection
        ' notes there.
        Dim sendRequestedNotes As Boolean = False
        ' Only the Incomplete case can turn this off, on a first start whose prescription type
        ' does not recalculate on start; every other case ignores it.
        Dim RecalculateTargetCompletionTime As Boolean = True
        ' One controller instance serves every note posted in this call, both system notes sent
        ' through PostNote and trigger notes sent through NoteWithPrescription.
        Dim NotesController = New API.NotesController
        ' This context serves note and user lookups and loads related prescriptions. The passed-in
        ' prescription is only changed in memory here, and this context's SaveChanges runs only
        ' after the child cascade or the parent completion.
        Using db As New ApplicationDbContext
            If Not IsNothing(prescription) Then
                Select Case status
                    Case Prescription.PrescriptionStatus.Suspended
                        prescription.Status = Prescription.PrescriptionStatus.Suspended
                        ' Suspension stamps and clears no date fields; only the status and the
                        ' target completion time change, with SuspendDuration passed through.
                        calcPrescriptionTargetCompletionTime(prescription, statusDate, SuspendDuration)
                        responseText = My.Resources.DisplayResources.Suspended
                    Case Prescription.PrescriptionStatus.Cancelled
                        ' A cancelled prescription also gets Completed stamped if it has none. The
                        ' Complete case's parent check counts children by Completed.HasValue, so a
                        ' saved cancelled child no longer holds its parent open.
                        If IsNothing(prescription.Completed) Then
                            prescription.Completed = statusDate
                            prescription.CompletedBy = userId
                        End If
                        prescription.Cancelled = statusDate
                        prescription.CancelledBy = userId
                        ' Cancellation removes the prescription from any bag and clears who bagged
                        ' it and when.
                        prescription.Bag = Nothing
                        prescription.Bagged = Nothing
                        prescription.BaggedBy = Nothing

                        ' Every event still open is closed at the cancellation time; events that
                        ' already ended keep their end date.
                        For Each e In prescription.Events
                            If IsNothing(e.Ended) Then e.Ended = statusDate
                        Next
                        prescription.Status = Prescription.PrescriptionStatus.Cancelled
                        calcPrescriptionTargetCompletionTime(prescription, statusDate, SuspendDuration)

                        'Cancel any child prescriptions too
                        Dim prescriptionId = prescription.PrescriptionID
                        ' Children are found by ParentPrescriptionID and loaded into this method's
                        ' own context, so the changes the recursive calls make to them are tracked
                        ' by db and saved below.
                        Dim childPrescriptions = db.Prescriptions.Where(Function(p) p.ParentPrescriptionID = prescriptionId).ToList
                        Try
                            If childPrescriptions.Count > 0 Then
                                For Each childPrescription In childPrescriptions
                                    Try
                                        ' Each child is cancelled by a recursive call that reuses
                                        ' the same date, user, suspend duration and supplied
                                        ' notes, and passes True as printLabels. Cancelled maps to
                                        ' no label print status, so no labels print for them. A
                                        ' child's own children are cancelled by that inner call in
                                        ' turn. An exception for one child is swallowed, so the
                                        ' remaining children are still cancelled.
                                        ChangePrescriptionStatus(childPrescription, Prescription.PrescriptionStatus.Cancelled, statusDate, userId, SuspendDuration, sendTriggerNotes, True)
                                    Catch ex As Exception
                                    End Try
                                Next
                                ' Saved only when at least one child was found; a failure here is
                                ' rethrown by the outer handler, before the cancelled display text
                                ' is set.
                                db.SaveChanges()
                            End If
                        Catch ex As Exception
                            Throw
                        End Try
                        responseText = My.Resources.DisplayResources.Cancelled
                    Case Prescription.PrescriptionStatus.WaitingForCollection
                        If IsNothing(prescription.Completed) Then
                            prescription.Completed = statusDate
                            prescription.CompletedBy = userId
                        End If
                        If Not IsNothing(prescription.Collected) Then
                            ' Before collection data is cleared, a system collected note is posted
                            ' with the old Collected date and the collecting user's name, so the
                            ' undone collection stays on record. This reads CollectedByUser, so
                            ' that navigation must resolve whenever Collected is set.
                            Dim note = db.GetSystemNote(ApplicationDbContext.SystemNotes.SYSCOLLECTED)
                            'post note
                            NotesController.PostNote(New PTSAPINote() With {.dateRecorded = prescription.Collected, .Note = note, .NoteId = note.NoteID, .targetId = prescription.PrescriptionID, .Text = note.AbbreviatedText, .targetType = TargetTypes.Prescription, .userBarcode = prescription.CollectedByUser.UserName})
                        End If
                        ' Same for delivery: a system delivered note keeps the old delivery date
                        ' and the deliverer before those fields are cleared below.
                        If Not IsNothing(prescription.Delivered) Then
                            Dim note = db.GetSystemNote(ApplicationDbContext.SystemNotes.SYSDELIVERED)
                            'post note
                            NotesController.PostNote(New PTSAPINote() With {.dateRecorded = prescription.Delivered, .Note = note, .NoteId = note.NoteID, .targetId = prescription.PrescriptionID, .Text = note.AbbreviatedText, .targetType = TargetTypes.Prescription, .userBarcode = prescription.DeliveredByUser.UserName})
                        End If

                        ' Returning to WaitingForCollection undoes collection and delivery but
                        ' keeps the completion stamp.
                        prescription.Collected = Nothing
                        prescription.Delivered = Nothing
                        prescription.CollectedBy = Nothing
                        prescription.DeliveredBy = Nothing

                        prescription.Status = Prescription.PrescriptionStatus.WaitingForCollection
                        calcPrescriptionTargetCompletionTime(prescription, statusDate, SuspendDuration)
                    Case Prescription.PrescriptionStatus.Collected
                        If IsNothing(prescription.Completed) Then
                            sendCompletedNotes = True
                            prescription.Completed = statusDate
                            prescription.CompletedBy = userId
                        End If
                        If IsNothing(prescription.Collected) Then
                            prescription.Collected = statusDate
                            prescription.CollectedBy = userId
                        End If
                        ' A type that records delivery moves from collection straight on to
                        ' WaitingForDelivery; otherwise the prescription rests at Collected. In
                        ' both cases Completed and Collected are stamped only if empty, so earlier
                        ' stamps win.
                        If prescription.PrescriptionType.RecordDelivery Then
                            prescription.Status = Prescription.PrescriptionStatus.WaitingForDelivery
                            calcPrescriptionTargetCompletionTime(prescription, statusDate, SuspendDuration)
                            responseText = My.Resources.DisplayResources.WaitingForDelivery
                        Else
                            prescription.Status = Prescription.PrescriptionStatus.Collected
                            calcPrescriptionTargetCompletionTime(prescription, statusDate, SuspendDuration)
                            responseText = My.Resources.DisplayResources.Collected
                        End If

                        Dim completedNotes As List(Of Note) = Nothing
                        Dim collectedNotes As List(Of Note) = Nothing
                        Dim user As PTSUser = Nothing
                        ' Collection-trigger notes are fetched every time, while
                        ' completion-trigger notes are fetched only when this call stamped
                        ' Completed. The user is looked up by userId to supply the barcode for
                        ' default notes.
                        collectedNotes = db.getNotesForPrescriptionTypeSendTrigger(prescription.PrescriptionTypeId, PrescriptionTypeNote.SendTriggers.Collection)
                        user = db.GetUserDetails(userId, False)
                        If sendCompletedNotes Then
                            completedNotes = db.getNotesForPrescriptionTypeSendTrigger(prescription.PrescriptionTypeId, PrescriptionTypeNote.SendTriggers.Completion)
                        End If

                        If sendCompletedNotes AndAlso Not IsNothing(sendCompletedNotes) Then
                            'Send Completed Notes
                            For Each n In completedNotes
                                ' Completion notes always use the configured note text, the status
                                ' date and the acting user's name; supplied notes are not
                                ' consulted for them.
                                NotesController.NoteWithPrescription(New PTSAPINote() With {.dateRecorded = statusDate, .NoteId = n.NoteID, .targetId = prescription.PrescriptionID, .targetType = TargetTypes.Prescription, .Text = n.Text, .userBarcode = user.UserName}, prescription, True)
                            Next
                        End If
                        For Each n In collectedNotes
                            If Not IsNothing(sendTriggerNotes) Then
                                ' For each configured collection note, a supplied note with the
                                ' same NoteId wins and is copied field by field, with targetId
                                ' forced to this prescription; only the first match is used.
                                ' Without a match, or with no supplied list, the configured text
                                ' is sent with the status date and the acting user. Example:
                                ' configured notes 5 and 7 with only supplied note 7 give a
                                ' default note 5 and the supplied note 7.
                                If Not IsNothing(sendTriggerNotes.Where(Function(a) a.NoteId = n.NoteID).FirstOrDefault) Then
                                    Dim note = sendTriggerNotes.Where(Function(a) a.NoteId = n.NoteID).First
                                    NotesController.NoteWithPrescription(New PTSAPINote() With {.dateRecorded = note.dateRecorded, .DrugDispensedId = note.DrugDispensedId, .DrugRequestedId = note.DrugRequestedId, .noteDate = note.noteDate, .requiredNoteDate = note.requiredNoteDate, .requestedNoteDate = note.requestedNoteDate, .noteFreeText = note.noteFreeText, .NoteId = note.NoteId, .signaturePTSUserID = note.signaturePTSUserID, .signatureText = note.signatureText, .signatureType = note.signatureType, .targetId = prescription.PrescriptionID, .targetType = note.targetType, .Text = note.Text, .userBarcode = note.userBarcode}, prescription, True)
                                Else
                                    NotesController.NoteWithPrescription(New PTSAPINote() With {.dateRecorded = statusDate, .NoteId = n.NoteID, .targetId = prescription.PrescriptionID, .targetType = TargetTypes.Prescription, .Text = n.Text, .userBarcode = user.UserName}, prescription, True)
                                End If
                            Else
                                NotesController.NoteWithPrescription(New PTSAPINote() With {.dateRecorded = statusDate, .NoteId = n.NoteID, .targetId = prescription.PrescriptionID, .targetType = TargetTypes.Prescription, .Text = n.Text, .userBarcode = user.UserName}, prescription, True)
                            End If
                        Next

                    Case Prescription.PrescriptionStatus.Complete
                        ' Completion is stamped once; a repeated Complete request keeps the first
                        ' date and user.
                        If IsNothing(prescription.Completed) Then
                            prescription.Completed = statusDate
                            prescription.CompletedBy = userId
                        End If
                        ' A type that records collection parks at WaitingForCollection after
                        ' completion rather than at Complete.
                        If prescription.PrescriptionType.RecordCollection Then
                            prescription.Status = Prescription.PrescriptionStatus.WaitingForCollection
                            calcPrescriptionTargetCompletionTime(prescription, statusDate, SuspendDuration)
                            responseText = My.Resources.DisplayResources.WaitingForCollection
                        Else
                            prescription.Status = Prescription.PrescriptionStatus.Complete
                            calcPrescriptionTargetCompletionTime(prescription, statusDate, SuspendDuration)
                            responseText = My.Resources.DisplayResources.Completed
                        End If


                        ' Open events are closed in order of their start time, all with the same
                        ' end date.
                        For Each e In prescription.Events.OrderBy(Function(o) o.Started)
                            If IsNothing(e.Ended) Then e.Ended = statusDate
                        Next
                        Dim user As PTSUser = Nothing
                        Dim notes As List(Of Note) = Nothing
                        ' Completion-trigger notes are sent on every Complete request, whether or
                        ' not Completed was already set, unlike the Collected and Delivered cases.
                        notes = db.getNotesForPrescriptionTypeSendTrigger(prescription.PrescriptionTypeId, PrescriptionTypeNote.SendTriggers.Completion)
                        user = db.GetUserDetails(userId, False)

                        For Each n In notes
                            NotesController.NoteWithPrescription(New PTSAPINote() With {.dateRecorded = statusDate, .NoteId = n.NoteID, .targetId = prescription.PrescriptionID, .targetType = TargetTypes.Prescription, .Text = n.Text, .userBarcode = user.UserName}, prescription, True)
                        Next
                        ' Completing a child can complete its parent. The query counts siblings
                        ' under the same parent that still lack Completed and excludes this
                        ' prescription by ID, since its new Completed value is not yet saved.
                        ' Example: with children A and B and B already completed, completing A
                        ' counts 0, so the parent is loaded, set to Complete by a recursive call
                        ' and saved. If B were still open, the count would be 1 and the parent
                        ' would stay as it is. The recursive call applies the same rule to the
                        ' parent's own parent.
                        If Not IsNothing(prescription.ParentPrescriptionID) Then
                            Dim parentPrescriptionId = prescription.ParentPrescriptionID
                            Dim prescriptionId = prescription.PrescriptionID
                            If db.Prescriptions.Where(Function(p) p.ParentPrescriptionID = parentPrescriptionId And p.Completed.HasValue = False And p.PrescriptionID <> prescriptionId).Count = 0 Then
                                Dim pres = db.GetPrescriptionDetails(parentPrescriptionId, "", False)
                                ChangePrescriptionStatus(pres, Prescription.PrescriptionStatus.Complete, statusDate, userId)
                                db.SaveChanges()
                            End If
                        End If
                    Case Prescription.PrescriptionStatus.WaitingForDelivery
                        ' Moving to WaitingForDelivery implies collection, so Collected is stamped
                        ' if empty; Completed is not touched in this case.
                        If IsNothing(prescription.Collected) Then
                            prescription.Collected = statusDate
                            prescription.CollectedBy = userId
                        End If

                        If Not IsNothing(prescription.Delivered) Then
                            Dim note = db.GetSystemNote(ApplicationDbContext.SystemNotes.SYSDELIVERED)
                            'Cancel delivered date if returning to waiting for delivery
                            NotesController.PostNote(New PTSAPINote() With {.dateRecorded = prescription.Delivered, .Note = note, .NoteId = note.NoteID, .targetId = prescription.PrescriptionID, .targetType = TargetTypes.Prescription, .userBarcode = prescription.DeliveredByUser.UserName})
                        End If

                        prescription.Delivered = Nothing
                        prescription.DeliveredBy = Nothing
                        prescription.Status = Prescription.PrescriptionStatus.WaitingForDelivery
                        calcPrescriptionTargetCompletionTime(prescription, statusDate, SuspendDuration)

                    Case Prescription.PrescriptionStatus.Delivered
                        ' Each stamp is set only if empty, so a direct jump to Delivered fills in
                        ' completion and collection as well. The two flags record which of those
                        ' stamps this call made.
                        If IsNothing(prescription.Completed) Then
                            prescription.Completed = statusDate
                            prescription.CompletedBy = userId
                            sendCompletedNotes = True
                        End If
                        If IsNothing(prescription.Collected) Then
                            prescription.Collected = statusDate
                            prescription.CollectedBy = userId
                            sendRequestedNotes = True
                        End If
                        If IsNothing(prescription.Delivered) Then
                            prescription.Delivered = statusDate
                            prescription.DeliveredBy = userId
                        End If
                        prescription.Status = Prescription.PrescriptionStatus.Delivered
                        calcPrescriptionTargetCompletionTime(prescription, statusDate, SuspendDuration)
                        responseText = My.Resources.DisplayResources.Delivered

                        Dim collectedNotes As List(Of Note) = Nothing
                        Dim completedNotes As List(Of Note) = Nothing
                        Dim deliveredNotes As List(Of Note) = Nothing
                        Dim user As PTSUser = Nothing

                        ' With bypassRequiredNotes set, no notes of any trigger are sent, though
                        ' all the date stamps above still apply.
                        If Not bypassRequiredNotes Then
                            If sendCompletedNotes Then
                                completedNotes = db.getNotesForPrescriptionTypeSendTrigger(prescription.PrescriptionTypeId, PrescriptionTypeNote.SendTriggers.Completion)
                            End If
                            If sendRequestedNotes Then
                                collectedNotes = db.getNotesForPrescriptionTypeSendTrigger(prescription.PrescriptionTypeId, PrescriptionTypeNote.SendTriggers.Collection)
                            End If
                            deliveredNotes = db.getNotesForPrescriptionTypeSendTrigger(prescription.PrescriptionTypeId, PrescriptionTypeNote.SendTriggers.Delivery)
                            user = db.GetUserDetails(userId, False)

                            If sendCompletedNotes AndAlso Not IsNothing(completedNotes) Then
                                'Send Completed Notes
                                For Each n In completedNotes
                                    NotesController.NoteWithPrescription(New PTSAPINote() With {.dateRecorded = statusDate, .NoteId = n.NoteID, .targetId = prescription.PrescriptionID, .targetType = TargetTypes.Prescription, .Text = n.Text, .userBarcode = user.UserName}, prescription, True)
                                Next
                            End If
                            If sendRequestedNotes AndAlso Not IsNothing(collectedNotes) Then
                                'Send Collected Notes
                                For Each n In collectedNotes
                                    ' Collection notes here follow the same choice between
                                    ' supplied and default notes as in the Collected case.
                                    If Not IsNothing(sendTriggerNotes) Then
                                        If Not IsNothing(sendTriggerNotes.Where(Function(a) a.NoteId = n.NoteID).FirstOrDefault) Then
                                            Dim note = sendTriggerNotes.Where(Function(a) a.NoteId = n.NoteID).FirstOrDefault
                                            NotesController.NoteWithPrescription(New PTSAPINote() With {.dateRecorded = note.dateRecorded, .DrugDispensedId = note.DrugDispensedId, .DrugRequestedId = note.DrugRequestedId, .noteDate = note.noteDate, .noteFreeText = note.noteFreeText, .NoteId = note.NoteId, .signaturePTSUserID = note.signaturePTSUserID, .signatureText = note.signatureText, .signatureType = note.signatureType, .targetId = prescription.PrescriptionID, .targetType = note.targetType, .Text = note.Text, .userBarcode = note.userBarcode}, prescription, True)
                                        Else
                                            NotesController.NoteWithPrescription(New PTSAPINote() With {.dateRecorded = statusDate, .NoteId = n.NoteID, .targetId = prescription.PrescriptionID, .targetType = TargetTypes.Prescription, .Text = n.Text, .userBarcode = user.UserName}, prescription, True)
                                        End If
                                    Else
                                        NotesController.NoteWithPrescription(New PTSAPINote() With {.dateRecorded = statusDate, .NoteId = n.NoteID, .targetId = prescription.PrescriptionID, .targetType = TargetTypes.Prescription, .Text = n.Text, .userBarcode = user.UserName}, prescription, True)
                                    End If
                                Next
                            End If
                            If sendRequestedNotes AndAlso Not IsNothing(collectedNotes) Then
                                'Don't send delivered notes that were already sent as collected notes
                                For Each n In collectedNotes
                                    If Not IsNothing(deliveredNotes) Then
                                        ' Matching is by NoteID, so a note configured for both the
                                        ' collection and delivery triggers is posted once, as a
                                        ' collection note. Example: collection notes 3 and 4 with
                                        ' delivery notes 4 and 9 leave only 9 to send below.
                                        If Not IsNothing(deliveredNotes.Where(Function(a) a.NoteID = n.NoteID).FirstOrDefault) Then
                                            Dim note = deliveredNotes.Where(Function(a) a.NoteID = n.NoteID).FirstOrDefault
                                            deliveredNotes.Remove(note)
                                        End If
                                    End If
                                Next
                            End If

                            ' deliveredNotes is fetched on every request that does not bypass
                            ' notes, so this loop runs even when Delivered was already set before
                            ' this call.
                            For Each n In deliveredNotes
                                If IsNothing(sendTriggerNotes) AndAlso deliveredNotes.Count > 0 Then
                                    'Use the default delivery notes
                                    NotesController.NoteWithPrescription(New PTSAPINote() With {.dateRecorded = statusDate, .NoteId = n.NoteID, .targetId = prescription.PrescriptionID, .targetType = TargetTypes.Prescription, .Text = n.Text, .userBarcode = user.UserName}, prescription, True)
                                ElseIf Not IsNothing(sendTriggerNotes.Where(Function(a) a.NoteId = n.NoteID).FirstOrDefault) Then
                                    'Use the notes supplied by the requestor
                                    Dim note = sendTriggerNotes.Where(Function(a) a.NoteId = n.NoteID).First
                                    NotesController.NoteWithPrescription(New PTSAPINote() With {.dateRecorded = note.dateRecorded, .DrugDispensedId = note.DrugDispensedId, .DrugRequestedId = note.DrugRequestedId, .noteDate = note.noteDate, .noteFreeText = note.noteFreeText, .NoteId = note.NoteId, .signaturePTSUserID = note.signaturePTSUserID, .signatureText = note.signatureText, .signatureType = note.signatureType, .targetId = prescription.PrescriptionID, .targetType = note.targetType, .Text = note.Text, .userBarcode = note.userBarcode}, prescription, True)
                                Else
                                    'Note in sendTriggerNotes from HTTP request was not found - use default Note values from database
                                    NotesController.NoteWithPrescription(New PTSAPINote() With {.dateRecorded = statusDate, .NoteId = n.NoteID, .targetId = prescription.PrescriptionID, .targetType = TargetTypes.Prescription, .Text = n.Text, .userBarcode = user.UserName}, prescription, True)
                                End If
                            Next
                        End If
                    Case Prescription.PrescriptionStatus.Incomplete
                        ' Started notes are sent only for a placeholder (Pending) prescription or
                        ' when the request supplied notes. A plain move back to Incomplete from a
                        ' later status sends none.
                        If prescription.Status = Prescription.PrescriptionStatus.Pending Or (Not IsNothing(sendTriggerNotes) AndAlso sendTriggerNotes.Count > 0) Then
                            'Send Started notes
                            Dim notes As List(Of Note) = Nothing
                            Dim user As PTSUser = Nothing
                            ' Start-trigger notes come from the prescription type's configuration;
                            ' the user lookup supplies the barcode for default notes.
                            notes = db.getNotesForPrescriptionTypeSendTrigger(prescription.PrescriptionTypeId, PrescriptionTypeNote.SendTriggers.Start)
                            user = db.GetUserDetails(userId, False)
                            ' Started and StartedBy are set once only. On that first start,
                            ' the prescription type decides whether the target time is
                            ' recalculated. On any later move to Incomplete,
                            ' RecalculateTargetCompletionTime keeps its default of True.
                            If IsNothing(prescription.Started) Then
                                prescription.Started = statusDate
                                prescription.StartedBy = userId
                                RecalculateTargetCompletionTime = prescription.PrescriptionType.RecalculateTargetCompletionTimeOnStart
                            End If

                            For Each n In notes
                                ' bypassRequiredNotes acts differently on the two paths. With
                                ' supplied notes, a configured note that was not supplied is
                                ' skipped entirely when bypassing. With no supplied notes,
                                ' bypassing skips only configured notes that require user input
                                ' and still sends the rest with defaults. Example: configured
                                ' notes 1 (needs input) and 2, no supplied notes and bypass on, so
                                ' only note 2 is posted.
                                If Not IsNothing(sendTriggerNotes) AndAlso sendTriggerNotes.Count > 0 Then
                                    If Not IsNothing(sendTriggerNotes.Where(Function(a) a.NoteId = n.NoteID).FirstOrDefault) Then
                                        'Record information
                                        Dim note = sendTriggerNotes.Where(Function(a) a.NoteId = n.NoteID).First
                                        NotesController.NoteWithPrescription(New PTSAPINote() With {.dateRecorded = note.dateRecorded, .DrugDispensedId = note.DrugDispensedId, .DrugRequestedId = note.DrugRequestedId, .noteDate = note.noteDate, .requestedNoteDate = note.requestedNoteDate, .requiredNoteDate = note.requiredNoteDate, .noteFreeText = note.noteFreeText, .NoteId = note.NoteId, .signaturePTSUserID = note.signaturePTSUserID, .signatureText = note.signatureText, .signatureType = note.signatureType, .targetId = prescription.PrescriptionID, .targetType = note.targetType, .Text = note.Text, .userBarcode = note.userBarcode}, prescription, True)
                                    ElseIf Not bypassRequiredNotes Then
                                        'Note in sendTriggerNotes from HTTP request was not found - use default Note values from database
                                        NotesController.NoteWithPrescription(New PTSAPINote() With {.dateRecorded = statusDate, .NoteId = n.NoteID, .targetId = prescription.PrescriptionID, .targetType = TargetTypes.Prescription, .Text = n.Text, .userBarcode = user.UserName}, prescription, True)
                                    End If
                                Else
                                    'sendTriggerNotes doesn't contain any notes, just dispensary generated default notes
                                    If bypassRequiredNotes = False Or n.RequiresUserInput = False Then
                                        NotesController.NoteWithPrescription(New PTSAPINote() With {.dateRecorded = statusDate, .NoteId = n.NoteID, .targetId = prescription.PrescriptionID, .targetType = TargetTypes.Prescription, .Text = n.Text, .userBarcode = user.UserName}, prescription, True)
                                    End If
                                End If
                            Next
                        End If
                        ' Moving to Incomplete clears completion, collection, delivery and bag
                        ' data but keeps Started.
                        prescription.Completed = Nothing
                        prescription.Collected = Nothing
                        prescription.Delivered = Nothing

                        prescription.CompletedBy = Nothing
                        prescription.CollectedBy = Nothing
                        prescription.DeliveredBy = Nothing

                        prescription.Bag = Nothing
                        prescription.Bagged = Nothing
                        prescription.BaggedBy = Nothing

                        prescription.Status = Prescription.PrescriptionStatus.Incomplete
                        responseText = ""
                        If RecalculateTargetCompletionTime Then
                            calcPrescriptionTargetCompletionTime(prescription, statusDate, SuspendDuration)
                        End If

                    Case Prescription.PrescriptionStatus.Pending
                        ' Pending is the placeholder state. It clears Started as well, and it
                        ' does not recalculate the target completion time.
                        prescription.Started = Nothing
                        prescription.Completed = Nothing
                        prescription.Collected = Nothing
                        prescription.Delivered = Nothing

                        prescription.StartedBy = Nothing
                        prescription.CompletedBy = Nothing
                        prescription.CollectedBy = Nothing
                        prescription.DeliveredBy = Nothing

                        prescription.Bag = Nothing
                        prescription.Bagged = Nothing
                        prescription.BaggedBy = Nothing

                        prescription.Status = Prescription.PrescriptionStatus.Pending
                        ' Unlike Incomplete, Pending sends no notes and does set display text, so
                        ' dashboards are notified of it.
                        responseText = My.Resources.DisplayResources.Pending
                End Select
                ' The summary reads Dispensary, PrescriptionType and CurrentWard without null
                ' checks, so those navigation properties must resolve for any prescription passed
                ' in. Status reports the final stored status, not the requested one.
                ' CollectionStatusText and Flagged are filled in below.
                returnValue = New PTSAPIResponse With {.Prescription = New SimplePrescriptionAPI With {.DispensaryId = prescription.DispensaryId, .DispensaryDescription = prescription.Dispensary.Description, .PrescriptionId = prescription.PrescriptionID, .TypeId = prescription.PrescriptionTypeId, .TypeDescription = prescription.PrescriptionType.Description, .WardId = prescription.CurrentWardId, .WardDescription = prescription.CurrentWard.Description, .TicketNumber = prescription.formattedTicketNumber, .Status = prescription.Status}, .ResponseScannerText = responseText, .ResponseText = responseText, .WasError = False}
                ' Collection status text depends on the final status group and on the newest
                ' relevant note, taken as the one with the highest PrescriptionNoteID.
                Select Case prescription.Status
                    Case Prescription.PrescriptionStatus.Pending, Prescription.PrescriptionStatus.Incomplete
                        If Not IsNothing(prescription.PrescriptionNotes) Then
                            ' Pending and Incomplete prescriptions are judged by their newest
                            ' collection note.
                            Dim noteResult = prescription.PrescriptionNotes.Where(Function(pn) pn.Note.NoteType = Note.NoteTypes.Collection).OrderByDescending(Function(a) a.PrescriptionNoteID).FirstOrDefault
                            If Not IsNothing(noteResult) Then
                                ' FlagPatient decides the text. None gives the dispensary's
                                ' incomplete text, DispensaryCollectionStatusFlagged gives the
                                ' dispensary's flagged text, and NoteText gives the note's own
                                ' text; the last two also set Flagged. Any other flag value leaves
                                ' CollectionStatusText unset.
                                Select Case noteResult.FlagPatient
                                    Case Note.PatientFlagTypes.None
                                        returnValue.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusIncomplete
                                    Case Note.PatientFlagTypes.DispensaryCollectionStatusFlagged
                                        returnValue.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusFlagged
                                        returnValue.Prescription.Flagged = True
                                    Case Note.PatientFlagTypes.NoteText
                                        returnValue.Prescription.CollectionStatusText = noteResult.Text
                                        returnValue.Prescription.Flagged = True
                                    Case Else
                                End Select
                            Else
                                returnValue.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusIncomplete
                            End If
                        Else
                            returnValue.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusIncomplete
                        End If
                    Case Prescription.PrescriptionStatus.Suspended, Prescription.PrescriptionStatus.Cancelled
                        If Not IsNothing(prescription.PrescriptionNotes) Then
                            ' For suspended or cancelled prescriptions, the newest suspension,
                            ' cancellation, error-with-suspension or error-with-cancellation note
                            ' decides, with the same flag rules as above.
                            Dim noteResult = prescription.PrescriptionNotes.Where(Function(pn) pn.Note.NoteType = Note.NoteTypes.Suspension Or pn.Note.NoteType = Note.NoteTypes.Cancellation Or pn.Note.NoteType = Note.NoteTypes.ErrorWithSuspension Or pn.Note.NoteType = Note.NoteTypes.ErrorWithCancellation).OrderByDescending(Function(a) a.PrescriptionNoteID).FirstOrDefault
                            If Not IsNothing(noteResult) Then
                                Select Case noteResult.FlagPatient
                                    Case Note.PatientFlagTypes.None
                                        returnValue.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusIncomplete
                                    Case Note.PatientFlagTypes.DispensaryCollectionStatusFlagged
                                        returnValue.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusFlagged
                                        returnValue.Prescription.Flagged = True
                                    Case Note.PatientFlagTypes.NoteText
                                        returnValue.Prescription.CollectionStatusText = noteResult.Text
                                        returnValue.Prescription.Flagged = True
                                    Case Else
                                End Select
                            Else
                                returnValue.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusIncomplete
                            End If
                        Else
                            returnValue.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusIncomplete
                        End If
                    ' Finished statuses use the dispensary's ready text when the newest collection
                    ' note carries no flag.
                    Case Prescription.PrescriptionStatus.Complete, Prescription.PrescriptionStatus.Collected, Prescription.PrescriptionStatus.Delivered, Prescription.PrescriptionStatus.WaitingForCollection, Prescription.PrescriptionStatus.WaitingForDelivery
                        If Not IsNothing(prescription.PrescriptionNotes) Then
                            Dim noteResult = prescription.PrescriptionNotes.Where(Function(pn) pn.Note.NoteType = Note.NoteTypes.Collection).OrderByDescending(Function(a) a.PrescriptionNoteID).FirstOrDefault
                            If Not IsNothing(noteResult) Then
                                Select Case noteResult.FlagPatient
                                    Case Note.PatientFlagTypes.None
                                        returnValue.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusReady
                                    Case Note.PatientFlagTypes.DispensaryCollectionStatusFlagged
                                        returnValue.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusFlagged
                                        returnValue.Prescription.Flagged = True
                                    Case Note.PatientFlagTypes.NoteText
                                        returnValue.Prescription.CollectionStatusText = noteResult.Text
                                        returnValue.Prescription.Flagged = True
                                    Case Else
                                End Select
                            Else
                                ' With no collection note, or no PrescriptionNotes at all,
                                ' finished prescriptions get the ready text and are also marked
                                ' Flagged, unlike the other two status groups.
                                returnValue.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusReady
                                returnValue.Prescription.Flagged = True
                            End If
                        Else
                            returnValue.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusReady
                            returnValue.Prescription.Flagged = True
                        End If
                End Select

                If prescription.PrescriptionType.SendHL7StatusChangeMessages = True Then
                    ' VB does not allow a ByRef parameter inside a lambda, so the prescription is
                    ' placed in a local variable first. The HL7 work is queued on the thread pool
                    ' and may run after this method has returned; the response is already built
                    ' and does not wait for it.
                    Dim hl7Prescription = prescription
                    ThreadPool.QueueUserWorkItem(Sub() HL7StatusChange(hl7Prescription))
                End If

                ' Renrario is told only when the final status is WaitingForCollection,
                ' whichever status was requested.
                If prescription.PrescriptionType.RenrarioIntegration AndAlso prescription.Status = Prescription.PrescriptionStatus.WaitingForCollection Then
                    ' Queued the same way as the HL7 message, through a local variable holding the
                    ' ByRef parameter.
                    Dim renrarioPrescription = prescription
                    ThreadPool.QueueUserWorkItem(Sub() Renrario(renrarioPrescription))
                End If

                ' Dashboards are notified only when responseText is not empty. Incomplete, and
                ' direct requests for WaitingForCollection or WaitingForDelivery, leave it
                ' empty, so they push no update.
                If responseText <> "" Then HomepageHub.StatusChanged(returnValue)
                ' Failures inside a print attempt are swallowed, and nothing in this block changes
                ' returnValue; only LabelPrinted on the prescription can change.
                If printLabels = True Then

                    Dim LabelPrintStatusValue = New Nullable(Of PrescriptionType.LabelPrintStatus)
                    ' The print status comes from the requested status, not the stored one.
                    ' Example: requesting Complete for a type that records collection stores
                    ' WaitingForCollection but checks the Complete print flag. Requests for
                    ' Suspended, Cancelled, WaitingForCollection, WaitingForDelivery or Delivered
                    ' map to Nothing and print nothing.
                    Select Case status
                        Case Prescription.PrescriptionStatus.Collected
                            LabelPrintStatusValue = PrescriptionType.LabelPrintStatus.Collected
                        Case Prescription.PrescriptionStatus.Complete
                            LabelPrintStatusValue = PrescriptionType.LabelPrintStatus.Complete
                        Case Prescription.PrescriptionStatus.Incomplete
                            LabelPrintStatusValue = PrescriptionType.LabelPrintStatus.Incomplete
                        Case Prescription.PrescriptionStatus.Pending
                            LabelPrintStatusValue = PrescriptionType.LabelPrintStatus.Pending
                        Case Else
                            LabelPrintStatusValue = Nothing
                    End Select
                    If Not IsNothing(LabelPrintStatusValue) Then
                        ' This loop runs at most twice. The first pass prints for the
                        ' requested status. A second pass happens only when the prescription
                        ' ended up Incomplete, its type prints at Pending, and no label has
                        ' been printed yet. Any pass that gets as far as a print attempt
                        ' leaves the loop through an Exit While, whether or not it printed.
                        While True
                            ' The type's PrintLabelStatus is tested with HasFlag against the
                            ' current print status; when the type has no value, GetValueOrDefault
                            ' supplies the enum's default instead.
                            If Not IsNothing(LabelPrintStatusValue) AndAlso prescription.PrescriptionType.PrintLabelStatus.GetValueOrDefault.HasFlag(LabelPrintStatusValue) Then
                                Try
                                    ' The prescription's own printer is the starting point.
                                    Dim printerId As Integer = prescription.PrinterId
                                    'Get Default Printer
                                    If prescription.Printer.Path.ToUpper = "LOCAL" OrElse prescription.PrescriptionType.ReprintLabelPrinter = PrescriptionType.ReprintPrinters.PrescriptionPrinter Then
                                        If DontUseAutomatedDefault = False Then
                                            'Find default PTS or CCS printer associated with this logged in user
                                            printerId = PTSShared.GetAutomatedDefaultPrinterId(prescription.DispensaryId, prescription.PrescriptionTypeId, userId, prescription.PrescriptionType.LabelStyle)
                                        End If
                                    End If
                                    ' No label is printed unless a positive printer ID results,
                                    ' and the pass still ends with Exit While.
                                    If printerId > 0 Then
                                        Try
                                            'Print Labels
                                            Dim labelIds = New List(Of Integer)
                                            Dim LabelController = EventsController.CreateController(Of LabelController)(Nothing)
                                            Dim labelType As Label.LabelTypes
                                            ' One label number is made per dispensed item across
                                            ' all patients, numbered from 1. Example: patients
                                            ' with 2 and 3 items give 1,2,3,4,5. Patients whose
                                            ' item counts sum to 0 give no numbers, so nothing
                                            ' prints and LabelPrinted stays empty; with no
                                            ' patients, a single label 1 is printed.
                                            If Not IsNothing(prescription.Patients) AndAlso prescription.Patients.Count > 0 Then
                                                For i = 1 To prescription.Patients.Select(Function(p) p.NoOfItemsDispensed).Sum
                                                    'Print Labels for each item dispensed
                                                    labelIds.Add(i)
                                                Next
                                            Else
                                                labelIds.Add(1)
                                            End If
                                            If labelIds.Count > 0 Then
                                                Select Case prescription.PrescriptionType.LabelStyle
                                                    Case PrescriptionType.LabelStyles.CDForm
                                                        labelType = Label.LabelTypes.CDOrder
                                                    Case PrescriptionType.LabelStyles.Normal
                                                        labelType = Label.LabelTypes.PrescriptionLabel
                                                    Case PrescriptionType.LabelStyles.ReqForm
                                                        labelType = Label.LabelTypes.A4Requisition
                                                    Case PrescriptionType.LabelStyles.Stores
                                                        labelType = Label.LabelTypes.StoresLabel
                                                    ' Unrecognised label styles print as Normal labels.
                                                    Case Else
                                                        labelType = Label.LabelTypes.PrescriptionLabel
                                                End Select
                                                ' LabelPrinted is set before printing, so it stays
                                                ' set even if PrintLabels throws. Because of this, a
                                                ' first-pass Incomplete print also suppresses the
                                                ' Pending pass.
                                                prescription.LabelPrinted = Date.Now
                                                ' The label numbers are passed as one comma-joined
                                                ' string, and the dispensary's UseQRCodes setting is
                                                ' forwarded.
                                                LabelController.PrintLabels(labelType, prescription.PrescriptionID, String.Join(",", labelIds), printerId, prescription.Dispensary.UseQRCodes)
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    End If
                                    Exit While
                                Catch ex As Exception
                                    Exit While
                                End Try
                            End If

                            'Check if repeat labels needs to be printed
                            If prescription.Status = Prescription.PrescriptionStatus.Incomplete And prescription.PrescriptionType.PrintLabelStatus.GetValueOrDefault.HasFlag(PrescriptionType.LabelPrintStatus.Pending) AndAlso IsNothing(prescription.LabelPrinted) Then
                                LabelPrintStatusValue = PrescriptionType.LabelPrintStatus.Pending
                                'Loop back to the start and print the labels
                            Else
                                Exit While
                            End If
                        End While
                    End If
                End If

                ' The response carries the stored status and collection text; queued HL7 or
                ' Renrario work and label printing are not reported in it.
                Return returnValue
            Else
                ' A null prescription changes nothing and returns an error response with no
                ' prescription; its scanner and display texts are two display resources joined by
                ' a space.
                Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.No & " " & My.Resources.DisplayResources.Prescription, .ResponseText = My.Resources.DisplayResources.No & " " & My.Resources.DisplayResources.Prescription, .WasError = True}
            End If
        End Using
    End Function
#End Region

End Class
