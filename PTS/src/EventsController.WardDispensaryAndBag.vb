Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports PTSModels

Partial Public Class EventsController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Handles a dispensary change scanned against one prescription or a whole bag. A bag is
    ''' handled by calling this same method once per prescription inside it, so each prescription
    ''' gets its own checks, audit row, status reset and hub message.
    ''' </summary>
    <ActionName("RecordDispensaryChange")>
    Public Function RecordDispensaryChange(ByVal recordedEvent As PTSAPIEvent) As PTSAPIResponse
        'this is called when scanning the barcode on the prescription.

        'lookup the prescription to determine whether it can be changed.
        Dim userDetails As New PTSUser
        ' Declared before the Try blocks so that lookups that fail inside the inner Try still
        ' leave them as Nothing, which the checks further down rely on.
        Dim prescription As Prescription = Nothing
        Dim dispensary As Dispensary = Nothing
        ' Starts as an empty list so the bag branch further down can iterate it even when the
        ' prescription path was taken.
        Dim prescriptions As New List(Of Prescription)

        ' Only Prescription and Bag targets are accepted, and this is checked before any database
        ' context is opened.
        If recordedEvent.targetType <> TargetTypes.Prescription And recordedEvent.targetType <> TargetTypes.Bag Then
            Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.InvalidTargetTypeScanner, .ResponseText = My.Resources.DisplayResources.InvalidTargetType, .WasError = True}
        End If
        ' Defaults the time to the server clock once, so the audit row, the status change and
        ' every per-prescription call made for a bag all share one timestamp.
        If IsNothing(recordedEvent.dateRecorded) Then
            recordedEvent.dateRecorded = DateTime.Now
        End If
        ' Each call, including each recursive call for a bag item, opens its own context. The
        ' outer context stays open while the inner calls run.
        Using db As New ApplicationDbContext
            Try

                userDetails = db.GetUserDetailsFromBarcode(recordedEvent.userBarcode, False)
                ' For this action, activityId carries the id of the target dispensary, not an
                ' activity.
                dispensary = db.GetDispensary(recordedEvent.activityId)

                ' The user is checked before the dispensary, so a request where both are invalid
                ' reports InvalidUser.
                If IsNothing(userDetails) Then
                    Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseText = My.Resources.DisplayResources.InvalidUser, .WasError = True}
                End If
                If IsNothing(dispensary) Then
                    Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseText = My.Resources.DisplayResources.InvalidUserDispensary, .WasError = True}
                End If

                ' Lookup failures are logged and then swallowed here, so that they surface as the
                ' NoMatchingPrescriptions response below instead of a system error.
                Try
                    If recordedEvent.targetType = TargetTypes.Prescription Then
                        prescription = db.GetPrescriptionDetails(recordedEvent.targetId, "", False)
                    Else
                        ' Only the first prescription in the bag is used for the permission check.
                        ' The full list is kept for the per-item loop further down.
                        prescriptions = db.GetPrescriptionsInBag(recordedEvent.targetId, True)
                        ' On an empty bag, prescriptions(0) throws. The inner Catch logs it,
                        ' prescription stays Nothing, and the caller receives
                        ' NoMatchingPrescriptions.
                        prescription = db.GetPrescriptionDetails(prescriptions(0).PrescriptionID, "", False)
                    End If
                Catch ex As Exception
                    ' Raising to Elmah is itself wrapped, so a logging failure (for example when
                    ' there is no current HTTP context) cannot replace the original handling.
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch inner As Exception

                    End Try
                End Try

                'lets run some checks. 
                If IsNothing(prescription) Then
                    Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseText = My.Resources.DisplayResources.NoMatchingPrescriptions, .WasError = True}
                End If
                ' Permission is decided by CanUserChangeDispensary. Its response text and scanner
                ' text are reused in the success response further down.
                Dim response = CanUserChangeDispensary(userDetails, dispensary, prescription)
                ' Refusals are still sent to RecordDispensaryChangeMessage, with no old
                ' dispensary, so rejected scans are recorded as well.
                If response.WasError Then
                    'return the error
                    RecordDispensaryChangeMessage(response, recordedEvent, Nothing)
                    Return response
                End If

                If recordedEvent.targetType = TargetTypes.Prescription Then
                    ' The current dispensary is captured before DispensaryId is overwritten, so
                    ' the audit row and the change message can show the old description.
                    Dim oldDispensary As Dispensary = prescription.Dispensary

                    ' The audit entry is added to the prescription's own collection, so the same
                    ' SaveChanges writes it together with the new DispensaryId.
                    prescription.DispensaryId = dispensary.DispensaryID
                    prescription.PrescriptionChangeAudits.Add(New PrescriptionChangeAudit With {.DateOfChange = recordedEvent.dateRecorded.Value,
                                                                                        .EntityChanged = "Prescription",
                                                                                        .EntityID = prescription.PrescriptionID,
                                                                                        .FieldChanged = "DispensaryId",
                                                                                        .NewValue = dispensary.Description,
                                                                                        .OldValue = oldDispensary.Description,
                                                                                        .PrescriptionID = prescription.PrescriptionID,
                                                                                        .TypeOfChange = PrescriptionChangeAudit.ChangeTypes.Amendment,
                                                                                        .UserID = userDetails.Id})
                    ' A prescription that is waiting for collection or delivery, or that is
                    ' cancelled, goes back to Pending after a move. Every other status is left as
                    ' it is.
                    If prescription.Status = Prescription.PrescriptionStatus.WaitingForCollection Or prescription.Status = Prescription.PrescriptionStatus.Cancelled Or prescription.Status = Prescription.PrescriptionStatus.WaitingForDelivery Then
                        ' Runs before SaveChanges, so any changes it makes to the tracked
                        ' prescription are written by the same save.
                        ChangePrescriptionStatus(prescription, Prescription.PrescriptionStatus.Pending, recordedEvent.dateRecorded.Value, userDetails.Id, 0, Nothing, False, False, False)
                    End If
                    ' The save happens before the response is built, so
                    ' GetSimplePrescriptionDetails reports the stored state.
                    db.SaveChanges()
                    Dim completeResponse As New PTSAPIResponse With {.Prescription = db.GetSimplePrescriptionDetails(prescription, "", True, "", False, False),
                                                                     .ResponseScannerText = response.ResponseScannerText,
                                                                     .ResponseText = response.ResponseText,
                                                                     .WasError = False}
                    RecordDispensaryChangeMessage(completeResponse, recordedEvent, oldDispensary)
                    ' Hub clients are notified only on success. Failures are only passed to
                    ' RecordDispensaryChangeMessage.
                    HomepageHub.MessageStatusChanged(completeResponse)
                    Return completeResponse
                ElseIf recordedEvent.targetType = TargetTypes.Bag Then
                    'we need to get the prescriptions in the bag, then call ourselves recursively
                    Dim apiResponse As PTSAPIResponse = Nothing
                    ' When the bag list is Nothing, this branch returns the system error response
                    ' shown below without running any per-item calls.
                    If Not IsNothing(prescriptions) Then

                        ' Each recursive call re-resolves the user and the dispensary and
                        ' re-checks permission for its own prescription.
                        For Each presc In prescriptions
                            Dim apiEvent As New PTSAPIEvent With {.activityId = recordedEvent.activityId,
                                .dateRecorded = recordedEvent.dateRecorded,
                                .targetType = TargetTypes.Prescription,
                                .targetId = presc.PrescriptionID,
                                .userBarcode = recordedEvent.userBarcode}
                            ' The nested event is marked as a Prescription target, so the
                            ' recursion goes exactly one level deep.
                            Dim itemResponse As PTSAPIResponse = RecordDispensaryChange(apiEvent)
                            ' Keeps the latest response until an error appears, then keeps the
                            ' first error. For example, results ok, error A, ok, error B end with
                            ' error A being returned.
                            If IsNothing(apiResponse) OrElse Not apiResponse.WasError Then
                                apiResponse = itemResponse
                            End If

                        Next
                        Return apiResponse

                    Else
                        Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.SystemErrorScanner, .ResponseText = My.Resources.DisplayResources.SystemError}
                    End If

                    'return some weird error
                Else
                    Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.InvalidTargetTypeScanner, .ResponseText = My.Resources.DisplayResources.InvalidTargetType, .WasError = True}
                End If
            Catch ex As Exception
                ' Any other exception is logged and returned as a system error, with WasError set.
                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Catch inner As Exception

                End Try
                Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.SystemErrorScanner, .ResponseText = My.Resources.DisplayResources.SystemError, .WasError = True}
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Handles a ward change for one prescription or for a bag. For a bag it calls itself once per
    ''' prescription, the same way RecordDispensaryChange does.
    ''' </summary>
    <ActionName("RecordWardChange")>
    Public Function RecordWardChange(ByVal recordedEvent As PTSAPIEvent) As PTSAPIResponse
        'this is called when scanning the barcode on the prescription  or bag.

        'lookup the prescription to determine whether it can be changed.

        If recordedEvent.targetType <> TargetTypes.Prescription And recordedEvent.targetType <> TargetTypes.Bag Then
            Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.InvalidTargetTypeScanner, .ResponseText = My.Resources.DisplayResources.InvalidTargetType, .WasError = True}
        End If
        ' Defaults the time once, so every per-item call made for a bag carries the same
        ' timestamp.
        If IsNothing(recordedEvent.dateRecorded) Then
            recordedEvent.dateRecorded = DateTime.Now
        End If
        Using db As New ApplicationDbContext
            Try
                ' User, ward and prescription are not null-checked here. That validation is left
                ' to CanUserChangeWard.
                Dim user As PTSUser = db.GetUserDetailsFromBarcode(recordedEvent.userBarcode, False)
                'get the ward.
                Dim ward = db.GetWard(recordedEvent.activityId, False)
                Dim presc As Prescription = Nothing
                If recordedEvent.targetType = TargetTypes.Prescription Then
                    presc = db.GetPrescriptionDetails(recordedEvent.targetId, "", False)
                Else
                    Dim bagPrescriptions = db.GetPrescriptionsInBag(recordedEvent.targetId, True)
                    ' An empty or missing bag leaves presc as Nothing. In that case the permission
                    ' check receives no prescription.
                    If Not IsNothing(bagPrescriptions) AndAlso bagPrescriptions.Count > 0 Then
                        presc = db.GetPrescriptionDetails(bagPrescriptions(0).PrescriptionID, "", False)
                    End If
                End If

                ' Permission is checked against the first prescription of a bag only. Each bag
                ' item is then checked again in its own recursive call.
                Dim response = CanUserChangeWard(user, ward, presc)
                If response.WasError Then
                    'return the error
                    RecordWardChangeMessage(response, recordedEvent)
                    Return response
                End If

                If recordedEvent.targetType = TargetTypes.Prescription Then
                    Dim message As String = response.ResponseText
                    'lets set the prescription's new ward,
                    presc.PrescriptionChangeAudits.Add(New PrescriptionChangeAudit With {.DateOfChange = recordedEvent.dateRecorded.Value,
                                                                                        .EntityChanged = "Prescription",
                                                                                        .EntityID = presc.PrescriptionID,
                                                                                        .FieldChanged = "CurrentWardId",
                                                                                        .NewValue = ward.Description,
                                                                                        .OldValue = presc.CurrentWard.Description,
                                                                                        .PrescriptionID = presc.PrescriptionID,
                                                                                        .TypeOfChange = PrescriptionChangeAudit.ChangeTypes.Amendment,
                                                                                        .UserID = user.Id})
                    ' The audit row above reads presc.CurrentWard before this assignment, so its
                    ' OldValue holds the previous ward.
                    presc.CurrentWardId = ward.WardID
                    ' A single save writes the new CurrentWardId together with the audit row added
                    ' to the prescription's collection.
                    db.SaveChanges()
                    Dim completeResponse As New PTSAPIResponse With {.Prescription = db.GetSimplePrescriptionDetails(presc, "", True, "", False, False),
                                                                     .ResponseScannerText = response.ResponseScannerText,
                                                                     .ResponseText = response.ResponseText,
                                                                     .WasError = False}
                    RecordWardChangeMessage(completeResponse, recordedEvent)
                    HomepageHub.MessageStatusChanged(completeResponse)
                    Return completeResponse
                ElseIf recordedEvent.targetType = TargetTypes.Bag Then
                    'we need to get the prescriptions in the bag, then call ourselves recursively
                    Dim apiResponse As PTSAPIResponse = Nothing

                    ' The bag contents are queried again because the list fetched above is scoped
                    ' to the Else block.
                    For Each presc1 In db.GetPrescriptionsInBag(recordedEvent.targetId, True)
                        Dim apiEvent As New PTSAPIEvent With {.activityId = recordedEvent.activityId,
                            .dateRecorded = recordedEvent.dateRecorded,
                            .targetType = TargetTypes.Prescription,
                            .targetId = presc1.PrescriptionID,
                            .userBarcode = recordedEvent.userBarcode}
                        Dim itemResponse As PTSAPIResponse = RecordWardChange(apiEvent)
                        ' Same rule as in RecordDispensaryChange: the first error is kept,
                        ' otherwise the last success.
                        If IsNothing(apiResponse) OrElse Not apiResponse.WasError Then
                            apiResponse = itemResponse
                        End If

                    Next
                    ' A bag with no prescriptions produces no item responses, so
                    ' NoMatchingPrescriptions is returned instead of Nothing.
                    If IsNothing(apiResponse) Then
                        apiResponse = New PTSAPIResponse With {.Prescription = Nothing, .ResponseText = My.Resources.DisplayResources.NoMatchingPrescriptions, .WasError = True}
                    End If
                    Return apiResponse
                Else
                    Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.InvalidTargetTypeScanner, .ResponseText = My.Resources.DisplayResources.InvalidTargetType, .WasError = True}
                End If
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Catch inner As Exception

                End Try
                Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.SystemErrorScanner, .ResponseText = My.Resources.DisplayResources.SystemError, .WasError = True}
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Scans a prescription into a bag whose id is activityId. If that bag does not exist, it is
    ''' created on the spot, linked to the prescription's current ward.
    ''' </summary>
    <ActionName("AddToBag")>
    Public Function AddToBag(ByVal recordedEvent As PTSAPIEvent) As PTSAPIResponse
        'get the bag. If the bag doesn't exist, we have to create it etc.

        Dim user As New PTSUser

        ' Only single prescriptions can be bagged. Bag targets are refused before any lookup.
        If recordedEvent.targetType <> TargetTypes.Prescription Then
            Return New PTSAPIResponse With {.WasError = True, .Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.InvalidTargetTypeScanner, .ResponseText = My.Resources.DisplayResources.InvalidTargetType}
        End If
        If IsNothing(recordedEvent.dateRecorded) Then
            recordedEvent.dateRecorded = DateTime.Now
        End If
        Try
            Using db As New ApplicationDbContext
                Dim bag As Bag = db.GetBag(recordedEvent.activityId)
                Dim prescription As Prescription = db.GetPrescriptionDetails(recordedEvent.targetId, "", False)
                user = db.GetUserDetailsFromBarcode(recordedEvent.userBarcode, False)
                ' The user's permission is checked before a missing bag is created, so a refused
                ' user never creates a bag.
                Dim response = CanUserBag(user)
                If response.WasError Then
                    'return the error
                    RecordBaggingMessage(response, recordedEvent)
                    Return response
                End If

                ' A missing bag is inserted with the scanned id as its key, so that later scans of
                ' the same bag label find it.
                If IsNothing(bag) Then
                    'create a bag
                    Using transaction = db.Database.BeginTransaction
                        db.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [dbo].[bags] ON")
                        ' The description is built from ward text and the id. For example,
                        ' activityId 42 and ward "Ward A" give "Ward A - " followed by the Bag
                        ' resource text, then " 42". The values go in as command parameters.
                        db.Database.ExecuteSqlCommand("INSERT INTO Bags (BagID, Description, Disposable) VALUES ({0}, {1}, 1)", recordedEvent.activityId, prescription.CurrentWard.Description & " - " & My.Resources.DisplayResources.Bag & " " & recordedEvent.activityId.ToString)
                        ' Links the new bag to the prescription's current ward through the
                        ' WardBags join table.
                        db.Database.ExecuteSqlCommand("INSERT INTO WardBags (Bag_BagID, Ward_WardID) VALUES ({0}, {1})", recordedEvent.activityId, prescription.CurrentWardId)
                        db.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [dbo].[bags] OFF")
                        transaction.Commit()
                    End Using
                    ' The bag is reloaded because the raw SQL inserts bypass the context's change
                    ' tracking.
                    bag = db.GetBag(recordedEvent.activityId)
                End If
                ' After the user check, the bag must accept the prescription, and then the
                ' prescription must be baggable. Each refusal is recorded and returned as it
                ' occurs.
                Dim bagResponse = CanBagReceivePrescription(prescription, bag)
                If bagResponse.WasError Then
                    'return the error
                    RecordBaggingMessage(bagResponse, recordedEvent)
                    Return bagResponse
                End If

                Dim wasConsolidated As Boolean = False
                ' wasConsolidated is read right after this call, so CanPrescriptionBeBagged is
                ' where it can be set.
                Dim prescriptionBaggingResponse = CanPrescriptionBeBagged(prescription, wasConsolidated)
                If prescriptionBaggingResponse.WasError Then
                    'return the error
                    RecordBaggingMessage(prescriptionBaggingResponse, recordedEvent)
                    Return prescriptionBaggingResponse
                Else
                    If wasConsolidated Then
                        'now we have to end the CURRENT step, then start the FOLLOWING step.
                        'get the final step
                        Dim baggingActivityId = prescription.PrescriptionType.PrescriptionTypeScanningSequences.OrderBy(Function(a) a.Sequence).Select(Function(a) a.ActivityId).LastOrDefault
                        ' The new event targets the activity with the highest Sequence in the
                        ' prescription type, which is treated as the final step. With no
                        ' sequences, LastOrDefault yields 0.
                        Dim newEvent As New PTSAPIEvent With {.activityId = baggingActivityId,
                            .dateRecorded = recordedEvent.dateRecorded,
                            .quantity = 1,
                            .targetId = prescription.PrescriptionID,
                            .targetType = TargetTypes.Prescription,
                            .userBarcode = recordedEvent.userBarcode}

                        'lets generate an event for this activity
                        Dim apiResponse As PTSAPIResponse = RecordEvent(newEvent)
                        ' When RecordEvent fails, its response is returned directly, without a
                        ' bagging message or any bag assignment.
                        If Not apiResponse.WasError Then
                            'all good
                        Else
                            'return the error
                            Return apiResponse
                        End If
                    Else
                        'we need to finish the final event
                        If prescription.Status = Prescription.PrescriptionStatus.Incomplete Then
                            'get the last step
                            Dim baggingActivityId = prescription.PrescriptionType.PrescriptionTypeScanningSequences.OrderBy(Function(a) a.Sequence).Select(Function(a) a.ActivityId).LastOrDefault
                            ' The most recent event is taken by EventID order. For example, with
                            ' sequences 1→10 and 2→20 and events for activities 10 and then 20,
                            ' lastEvent is 20, which matches, and the prescription is completed.
                            Dim lastEvent = prescription.Events.OrderBy(Function(b) b.EventID).Select(Function(b) b.ActivityID).LastOrDefault
                            If lastEvent = baggingActivityId Then

                                ' Every event that is still open is closed at the scan time, not
                                ' just the last one, before the status moves to Complete.
                                For Each ev In prescription.Events
                                    If IsNothing(ev.Ended) Then
                                        ev.Ended = recordedEvent.dateRecorded
                                        db.Entry(ev).State = Entity.EntityState.Modified
                                    End If
                                Next
                                ' This only runs for Incomplete prescriptions whose final step has
                                ' already been scanned. Other statuses are bagged without a status
                                ' change.
                                ChangePrescriptionStatus(prescription, Prescription.PrescriptionStatus.Complete,
                        recordedEvent.dateRecorded.Value, user.Id, 0, Nothing, False, False, False)
                            End If
                        End If
                    End If
                End If

                'prescription can be bagged. Lets add it to the bag
                prescription.BagId = recordedEvent.activityId
                ' The bag fields are set on every successful path, including the consolidated path
                ' after RecordEvent.
                prescription.Bagged = recordedEvent.dateRecorded
                prescription.BaggedBy = user.Id
                ' Marking the entity Modified makes SaveChanges write all of its columns, not only
                ' the three bag fields.
                db.Entry(prescription).State = Entity.EntityState.Modified

                db.SaveChanges()
                ' The success response uses fixed AddedToBag texts instead of texts from the
                ' earlier checks.
                Dim completeResponse As New PTSAPIResponse With {.WasError = False,
                        .Prescription = db.GetSimplePrescriptionDetails(prescription, "", True, "", False, False),
                        .ResponseScannerText = My.Resources.DisplayResources.AddedToBagScanner,
                        .ResponseText = My.Resources.DisplayResources.AddedToBag}
                RecordBaggingMessage(completeResponse, recordedEvent)
                Return completeResponse
            End Using
        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            Catch inner As Exception

            End Try
            ' Unlike the ward and dispensary actions, the exception message is appended to the
            ' system error text here.
            Return New PTSAPIResponse With {.WasError = True, .Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.SystemErrorScanner, .ResponseText = My.Resources.DisplayResources.SystemError & ": " & ex.Message}
        End Try
    End Function
    ''' <summary>
    ''' Clears the bag assignment of a single prescription. Only the user's bagging permission is
    ''' checked, not which bag the prescription is in.
    ''' </summary>
    <ActionName("RemoveFromBag")>
    Public Function RemoveFromBag(ByVal recordedEvent As PTSAPIEvent) As PTSAPIResponse
        Dim user As New PTSUser

        ' Only Prescription targets are accepted.
        If recordedEvent.targetType <> TargetTypes.Prescription Then
            Return New PTSAPIResponse With {.WasError = True, .Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.InvalidTargetTypeScanner, .ResponseText = My.Resources.DisplayResources.InvalidTargetType}
        End If
        ' The default time is used for the bagging message, because Bagged itself is cleared.
        If IsNothing(recordedEvent.dateRecorded) Then
            recordedEvent.dateRecorded = DateTime.Now
        End If
        Try
            Using db As New ApplicationDbContext
                user = db.GetUserDetailsFromBarcode(recordedEvent.userBarcode, False)
                ' The permission check runs before the prescription is loaded, so refused users
                ' cause no prescription lookup.
                Dim response = CanUserBag(user)
                If response.WasError Then
                    'return the error
                    RecordBaggingMessage(response, recordedEvent)
                    Return response
                End If
                Dim presc As Prescription = db.GetPrescriptionDetails(recordedEvent.targetId, "", False)

                ' All three bag fields are cleared together, so no bagged time or user is left on
                ' an unbagged prescription.
                presc.BagId = Nothing
                presc.Bagged = Nothing
                presc.BaggedBy = Nothing
                db.Entry(presc).State = Entity.EntityState.Modified

                ' The prescription is saved before the response is built, so the returned details
                ' show it out of the bag.
                db.SaveChanges()
                Dim completeResponse As New PTSAPIResponse With {.WasError = False,
                                                                .Prescription = db.GetSimplePrescriptionDetails(presc, "", True, "", False, False),
                                                                .ResponseScannerText = My.Resources.DisplayResources.RemovedFromBagScanner,
                                                                .ResponseText = My.Resources.DisplayResources.RemovedFromBag}
                RecordBaggingMessage(completeResponse, recordedEvent)
                Return completeResponse
            End Using
        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            Catch inner As Exception

            End Try
            Return New PTSAPIResponse With {.WasError = True, .Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.SystemErrorScanner, .ResponseText = My.Resources.DisplayResources.SystemError & ": " & ex.Message}
        End Try
    End Function
    ''' <summary>
    ''' Hidden from the API explorer. It runs RemoveFromBag once per event and returns the responses
    ''' in input order.
    ''' </summary>
    <ActionName("RemoveMultiplePrescriptionsFromBag")>
    <ApiExplorerSettings(IgnoreApi:=True)>
    Public Function RemoveMultiplePrescriptionsFromBag(ByVal recordedEvents As List(Of PTSAPIEvent)) As List(Of PTSAPIResponse)
        'a thin wrapper around RemoveFromBag
        Dim responses As New List(Of PTSAPIResponse)
        ' RemoveFromBag turns its own exceptions into error responses, so one bad event does not
        ' stop the rest. This outer Catch only swallows failures of the loop itself.
        Try
            For Each recordedEvent In recordedEvents
                responses.Add(RemoveFromBag(recordedEvent))
            Next
        Catch ex As Exception

        End Try

        ' An empty input list, or Nothing (whose loop throws and is swallowed), gives an empty
        ' list.
        Return responses

    End Function
End Class
