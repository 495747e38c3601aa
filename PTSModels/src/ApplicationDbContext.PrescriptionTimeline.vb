' Builds the date-ordered timeline for one prescription by merging its activity events, its notes
' and its completion, collection and delivery times into one list of TimelineEvent objects. Events
' and notes are first projected into anonymous records, then copied into TimelineEvent instances.
' Note detail text comes from GetFormattedPrescriptionNoteText joined to
' GetPrescriptionMessageLabels. Headers name the recording user only when the current user's
' DISPENSARYSTAFF claim equals "True". After sorting by start time, each open suspension is closed
' at the start of the next event that ends it, or at the current time, and its detail text is
' rewritten to give the elapsed minutes.
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Data.SqlClient
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Returns the timeline for the given prescription as seen by the user with UserId. The staff
    ''' claim changes only header wording, not which items appear. An empty prescription with no
    ''' dates set gives an empty list.
    ''' </summary>
    Public Function GetPrescriptionTimeline(prescription As Prescription, UserId As String) As List(Of TimelineEvent)
        ' Every kind of item is gathered here in any order; ordering happens only after all
        ' sources are added.
        Dim _TimelineEvents As New List(Of TimelineEvent)

        Dim currentUser = GetUserDetails(UserId, False)
        ' Compared below against the literal string "True". Any other value, including a missing
        ' claim, gives the shorter headers without "recorded by" names.
        Dim DispensaryStaff As String = GetUserClaimValue(currentUser, "DISPENSARYSTAFF")

        'Start with events
        Dim _Events = (From e In prescription.Events Select e). _
                                          Select(Function(a) New With {.HeaderText = a.Activity.Description,
                                                .DetailText = a.PTSUser.Name,
                                                .Started = a.Started,
                                                .Ended = a.Ended,
                                                .TimelineEventType = TimelineEvent.TimelineEventTypes.WaitingForActivity,
                                                .RelatedObjectId = a.EventID}).ToList
        ' Every activity event becomes WaitingForActivity, not Activity. So in the suspension scan
        ' below, a plain event never closes a suspension.
        Dim _eventTimelineEvents = (From a In _Events Select New TimelineEvent With {.DetailText = a.DetailText, .Ended = a.Ended, .HeaderText = a.HeaderText, .RelatedObjectId = a.RelatedObjectId, .Started = a.Started, .TimelineEventType = a.TimelineEventType})
        _TimelineEvents.AddRange(_eventTimelineEvents)

        'and notes
        Dim QueuedSuspendOrCancelNoteRolePermission = (From n In NoteRolePermissions
                                                       Where n.JobRoleID = currentUser.JobRoleID And
                            n.Permission > 0).Select(Function(n) n.NoteID).ToList

        ' Both branches build the same records. The only difference is that staff headers append
        ' the "recorded by" resource and the recorder's name.
        If DispensaryStaff = "True" Then
            ' A note counts as patient contacted when its e-mail or text message status is Pending
            ' or Sent, or when it is a System note. Cancellation notes are typed Activity, so they
            ' can end a suspension. The three error kinds, including ErrorWithSuspension, become
            ' NoteError. Only Suspension notes become NoteSuspend. Ended is left empty so the
            ' suspension pass can fill it in.
            Dim PrescriptionNotes = (From no In prescription.PrescriptionNotes Where no.PrescriptionNoteID).Select(Function(no) New With {.DetailText = no.Text,
                                                             .RelatedUserId = no.RecordedByID,
                                                             .PatientContacted = (no.PatientEMailMessageStatus = PrescriptionNote.NoteMessageStatus.Pending Or
                                                                    no.PatientEMailMessageStatus = PrescriptionNote.NoteMessageStatus.Sent Or
                                                                    no.PatientTextMessageStatus = PrescriptionNote.NoteMessageStatus.Pending Or
                                                                     no.PatientTextMessageStatus = PrescriptionNote.NoteMessageStatus.Sent Or
                                                                    no.Note.NoteType = Note.NoteTypes.System),
                                                             .Ended = Nothing,
                                                             .Icon = no.Icon,
                                                             .IconColour = no.IconColour,
                                                             .HeaderText = If(no.Note.NoteType = Note.NoteTypes.System, no.Text, no.Note.AbbreviatedText) & " " & My.Resources.DisplayResources.RecordedBy & " " &
                                                              no.recordedByUser.Name,
                                                             .RelatedObjectId = no.PrescriptionNoteID,
                                                             .Started = no.DateRecorded,
                                                             .TimelineEventType = If(no.Note.NoteType = Note.NoteTypes.Cancellation, TimelineEvent.TimelineEventTypes.Activity,
                                                             If(no.Note.NoteType = Note.NoteTypes.ErrorOnly Or no.Note.NoteType = Note.NoteTypes.ErrorWithCancellation Or no.Note.NoteType = Note.NoteTypes.ErrorWithSuspension, TimelineEvent.TimelineEventTypes.NoteError,
                                                             If(no.Note.NoteType = Note.NoteTypes.Suspension, TimelineEvent.TimelineEventTypes.NoteSuspend,
                                                             If(no.Note.NoteType = Note.NoteTypes.System, TimelineEvent.TimelineEventTypes.System,
                                                             TimelineEvent.TimelineEventTypes.Note))))}).ToList

            ' The anonymous DetailText is not used here. Detail is rebuilt per note by ID, with
            ' signature markup and suspend duration from GetFormattedPrescriptionNoteText,
            ' followed by the message labels.
            _TimelineEvents.AddRange((From a In PrescriptionNotes Select New TimelineEvent With {.DetailText = GetFormattedPrescriptionNoteText(a.RelatedObjectId) & GetPrescriptionMessageLabels(a.RelatedObjectId),
                                                                                            .Ended = a.Ended,
                                                                                            .HeaderText = a.HeaderText,
                                                                                            .RelatedObjectId = a.RelatedObjectId,
                                                                                            .Started = a.Started,
                                                                                            .TimelineEventType = a.TimelineEventType,
                                                                                            .Icon = a.Icon,
                                                                                            .IconColour = a.IconColour,
                                                                                            .PatientContacted = a.PatientContacted,
                                                                                            .RelatedUserId = a.RelatedUserId}))
        Else
            ' System notes show their own text as the header. Every other type shows the note's
            ' AbbreviatedText, with no recorder name.
            Dim PrescriptionNotes = (From no In prescription.PrescriptionNotes Where no.PrescriptionNoteID).Select(Function(no) New With {.DetailText = no.Text,
                                                             .RelatedUserId = no.RecordedByID,
                                                             .PatientContacted = (no.PatientEMailMessageStatus = PrescriptionNote.NoteMessageStatus.Pending Or
                                                                    no.PatientEMailMessageStatus = PrescriptionNote.NoteMessageStatus.Sent Or
                                                                    no.PatientTextMessageStatus = PrescriptionNote.NoteMessageStatus.Pending Or
                                                                     no.PatientTextMessageStatus = PrescriptionNote.NoteMessageStatus.Sent Or
                                                                    no.Note.NoteType = Note.NoteTypes.System),
                                                             .Ended = Nothing,
                                                             .Icon = no.Icon,
                                                             .IconColour = no.IconColour,
                                                             .HeaderText = If(no.Note.NoteType = Note.NoteTypes.System, no.Text, no.Note.AbbreviatedText),
                                                             .RelatedObjectId = no.PrescriptionNoteID,
                                                             .Started = no.DateRecorded,
                                                             .TimelineEventType = If(no.Note.NoteType = Note.NoteTypes.Cancellation, TimelineEvent.TimelineEventTypes.Activity,
                                                             If(no.Note.NoteType = Note.NoteTypes.ErrorOnly Or no.Note.NoteType = Note.NoteTypes.ErrorWithCancellation Or no.Note.NoteType = Note.NoteTypes.ErrorWithSuspension, TimelineEvent.TimelineEventTypes.NoteError,
                                                             If(no.Note.NoteType = Note.NoteTypes.Suspension, TimelineEvent.TimelineEventTypes.NoteSuspend,
                                                             If(no.Note.NoteType = Note.NoteTypes.System, TimelineEvent.TimelineEventTypes.System,
                                                             TimelineEvent.TimelineEventTypes.Note))))}).ToList

            ' Same conversion as the staff branch, so both kinds of user get the same detail text.
            _TimelineEvents.AddRange((From a In PrescriptionNotes Select New TimelineEvent With {.DetailText = GetFormattedPrescriptionNoteText(a.RelatedObjectId) & GetPrescriptionMessageLabels(a.RelatedObjectId),
                                                                                            .Ended = a.Ended,
                                                                                            .HeaderText = a.HeaderText,
                                                                                            .RelatedObjectId = a.RelatedObjectId,
                                                                                            .Started = a.Started,
                                                                                            .TimelineEventType = a.TimelineEventType,
                                                                                            .Icon = a.Icon,
                                                                                            .IconColour = a.IconColour,
                                                                                            .PatientContacted = a.PatientContacted,
                                                                                            .RelatedUserId = a.RelatedUserId}))
        End If

        'and completion
        If Not IsNothing(prescription.Completed) Then
            ' Completion is a point in time: Started and Ended are both the completed date.
            ' RelatedObjectId is 0 because no single record backs it.
            Dim _Completion = New TimelineEvent With {.DetailText = "",
                                                         .Ended = prescription.Completed.Value,
                                                         .HeaderText = My.Resources.DisplayResources.Completed &
                                                         If(DispensaryStaff = "True", " " & My.Resources.DisplayResources.RecordedBy & " " &
                                                         prescription.CompletedByUser.Name, ""),
                                                         .RelatedObjectId = 0,
                                                         .Started = prescription.Completed.Value,
                                                         .TimelineEventType = TimelineEvent.TimelineEventTypes.Completion}
            ' Added before sorting, so its place in the list comes from its date alone.
            _TimelineEvents.Add(_Completion)
        End If

        'and collection
        If Not IsNothing(prescription.Collected) Then
            ' Unlike completion, collection records who collected it in RelatedUserId.
            ' PatientContacted is forced to False.
            Dim _Collection = New TimelineEvent With {.DetailText = "",
                                                         .Ended = prescription.Collected.Value,
                                                         .RelatedUserId = prescription.CollectedBy,
                                                         .PatientContacted = False,
                                                         .HeaderText = My.Resources.DisplayResources.Collected &
                                                         If(DispensaryStaff = "True", " " & My.Resources.DisplayResources.RecordedBy & " " &
                                                         prescription.CollectedByUser.Name, ""),
                                                         .RelatedObjectId = 0,
                                                         .Started = prescription.Collected.Value,
                                                         .TimelineEventType = TimelineEvent.TimelineEventTypes.Collection}
            _TimelineEvents.Add(_Collection)
        End If

        'and delivery
        If Not IsNothing(prescription.Delivered) Then
            ' Built the same way as collection, but from the delivered date and the user who
            ' delivered it.
            Dim _Delivery = New TimelineEvent With {.DetailText = "",
                                                         .Ended = prescription.Delivered.Value,
                                                         .RelatedUserId = prescription.DeliveredBy,
                                                         .PatientContacted = False,
                                                         .HeaderText = My.Resources.DisplayResources.Delivered &
                                                         If(DispensaryStaff = "True", " " & My.Resources.DisplayResources.RecordedBy & " " &
                                                         prescription.DeliveredByUser.Name, ""),
                                                         .RelatedObjectId = 0,
                                                         .Started = prescription.Delivered.Value,
                                                         .TimelineEventType = TimelineEvent.TimelineEventTypes.Delivery}
            _TimelineEvents.Add(_Delivery)
        End If

        'sort into date order
        _TimelineEvents = _TimelineEvents.OrderBy(Function(a) a.Started).ToList

        'for any suspension note with no end date, add an end date based on next event
        For NEvent As Integer = 0 To _TimelineEvents.Count - 1
            ' Only NoteSuspend items qualify. Their Ended is always empty at this point because
            ' notes were built with Ended = Nothing.
            If _TimelineEvents(NEvent).TimelineEventType = TimelineEvent.TimelineEventTypes.NoteSuspend AndAlso IsNothing(_TimelineEvents(NEvent).Ended) Then
                ' Stays empty when nothing later in the list can end this suspension.
                Dim _AdvanceEnd As Nullable(Of DateTime) = Nothing
                'find end point
                For AdvanceEvent As Integer = NEvent + 1 To _TimelineEvents.Count - 1
                    ' The closing types are Activity (a cancellation note), Collection,
                    ' Completion, Delivery, or another Suspension. Because the list is sorted, the
                    ' first match is the earliest one after this note.
                    If _TimelineEvents(AdvanceEvent).TimelineEventType = TimelineEvent.TimelineEventTypes.Activity Or
                        _TimelineEvents(AdvanceEvent).TimelineEventType = TimelineEvent.TimelineEventTypes.Collection Or
                        _TimelineEvents(AdvanceEvent).TimelineEventType = TimelineEvent.TimelineEventTypes.Completion Or
                        _TimelineEvents(AdvanceEvent).TimelineEventType = TimelineEvent.TimelineEventTypes.Delivery Or
                        _TimelineEvents(AdvanceEvent).TimelineEventType = TimelineEvent.TimelineEventTypes.NoteSuspend Then
                        ' For example, a suspension started at 10:00 followed by a cancellation
                        ' note at 10:45 gets Ended = 10:45.
                        _AdvanceEnd = _TimelineEvents(AdvanceEvent).Started
                        Exit For
                    End If
                Next
                ' Only a suspension with a closing event gets its detail text rewritten. A
                ' still-open one keeps the configured-duration text from
                ' GetFormattedPrescriptionNoteText.
                If _AdvanceEnd.HasValue Then
                    _TimelineEvents(NEvent).Ended = _AdvanceEnd.Value
                    ' For note items, RelatedObjectId holds the PrescriptionNoteID, so the note
                    ' can be fetched again from the database.
                    Dim TimelineEventNoteID As Integer = _TimelineEvents(NEvent).RelatedObjectId
                    'so is this precise date, or a resume date only
                    Dim mNote = PrescriptionNotes.Where(Function(n) n.PrescriptionNoteID = TimelineEventNoteID).Include(Function(no) no.Note).FirstOrDefault
                    ' This second check reads the type from the database record, not from the
                    ' timeline type assigned above.
                    If mNote.Note.NoteType = Note.NoteTypes.ErrorWithSuspension Or mNote.Note.NoteType = Note.NoteTypes.Suspension Then
                        ' This replaces the formatted text, message labels included, with the
                        ' note's raw text. The actual elapsed time is then appended in place of
                        ' the configured suspend duration.
                        _TimelineEvents(NEvent).DetailText = PrescriptionNotes.Where(Function(n) n.PrescriptionNoteID = TimelineEventNoteID).Select(Function(n) n.Text).FirstOrDefault
                        ' Under one minute, "~" in the resource text becomes "< 1" rather than 0.
                        ' In the 10:00 to 10:45 example, "~" becomes 45.
                        If DateDiff(DateInterval.Minute, _TimelineEvents(NEvent).Started, _TimelineEvents(NEvent).Ended.Value) < 1 Then
                            _TimelineEvents(NEvent).DetailText &= ". " & My.Resources.DisplayResources.SuspensionTimelineText.Replace("~", "< 1")
                        Else
                            _TimelineEvents(NEvent).DetailText &= ". " & My.Resources.DisplayResources.SuspensionTimelineText.Replace("~", DateDiff(DateInterval.Minute, _TimelineEvents(NEvent).Started, _TimelineEvents(NEvent).Ended.Value).ToString)
                        End If
                    End If
                Else
                    ' With no later closing event, the suspension is shown as running until the
                    ' moment the timeline is built.
                    _TimelineEvents(NEvent).Ended = DateTime.Now
                End If
            End If
        Next

        'and reorder
        _TimelineEvents = _TimelineEvents.OrderBy(Function(a) a.Started).ToList
        ' Start times are not changed by the suspension pass, so this final sort keeps the earlier
        ' order.
        Return _TimelineEvents
    End Function

    ''' <summary>
    ''' Builds display text for one prescription note, looked up by ID in the PrescriptionNotes set.
    ''' It is called once per note, so building a timeline issues one lookup for each note.
    ''' </summary>
    Private Function GetFormattedPrescriptionNoteText(prescriptionNoteID As Integer) As String
        ' Always overwritten below; the text is either substituted or copied as it stands.
        Dim FormattedText As String = ""
        Dim _Note = PrescriptionNotes.Where(Function(n) n.PrescriptionNoteID = prescriptionNoteID).FirstOrDefault
        ' A "|" in the note text marks where the recorder's signature markup goes. Text without
        ' one is used unchanged.
        If _Note.Text.Contains("|") Then
            ' Every "|" becomes the signature markup. Its height="64" attribute gains an inline
            ' style that aligns the image with the top of the text. If the signature lacks that
            ' exact attribute text, it is inserted unchanged.
            FormattedText = _Note.Text.Replace("|", _Note.Signature.Replace("height=""64""", "height=""64"" style=""vertical-align:text-top;"""))
        Else
            FormattedText = _Note.Text
        End If
        ' Only suspension-type notes get this suffix. It uses the note template's configured
        ' SuspendDuration, not the measured time; GetPrescriptionTimeline may later replace the
        ' whole text for closed suspensions.
        If _Note.Note.NoteType = Note.NoteTypes.ErrorWithSuspension Or _Note.Note.NoteType = Note.NoteTypes.Suspension Then
            FormattedText &= ". " & My.Resources.DisplayResources.SuspensionTimelineText.Replace("~", _Note.Note.SuspendDuration.ToString)
        End If

        ' Returned as markup, ready to be joined with the message labels in
        ' GetPrescriptionTimeline.
        Return FormattedText
    End Function


End Class
