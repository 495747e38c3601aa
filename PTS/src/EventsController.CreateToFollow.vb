' Handles a scanner POST that moves part of an existing prescription onto a new "to follow"
' prescription. If the whole prescription is selected and the requested type differs, it changes
' the existing prescription's type instead. The request is first checked for user permission, the
' prescription's state and its patient or drug selection, then for item or dose counts. Each
' failed check returns a PTSAPIResponse with WasError set. A split copies the header, moves
' patients, drugs or item counts, saves, posts automatic notes, copies matching events, records a
' message, may print labels and broadcasts through HomepageHub. Any exception is raised to Elmah
' and returned as an error response, and the context is disposed in Finally.
Imports System.Data.Entity
Imports System.IO
Imports System.Web.Http
Imports Elmah
Imports Microsoft.AspNet.Identity.EntityFramework
Imports PTSModels
Imports PTS.My.Resources
Imports PTSPatientLookup
Imports zxing

Partial Public Class EventsController
    Inherits System.Web.Http.ApiController

#Region "Batch Module"

    ''' <summary>
    ''' NoOfItems is read three ways. With an empty patientOrDrugIds only element 0 is used. In drug
    ''' mode element i pairs with patientOrDrugIds(i). Otherwise element x pairs with the old
    ''' prescription's patient at position x.
    ''' </summary>
    <HttpPost>
    Function CreateToFollow(ByVal prescription As PrescriptionWithToFollowInfo) As PTSAPIResponse
        'Only allowed for non-Timed prescriptions that are have a status of not requested, on hold, Await Scan or Verification and are being brought onto a Timed prescription's label
        Dim currentUser As New PTSUser
        Dim oldPrescription As Prescription
        ' Set only when the selection covers every item or dose and the requested type differs
        ' from the current one; the method then retypes the old prescription and returns before
        ' any split.
        Dim foundTypeChange As Boolean = False
        ' Every return path, including the early error returns, passes through the Finally block
        ' that disposes this context.
        Dim db As New ApplicationDbContext

        Try
            ' The user is resolved from the scanned barcode; the result also supplies the user id
            ' for printer lookup and the UserName used when posting automatic notes.
            currentUser = db.GetUserDetailsFromBarcode(prescription.UserBarcode, False)

            ' Permission is tested against the PrescriptionReturnedUnableDispensed activity, and a
            ' refusal is returned unchanged to the caller.
            Dim canRecord = CanUserRecordActivity(db.GetActivity(ApplicationDbContext.PTSActivities.PrescriptionReturnedUnableDispensed), currentUser)
            If canRecord.WasError Then
                Return canRecord
            End If

            oldPrescription = db.GetPrescriptionDetails(prescription.PrescriptionId)
            If Not IsNothing(oldPrescription) Then
                ' Prescriptions in a finished, dispatched or cancelled state cannot be split. The
                ' scanner text carries the numeric status after a pipe, while the display text
                ' uses the status as converted by string concatenation.
                If oldPrescription.Status = PTSModels.Prescription.PrescriptionStatus.Complete Or oldPrescription.Status = PTSModels.Prescription.PrescriptionStatus.WaitingForDelivery Or oldPrescription.Status = PTSModels.Prescription.PrescriptionStatus.WaitingForCollection Or oldPrescription.Status = PTSModels.Prescription.PrescriptionStatus.Cancelled Or oldPrescription.Status = PTSModels.Prescription.PrescriptionStatus.Collected Or oldPrescription.Status = PTSModels.Prescription.PrescriptionStatus.Delivered Then
                    Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.InvalidPrescriptionScanner & "|" & CStr(oldPrescription.Status), .ResponseText = DisplayResources.InvalidPrescription & " - " & oldPrescription.Status, .WasError = True}
                ElseIf Not IsNothing(oldPrescription.BagId) Then
                    ' A prescription already placed in a bag is rejected, whatever its status.
                    Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.InvalidPrescriptionScanner & "|" & DisplayResources.Bagged, .ResponseText = DisplayResources.InvalidPrescription & " - " & DisplayResources.Bagged, .WasError = True}
                ElseIf prescription.patientOrDrugIds.Count = 0 Then
                    '' no drugs or patients select dispense patient ??? 
                    If Not IsNothing(oldPrescription.Patients) Then
                        ' With no patient or drug selected, the split is by count only. That needs
                        ' exactly one patient, and that patient may hold no drugs at all: one drug
                        ' anywhere gives DrugsNoSelections. Two or more patients give
                        ' MultiplePatients, and a Nothing collection gives the "No Patient" error.
                        If oldPrescription.Patients.Count = 1 Then
                            'check that patient's drug's have not been selected as well
                            If oldPrescription.Patients.SelectMany(Function(p) p.Drugs, Function(p As Patient, d As PatientDrug) d).Count > 0 Then
                                Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.InvalidPrescriptionScanner & "|" & DisplayResources.DrugsNoSelections, .ResponseText = DisplayResources.InvalidPrescription & " - " & DisplayResources.DrugsNoSelections, .WasError = True}
                            End If
                        Else
                            Return New PTSAPIResponse With _
                                    {.Prescription = Nothing, _
                                        .ResponseScannerText = DisplayResources.InvalidPrescriptionScanner & "|" & DisplayResources.MultiplePatients, _
                                        .ResponseText = DisplayResources.InvalidPrescription & " - " & DisplayResources.MultiplePatients, _
                                        .WasError = True}
                        End If
                    Else
                        Return New PTSAPIResponse _
                                    With {.Prescription = Nothing, _
                                        .ResponseScannerText = DisplayResources.InvalidPrescriptionScanner & "|" & DisplayResources.No & " " & DisplayResources.Patient, _
                                        .ResponseText = DisplayResources.InvalidPrescription & " - " & DisplayResources.No & " " & DisplayResources.Patient, _
                                        .WasError = True}
                    End If
                Else
                    ' In drug mode each requested id must match the DrugID of some drug on any
                    ' patient of the old prescription. A single unmatched id rejects the whole
                    ' request. Patient ids are not checked at this stage.
                    If prescription.usingDrugIds Then
                        For Each patientOrDrugId In prescription.patientOrDrugIds
                            'also add a check that any selected drugs can be selected
                            If oldPrescription.Patients.SelectMany(Function(p) p.Drugs, Function(p As Patient, d As PatientDrug) New With {p, d}).Where(Function(a) a.d.DrugID = patientOrDrugId).Select(Function(a) a.d).Count = 0 Then
                                Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.InvalidPrescriptionScanner & "|" & DisplayResources.InvalidDrug, .ResponseText = DisplayResources.InvalidPrescription & " - " & DisplayResources.InvalidDrug, .WasError = True}
                            End If
                        Next
                    End If
                End If
            Else
                ' Reached when GetPrescriptionDetails returns Nothing for the requested id.
                Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.Prescription & " " & DisplayResources.CannotBeFound, .ResponseText = DisplayResources.Prescription & " " & DisplayResources.CannotBeFound, .WasError = True}
            End If

            ' Count-only split: NoOfItems(0) is compared with the total NoOfItemsDispensed. For
            ' example, with 4 dispensed, a request of 5 fails. A request of 4 with a different
            ' type becomes a type change, and a request of 1 to 3 goes on to split.
            If prescription.patientOrDrugIds.Count = 0 Then
                If prescription.NoOfItems(0) > oldPrescription.Patients.Select(Function(n) n.NoOfItemsDispensed).Sum() Then
                    Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.TooManyItemsScanner, .ResponseText = DisplayResources.TooManyItems, .WasError = True}
                ElseIf prescription.NoOfItems(0) = oldPrescription.Patients.Select(Function(n) n.NoOfItemsDispensed).Sum() Then
                    If prescription.PrescriptionTypeId = oldPrescription.PrescriptionTypeId Then
                        foundTypeChange = False
                    Else
                        foundTypeChange = True
                    End If
                End If
            ElseIf prescription.usingDrugIds Then
                'Working with an array of PatientDrugIDs
                If oldPrescription.PrescriptionType.ShowDoseUnits Then
                    ' Dose-unit types compare doses, not items. The total here is
                    ' NoOfDosesDispensed summed over every drug of every patient.
                    Dim totalNoOfDoses = oldPrescription.Patients.SelectMany(Function(x) x.Drugs).Select(Function(d) d.NoOfDosesDispensed).Sum()
                    Dim totalItemsSelected = prescription.NoOfItems.Select(Function(d As Integer) d).Sum()
                    ' Each requested dose count is checked against its own drug before totals are
                    ' compared. If any drug with that DrugID has fewer doses dispensed than asked,
                    ' the request fails; for example, 6 asked against 5 dispensed is rejected.
                    For i As Integer = 0 To prescription.patientOrDrugIds.Count - 1
                        Dim chosenDrugId = prescription.patientOrDrugIds(i)
                        Dim requestedDoses = prescription.NoOfItems(i)
                        If oldPrescription.Patients.SelectMany(Function(x) x.Drugs).Any(Function(d) d.DrugID = chosenDrugId AndAlso d.NoOfDosesDispensed < requestedDoses) Then
                            Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.TooManyItemsScanner, .ResponseText = DisplayResources.TooManyItems, .WasError = True}
                        End If
                    Next
                    ' If the request asks for every remaining dose, it is refused when the type is
                    ' unchanged. With a different type it becomes a type change, and fewer doses
                    ' go on to split.
                    If totalItemsSelected > totalNoOfDoses Then
                        Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.TooManyItemsScanner, .ResponseText = DisplayResources.TooManyItems, .WasError = True}
                    ElseIf totalItemsSelected = totalNoOfDoses Then
                        If prescription.PrescriptionTypeId = oldPrescription.PrescriptionTypeId Then
                            Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.InvalidPrescriptionScanner & " " & DisplayResources.Type, .ResponseText = DisplayResources.InvalidPrescription & " " & DisplayResources.Type, .WasError = True}
                        Else
                            foundTypeChange = True
                        End If
                    End If
                Else
                    ' Without dose units, each selected drug id counts as one item. For example, 2
                    ' ids against 4 items dispensed splits, 5 ids fails, and 4 ids is a type
                    ' change or an invalid-type error.
                    If prescription.patientOrDrugIds.Count > oldPrescription.Patients.Select(Function(n) n.NoOfItemsDispensed).Sum() Then
                        Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.TooManyItemsScanner, .ResponseText = DisplayResources.TooManyItems, .WasError = True}
                    ElseIf prescription.patientOrDrugIds.Count = oldPrescription.Patients.Select(Function(n) n.NoOfItemsDispensed).Sum() Then
                        If prescription.PrescriptionTypeId = oldPrescription.PrescriptionTypeId Then
                            Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.InvalidPrescriptionScanner & " " & DisplayResources.Type, .ResponseText = DisplayResources.InvalidPrescription & " " & DisplayResources.Type, .WasError = True}
                        Else
                            foundTypeChange = True
                        End If
                    End If
                End If
            Else
                ' Patient mode sums every NoOfItems entry and compares that with the total items
                ' dispensed. Over the total fails. Equal with the same type fails, and equal with
                ' a different type becomes a type change.
                If prescription.NoOfItems.Select(Function(n) n).Sum() _
                      > oldPrescription.Patients.Select(Function(n) n.NoOfItemsDispensed).Sum() Then
                    Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.TooManyItemsScanner, .ResponseText = DisplayResources.TooManyItems, .WasError = True}
                ElseIf prescription.NoOfItems.Select(Function(n) n).Sum() _
                  = oldPrescription.Patients.Select(Function(n) n.NoOfItemsDispensed).Sum() Then
                    If prescription.PrescriptionTypeId = oldPrescription.PrescriptionTypeId Then
                        Return New PTSAPIResponse With _
                                    {.Prescription = Nothing, _
                                        .ResponseScannerText = DisplayResources.InvalidPrescriptionScanner & " " & DisplayResources.Type, _
                                        .ResponseText = DisplayResources.InvalidPrescription & " " & DisplayResources.Type, _
                                        .WasError = True}
                    Else
                        foundTypeChange = True
                    End If
                End If
            End If

            Dim originalPrescriptionTypeId As Integer
            Dim originalPrescriptionType As String

            ' A type change keeps the prescription and records its previous type in
            ' OriginalPrescriptionTypeId. The description is captured first because the response
            ' text needs the old name after PrescriptionType is replaced.
            If foundTypeChange Then
                originalPrescriptionTypeId = oldPrescription.PrescriptionTypeId
                originalPrescriptionType = oldPrescription.PrescriptionType.Description

                oldPrescription.PrescriptionTypeId = prescription.PrescriptionTypeId
                oldPrescription.PrescriptionType = db.GetPrescriptionType(prescription.PrescriptionTypeId)
                oldPrescription.OriginalPrescriptionTypeId = originalPrescriptionTypeId

                ' Target completion time is recalculated from now only when it is not fixed, so it
                ' follows the new type.
                If oldPrescription.FixedCompletionTime = False Then calcPrescriptionTargetCompletionTime(oldPrescription, Date.Now, 0)
                db.Entry(oldPrescription).State = EntityState.Modified
                db.SaveChanges()

                ' Reloaded after saving so the message and the returned details come from stored
                ' data.
                oldPrescription = db.GetPrescriptionDetails(prescription.PrescriptionId)
                RecordPrescriptionTypeChangeMessage(oldPrescription.PrescriptionID, originalPrescriptionTypeId, prescription.PrescriptionTypeId, prescription.UserBarcode)

                ' The SYSCHANGETYPE note text gets {0} as the old type and {1} as the new one. The
                ' scanner version also turns the spaces after "type" and "from" into pipes.
                Dim response As New PTSAPIResponse With {
                    .Prescription = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(prescription.PrescriptionId), , True),
                    .ResponseScannerText = db.GetSystemNote(ApplicationDbContext.SystemNotes.SYSCHANGETYPE).AbbreviatedText.Replace("{0}", originalPrescriptionType).Replace("{1}", oldPrescription.PrescriptionType.Description).Replace("type ", "type|").Replace("from ", "from|"),
                    .ResponseText = db.GetSystemNote(ApplicationDbContext.SystemNotes.SYSCHANGETYPE).AbbreviatedText.Replace("{0}", originalPrescriptionType).Replace("{1}", oldPrescription.PrescriptionType.Description),
                    .WasError = False
                }

                '' get users details who are interested in below prescriptions. 

                HomepageHub.EventRecorded(response)

                ' Everything after this point runs only for a genuine split.
                Return response
            End If


            '' new prescription - no patient and create from old prescription - sort patient out after
            '' updating the current number of items with the new prescription ID 

            Dim newPrescription As New Prescription With
                            {.CurrentWardId = oldPrescription.CurrentWardId,
                                .DispensaryId = oldPrescription.DispensaryId,
                                .OriginalDispensaryId = oldPrescription.OriginalDispensaryId,
                                .FixedCompletionTime = oldPrescription.FixedCompletionTime,
                                .OriginatingWardId = oldPrescription.OriginatingWardId,
                                .PrescriptionTypeId = prescription.PrescriptionTypeId,
                                .PrescriptionType = db.GetPrescriptionType(prescription.PrescriptionTypeId),
                                .OriginalPrescriptionTypeId = prescription.PrescriptionTypeId,
                                .PrinterId = oldPrescription.PrinterId,
                                .Requested = oldPrescription.Requested,
                                .RequestedBy = oldPrescription.RequestedBy,
                                .Status = oldPrescription.Status,
                                .TargetCompletionTime = oldPrescription.TargetCompletionTime,
                                .TargetDeliveryTime = oldPrescription.TargetDeliveryTime,
                                .TicketNumber = oldPrescription.TicketNumber.Value,
                                .Patients = New List(Of Patient)}
            ' Start details are copied only when the old prescription has been started; otherwise
            ' the new one stays unstarted.
            If oldPrescription.Started.HasValue Then
                newPrescription.Started = oldPrescription.Started.Value()
                newPrescription.StartedBy = oldPrescription.StartedBy
            End If

            '' if patientIds list is empty the user is splitting the dispit by numbers only. no drugs.. 
            If prescription.patientOrDrugIds.Count = 0 Then
                '' the user is splitting by numbers only for all patients
                For y = oldPrescription.Patients.Count() - 1 To 0 Step -1
                    ' Validation has already limited this branch to a single patient without
                    ' drugs. That patient is copied with NoOfItems(0) as both requested and
                    ' dispensed count.
                    Dim oldPatient = oldPrescription.Patients(y)
                    ' The PrescriptionId read here belongs to the still-unsaved new prescription.
                    ' The real link comes from adding the patient to newPrescription.Patients,
                    ' which Entity Framework inserts with its parent.
                    newPrescription.Patients.Add(New Patient With {.Address = oldPatient.Address,
                                        .DOB = oldPatient.DOB,
                                        .EMail = oldPatient.EMail,
                                        .FamilyName = oldPatient.FamilyName,
                                        .Forename = oldPatient.Forename,
                                        .Gender = oldPatient.Gender,
                                        .LocalID = oldPatient.LocalID,
                                        .Mobile = oldPatient.Mobile,
                                        .NationalID = oldPatient.NationalID,
                                        .NoOfItems = prescription.NoOfItems(0),
                                        .NoOfItemsDispensed = prescription.NoOfItems(0),
                                        .PrescriptionId = newPrescription.PrescriptionID,
                                        .Title = oldPatient.Title,
                                        .VisitNumber = oldPatient.VisitNumber,
                                        .CostCentreID = oldPatient.CostCentreID})

                    ' A one-item patient on an unchanged type keeps its count of 1. Otherwise the
                    ' moved items are subtracted; for example, 4 dispensed and 1 moved leaves 3.
                    If prescription.PrescriptionTypeId = oldPrescription.PrescriptionTypeId And oldPatient.NoOfItemsDispensed = 1 Then
                        oldPatient.NoOfItemsDispensed = 1
                    Else
                        oldPatient.NoOfItemsDispensed = oldPatient.NoOfItemsDispensed - prescription.NoOfItems(0)
                    End If

                Next
                ' Inserts the new prescription along with the patient copies held in its Patients
                ' collection.
                db.Prescriptions.Add(newPrescription)
                db.SaveChanges()

            Else
                '' the user is splitting by drugs and numbers. 
                Dim newPatient As Patient = Nothing
                ' Holds the old patient whose copy is open, so several selected drugs from one
                ' patient land on a single new patient.
                Dim currentPatientID As Integer = 0
                '' loop round all patients - adding each patients to new prescription if patient or drug Id is in the prescriptions lists passed
                If prescription.usingDrugIds Then
                    ' Patients and ids are both walked from the end. A drug moves only when the
                    ' patient holds exactly one drug with that id, so a patient holding it twice
                    ' contributes nothing.
                    For x = oldPrescription.Patients.Count() - 1 To 0 Step -1
                        Dim oldPatient = oldPrescription.Patients(x)
                        '' loop round patients new drugs 
                        For i As Integer = prescription.patientOrDrugIds.Count - 1 To 0 Step -1
                            Dim hasfound = oldPatient.Drugs.Where(Function(d) d.DrugID = prescription.patientOrDrugIds(i)).Count
                            If (hasfound = 1) Then
                                '' creating a new patient prescription object to add to the new prescription object.
                                If oldPatient.PatientID <> currentPatientID Then
                                    currentPatientID = oldPatient.PatientID
                                    newPatient = New Patient With {.Address = oldPatient.Address,
                                        .DOB = oldPatient.DOB,
                                        .EMail = oldPatient.EMail,
                                        .FamilyName = oldPatient.FamilyName,
                                        .Forename = oldPatient.Forename,
                                        .Gender = oldPatient.Gender,
                                        .LocalID = oldPatient.LocalID,
                                        .Mobile = oldPatient.Mobile,
                                        .NationalID = oldPatient.NationalID,
                                        .PrescriptionId = newPrescription.PrescriptionID,
                                        .Title = oldPatient.Title,
                                        .VisitNumber = oldPatient.VisitNumber,
                                        .CostCentreID = oldPatient.CostCentreID}

                                    newPrescription.Patients.Add(newPatient)
                                End If

                                ' With dose units, NoOfItems(i) doses move and a zero or negative
                                ' request moves nothing. For example, 10 dispensed and 4 moved
                                ' leaves 6, and the old row is modified. Moving all 10 leaves 0,
                                ' and the old row is deleted.
                                Dim oldPatientDrug = oldPatient.Drugs.Where(Function(d) d.DrugID = prescription.patientOrDrugIds(i)).FirstOrDefault
                                If oldPrescription.PrescriptionType.ShowDoseUnits Then
                                    If prescription.NoOfItems(i) > 0 Then
                                        newPatient.Drugs.Add(New PatientDrug With {
                                            .NoOfDoses = prescription.NoOfItems(i),
                                            .NoOfDosesDispensed = prescription.NoOfItems(i),
                                            .DrugID = oldPatientDrug.DrugID,
                                            .PatientID = newPatient.PatientID, .DoseFrequency = oldPatientDrug.DoseFrequency})
                                        oldPatientDrug.NoOfDosesDispensed = oldPatientDrug.NoOfDosesDispensed - prescription.NoOfItems(i)
                                        If oldPatientDrug.NoOfDosesDispensed <= 0 Then db.Entry(oldPatientDrug).State = EntityState.Deleted Else db.Entry(oldPatientDrug).State = EntityState.Modified
                                    End If
                                Else
                                    ' Without dose units the whole drug moves, keeping its dose
                                    ' counts and frequency, and the old drug row is deleted.
                                    newPatient.Drugs.Add(New PatientDrug With {.NoOfDoses = oldPatientDrug.NoOfDoses, .NoOfDosesDispensed = oldPatientDrug.NoOfDosesDispensed _
                                                                        , .DrugID = oldPatientDrug.DrugID, .PatientID = newPatient.PatientID, .DoseFrequency = oldPatientDrug.DoseFrequency})
                                    db.Entry(oldPatientDrug).State = EntityState.Deleted
                                End If
                            End If
                        Next
                        ' Cleared so the next patient's drugs cannot be added to this patient's
                        ' copy.
                        newPatient = Nothing
                    Next

                Else
                    ' Here the ids list only selects this branch, and counts are matched to
                    ' patients by position. A patient with a positive count is copied with that
                    ' count and has the same number taken off. Reaching zero or below deletes the
                    ' old patient; for example, 2 dispensed and 2 moved removes it.
                    For x = oldPrescription.Patients.Count() - 1 To 0 Step -1
                        Dim oldPatient = oldPrescription.Patients(x)
                        If prescription.NoOfItems(x) > 0 Then
                            newPatient = New Patient With {.Address = oldPatient.Address,
                                .DOB = oldPatient.DOB,
                                .EMail = oldPatient.EMail,
                                .FamilyName = oldPatient.FamilyName,
                                .Forename = oldPatient.Forename,
                                .Gender = oldPatient.Gender,
                                .LocalID = oldPatient.LocalID,
                                .Mobile = oldPatient.Mobile,
                                .NationalID = oldPatient.NationalID,
                                .PrescriptionId = newPrescription.PrescriptionID,
                                .Title = oldPatient.Title,
                                .NoOfItems = prescription.NoOfItems(x),
                                .NoOfItemsDispensed = prescription.NoOfItems(x),
                                .VisitNumber = oldPatient.VisitNumber,
                                .CostCentreID = oldPatient.CostCentreID}
                            newPrescription.Patients.Add(newPatient)
                            oldPatient.NoOfItemsDispensed -= prescription.NoOfItems(x)

                            If oldPatient.NoOfItemsDispensed <= 0 Then db.Entry(oldPatient).State = EntityState.Deleted Else db.Entry(oldPatient).State = EntityState.Modified
                        End If
                    Next
                End If
                ' Inserts the new prescription and applies the modified or deleted states set on
                ' the old rows above.
                db.Prescriptions.Add(newPrescription)
                db.SaveChanges()

                '' need to reload the patient object and remove patient if no drugs in it now.. 
                oldPrescription = db.GetPrescriptionDetails(oldPrescription.PrescriptionID)

                ' After the reload, any old patient left without drugs in drug mode is deleted, so
                ' the original keeps no empty patients.
                If prescription.usingDrugIds Then
                    For y = oldPrescription.Patients.Count() - 1 To 0 Step -1
                        Dim remainingPatient = oldPrescription.Patients(y)
                        If remainingPatient.Drugs.Count = 0 Then
                            db.Entry(remainingPatient).State = EntityState.Deleted
                        End If
                    Next
                    db.SaveChanges()
                End If
            End If

            '' handle auto send trigger codes 

            Dim applicableNotes = db.getNotesForPrescriptionTypeSendTrigger(newPrescription.PrescriptionTypeId, PrescriptionTypeNote.SendTriggers.Creation)
            ' Notes set to trigger on creation for the new type are posted against the new
            ' prescription, but only those that need no user input. The current user's UserName is
            ' passed as the barcode.
            If Not IsNothing(applicableNotes) Then
                Dim notesController As New Controllers.API.NotesController
                For Each noteToBeChecked In applicableNotes
                    If noteToBeChecked.RequiresUserInput() = False Then
                        notesController.PostNote(New PTSAPINote With {.dateRecorded = Date.Now,
                                    .NoteId = noteToBeChecked.NoteID,
                                    .userBarcode = currentUser.UserName,
                                    .targetId = newPrescription.PrescriptionID,
                                    .targetType = TargetTypes.Prescription})
                    End If
                Next
            End If


            ' Events are copied in EventID order, but only those whose activity appears in the new
            ' type's scanning sequences. Each copy keeps its times, user and waiting flag.
            Dim newPrescriptionType = db.GetPrescriptionType(prescription.PrescriptionTypeId)
            newPrescription.Events = New List(Of [Event])
            For Each event1 In oldPrescription.Events.OrderBy(Function(e) e.EventID)
                Dim currentEvent = event1
                If newPrescriptionType.PrescriptionTypeScanningSequences.Where(Function(p) p.ActivityID = currentEvent.ActivityID).Count > 0 Then
                    newPrescription.Events.Add(New [Event] With {
                        .ActivityID = currentEvent.ActivityID,
                        .Ended = currentEvent.Ended,
                        .IsWaiting = currentEvent.IsWaiting,
                        .PrescriptionID = newPrescription.PrescriptionID,
                        .PTSUserID = currentEvent.PTSUserID,
                        .Started = currentEvent.Started
                    })
                End If
            Next

            ' The fixed flag read here is the old prescription's, which the new prescription
            ' copied in its header.
            If oldPrescription.FixedCompletionTime = False Then calcPrescriptionTargetCompletionTime(newPrescription, Date.Now, 0)

            ' Saves the copied events and the recalculated target time for the new prescription.
            db.SaveChanges()

            ' Items carried by the new prescription's patients; this count is passed to
            ' RecordToFollowMessage.
            Dim NumItemsDispensed = newPrescription.Patients.Select(Function(p) p.NoOfItemsDispensed).Sum
            ' Despite its name, this holds the simplified details of the original prescription,
            ' reloaded after the split.
            Dim OldNumItemsDispensed = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(prescription.PrescriptionId), , True)
            RecordToFollowMessage(OldNumItemsDispensed, db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(newPrescription.PrescriptionID), , True), NumItemsDispensed, prescription.UserBarcode)

            ' Printing has its own handler, so a printing failure is logged but never undoes or
            ' fails the split that has already been saved.
            Try
                ' Only types whose PrintLabelStatus includes ToFollowCreation print here. No
                ' value counts as no flags.
                If newPrescription.PrescriptionType.PrintLabelStatus.GetValueOrDefault.HasFlag(PrescriptionType.LabelPrintStatus.ToFollowCreation) Then
                    Dim printerId As Integer = 0
                    Dim printerNumbers As New List(Of Integer)
                    ' The shared automated default printer is used when the type asks for the
                    ' prescription printer or the copied printer's path is "LOCAL" in any case.
                    ' Otherwise the copied PrinterId is used. OrElse means the path is only read
                    ' when the first test fails.
                    If newPrescription.PrescriptionType.ReprintLabelPrinter = PrescriptionType.ReprintPrinters.PrescriptionPrinter OrElse newPrescription.Printer.Path.ToUpper = "LOCAL" Then
                        printerId = PTSShared.GetAutomatedDefaultPrinterId(newPrescription.DispensaryId, newPrescription.PrescriptionTypeId, currentUser.Id, newPrescriptionType.LabelStyle)
                    Else
                        printerId = newPrescription.PrinterId
                    End If

                    ' A printer id of zero or less skips printing silently.
                    If printerId > 0 Then
                        Try
                            Dim labelsController As New PTS.Controllers.LabelController
                            Dim LabelTypeToPrint As PTSModels.Label.LabelTypes
                            ' One label number per item carried. For example, 3 items give
                            ' "1,2,3", and a Nothing patient list gives "1". A total of 0 leaves
                            ' the list empty, so nothing is printed.
                            If Not IsNothing(newPrescription.Patients) Then
                                For i = 1 To newPrescription.Patients.Select(Function(p) p.NoOfItemsDispensed).Sum()
                                    printerNumbers.Add(i)
                                Next
                            Else
                                printerNumbers.Add(1)
                            End If

                            If printerNumbers.Count > 0 Then

                                ' Each label style maps to a label type, and any style not listed
                                ' falls back to a prescription label.
                                Select Case newPrescription.PrescriptionType.LabelStyle
                                    Case PrescriptionType.LabelStyles.CDForm
                                        LabelTypeToPrint = Label.LabelTypes.CDOrder
                                    Case PrescriptionType.LabelStyles.Normal
                                        LabelTypeToPrint = Label.LabelTypes.PrescriptionLabel
                                    Case PrescriptionType.LabelStyles.ReqForm
                                        LabelTypeToPrint = Label.LabelTypes.A4Requisition
                                    Case PrescriptionType.LabelStyles.Stores
                                        LabelTypeToPrint = Label.LabelTypes.StoresLabel
                                    Case Else
                                        LabelTypeToPrint = Label.LabelTypes.PrescriptionLabel
                                End Select

                                ' Label numbers go comma-separated, with the chosen printer and
                                ' the dispensary's QR code setting.
                                labelsController.PrintLabels(LabelTypeToPrint, newPrescription.PrescriptionID, String.Join(",", printerNumbers), printerId, newPrescription.Dispensary.UseQRCodes)
                            End If

                        Catch ex As Exception
                            '' Assume that if the labels are not printed - the receiver reprints them.
                        End Try
                    End If
                End If
            Catch ex As Exception
                Try

                    ' Raising to Elmah can itself fail, so it is wrapped again and any inner
                    ' failure is ignored.
                    ErrorSignal.FromCurrentContext.Raise(ex)
                Catch Inner As Exception
                    '' do nothing blank fail proof
                End Try
                '' do nothing blank fail proof
            End Try

            ' The success response is built from the in-memory new prescription that was saved
            ' above.
            Dim response2 As New PTSAPIResponse With {.Prescription = db.GetSimplePrescriptionDetails(newPrescription, , True)}
            response2.ResponseText = DisplayResources.ToFollow & " " & DisplayResources.Prescription & " " & DisplayResources.Created
            response2.ResponseScannerText = DisplayResources.ToFollow & "|" & DisplayResources.Prescription & "|" & DisplayResources.Created
            response2.WasError = False

            Dim Response3 = response2

            ' Broadcast through HomepageHub before returning, as the type-change path also does.
            HomepageHub.EventRecorded(Response3)

            Return Response3
        Catch ex As Exception
            Try

                ErrorSignal.FromCurrentContext.Raise(ex)
            Catch Inner As Exception
                '' do nothing blank fail proof
            End Try
            ' The exception message becomes both texts. Changes already written by earlier
            ' SaveChanges calls stay in the database when this path is taken.
            Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = ex.Message, .ResponseText = ex.Message, .WasError = True}
        Finally
            ' Runs after every return above as well as after exceptions.
            If Not db Is Nothing Then db.Dispose()
        End Try
    End Function

#End Region

End Class
