' Exposes a Web API POST action that lets a user, identified by barcode, change the recorded
' number of items dispensed on a prescription. The action checks the user's EDITPRESCRIPTIONS
' claim, then loads the prescription and rejects it unless it is still editable and has exactly
' one patient with no drugs. Only then is the count overwritten and saved. After saving, it
' records the change, reloads the prescription for the response and passes that response to
' HomepageHub.EventRecorded. Any exception is signalled to Elmah and returned as an error
' response.
Imports System.Web.Http
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.Web
Imports PTSModels
Imports System.Data.SqlClient
Imports System.Data.Entity

Partial Public Class EventsController
    Inherits System.Web.Http.ApiController

#Region " API Calls "

#Region " Prescription "

    ''' <summary>
    ''' Every exit returns a PTSAPIResponse with WasError set. The scanner text joins its parts with
    ''' "|", while the display text joins them with " - ".
    ''' </summary>
    <HttpPost>
    Public Function ChangeNoOfItemsDispensed(prescription As PrescriptionWithToFollowInfo) As PTSAPIResponse
        ' This instance is replaced by the barcode lookup on the first line inside the Try.
        Dim tmpUser As New PTSUser
        Dim currentPrescription As Prescription
        ' This holds the count as it was before the edit, so the note and the message can show the
        ' old and new values.
        Dim currentItemsDispensed As Integer = 0

        Using db As New ApplicationDbContext()
            Try
                tmpUser = db.GetUserDetailsFromBarcode(prescription.UserBarcode, False)

                ' Only a claim value of exactly "True" passes; any other value, including an empty
                ' one, rejects the user before the prescription is read.
                If Not db.GetUserClaimValue(tmpUser, "EDITPRESCRIPTIONS") = "True" Then
                    Return New PTSAPIResponse With {.Prescription = Nothing, .WasError = True, .ResponseScannerText = My.Resources.DisplayResources.InvalidUserScanner, .ResponseText = My.Resources.DisplayResources.InvalidUser}
                End If

                ' The prescription is read with the same arguments again after saving, so the
                ' response reflects the stored value.
                currentPrescription = db.GetPrescriptionDetails(prescription.PrescriptionId, "", False)
                If Not IsNothing(currentPrescription) Then
                    ' Statuses at or beyond completion, and cancelled prescriptions, cannot be
                    ' edited. The status value is appended to the error text.
                    If currentPrescription.Status = PTSModels.Prescription.PrescriptionStatus.Complete Or currentPrescription.Status = PTSModels.Prescription.PrescriptionStatus.WaitingForDelivery Or currentPrescription.Status = PTSModels.Prescription.PrescriptionStatus.WaitingForCollection Or currentPrescription.Status = PTSModels.Prescription.PrescriptionStatus.Collected Or currentPrescription.Status = PTSModels.Prescription.PrescriptionStatus.Delivered Or currentPrescription.Status = PTSModels.Prescription.PrescriptionStatus.Cancelled Then
                        Return New PTSAPIResponse With {.Prescription = Nothing, .WasError = True, .ResponseScannerText = My.Resources.DisplayResources.InvalidPrescriptionScanner & "|" & currentPrescription.Status, .ResponseText = My.Resources.DisplayResources.InvalidPrescription & " - " & currentPrescription.Status}
                    ElseIf Not IsNothing(currentPrescription.BagId) Then
                        ' A prescription that has been placed in a bag is treated as locked, even
                        ' when its status is still editable.
                        Return New PTSAPIResponse With {.Prescription = Nothing, .WasError = True, .ResponseScannerText = $"{PTSModels.My.Resources.DisplayResources.InvalidPrescriptionScanner}|{PTSModels.My.Resources.DisplayResources.Bagged}", .ResponseText = $"{PTSModels.My.Resources.DisplayResources.InvalidPrescription} - {PTSModels.My.Resources.DisplayResources.Bagged}"}
                    ElseIf prescription.patientOrDrugIds.Count = 0 Then
                        If Not IsNothing(currentPrescription.Patients) Then
                            ' Exactly one patient is required, because the update below writes
                            ' only to Patients(0).
                            If currentPrescription.Patients.Count = 1 Then
                                ' Ok, we can work with this
                                If currentPrescription.Patients.SelectMany(Function(p) p.Drugs, Function(p, d) d).Count > 0 Then
                                    Return New PTSAPIResponse With {.Prescription = Nothing, .WasError = True, .ResponseScannerText = $"{PTSModels.My.Resources.DisplayResources.InvalidPrescriptionScanner}|{PTSModels.My.Resources.DisplayResources.DrugsNoSelections}", .ResponseText = $"{PTSModels.My.Resources.DisplayResources.InvalidPrescription} - {PTSModels.My.Resources.DisplayResources.DrugsNoSelections}"}
                                Else
                                    'Ok, continue with the call
                                End If
                            Else
                                Return New PTSAPIResponse With {.Prescription = Nothing, .WasError = True, .ResponseScannerText = $"{PTSModels.My.Resources.DisplayResources.InvalidPrescriptionScanner}|{PTSModels.My.Resources.DisplayResources.MultiplePatients}", .ResponseText = $"{PTSModels.My.Resources.DisplayResources.InvalidPrescription} - {PTSModels.My.Resources.DisplayResources.MultiplePatients}"}
                            End If
                        Else
                            Return New PTSAPIResponse With {.Prescription = Nothing, .WasError = True, .ResponseScannerText = $"{PTSModels.My.Resources.DisplayResources.InvalidPrescriptionScanner}|{PTSModels.My.Resources.DisplayResources.No} {PTSModels.My.Resources.DisplayResources.Patient}", .ResponseText = $"{PTSModels.My.Resources.DisplayResources.InvalidPrescription} - {PTSModels.My.Resources.DisplayResources.No} {PTSModels.My.Resources.DisplayResources.Patient}"}
                        End If
                    Else
                        Return New PTSAPIResponse With {.Prescription = Nothing, .WasError = True, .ResponseScannerText = $"{PTSModels.My.Resources.DisplayResources.InvalidPrescriptionScanner}|{PTSModels.My.Resources.DisplayResources.Multiple} {PTSModels.My.Resources.DisplayResources.Drugs}", .ResponseText = $"{PTSModels.My.Resources.DisplayResources.InvalidPrescription} - {PTSModels.My.Resources.DisplayResources.Multiple} {PTSModels.My.Resources.DisplayResources.Drugs}"}
                    End If
                Else
                    Return New PTSAPIResponse With {.Prescription = Nothing, .WasError = True, .ResponseScannerText = $"{PTSModels.My.Resources.DisplayResources.Prescription} {PTSModels.My.Resources.DisplayResources.CannotBeFound}", .ResponseText = $"{PTSModels.My.Resources.DisplayResources.Prescription} {PTSModels.My.Resources.DisplayResources.CannotBeFound}"}
                End If

                ' continue onwards and change the value
                currentItemsDispensed = currentPrescription.Patients(0).NoOfItemsDispensed
                ' Only the first entry of NoOfItems is used; any further entries are ignored.
                currentPrescription.Patients(0).NoOfItemsDispensed = prescription.NoOfItems(0)

                ' Marking the whole entity as Modified makes SaveChanges write it even if change
                ' tracking did not detect the edit.
                db.Entry(currentPrescription).State = EntityState.Modified
                db.SaveChanges()

                ' The template's placeholders are filled in by plain text replacement. For
                ' example, a change from 3 to 5 turns "{0}" into "3" and "{1}" into "5".
                Dim noOfItemsChangedNote As String = db.GetSystemNote(ApplicationDbContext.SystemNotes.SYSCHANGENOITEMSDISP).AbbreviatedText.Replace("{0}", currentItemsDispensed.ToString()).Replace("{1}", prescription.NoOfItems(0).ToString())

                ' This runs after SaveChanges, so the reloaded details already carry the new count
                ' alongside the explicit old and new values.
                RecordNoOfItemsChangedMessage(db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(prescription.PrescriptionId, "", False), "", True, "", False, False), currentItemsDispensed, prescription.NoOfItems(0), prescription.UserBarcode)

                Dim tmpResult As New PTSAPIResponse With {.Prescription = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(prescription.PrescriptionId, "", False), "", True, "", False, False), .ResponseScannerText = noOfItemsChangedNote, .ResponseText = noOfItemsChangedNote, .WasError = False}
                ' The successful response object is handed to the hub exactly as it is returned to
                ' the caller.
                HomepageHub.EventRecorded(tmpResult)

                Return tmpResult
            Catch ex As Exception
                ' The nested Try keeps a failure in error logging from replacing the original
                ' error response.
                Try
                    ' if this goes wrong don't fall over
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch exEx As Exception

                End Try
                ' The raw exception message becomes both the scanner text and the display text.
                Return New PTSAPIResponse With {.Prescription = Nothing, .WasError = True, .ResponseScannerText = $"{ex.Message}", .ResponseText = $"{ex.Message}"}
            End Try
        End Using
    End Function

#End Region ' Prescription

#End Region ' API Calls

End Class
