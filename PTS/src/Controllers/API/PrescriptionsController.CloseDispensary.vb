Imports System.Data.Entity
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Results
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports PTSModels

Namespace Controllers.API
    Partial Public Class PrescriptionsController
        Inherits System.Web.Http.ApiController


        ''' <summary>
        ''' API End point to close a dispensary, i.e. record dispensary closing activities that may be 
        ''' left outstanding
        ''' </summary>
        ''' <param name="DispensaryId">Unique identifier for the dispensary</param>
        ''' <param name="userIDorBarcode">Barcode or UserID of user recording closure</param>
        ''' <returns>Summary of activities recorded against multiple prescriptions</returns>
        ''' <remarks>This activity will attempt to work out what activities are pending,and create these notes for when 
        ''' prescriptions should have had them recorded, the user that records must have ENDOFDAY permission</remarks>
        <HttpPost()>
        <Route("api/prescriptions/CloseDispensary")>
        Function CloseDispensary(DispensaryId As Integer, userIDorBarcode As String) As PTSAPIResponse
            Using db As New ApplicationDbContext()
                ' If no dispensary is found for the id, the method falls to the "Invalid
                ' Dispensary" response at the end.
                Dim dispensary = db.GetDispensary(DispensaryId)
                Dim notesController As New NotesController()
                Dim eventsController As New EventsController()
                Dim sSummary = ""


                Dim iCountProcessed = 0
                Dim errors As New List(Of String)
                If Not IsNothing(dispensary) Then
                    ' Closing is refused while the dispensary reports itself open. The reply gives
                    ' its next closing time so the user knows when to retry.
                    If dispensary.IsOpen(Date.MinValue) Then
                        Dim response As New PTSAPIResponse()
                        response.Prescription = Nothing
                        response.ResponseScannerText = "Dispensary|is open until|" & dispensary.NextClosingTime(Date.MinValue).ToShortTimeString
                        response.ResponseText = "Dispensary is open until " & dispensary.NextClosingTime(Date.MinValue).ToShortTimeString
                        response.WasError = True
                        Return response
                    End If
                    ' The supplied value is first looked up as a user id. Only if that finds
                    ' nobody is it tried as a barcode.
                    Dim user = db.GetUserDetails(userIDorBarcode, False)
                    If IsNothing(user) Then
                        user = db.GetUserDetailsFromBarcode(userIDorBarcode, False)
                    End If
                    If Not IsNothing(user) Then
                        ' The ENDOFDAY claim must have exactly the string value "True". Any other
                        ' value, or no value, gives the permission error.
                        If db.GetUserClaimValue(user, "ENDOFDAY") = "True" Then

                            ' These are the prescription types with at least one note triggered by
                            ' dispensary closing. Distinct stops a type with several such notes
                            ' from appearing more than once.
                            Dim openScripts = (From p In db.PrescriptionTypes From n In p.PrescriptionTypeNotes Where
                                               n.SendTrigger = PrescriptionTypeNote.SendTriggers.DispensaryClosing
                                               Select p.PrescriptionTypeID).Distinct.ToArray

                            'look for closing procedures to record
                            Dim open As Date = Now.Date
                            ' Only incomplete prescriptions for this dispensary that were started
                            ' since midnight today are considered.
                            Dim prescriptions = db.Prescriptions.Where(
                                Function(p) p.Status = Prescription.PrescriptionStatus.Incomplete And
                                            p.DispensaryId = DispensaryId And
                                            p.Started >= open).ToList

                            ' The closing-activity pass runs only when the dispensary has a
                            ' closing activity configured.
                            If Not IsNothing(dispensary.DispensaryClosingActivityID) Then
                                For Each prescription In prescriptions
                                    ' An action is due once now is later than the previous closing
                                    ' time plus the type's delay in minutes, or when today is one
                                    ' of the dispensary's bank holidays. For example, a 17:30
                                    ' closing with a 15-minute delay becomes due after 17:45.
                                    If DateTime.Now > DateAdd(DateInterval.Minute, prescription.PrescriptionType.dispensaryCloseNotesDelay, dispensary.PreviousClosingTime(Date.MinValue)) Or dispensary.BankHolidays.Where(Function(day) day.Date = open).Count > 0 Then
                                        ' Prescriptions with no events, or whose last event is
                                        ' waiting, are skipped. Skipped prescriptions count as
                                        ' neither processed nor failed.
                                        If prescription.Events.Any() AndAlso Not prescription.Events.Select(Function(a) a).LastOrDefault.IsWaiting Then
                                            Try
                                                Dim lastEvent = prescription.Events.Select(Function(a) a).LastOrDefault()
                                                ' The closing activity is recorded under the user of
                                                ' the prescription's last event, not the user
                                                ' performing the closure.
                                                Dim response As PTSAPIResponse = eventsController.RecordEvent(New PTSAPIEvent With {
                                                    .activityId = dispensary.DispensaryClosingActivityID,
                                                    .dateRecorded = Now(),
                                                    .targetId = prescription.PrescriptionID,
                                                    .targetType = TargetTypes.Prescription,
                                                    .userBarcode = lastEvent.PTSUser.UserName
                                                })
                                                ' Failures are collected and the loop continues, so
                                                ' one bad prescription does not stop the rest.
                                                If response.WasError Then
                                                    errors.Add(response.ResponseText)
                                                Else
                                                    iCountProcessed += 1
                                                End If
                                            Catch ex As Exception
                                                ' An exception, for example from a last event
                                                ' without a PTSUser, is recorded as an error message
                                                ' in the same way.
                                                errors.Add(ex.Message)
                                            End Try
                                        End If
                                    End If
                                Next
                                ' The counts are processed over attempted. For example, 3
                                ' successes and 1 error give "3/4".
                                sSummary = "Successfully recorded " &
                                        db.GetActivity(dispensary.DispensaryClosingActivityID).Description &
                                        " against " &
                                        iCountProcessed & "/" &
                                        (iCountProcessed + errors.Count()) & " " &
                                        My.Resources.DisplayResources.Prescriptions & "<br/>"
                                If errors.Count > 0 Then
                                    sSummary &= "Errors were: " & String.Join(", ", errors) & "<br/>"
                                End If
                                ' The counters are reset because this pass's results are already
                                ' in sSummary. The later success or failure decision therefore
                                ' covers only the note and pharmacist steps.
                                errors.Clear()
                                iCountProcessed = 0
                            End If


                            ' Look for any checks to add close timing checks to, check any that have not been ended early
                            prescriptions = db.Prescriptions.Where(
                                Function(p) p.Status = Prescription.PrescriptionStatus.Incomplete And
                                            p.DispensaryId = DispensaryId And
                                            p.Started >= open).ToList
                            ' The prescription query was run again just before this loop, so
                            ' prescriptions whose status changed in the previous pass drop out.
                            For Each openId As Integer In openScripts
                                ' These are the closing-triggered notes defined on this
                                ' prescription type.
                                Dim notesToAdd = (From n In db.GetPrescriptionType(openId).PrescriptionTypeNotes Where n.SendTrigger = PrescriptionTypeNote.SendTriggers.DispensaryClosing).Select(Function(m) m.NoteID).ToArray
                                For Each prescription In prescriptions.Where(Function(p) p.PrescriptionTypeId = openId).ToList
                                    ' Can only record once per prescription, so if already recorded then disregard
                                    For Each openNoteId In notesToAdd
                                        ' Each closing note is posted at most once per
                                        ' prescription. Repeating the closure later does not
                                        ' duplicate notes that are already present.
                                        If prescription.PrescriptionNotes.Where(
                                                Function(n) n.NoteId = openNoteId).Count = 0 Then
                                            ' The same due-time rule as the closing-activity pass
                                            ' decides whether the note can be posted yet.
                                            If DateTime.Now > DateAdd(DateInterval.Minute, prescription.PrescriptionType.dispensaryCloseNotesDelay, dispensary.PreviousClosingTime(Date.MinValue)) Or dispensary.BankHolidays.Where(Function(day) day.Date = open).Count > 0 Then
                                                ' Unlike the closing activity, these notes are
                                                ' posted under the closing user's name.
                                                Dim response As PTSAPIResponse = notesController.PostNote(New PTSAPINote With {
                                                    .dateRecorded = Now(),
                                                    .NoteId = openNoteId,
                                                    .targetId = prescription.PrescriptionID,
                                                    .userBarcode = user.UserName,
                                                    .targetType = TargetTypes.Prescription
                                                })
                                                ' The count is per note, not per prescription. For
                                                ' example, 2 prescriptions with 2 due notes each
                                                ' count as 4.
                                                If Not response.WasError Then
                                                    iCountProcessed += 1
                                                Else
                                                    errors.Add(response.ResponseText)
                                                End If
                                            End If
                                        End If

                                    Next
                                Next
                            Next

                            ' The user's current responsible-pharmacist entries are ended only for
                            ' this dispensary. Entries for other dispensaries are left in place.
                            Dim responsiblePharmacists = db.GetCurrentResponsiblePharmacistsForUser(user.Id)
                            For Each responsiblePharmacist In responsiblePharmacists
                                If responsiblePharmacist.DispensaryID = DispensaryId Then
                                    Try
                                        ' An entry with no PTSUser is passed over without being
                                        ' ended or reported.
                                        If Not IsNothing(responsiblePharmacist.PTSUser) Then
                                            eventsController.EndResponsiblePharmacist(New PTSAPIResponsiblePharmacist With {
                                                .dateRecorded = Now(),
                                                .dispensaryId = responsiblePharmacist.DispensaryID,
                                                .recordedByBarcode = user.UserName,
                                                .responsiblePharmacistBarcode = responsiblePharmacist.PTSUser.UserName
                                            })
                                            ' Each ended entry adds a line to the summary.
                                            sSummary &= responsiblePharmacist.PTSUser.Name & " is no longer the " & My.Resources.DisplayResources.ResponsiblePharmacist & "<br/>"
                                        End If
                                    Catch ex As Exception
                                        ' A failure to end an entry adds an error but does not
                                        ' change iCountProcessed.
                                        errors.Add(ex.Message)
                                    End Try
                                Else
                                    ' Do not remove other dispensary's RPs - not in transaction though as ends also do 
                                    ' so ending but not starting another will result in RP removed from right dispensary
                                End If
                            Next
                            ' Errors with nothing processed give WasError True. Errors with some
                            ' processed give a partial success that lists the errors. No errors at
                            ' all counts as success, even when nothing was processed.
                            If errors.Count > 0 Then
                                If iCountProcessed = 0 Then
                                    Dim response As New PTSAPIResponse()
                                    response.Prescription = Nothing
                                    response.ResponseScannerText = sSummary & "Failed to|process all|" & errors.Count & " " & My.Resources.DisplayResources.PrescriptionAbbreviation
                                    response.ResponseText = sSummary & "Failed to process all " & errors.Count & " " & My.Resources.DisplayResources.Prescriptions & ": " & String.Join(", ", errors)
                                    ' not closed and errors
                                    response.WasError = True
                                    Return response
                                Else
                                    Dim response As New PTSAPIResponse()
                                    response.Prescription = Nothing
                                    ' The summary's "<br/>" breaks become "|" here, so they show
                                    ' as line breaks on the scanner.
                                    response.ResponseScannerText = sSummary.Replace("<br/>", "|") & "Successfully processed " & iCountProcessed & "/" & (iCountProcessed + errors.Count) & " " & My.Resources.DisplayResources.PrescriptionAbbreviation
                                    response.ResponseText = sSummary & "Successfully processed " & iCountProcessed & "/" & (iCountProcessed + errors.Count) & " " & My.Resources.DisplayResources.Prescriptions & ". Errors were: " & String.Join(", ", errors)
                                    response.WasError = False
                                    Return response
                                End If
                            Else
                                Dim response As New PTSAPIResponse()
                                response.Prescription = Nothing
                                ' When no errors remain, the summary is followed by the number
                                ' processed in the note step.
                                response.ResponseScannerText = sSummary.Replace("<br/>", "|") & "Successfully|processed|" & iCountProcessed & " " & My.Resources.DisplayResources.PrescriptionAbbreviation
                                response.ResponseText = sSummary & "Successfully processed " & iCountProcessed & " " & My.Resources.DisplayResources.Prescriptions
                                response.WasError = False
                                Return response
                            End If
                        Else
                            Dim response As New PTSAPIResponse()
                            response.Prescription = Nothing
                            response.ResponseScannerText = "Invalid Permissions"
                            ' The message names the user, so whoever scanned can see whose
                            ' permission is missing.
                            response.ResponseText = user.Name & " does not have permission to perform ENDOFDAY"
                            response.WasError = True
                            Return response
                        End If
                    Else
                        Dim response As New PTSAPIResponse()
                        response.Prescription = Nothing
                        response.ResponseScannerText = "Invalid|User"
                        response.ResponseText = "Invalid User"
                        response.WasError = True
                        Return response
                    End If
                Else
                    Dim response As New PTSAPIResponse()
                    response.Prescription = Nothing
                    response.ResponseScannerText = "Invalid|Dispensary"
                    response.ResponseText = "Invalid Dispensary"
                    response.WasError = True
                    Return response
                End If
            End Using
        End Function
    End Class
End Namespace
