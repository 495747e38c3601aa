' Records what follows a scan for the event just saved. It closes the events this scan ends, moves
' a prescription on to its next scanning activity or marks it complete, and pushes live updates
' through HomepageHub. All edits share one ApplicationDbContext and are saved once at the end.
' ArchiveEvents runs only when a prescription was completed during the call.
Imports System.Data.Entity
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web
Imports System.Web.Mvc
Imports PTSModels
Imports NHapi.Model.V27.Message
Imports System.Threading

Partial Public Class EventsController
    Inherits System.Web.Http.ApiController

#Region "Process Previous Events"
    ''' <summary>
    ''' NonAction keeps Web API from exposing this as a route. Callers pass the new event's id, the
    ''' scanned activity and the scan time, and that time becomes the end time of every event closed
    ''' here.
    ''' </summary>
    <System.Web.Http.NonAction()>
    Private Sub ProcessPreviousEvents(eventId As Integer, prescriptionId As Integer?, activityId As Integer, userId As String, started As DateTime)
        ' This is set only where a prescription is moved to Complete, and it decides whether
        ' ArchiveEvents runs after the save.
        Dim endPreviousPrescription As Boolean = False
        Using _context As New ApplicationDbContext
            Try
                'perhaps we should only return the last event added for this prescription as well because this way we get if we have a 2nd skip
                Dim activity = _context.Activities.Where(Function(a) a.ActivityID = activityId).FirstOrDefault()

                'Getting if the prevoius event should end the presc or not
                If activity.Instant Then
                    'this was an instant scan so we want to close the event associated with it
                    Dim prevEvent = _context.GetEventWithPrescriptionDetails(eventId)
                    ' An instant activity has no duration, so its own event is closed at the
                    ' moment it started.
                    prevEvent.Ended = started
                    ' With no prescription the instant event is a special scan, handled in the
                    ' Else branch below.
                    If IsNothing(prevEvent.Prescription) = False Then
                        'do we want to add an event because this is also the last activity
                        Dim lastDay = prevEvent.Prescription.Events.OrderBy(Function(o) o.EventID).LastOrDefault.Activity.ActivityID
                        ' This takes the last entry in the sequence collection's order, not the
                        ' highest Sequence value.
                        Dim lastSeq = prevEvent.Prescription.PrescriptionType.PrescriptionTypeScanningSequences.LastOrDefault.ActivityId
                        ' The prescription moves on only while its newest event, by EventID, is
                        ' not on the final activity of its sequence.
                        If lastDay <> lastSeq Then
                            'yes add an event for the next activity
                            Dim seq = prevEvent.Prescription.PrescriptionType.PrescriptionTypeScanningSequences.Where(Function(e) e.ActivityId = activityId).Select(Function(s) s.Sequence).FirstOrDefault + 1
                            ' If the scanned activity sits at sequence 2, seq is 3 and this picks
                            ' the activity at sequence 3. If it is absent from the sequences,
                            ' FirstOrDefault gives 0 and seq becomes 1, the first activity.
                            Dim nextActivityID = prevEvent.Prescription.PrescriptionType.PrescriptionTypeScanningSequences.Where(Function(n) n.Sequence = seq).OrderBy(Function(n) n.Sequence).FirstOrDefault.ActivityId
                            ' The new event waits for the next activity and starts exactly when
                            ' the previous one ended.
                            Dim evnt As New [Event] With {.ActivityID = nextActivityID, .IsWaiting = True, .PTSUserID = userId, .PrescriptionID = prescriptionId, .Started = prevEvent.Ended}
                            _context.Events.Add(evnt)

                            ' This broadcasts the "waiting for" message to connected homepage
                            ' clients, built from the next activity's description.
                            Dim response As New PTSAPIResponse
                            response.Prescription = _context.GetSimplePrescriptionDetails(prevEvent.Prescription)
                            response.ResponseScannerText = ""
                            response.ResponseText = My.Resources.DisplayResources.WaitingFor & " " & _context.Activities.Where(Function(a) a.ActivityID = nextActivityID).Select(Function(a) a.Description).FirstOrDefault & " " & My.Resources.DisplayResources.ValidEvent
                            response.WasError = False
                            HomepageHub.EventRecorded(response)

                        Else
                            'end this presc and log this last event as complete
                            ChangePrescriptionStatus(prevEvent.Prescription, Prescription.PrescriptionStatus.Complete, started, userId)
                            endPreviousPrescription = True
                        End If
                    Else
                        ' For an instant scan with no prescription, every dispensary of that
                        ' event's user ends its responsible pharmacist, and clients are told.
                        For Each Dispensary In prevEvent.PTSUser.UserDispensaries
                            _context.EndResponsiblePharmacistForDispensary(Dispensary.DispensaryID, userId)
                        Next
                        HomepageHub.ResponsiblePharmacistChanged(New PTSAPIResponse With {.ResponseScannerText = My.Resources.DisplayResources.ResponsiblePharmacistChangedScanner, .ResponseText = My.Resources.DisplayResources.ResponsiblePharmacistChanged, .WasError = False})
                    End If
                End If

                'send a realtime update
                If IsNothing(prescriptionId) = False Then
                    Dim err As String = ""
                    Dim thisPresc = _context.GetPrescriptionDetails(prescriptionId, err, False)
                    ' Every other open event on this prescription is closed at the scan time.
                    ' EventID 0 is skipped, because Entity Framework gives an added event that id
                    ' until SaveChanges runs.
                    For Each event1 In thisPresc.Events.OrderBy(Function(o) o.Started)
                        If event1.EventID <> eventId And IsNothing(event1.Ended) And event1.EventID <> 0 Then
                            event1.Ended = started
                        End If
                    Next
                    ' This uses the same last-activity test as above.
                    Dim lastDay = thisPresc.Events.OrderBy(Function(o) o.EventID).LastOrDefault.Activity.ActivityID

                    Dim lastSeq = thisPresc.PrescriptionType.PrescriptionTypeScanningSequences.LastOrDefault.ActivityId

                    If lastDay <> lastSeq Then
                        ' Status is compared as a number, so only statuses above 1 drop back to
                        ' Incomplete.
                        If thisPresc.Status > 1 Then
                            ChangePrescriptionStatus(thisPresc, Prescription.PrescriptionStatus.Incomplete, started, userId)
                        End If
                    End If

                Else
                    'we got a special event and don't have a prescription to update
                    Dim response As New PTSAPIResponse
                    response.Prescription = Nothing
                    ' With no prescription, the scanner text is the description of the user's
                    ' default dispensary.
                    response.ResponseScannerText = _context.GetUserDetails(userId, False).UserDispensaries.Where(Function(d) d.isDefault = True).Select(Function(d) d.Dispensary.Description).FirstOrDefault
                    response.ResponseText = activity.Description & " " & My.Resources.DisplayResources.ValidEvent
                    response.WasError = False
                    HomepageHub.EventRecorded(response)
                End If

                'get the previous event
                Dim prevEvent2 = _context.GetPreviousEventWithPrescriptionDetails(userId, eventId)

                ' The previous event is the one this user scanned before eventId, and it is closed
                ' at the current scan time.
                If IsNothing(prevEvent2) = False Then
                    prevEvent2.Ended = started
                    If IsNothing(prevEvent2.Prescription) = False Then
                        If IsNothing(prescriptionId) Then
                            ' A Nothing prescriptionId would make the <> comparison below evaluate
                            ' to Nothing, which If treats as False. Using -1 makes a
                            ' prescription-less scan always count as a different prescription.
                            prescriptionId = -1
                        End If
                        ' The previous prescription is moved on only when this scan belongs to
                        ' another prescription, or to none.
                        If prevEvent2.Prescription.PrescriptionID <> prescriptionId Then
                            'do we want to add an event because this is also the last activity
                            Dim lastDay = prevEvent2.Prescription.Events.OrderBy(Function(o) o.EventID).LastOrDefault.Activity.ActivityID
                            Dim lastSeq = prevEvent2.Prescription.PrescriptionType.PrescriptionTypeScanningSequences.LastOrDefault.ActivityId
                            If lastDay <> lastSeq Then
                                'yes add an event for the next activity
                                Dim seq = prevEvent2.Prescription.PrescriptionType.PrescriptionTypeScanningSequences.Where(Function(e) e.ActivityId = prevEvent2.ActivityID).Select(Function(s) s.Sequence).FirstOrDefault + 1
                                ' The next sequence here comes from the previous event's own
                                ' activity, not the activity just scanned.
                                Dim nextActivityID = prevEvent2.Prescription.PrescriptionType.PrescriptionTypeScanningSequences.OrderBy(Function(o) o.Sequence).Where(Function(n) n.Sequence = seq).FirstOrDefault.ActivityId
                                Dim evnt As New [Event] With {.ActivityID = nextActivityID, .IsWaiting = True, .PTSUserID = userId, .PrescriptionID = prevEvent2.Prescription.PrescriptionID, .Started = prevEvent2.Ended}
                                _context.Events.Add(evnt)

                                Dim response As New PTSAPIResponse
                                response.Prescription = _context.GetSimplePrescriptionDetails(prevEvent2.Prescription)
                                response.ResponseScannerText = ""
                                response.ResponseText = My.Resources.DisplayResources.WaitingFor & " " & _context.Activities.Where(Function(a) a.ActivityID = nextActivityID).Select(Function(a) a.Description).FirstOrDefault & " " & My.Resources.DisplayResources.ValidEvent
                                response.WasError = False
                                HomepageHub.EventRecorded(response)
                                ' The HL7 message is sent on a thread-pool thread, so the request
                                ' does not wait for it.
                                If prevEvent2.Prescription.PrescriptionType.SendHL7ActivityChangeMessages Then
                                    'send the hl7 message in a background thread
                                    ThreadPool.QueueUserWorkItem(Sub(state) SendHL7ActivityChangeMessage(evnt))
                                End If
                            Else
                                'do we want to end this prescription because this was the last activity
                                ChangePrescriptionStatus(prevEvent2.Prescription, Prescription.PrescriptionStatus.Complete, started, userId)
                                ' The previous prescription was on its last activity, so
                                ' completing it triggers archiving after the save.
                                endPreviousPrescription = True
                            End If
                        End If
                    End If
                End If
                Try
                    ' Changes are saved before archiving, and archiving runs only when a
                    ' prescription was completed in this call. Failures here go to ELMAH.
                    _context.SaveChanges()
                    If endPreviousPrescription Then
                        _context.ArchiveEvents()
                    End If
                Catch ex As Exception
                    ' global error logging
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch ex2 As Exception

                    End Try
                End Try
            Catch ex As Exception
                ' Logging failures are swallowed, so error handling itself never throws out of
                ' this method.
                Try
                    ' global error logging
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch ex2 As Exception

                End Try
                ' Changes tracked before the failure are still saved, so closed events and status
                ' changes made before the exception persist.
                Try
                    _context.SaveChanges()
                Catch ex2 As Exception
                    ' global error logging
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex2)
                    Catch ex3 As Exception

                    End Try
                End Try
            End Try
        End Using
    End Sub
#End Region

End Class
