Imports System.Data.Entity
Imports PTSModels
Imports PTS.My.Resources
Imports System.Web.Http
Imports System.Threading
Imports System.Web
Imports System.Runtime.CompilerServices

Partial Public Class EventsController
    Inherits ApiController
#Region "Private Functions"

    ''' <summary>
    ''' Decides whether an activity may be recorded against a prescription, and returns a response
    ''' with WasError False and the text "Event can be recorded" when it may. The prescription's
    ''' status picks the rule. Cancelled, Pending, Incomplete and the restart window are checked
    ''' against the prescription's own data, and the step order comes from its type's scanning
    ''' sequence. The method reads data and writes nothing.
    ''' </summary>
    Private Function CanEventBeRecorded(prescription As Prescription, activity As Activity, activitydatetime As Date) As PTSAPIResponse
        Dim result As PTSAPIResponse = Nothing
        ' These two default messages are returned when a sequence check fails without setting its
        ' own text, for example when the activity is not in the type's scanning sequence.
        Dim errormessage As String = DisplayResources.InvalidActivity
        Dim scannermessage As String = DisplayResources.InvalidActivityScanner
        ' The Do block runs once. It exists so that the null checks can leave early with Exit Do
        ' and still reach the single Return at the end.
        Do
            'no point carrying on in there is no activity!
            If IsNothing(activity) Then
                ' A missing activity is checked before the prescription, so a scan with neither
                ' gets the unknown-activity message.
                result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.UnknownActivityScanner, .ResponseText = DisplayResources.UnknownActivity, .WasError = True}
                Exit Do
            End If

            'no point carrying on in there is no prescription!
            If IsNothing(prescription) Then
                result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.UnknownPrescriptionScanner, .ResponseText = DisplayResources.UnknownPrescription, .WasError = True}
                Exit Do
            End If

            ' Each status branch sets result. The Case Else catches every status not listed, so
            ' result is never left Nothing once a prescription is present.
            Select Case prescription.Status
                ' The refusal carries the prescription summary so the caller can show which
                ' patient, ward and dispensary it belongs to.
                Case Prescription.PrescriptionStatus.Cancelled
                    'yes only manually reinstated
                    result = New PTSAPIResponse With {
                                .Prescription = New SimplePrescriptionAPI With {.PatientDescription = prescription.Patients.FirstOrDefault.FullName,
                                            .PrescriptionId = prescription.PrescriptionID,
                                            .TypeId = prescription.PrescriptionTypeId,
                                            .WardId = prescription.CurrentWardId,
                                            .TypeDescription = prescription.PrescriptionType.Description,
                                            .WardDescription = prescription.CurrentWard.Description,
                                            .DispensaryId = prescription.DispensaryId,
                                            .DispensaryDescription = prescription.Dispensary.Description
                                             },
                                 .ResponseScannerText = DisplayResources.ActivityCancelledPresScanner,
                                 .ResponseText = DisplayResources.ActivityCancelledPres,
                                 .WasError = True
                             }

                ' Only activity id 1 is accepted in this status. Any other activity is refused
                ' with the pending texts and the prescription summary.
                Case Prescription.PrescriptionStatus.WaitingForCollection
                    'Yes new activity i.e. start, can be recorded
                    If activity.ActivityID = 1 Then
                        result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = "", .ResponseText = "Event can be recorded", .WasError = False}
                    Else
                        'Otherwise no
                        result = New PTSAPIResponse With {
                                    .Prescription = New SimplePrescriptionAPI With {.PatientDescription = prescription.Patients.FirstOrDefault.FullName,
                                                .PrescriptionId = prescription.PrescriptionID,
                                                .TypeId = prescription.PrescriptionTypeId,
                                                .WardId = prescription.CurrentWardId,
                                                .TypeDescription = prescription.PrescriptionType.Description,
                                                .WardDescription = prescription.CurrentWard.Description,
                                                .DispensaryId = prescription.DispensaryId,
                                                .DispensaryDescription = prescription.Dispensary.Description
                                                 },
                                     .ResponseScannerText = DisplayResources.ActivityPendingScanner,
                                     .ResponseText = DisplayResources.ActivityPending,
                                     .WasError = True
                                 }
                    End If

                ' The last activity is the event with the latest Started time, not the one most
                ' recently saved.
                Case Prescription.PrescriptionStatus.Incomplete, Prescription.PrescriptionStatus.Pending
                    'Could if waiting for current activity or if not a waiting activity
                    Dim lastactivity = prescription.Events.OrderBy(Function(e) e.Started).LastOrDefault
                    Dim completedactivities = New List(Of Integer)
                    Dim resultsetup As Boolean = False

                    ' With no events at all, the else branch below applies the same activity id 1
                    ' rule as the waiting-for-collection status.
                    If Not IsNothing(lastactivity) Then

                        ' The step is the last activity's Sequence in this prescription type.
                        ' FirstOrDefault gives 0 when that activity is not in the sequence, so
                        ' every listed step counts as ahead of it.
                        Dim CurrentActivitySequencestep =
                            (From s In prescription.PrescriptionType.PrescriptionTypeScanningSequences
                             Where s.ActivityId = lastactivity.ActivityID
                             Select s.Sequence).FirstOrDefault

                        'take account of waiting activity
                        If lastactivity.IsWaiting Then
                            ' A waiting last activity counts as not yet done. If the last event is
                            ' step 3 and waiting, the current step becomes 2, so scanning step 3
                            ' again falls into the skipped-steps branch, which accepts step 3 as
                            ' the next step.
                            CurrentActivitySequencestep -= 1
                        End If

                        ' The goal step is 0 when the scanned activity is not in this type's
                        ' sequence, because Sequence values are integers and FirstOrDefault
                        ' returns 0 on no match.
                        Dim CheckGoalActivitySequencestep =
                            (From s In prescription.PrescriptionType.PrescriptionTypeScanningSequences
                             Where s.ActivityId = activity.ActivityID
                             Select s.Sequence).FirstOrDefault

                        ' A goal step of 0 is refused with the default InvalidActivity texts,
                        ' because no message was set for this case.
                        If CheckGoalActivitySequencestep = 0 Then
                            'cannot equal zeros...didn't find it...? no reason for that?
                            resultsetup = False
                        ElseIf CheckGoalActivitySequencestep < CurrentActivitySequencestep Then
                            'not going backwards
                            If lastactivity.Started > activitydatetime Then
                                'cannot be before last activity start time
                                errormessage = DisplayResources.ActivityInProgress.Replace("{0}", activity.Description).Replace("{1}", prescription.PrescriptionID.ToString)
                                ' Going back to an earlier step is allowed unless its time is
                                ' earlier than the last event's start. With the current step at 4,
                                ' the goal at 2 and a scan time before the last start, the scan is
                                ' refused. A time after the last start allows it.
                                scannermessage = DisplayResources.ActivityInProgressScanner.Replace("{0}", activity.Description).Replace("{1}", prescription.PrescriptionID.ToString)
                                resultsetup = False
                            Else
                                resultsetup = True
                            End If
                        ElseIf CheckGoalActivitySequencestep = CurrentActivitySequencestep Then
                            ' A pending prescription may repeat its current step without further
                            ' checks.
                            If prescription.Status = Prescription.PrescriptionStatus.Pending Then
                                resultsetup = True
                            Else
                                'if we are delayed i.e. waiting -only allowed to stay on the same one if the activity is optional
                                If (From s In prescription.PrescriptionType.PrescriptionTypeScanningSequences
                                    Where s.ActivityId = activity.ActivityID
                                    Select s.IsOptional).FirstOrDefault Then
                                    'it;s optional so go ahead
                                    resultsetup = True
                                Else
                                    ' An incomplete prescription that repeats a step that is not
                                    ' optional gets the in-progress message, naming the activity
                                    ' and the prescription id.
                                    errormessage = DisplayResources.ActivityInProgress.Replace("{0}", activity.Description).Replace("{1}", prescription.PrescriptionID.ToString)
                                    scannermessage = DisplayResources.ActivityInProgressScanner.Replace("{0}", activity.Description).Replace("{1}", prescription.PrescriptionID.ToString)
                                    resultsetup = False
                                End If

                            End If
                        Else
                            'we have skipped a step(s)..(therefore consider optional ones completed as can also skip the hidden ones)
                            '  try to determine if any of the skipped steps have been completed by continuing back through the sequence until we find the last completed step

                            ' add the steps after the current one, up to the first that is not optional
                            For Each [step] In prescription.PrescriptionType.PrescriptionTypeScanningSequences.OrderBy(Function(o) o.Sequence).Where(Function(x) x.Sequence > CurrentActivitySequencestep)
                                ' The steps after the current one are taken in Sequence order, and
                                ' each is added up to and including the first step that is not
                                ' optional. With the current step at 2, step 3 optional, step 4
                                ' required and step 5 after it, the list holds steps 3 and 4.
                                ' Scanning step 4 is allowed, and scanning step 5 is refused.
                                completedactivities.Add([step].ActivityId)
                                ' The step that is not optional is added before the loop exits, so
                                ' the next required step is always one that may be recorded.
                                If Not [step].IsOptional Then Exit For
                            Next

                            'compare current activityID with any event  in completed activities

                            If completedactivities.Contains(activity.ActivityID) Then
                                resultsetup = True
                            Else
                                'we have skipped a step that have not been done
                                Dim Missedactivity =
                                    (From s In prescription.PrescriptionType.PrescriptionTypeScanningSequences
                                     Where s.Sequence = CurrentActivitySequencestep + 1
                                     Select s.Activity.Description).FirstOrDefault
                                ' The message names the step directly after the current one, even
                                ' if that step is optional and the step actually missing is
                                ' further on.
                                errormessage = DisplayResources.MissingActivity.Replace("{0}", Missedactivity).Replace("{1}", prescription.PrescriptionID)
                                scannermessage = DisplayResources.MissingActivityScanner.Replace("{0}", Missedactivity).Replace("{1}", prescription.PrescriptionID)
                                resultsetup = False
                            End If

                        End If
                        ' Only the Incomplete and Pending branch sets its result through this
                        ' flag. The other statuses assign result directly.
                        If resultsetup Then
                            result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = "", .ResponseText = "Event can be recorded", .WasError = False}
                        Else
                            result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = scannermessage, .ResponseText = errormessage, .WasError = True}
                        End If
                    Else

                        'is supposedly pending..but a start event exists...try and process
                        If activity.ActivityID = 1 Then
                            ' Pending or incomplete with no events only admits activity id 1. The
                            ' refusal here carries no prescription summary, unlike the
                            ' waiting-for-collection refusal.
                            result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = "", .ResponseText = "Event can be recorded", .WasError = False}
                        Else
                            'Otherwise no
                            result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.ActivityPendingScanner, .ResponseText = DisplayResources.ActivityPending, .WasError = True}
                        End If
                    End If

                Case Prescription.PrescriptionStatus.Complete, Prescription.PrescriptionStatus.Suspended
                    ' A complete or suspended prescription may restart for RestartDays days after
                    ' completion. With RestartDays 7, a prescription completed 3 days ago is
                    ' accepted and one completed 10 days ago is refused.
                    If (DateDiff(DateInterval.Day, prescription.Completed.Value, Date.Now()) <= prescription.PrescriptionType.RestartDays) Then
                        'yes within cumulative days for restart so allow the event 
                        result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = "", .ResponseText = "Event can be recorded", .WasError = False}
                    Else
                        ' The refusal shows the prescription id and the completion date in short
                        ' date form in both the screen and the scanner texts.
                        result = New PTSAPIResponse With {
                                .Prescription = Nothing,
                                .ResponseScannerText = DisplayResources.ActivityPrescriptionCompleteScanner.Replace("{0}", prescription.PrescriptionID).Replace("{1}", prescription.Completed.Value.ToShortDateString),
                                .ResponseText = DisplayResources.ActivityPrescriptionComplete.Replace("{0}", prescription.PrescriptionID).Replace("{1}", prescription.Completed.Value.ToShortDateString),
                                .WasError = True
                            }
                    End If
                Case Else 'deleted, paused
                    'Nope...all out of here
                    result = New PTSAPIResponse With {
                            .Prescription = Nothing,
                            .ResponseScannerText = DisplayResources.ActivityPrescriptionNotInDispensaryScanner.Replace("{0}", prescription.PrescriptionID),
                            .ResponseText = DisplayResources.ActivityPrescriptionNotInDispensary.Replace("{0}", prescription.PrescriptionID),
                            .WasError = True
                        }
            End Select
            ' Leaves the single pass after the Select, so the Loop line is never used to repeat.
            Exit Do
        Loop
        Return result

    End Function

    ''' <summary>
    ''' Saves a new event, moves a pending prescription to incomplete, queues the follow-up work,
    ''' prints labels when the final step is reached and returns the response for the scan.
    ''' CanEventBeRecorded is expected to have approved the scan first, because this method performs
    ''' no sequence checks.
    ''' </summary>
    Private Function ProcessEvent(prescription As Prescription, activity As Activity, userId As String, started As DateTime) As PTSAPIResponse
        Dim result As PTSAPIResponse

        Try
            ' The event is declared outside the Using block so that the queued work item can read
            ' its EventID after the context is disposed.
            Dim newevent As [Event] = Nothing
            Dim simpleprescription As SimplePrescriptionAPI = Nothing
            'Start and end a new event
            Using db As New ApplicationDbContext()
                'if there is a prescription....create an event and if needs changing after, then change the status
                newevent = New [Event] With {.ActivityID = activity.ActivityID, .IsWaiting = False, .PTSUserID = userId, .Started = started}
                ' With no prescription the event is still saved, with no prescription id set.
                If Not IsNothing(prescription) Then newevent.PrescriptionID = prescription.PrescriptionID

                db.Events.Add(newevent)
                ' The event is saved before the status change and before the work item is queued,
                ' so its generated EventID is set by the time ProcessPreviousEvents is given it.
                db.SaveChanges()

                If Not IsNothing(prescription) Then
                    ' The first activity recorded on a booked-in prescription starts it.
                    If prescription.Status = Prescription.PrescriptionStatus.Pending Then
                        ' Only Pending moves to Incomplete here, using the new event's user and
                        ' start time. Other statuses are left as they are.
                        ChangePrescriptionStatus(prescription.PrescriptionID, Prescription.PrescriptionStatus.Incomplete, newevent.PTSUserID, newevent.Started, Nothing, False, True, False, False, 0)
                    End If
                    ' The summary is built while the context is still open. It becomes the
                    ' Prescription of the success response.
                    simpleprescription = db.GetSimplePrescriptionDetails(prescription, "", True, "", False, True)
                End If
            End Using
            'close the previous events and queue the next step in a background thread
            ThreadPool.QueueUserWorkItem(Sub() ProcessPreviousEvents(newevent.EventID, newevent.PrescriptionID, newevent.ActivityID, userId, started))
            'check for last event in sequence and if instant, if labelstyle is barcode print labels now
            If Not IsNothing(prescription) Then
                ' The activity id of the highest Sequence step, or 0 when the type has no steps.
                ' In that case no real activity matches and no labels are printed.
                Dim lastactivity =
                        (prescription.PrescriptionType.PrescriptionTypeScanningSequences.OrderByDescending(Function(a) a.Sequence).Select(Function(a) a.ActivityId)).FirstOrDefault
                ' Labels are printed only when the recorded activity is instant, is the last step,
                ' and the type's PrintLabelStatus includes Complete.
                If activity.Instant And activity.ActivityID = lastactivity Then
                    'last activity in sequence must be instant
                    If prescription.PrescriptionType.PrintLabelStatus.GetValueOrDefault.HasFlag(PrescriptionType.LabelPrintStatus.Complete) Then
                        'labels to print
                        Dim labelcontroller = EventsController.CreateController(Of Controllers.LabelController)(Nothing)
                        Dim printerToUse As Integer = prescription.PrinterId
                        ' The prescription's own printer is replaced by the automated default when
                        ' the type asks for it or when that printer's path is "LOCAL", compared
                        ' without regard to case.
                        If prescription.PrescriptionType.ReprintLabelPrinter = PrescriptionType.ReprintPrinters.AutomatedDefault OrElse prescription.Printer.Path.ToUpper = "LOCAL" Then
                            printerToUse = PTSShared.GetAutomatedDefaultPrinterId(prescription.DispensaryId, prescription.PrescriptionTypeId, userId, prescription.PrescriptionType.LabelStyle)
                        End If
                        Dim labelnumbers As New List(Of Integer)
                        Dim labeltype As Label.LabelTypes
                        'how to handle item labels and charts ie. multiple labels!
                        If Not IsNothing(prescription.Patients) Then
                            ' One label number is made per item dispensed, summed over all
                            ' patients. Two patients with 3 and 2 items give "1,2,3,4,5". A total
                            ' of 0 gives an empty list, and printing is then skipped.
                            For count = 1 To prescription.Patients.Select(Function(p) p.NoOfItemsDispensed).Sum
                                labelnumbers.Add(count)
                            Next
                        Else
                            ' Without a patient collection a single label, number 1, is printed.
                            labelnumbers.Add(1)
                        End If
                        If labelnumbers.Count > 0 Then
                            ' Any label style not listed falls back to the prescription label
                            ' type, the same as Normal.
                            Select Case prescription.PrescriptionType.LabelStyle
                                Case PrescriptionType.LabelStyles.Stores
                                    labeltype = Label.LabelTypes.StoresLabel
                                Case PrescriptionType.LabelStyles.Normal
                                    labeltype = Label.LabelTypes.PrescriptionLabel
                                Case PrescriptionType.LabelStyles.CDForm
                                    labeltype = Label.LabelTypes.CDOrder
                                Case PrescriptionType.LabelStyles.ReqForm
                                    labeltype = Label.LabelTypes.A4Requisition
                                Case Else
                                    labeltype = Label.LabelTypes.PrescriptionLabel

                            End Select
                            ' The label numbers are passed as one comma-separated string.
                            labelcontroller.PrintLabels(labeltype, prescription.PrescriptionID, String.Join(",", labelnumbers), printerToUse, prescription.Dispensary.UseQRCodes)
                        End If

                    End If
                End If
            End If

            ' The alert arguments are evaluated when the work item runs on a pool thread, not when
            ' it is queued. A failure there does not reach this method's Catch.
            If Not IsNothing(prescription) Then
                ThreadPool.QueueUserWorkItem(
                    Sub()
                        SendPPMAlert(UpdateEventCount(prescription),
                                     DefaultPTSuser(),
                                     prescription.Dispensary.Description,
                                     prescription.CurrentWard.Description,
                                     prescription.Dispensary.Description,
                                     prescription.PrescriptionType.Description,
                                     prescription.PrescriptionID,
                                     prescription.Events.Count,
                                     activity.Description)
                    End Sub)
            Else
                ThreadPool.QueueUserWorkItem(
                    Sub()
                        ' Without a prescription only the activity description is passed, and
                        ' every other alert field is Nothing.
                        SendPPMAlert(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, activity.Description)
                    End Sub)
            End If

            If Not IsNothing(prescription) Then

                ' The HL7 message is queued only for prescription types that enable it, and it
                ' runs after this method has returned.
                If prescription.PrescriptionType.SendHL7ActivityChangeMessages Then
                    'send relevant hl7 activity change
                    ThreadPool.QueueUserWorkItem(Sub() HL7Alert(prescription))
                End If
                ' The scanner text joins the description and resource with no space between them,
                ' while the screen text puts a space between them.
                result = New PTSAPIResponse With {.Prescription = simpleprescription, .ResponseScannerText = activity.Description & DisplayResources.ValidEventScanner, .ResponseText = activity.Description & " " & DisplayResources.ValidEvent, .WasError = False}
            Else
                result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = activity.Description & DisplayResources.ValidEventScanner, .ResponseText = activity.Description & " " & DisplayResources.ValidEvent, .WasError = False}
            End If
        Catch ex As Exception

            ' Logging failures are swallowed so that the error response below is always built.
            Try
                'send to elmah
                Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
            Catch exInner As Exception
                'eat the exception as if elmah errors, we don't care!
            End Try

            ' An error after SaveChanges leaves the new event stored even though the response
            ' reports a failure. The exception message is appended to the system-error texts.
            If Not IsNothing(prescription) Then
                result = New PTSAPIResponse _
                            With {.Prescription = _
                                        New SimplePrescriptionAPI With {.PatientDescription = prescription.Patients.FirstOrDefault.FullName,
                                            .PrescriptionId = prescription.PrescriptionID,
                                            .TypeId = prescription.PrescriptionTypeId,
                                            .WardId = prescription.CurrentWardId,
                                            .TypeDescription = prescription.PrescriptionType.Description,
                                            .WardDescription = prescription.CurrentWard.Description,
                                            .DispensaryId = prescription.DispensaryId,
                                            .DispensaryDescription = prescription.Dispensary.Description
                                             },
                            .ResponseScannerText = DisplayResources.SystemErrorScanner & ex.Message,
                            .ResponseText = DisplayResources.SystemError & ex.Message,
                            .WasError = True
                        }
            Else
                result = New PTSAPIResponse _
                                            With {
                            .Prescription = Nothing,
                            .ResponseScannerText = DisplayResources.SystemErrorScanner & ex.Message,
                            .ResponseText = DisplayResources.SystemError & ex.Message,
                            .WasError = True
                                    }

            End If
        End Try
        ' Result is set on the success path and on both error paths before it is returned.
        Return result

    End Function

#End Region

End Class
