' Decides whether a prescription may be bagged, whether a given bag may take it, and whether a
' user may cancel or suspend. Each check gives its verdict as a PTSAPIResponse: WasError carries
' the outcome, there is one text for the scanner display and one for the full response, and
' Prescription is left as Nothing. CanPrescriptionBeBagged also tells its caller, through the
' ByRef recordLastActivity argument, whether the final activity of the prescription type's
' scanning sequence should be recorded. CanBagReceivePrescription opens its own
' ApplicationDbContext to read what the bag already holds. The user checks read only the passed
' PTSUser.
Imports System.Data.Entity
Imports System.Web.Http
Imports PTSModels
Imports Microsoft.AspNet.Identity
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports Microsoft.AspNet.SignalR
Imports PTS.Hubs

Partial Public Class EventsController
    Inherits System.Web.Http.ApiController

#Region "Private Methods"
    ''' <summary>
    ''' First checks that the prescription type records delivery, then decides by status. When the
    ''' type does not record delivery, recordLastActivity is not assigned, so the caller's value
    ''' stays as it was.
    ''' </summary>
    Friend Function CanPrescriptionBeBagged(prescription As Prescription, ByRef recordLastActivity As Boolean) As PTSAPIResponse
        Dim ptsResponse As PTSAPIResponse = Nothing

        If Not prescription.PrescriptionType.RecordDelivery Then
            ptsResponse = New PTSAPIResponse With {
                    .Prescription = Nothing,
                    .ResponseScannerText = "Pres. Type does not require delivery",
                    .ResponseText = "Pres. Type does not require delivery",
                    .WasError = True
                }
        Else
            ' Collected, Pending, SUSPENDED and Cancelled are refused. Complete,
            ' WaitingForCollection, DELIVERED and WaitingForDelivery are accepted. Incomplete
            ' needs the sequence check below, and any other status is refused.
            Select Case prescription.Status
                Case Prescription.PrescriptionStatus.Collected, Prescription.PrescriptionStatus.Pending, Prescription.PrescriptionStatus.SUSPENDED, Prescription.PrescriptionStatus.Cancelled
                    ptsResponse = New PTSAPIResponse With {
                                .Prescription = Nothing,
                                .ResponseScannerText = My.Resources.DisplayResources.InvalidStatusForBaggingScanner,
                                .ResponseText = My.Resources.DisplayResources.InvalidStatusForBagging,
                                .WasError = True
                            }
                    recordLastActivity = False
                Case Prescription.PrescriptionStatus.Complete, Prescription.PrescriptionStatus.WaitingForCollection, Prescription.PrescriptionStatus.DELIVERED, Prescription.PrescriptionStatus.WaitingForDelivery
                    ptsResponse = New PTSAPIResponse With {
                        .Prescription = Nothing,
                        .ResponseScannerText = "",
                        .ResponseText = "Prescription OK to be added to bag",
                        .WasError = False
                    }
                    recordLastActivity = False
                Case Prescription.PrescriptionStatus.Incomplete
                    ' Finds the most recently started non-waiting event. Its activity shows how
                    ' far the prescription has moved through the type's scanning sequence.
                    Dim lastNonWaitingEvent As [Event] = (From r In prescription.Events
                                                    Where r.IsWaiting = False
                                                    Order By r.Started).LastOrDefault

                    If Not IsNothing(lastNonWaitingEvent) Then
                        Dim lastEventSequence As Integer
                        Dim nextSequence As Integer

                        ' The highest Sequence is the final scanning step. Max on an empty set of
                        ' Integer throws, so the prescription type needs at least one scanning
                        ' sequence row.
                        lastEventSequence = (From r In prescription.PrescriptionType.PrescriptionTypeScanningSequences Select r.Sequence).Max
                        ' This is the step position of the last event's activity. If that activity
                        ' is not in the type's sequence, FirstOrDefault gives 0.
                        nextSequence = (From r In prescription.PrescriptionType.PrescriptionTypeScanningSequences Where r.ActivityId = lastNonWaitingEvent.ActivityId Select r.Sequence).FirstOrDefault
                        If lastNonWaitingEvent.IsWaiting Then
                            nextSequence = nextSequence - 1
                        End If
                        ' The last real event is already at the final step. For example, with
                        ' steps 1, 2 and 3 and the event at step 3, bagging is allowed and nothing
                        ' more needs recording.
                        If nextSequence = lastEventSequence Then
                            ptsResponse = New PTSAPIResponse With {
                                .Prescription = Nothing,
                                .ResponseScannerText = "",
                                .ResponseText = "Prescription OK to be added to bag",
                                .WasError = False
                            }
                            recordLastActivity = False
                        Else
                            ' Checks whether the step directly after the last event is the final
                            ' one. For example, with steps 1, 2 and 3 and the event at step 2,
                            ' step 3 is the final step and its activity is checked next. With the
                            ' event at step 1, step 2 is not the final step, so the prescription
                            ' is refused.
                            If (From a In prescription.PrescriptionType.PrescriptionTypeScanningSequences Where a.Sequence = nextSequence + 1 Select a.Sequence).FirstOrDefault = lastEventSequence Then ' if the next sequence in last, then check if the last activity (the last waiting event) is instant
                                ' Only one step is missing. If that final activity is Instant,
                                ' bagging can go ahead, and the caller is asked to record that
                                ' activity so the sequence ends up complete.
                                If (From z In prescription.PrescriptionType.PrescriptionTypeScanningSequences Where z.Sequence = nextSequence + 1 Select z.Activity).FirstOrDefault.Instant Then ' check the activity record 
                                    ptsResponse = New PTSAPIResponse With {
                                        .Prescription = Nothing,
                                        .ResponseScannerText = "",
                                        .ResponseText = "Prescription OK to be added to bag",
                                        .WasError = False
                                    }
                                    ' This is the only path that sets recordLastActivity to True.
                                    recordLastActivity = True
                                Else
                                    ptsResponse = New PTSAPIResponse With {
                                        .Prescription = Nothing,
                                        .ResponseScannerText = My.Resources.DisplayResources.InvalidStatusForBaggingScanner,
                                        .ResponseText = My.Resources.DisplayResources.InvalidStatusForBagging,
                                        .WasError = True
                                    }
                                    recordLastActivity = False
                                End If
                            Else
                                ptsResponse = New PTSAPIResponse With {
                                    .Prescription = Nothing,
                                    .ResponseScannerText = My.Resources.DisplayResources.InvalidStatusForBaggingScanner,
                                    .ResponseText = My.Resources.DisplayResources.InvalidStatusForBagging,
                                    .WasError = True
                                }
                                recordLastActivity = False
                            End If
                        End If
                    Else
                        ' An Incomplete prescription with no non-waiting events has not started
                        ' its sequence, so it is refused.
                        ptsResponse = New PTSAPIResponse With {
                            .Prescription = Nothing,
                            .ResponseScannerText = My.Resources.DisplayResources.InvalidStatusForBaggingScanner,
                            .ResponseText = My.Resources.DisplayResources.InvalidStatusForBagging,
                            .WasError = True
                        }
                        recordLastActivity = False

                    End If

                Case Else
                    ptsResponse = New PTSAPIResponse With {
                        .Prescription = Nothing,
                        .ResponseScannerText = My.Resources.DisplayResources.InvalidStatusForBaggingScanner,
                        .ResponseText = My.Resources.DisplayResources.InvalidStatusForBagging,
                        .WasError = True
                    }
                    recordLastActivity = False
            End Select
        End If

        Return ptsResponse
    End Function

    ''' <summary>
    ''' Runs three checks in order: ward, then prescription type, then the bag's current contents.
    ''' The first two return as soon as they fail. The success response is built only when no check
    ''' has set ep.
    ''' </summary>
    Private Function CanBagReceivePrescription(prescription As Prescription, bag As Bag) As PTSAPIResponse
        Dim ep As PTSAPIResponse = Nothing
        ' Prescriptions with these statuses skip the bag-contents check.
        Dim notAllowedPresStatusList As Prescription.PrescriptionStatus() = {Prescription.PrescriptionStatus.DELIVERED, Prescription.PrescriptionStatus.WaitingForDelivery}

        ' The bag must serve the prescription's current ward. Otherwise the bag is rejected before
        ' the type and contents checks run.
        If Not bag.Wards.Contains(prescription.CurrentWard) Then
            ep = New PTSAPIResponse With {
                .Prescription = Nothing,
                .ResponseScannerText = My.Resources.DisplayResources.InvalidBagScanner,
                .ResponseText = My.Resources.DisplayResources.InvalidBag,
                .WasError = True
            }
            Return ep
        End If

        ' A bag with no type list, or an empty one, accepts any prescription type. A non-empty
        ' list limits the bag to the type IDs it holds.
        If Not IsNothing(bag.PrescriptionTypes) AndAlso bag.PrescriptionTypes.Count > 0 Then
            If Not (From t In bag.PrescriptionTypes Select t.PrescriptionTypeID).Contains(prescription.PrescriptionTypeId) Then
                ep = New PTSAPIResponse With {
                            .Prescription = Nothing,
                            .ResponseScannerText = My.Resources.DisplayResources.InvalidBagScanner,
                            .ResponseText = My.Resources.DisplayResources.InvalidBag,
                            .WasError = True
                        }
                Return ep
            End If
        End If

        ' For every other status, the bag is refused if any prescription already in it has a
        ' Collected value.
        If Not notAllowedPresStatusList.Contains(prescription.Status) Then

            Using db = New ApplicationDbContext()
                Dim bagPres = db.GetPrescriptionsInBag(bag.BagID, True)
                For Each bp In bagPres
                    If Not IsNothing(bp.Collected) Then
                        ep = New PTSAPIResponse With {
                                .Prescription = Nothing,
                                .ResponseScannerText = My.Resources.DisplayResources.InvalidBagScanner,
                                .ResponseText = My.Resources.DisplayResources.InvalidBag,
                                .WasError = True
                            }
                        ' One collected prescription is enough to refuse the bag, so the loop
                        ' stops there.
                        Exit For
                    End If
                Next
            End Using
        End If

        ' No check failed, so the bag is reported as able to receive the prescription.
        If IsNothing(ep) Then
            ep = New PTSAPIResponse With {
                .Prescription = Nothing,
                .ResponseScannerText = "",
                .ResponseText = "Bag OK to receive prescription",
                .WasError = False
            }
        End If
        Return ep
    End Function

    ''' <summary>
    ''' A user is refused if locked out, or if they do not hold a CANCEL claim whose value is
    ''' "True".
    ''' </summary>
    Private Function CanUserCancel(usr As PTSUser) As PTSAPIResponse
        Dim ep As PTSAPIResponse = Nothing

        ' Both parts must hold for lockout. A null LockoutEndDateUtc makes the comparison Nothing,
        ' which the If treats as not locked out.
        If usr.LockoutEndDateUtc > DateTime.UtcNow AndAlso usr.LockoutEnabled Then
            ep = New PTSAPIResponse With {
                .Prescription = Nothing,
                .ResponseScannerText = My.Resources.DisplayResources.InvalidUserScanner,
                .ResponseText = My.Resources.DisplayResources.InvalidUser,
                .WasError = True
            }
            Return ep
        End If

        ' A missing claim gives Nothing, which is not equal to "True", so a user without the claim
        ' is refused the same way as one whose claim has another value.
        If (From c In usr.Claims Where c.ClaimType = "CANCEL" Select c.ClaimValue).FirstOrDefault <> "True" Then
            ep = New PTSAPIResponse With {
                .Prescription = Nothing,
                .ResponseScannerText = My.Resources.DisplayResources.InvalidUserScanner,
                .ResponseText = My.Resources.DisplayResources.InvalidUser,
                .WasError = True
            }
        Else
            ep = New PTSAPIResponse With {
                .Prescription = Nothing,
                .ResponseScannerText = "",
                .ResponseText = "User can Cancel",
                .WasError = False
            }
        End If

        Return ep
    End Function

    ''' <summary>
    ''' Follows the same steps as CanUserCancel but checks the SUSPEND claim. A missing or
    ''' non-"True" claim gets the dispensary-specific error texts, while lockout gets the general
    ''' invalid-user texts.
    ''' </summary>
    Private Function CanUserSuspend(usr As PTSUser) As PTSAPIResponse
        Dim ep As PTSAPIResponse = Nothing

        If usr.LockoutEndDateUtc > DateTime.UtcNow AndAlso usr.LockoutEnabled Then
            ep = New PTSAPIResponse With {
                .Prescription = Nothing,
                .ResponseScannerText = My.Resources.DisplayResources.InvalidUserScanner,
                .ResponseText = My.Resources.DisplayResources.InvalidUser,
                .WasError = True
            }
            Return ep
        End If

        ' Only a SUSPEND claim whose value is exactly "True" allows suspending.
        If (From c In usr.Claims Where c.ClaimType = "SUSPEND" Select c.ClaimValue).FirstOrDefault <> "True" Then
            ep = New PTSAPIResponse With {
                .Prescription = Nothing,
                .ResponseScannerText = My.Resources.DisplayResources.InvalidUserDispensaryScanner,
                .ResponseText = My.Resources.DisplayResources.InvalidUserDispensary,
                .WasError = True
            }
        Else
            ep = New PTSAPIResponse With {
                .Prescription = Nothing,
                .ResponseScannerText = "",
                .ResponseText = "User can Suspend",
                .WasError = False
            }
        End If

        Return ep
    End Function

#End Region

End Class
