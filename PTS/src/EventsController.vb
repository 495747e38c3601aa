Imports PagedList
Imports System.Data.Entity
Imports System.Web.Http
Imports System.Web.Http.Cors
Imports System.Web.Http.Description
Imports Elmah
Imports PTSModels
Imports PTSModels.HomepageTab
Imports PTSModels.Prescription

Partial Public Class EventsController
    Inherits ApiController
    <HttpGet>
    <Route("api/events"), Route("api/events/GetConnection")> 'https://stackoverflow.com/questions/21352697/how-to-add-multiple-route-to-web-api-controller
    Public Function GetConnection() As PTSAPIResponse
        Try
            Return New PTSAPIResponse() _
                With {.Prescription = Nothing,
                    .ResponseScannerText = My.Resources.DisplayResources.AppTitle,
                    .ResponseText = My.Resources.DisplayResources.AppTitle,
                .WasError = False}
        Catch ex As Exception
            Try
                ErrorSignal.FromCurrentContext().Raise(ex)
            Catch ex2 As Exception
                'do nothing - just don't send the signal
            End Try
            Return New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.SystemErrorScanner, .ResponseText = My.Resources.DisplayResources.SystemError, .WasError = True}
        End Try


    End Function

    <ApiExplorerSettings(IgnoreApi:=True)>
    Public Function GetEvents(HomepageTabID As Integer, userId As String, Optional page As Integer = 1) As IEnumerable(Of EventSearchResult)
        Using db As New ApplicationDbContext
            Try

                'get the homepage tab
                Dim tabType = db.GetHomepageTab(HomepageTabID).TabStyle
                Select Case tabType
                    Case TabStyles.TempActivityReport
                        Return db.GetEventsForHomepageTab(HomepageTabID, userId)
                    Case Else
                        Return Nothing
                End Select
            Catch ex As Exception
                Try
                    ErrorSignal.FromCurrentContext().Raise(ex)
                Catch ex2 As Exception
                    'do nothing - just don't send the signal
                End Try
                Return Nothing
            End Try
        End Using
    End Function


    <ActionName("RecordResponsiblePharmacist")>
    Public Function RecordResponsiblePharmacist(responsiblePharmacist As PTSAPIResponsiblePharmacist) As PTSAPIResponse
        'get the details of the user named     
        Dim user As PTSUser = New PTSUser
        Dim recordedByUser As PTSUser = New PTSUser
        If IsNothing(responsiblePharmacist.dateRecorded) Then responsiblePharmacist.dateRecorded = Date.Now
        Using db As New ApplicationDbContext
            user = db.GetUserDetailsFromBarcode(responsiblePharmacist.responsiblePharmacistBarcode, False)
            recordedByUser = db.GetUserDetailsFromBarcode(responsiblePharmacist.recordedByBarcode, False)

            Dim canBeResponsiblePharmacist As PTSAPIResponse = CanUserBeResponsiblePharmacist(user, recordedByUser)
            If canBeResponsiblePharmacist.WasError Then
                Return canBeResponsiblePharmacist
            End If

            Dim newResponsiblePharmacist = New ResponsiblePharmacist With {.DispensaryID = responsiblePharmacist.dispensaryId, .PTSUserID = user.Id, .RecordedByID = recordedByUser.Id, .Started = responsiblePharmacist.dateResponsible, .Recorded = responsiblePharmacist.dateRecorded.Value}
            Dim toReturn = db.AddResponsiblePharmacist(newResponsiblePharmacist)

            If Not toReturn.WasError Then
                HomepageHub.ResponsiblePharmacistChanged(toReturn)
            End If

            Return toReturn

        End Using
    End Function

    <ActionName("EndResponsiblePharmacist")>
    Public Function EndResponsiblePharmacist(responsiblePharmacist As PTSAPIResponsiblePharmacist) As PTSAPIResponse
        'get the details of the user named     
        Dim user As PTSUser = New PTSUser
        Dim recordedByUser As PTSUser = New PTSUser
        Dim ptsResponse As New PTSAPIResponse
        If IsNothing(responsiblePharmacist.dateRecorded) Then responsiblePharmacist.dateRecorded = Date.Now
        Using db As New ApplicationDbContext
            user = db.GetUserDetailsFromBarcode(responsiblePharmacist.responsiblePharmacistBarcode, False)
            recordedByUser = db.GetUserDetailsFromBarcode(responsiblePharmacist.recordedByBarcode, False)

            Dim canBeResponsiblePharmacist As PTSAPIResponse = CanUserBeResponsiblePharmacist(user, recordedByUser)
            If canBeResponsiblePharmacist.WasError Then
                Return canBeResponsiblePharmacist
            End If
            'get the dispensary name
            Try
                Dim dispensary = db.GetDispensary(responsiblePharmacist.dispensaryId)
                db.EndResponsiblePharmacistForDispensary(responsiblePharmacist.dispensaryId, user.Id)

                ptsResponse.ResponseText = user.Name & " is no longer responsible for " & dispensary.Description
                ptsResponse.ResponseScannerText = user.Name & "|is no longer|responsible for|" & dispensary.Description
                ptsResponse.WasError = False
            Catch ex As Exception
                Try
                    ErrorSignal.FromCurrentContext().Raise(ex)
                Catch ex2 As Exception
                    'do nothing - just don't send the signal
                End Try
                ptsResponse.ResponseText = ex.Message
                ptsResponse.ResponseScannerText = ex.Message
                ptsResponse.WasError = True

            End Try
            'call SignalR to broadcast the change of Responsible Pharmacist
            If Not ptsResponse.WasError Then HomepageHub.ResponsiblePharmacistChanged(ptsResponse)


        End Using
        Return ptsResponse
    End Function

    <HttpPost>
    <EnableCors("*", "*", "*")>
    <ActionName("RecordEvent")>
    Public Function RecordEvent(recordedEvent As PTSAPIEvent) As PTSAPIResponse
        Dim dbPrescription As Prescription = Nothing
        Dim activity As Activity

        Dim user As New PTSUser

        If recordedEvent.targetType <> TargetTypes.Prescription And recordedEvent.targetType <> TargetTypes.Bag And recordedEvent.targetType <> TargetTypes.None Then
            'then an error has occured
            Return New PTSAPIResponse() With
                {.Prescription = Nothing,
                .ResponseScannerText = My.Resources.DisplayResources.InvalidTargetTypeScanner,
                .ResponseText = My.Resources.DisplayResources.InvalidTargetType,
                .WasError = True}
        Else
            'otherwise, perform the recording 
            'the target type, if invalid, will be picked up in the processing function
            If IsNothing(recordedEvent.dateRecorded) Then recordedEvent.dateRecorded = DateTime.Now

            'get some details about the event and the targeted object
            Using db As New ApplicationDbContext
                'get user details
                user = db.GetUserDetailsFromBarcode(recordedEvent.userBarcode, False)

                activity = db.Activities _
                    .Where(Function(a) a.ActivityID = recordedEvent.activityId) _
                    .Include(Function(j) j.JobRoles) _
                    .FirstOrDefault

                If IsNothing(activity) Then
                    Return New PTSAPIResponse() With
                        {.Prescription = Nothing,
                        .ResponseScannerText = My.Resources.DisplayResources.SystemErrorScanner,
                        .ResponseText = My.Resources.DisplayResources.SystemError,
                        .WasError = True}
                End If

                'getting the details of the target is of higher cost, so only do this if the event isn't a cancellation or suspension
                If activity.PrescriptionRelated Then
                    Try
                        If recordedEvent.targetType = TargetTypes.Prescription Then
                            ' The checks, the event and its label and alert read the patients, ward, dispensary and
                            ' printer after this context is closed, so they are loaded with it.
                            dbPrescription = db.GetPrescriptionDetails(recordedEvent.targetId, "", False)
                        ElseIf recordedEvent.targetType = TargetTypes.Bag Then
                            Dim bag = db.GetBag(recordedEvent.targetId)
                        End If
                    Catch ex As Exception
                        'didn't find a prescription, just pass on and let the processing
                        'routine handle it.
                        dbPrescription = Nothing
                    End Try
                End If
            End Using

            Dim userCanRecordActivity = CanUserRecordActivity(activity, user)
            If userCanRecordActivity.WasError Then Return userCanRecordActivity

            Select Case recordedEvent.targetType
                Case TargetTypes.None, TargetTypes.Prescription
                    'first, check if the prescription can be scanned
                    Try
                        If activity.PrescriptionRelated Then

                            Dim canBeRecorded = CanEventBeRecorded(dbPrescription, activity, recordedEvent.dateRecorded)
                            If canBeRecorded.WasError Then
                                Return canBeRecorded
                            End If
                        End If
                    Catch ex As Exception
                        Try
                            ErrorSignal.FromCurrentContext().Raise(ex)
                        Catch ex2 As Exception
                            'do nothing - just don't send the signal
                        End Try
                        Return New PTSAPIResponse() With
                                {.Prescription = Nothing,
                                .ResponseScannerText = My.Resources.DisplayResources.InvalidTargetTypeScanner,
                                .ResponseText = My.Resources.DisplayResources.InvalidTargetType,
                                .WasError = True}
                    End Try
                    Dim result = ProcessEvent(dbPrescription, activity, user.Id, recordedEvent.dateRecorded)

                    'call SignalR to broadcast the recorded event
                    'but only if the changes haven't been reverted
                    If activity.ActivityID > 1 AndAlso Not IsNothing(result.Prescription) Then HomepageHub.EventRecorded(result)

                    'return the result
                    Return result
                Case TargetTypes.Bag
                    'this isn't implemented! Return a bag invalid error
                    Return New PTSAPIResponse() With
                                {.Prescription = Nothing,
                                .ResponseScannerText = My.Resources.DisplayResources.InvalidTargetTypeScanner,
                                .ResponseText = My.Resources.DisplayResources.InvalidTargetType,
                                .WasError = True}
                Case Else
                    'this is an error
                    Return New PTSAPIResponse() With
                                {.Prescription = Nothing,
                                .ResponseScannerText = My.Resources.DisplayResources.InvalidTargetTypeScanner,
                                .ResponseText = My.Resources.DisplayResources.InvalidTargetType,
                                .WasError = True}
            End Select

        End If

    End Function

    <ApiExplorerSettings(IgnoreApi:=True)>
    <ActionName("RecordCancellation")>
    Public Function RecordCancellation(recordedEvent As PTSAPIEvent) As PTSAPIResponse
        'in essence, a cancellation does CHNAGE prescription status
        '1. User can cancel a prescription [done]
        '2. remvoe it from a fridge [done]
        '3. remove it from a batch [done]
        '4. remove it from a bag 
        '4. If not yet assigned to a bag
        '       - change the status and leave the location information as is
        '       - can change to dispensed, hospital unit or posted [done]
        '5. If previously assigned to a bag
        '   5.1 set status back to assembly and remove assembly date
        '   5.2 if previous event was user bagged. remove ward and mark dispensary as undefined (do this in both 5.1 & 5.2)
        '   5.3 if previous event was batch bagged OR user bagged, remove ward and mark dispensary as the default dispensary
        '   5.4 if previous event was user bagged and the activity is set to change state, then reset the statuses
        '           if activity previously set to change state     
        Dim user As New PTSUser
        If recordedEvent.targetType <> TargetTypes.Prescription And recordedEvent.targetType <> TargetTypes.Bag Then
            'then an error has occured
            Return New PTSAPIResponse() With
                {.Prescription = Nothing,
                .ResponseScannerText = My.Resources.DisplayResources.InvalidTargetTypeScanner,
                .ResponseText = My.Resources.DisplayResources.InvalidTargetType,
                .WasError = True}
        Else
            'otherwise, perform the recording 
            'the target type, if invalid, will be picked up in the processing function
            If IsNothing(recordedEvent.dateRecorded) Then recordedEvent.dateRecorded = DateTime.Now

            Dim prescription As Prescription

            Using db As New ApplicationDbContext
                Try
                    user = db.GetUserDetailsFromBarcode(recordedEvent.userBarcode, False)

                    Dim userCanCancel = CanUserCancel(user)
                    If userCanCancel.WasError Then Return userCanCancel

                    If recordedEvent.targetType = TargetTypes.Prescription Then
                        'if target type is prescription, cancel just that prescription
                        prescription = db.GetPrescriptionDetails(recordedEvent.targetId, "", False)

                        'this method doesn't change status from dispensed, posted or hospital unit
                        ChangePrescriptionStatus(prescription, PrescriptionStatus.Cancelled, recordedEvent.dateRecorded, user.Id, 0, Nothing, False, False, False)
                        db.SaveChanges()

                        Dim response = New PTSAPIResponse With {.Prescription = New SimplePrescriptionAPI With {.DispensaryId = prescription.DispensaryId, .DispensaryDescription = prescription.Dispensary.Description, .PrescriptionId = prescription.PrescriptionID, .TypeId = prescription.PrescriptionTypeId, .TypeDescription = prescription.PrescriptionType.Description, .WardId = prescription.CurrentWardId, .WardDescription = If(IsNothing(prescription.CurrentWard), Nothing, prescription.CurrentWard.Description)}, .ResponseScannerText = My.Resources.DisplayResources.Cancelled, .ResponseText = My.Resources.DisplayResources.Cancelled, .WasError = False}
                        Return response
                    ElseIf recordedEvent.targetType = TargetTypes.Bag Then
                        'if target type is BagID, cancel all prescriptions in the bag

                        'This is recursive (i.e. it calls itself)
                        'so we get all prescriptions in bag and then call the method once for each one
                        'true on ture = IncludeCancelled=true, IncludeUserBagged=true
                        Dim prescriptions = db.GetPrescriptionsInBag(recordedEvent.targetId, True)

                        'note that 'Return' will exit on the ifrst iteration
                        'may appear a mistake but it is not.
                        Dim responses As PTSAPIResponse = Nothing
                        For Each p In prescriptions
                            Dim request As New PTSAPIEvent
                            With request
                                .activityId = 0
                                .dateRecorded = recordedEvent.dateRecorded
                                .targetType = TargetTypes.Prescription
                                .targetId = p.PrescriptionID
                                .userBarcode = recordedEvent.userBarcode
                            End With
                            responses = RecordCancellation(request)
                        Next
                        Return responses
                    Else
                        Return New PTSAPIResponse() With
                            {.Prescription = Nothing,
                            .ResponseScannerText = My.Resources.DisplayResources.InvalidTargetTypeScanner,
                            .ResponseText = My.Resources.DisplayResources.InvalidTargetType,
                            .WasError = True}
                    End If


                Catch ex As Exception
                    Try
                        ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch ex2 As Exception
                        'do nothing - just don't send the signal
                    End Try
                    Return New PTSAPIResponse() With
                            {.Prescription = Nothing,
                            .ResponseScannerText = My.Resources.DisplayResources.SystemErrorScanner,
                            .ResponseText = My.Resources.DisplayResources.SystemError,
                            .WasError = True}
                End Try
            End Using
        End If

    End Function

    <ApiExplorerSettings(IgnoreApi:=True)>
    <ActionName("RecordSuspension")>
    Public Function RecordSuspension(recordedEvent As PTSAPIEvent) As PTSAPIResponse
        'whenever the suspension event is submitted, the prescription is suspended
        '1. The user can suspend a prescription [done]
        '2. remvoe it from a fridge [done] - in ChangePrescriptionStatus method
        '3. remove it from a batch [done] - in ChangePrescriptionStatus method
        '4. remove it from a bag 
        '4. If not yet assigned to a bag
        '       - change the status and leave the location information as is
        '       - can change to dispensed, hospital unit or posted [done]
        '5. If previously assigned to a bag
        '   - set status back to assembly and remove assembly date
        '   - if previous event was user bagged. remove ward and mark dispensary as undefined (do this in both cases)
        '   - if previous event was batch bagged OR user bagged, remove ward and mark dispensary as the default dispensary
        '   - if previous event was user bagged and the activity is set to change state, then reset the statuses
        '           if activity previously set to change state
        Dim user As New PTSUser
        If recordedEvent.targetType <> TargetTypes.Prescription And recordedEvent.targetType <> TargetTypes.Bag Then
            'then an error has occured
            Return New PTSAPIResponse() With
                {.Prescription = Nothing,
                .ResponseScannerText = My.Resources.DisplayResources.InvalidTargetTypeScanner,
                .ResponseText = My.Resources.DisplayResources.InvalidTargetType}
        Else
            'otherwise, perform the recording 
            'the target type, if invalid, will be picked up in the processing function
            If IsNothing(recordedEvent.dateRecorded) Then recordedEvent.dateRecorded = DateTime.Now

            Dim prescription As Prescription

            Using db As New ApplicationDbContext
                Try
                    user = db.GetUserDetailsFromBarcode(recordedEvent.userBarcode, False)

                    Dim userCanSuspend = CanUserSuspend(user)
                    If userCanSuspend.WasError Then Return userCanSuspend

                    If recordedEvent.targetType = TargetTypes.Prescription Then
                        'if target type is prescription, suspend just that prescription
                        'get the details of the prescription
                        prescription = db.GetPrescriptionDetails(recordedEvent.targetId, "", False)

                        'this method does suspend 
                        'message will be generated in ChangePrescriptionStatus
                        ChangePrescriptionStatus(prescription, PrescriptionStatus.Suspended, recordedEvent.dateRecorded.Value, user.Id, recordedEvent.quantity, Nothing, False, False, False)

                        db.SaveChanges()

                        'return to the original requestor
                        Dim response As New PTSAPIResponse With
                           {.Prescription = db.GetSimplePrescriptionDetails(prescription, "", True, "", False, False),
                            .ResponseScannerText = My.Resources.DisplayResources.Suspended,
                            .ResponseText = My.Resources.DisplayResources.Suspended,
                            .WasError = False}


                        'return the result
                        Return response
                    ElseIf recordedEvent.targetType = TargetTypes.Bag Then
                        'if target type is BagID, suspend all prescriptions in the bag

                        'This is recursive (i.e. it calls itself)
                        'so we get all prescriptions in bag and then call the method once for each one
                        'true on ture = IncludeCancelled=true, IncludeUserBagged=true
                        Dim prescriptions = db.GetPrescriptionsInBag(recordedEvent.targetId, True)

                        'note that 'Return' will exit on the ifrst iteration
                        'may appear a mistake but it is not.
                        Dim responses As PTSAPIResponse = Nothing
                        For Each p In prescriptions
                            Dim request As New PTSAPIEvent
                            With request
                                .activityId = 0
                                .dateRecorded = recordedEvent.dateRecorded
                                .targetType = TargetTypes.Prescription
                                .targetId = p.PrescriptionID
                                .userBarcode = recordedEvent.userBarcode
                            End With
                            responses = RecordSuspension(request)
                        Next
                        Return responses
                    Else
                        Return New PTSAPIResponse() With
                            {.Prescription = Nothing,
                            .ResponseScannerText = My.Resources.DisplayResources.InvalidTargetTypeScanner,
                            .ResponseText = My.Resources.DisplayResources.InvalidTargetType,
                            .WasError = True}
                    End If
                Catch ex As Exception
                    Try
                        ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch ex2 As Exception
                        'do nothing - just don't send the signal
                    End Try
                    Return New PTSAPIResponse() With
                                {.Prescription = Nothing,
                                .ResponseScannerText = My.Resources.DisplayResources.SystemErrorScanner,
                                .ResponseText = My.Resources.DisplayResources.SystemError,
                                .WasError = True}
                End Try
            End Using
        End If
    End Function

End Class
