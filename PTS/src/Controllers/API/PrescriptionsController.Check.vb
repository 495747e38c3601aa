Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports PTS.ErrorHandling
Imports PTS.Help
Imports PTSModels
Imports PTSModels.PTSResults
Imports Newtonsoft.Json
Imports PTS.PagingHelpers
Imports PTS.SortingHelpers

Namespace Controllers.API
    Partial Public Class PrescriptionsController
        Inherits System.Web.Http.ApiController

#Region "Check a prescription"
        <HttpPost>
        <Route("api/prescriptions/CheckPrescriptionDetails")>
        Public Function CheckPrescriptionDetails(CheckAPIEvent As PTSAPIEvent) As PTSAPIResponse
            ' The single context serves both prescription lookups and the system-note lookup, and
            ' it is disposed when the method returns on any path.
            Using _context As New ApplicationDbContext
                Dim CheckPrescriptionNote As Note = Nothing
                Dim NotesAPI As New NotesController
                Dim CheckPrescriptionNoteAPI As PTSAPINote = Nothing
                ' targetId names the prescription being checked, and activityId carries the second
                ' prescription id. The mismatch message calls that second id the check QR id.
                Dim Prescription As Prescription = _context.GetPrescriptionDetails(CheckAPIEvent.targetId, "", False)
                Dim CheckPrescription As Prescription = _context.GetPrescriptionDetails(CheckAPIEvent.activityId, "", False)
                Dim Result As PTSAPIResponse
                Dim ResultString As String

                ' Both ids must resolve to prescriptions. Otherwise no note is posted and an error
                ' response is returned straight away.
                If Not IsNothing(Prescription) AndAlso Not IsNothing(CheckPrescription) Then
                    ' The raw ids are compared. For example, targetId 12 with activityId 15 takes
                    ' the mismatch path, and the note is still recorded against prescription 12.
                    If CheckAPIEvent.activityId <> CheckAPIEvent.targetId Then
                        'ids dont match!
                        CheckPrescriptionNote = _context.GetSystemNote(ApplicationDbContext.SystemNotes.SYSCHECKNOTOK)
                        ' The placeholders are filled with Replace rather than String.Format. If a
                        ' prescription has no patients, its name part becomes an empty string.
                        ResultString = "Prescripion Check QR Id {0} for {1} does not match Id {2} for {3}!"
                        ResultString = ResultString.Replace("{2}", Prescription.PrescriptionID.ToString()).Replace("{3}", If(Not IsNothing(Prescription.Patients) AndAlso Prescription.Patients.Count > 0, Prescription.Patients(0).FullName, ""))
                        ResultString = ResultString.Replace("{0}", CheckPrescription.PrescriptionID.ToString()).Replace("{1}", If(Not IsNothing(CheckPrescription.Patients) AndAlso CheckPrescription.Patients.Count > 0, CheckPrescription.Patients(0).FullName, ""))
                        CheckPrescriptionNoteAPI = New PTSAPINote With {.dateRecorded = CheckAPIEvent.dateRecorded, .NoteId = CheckPrescriptionNote.NoteID, .Text = ResultString, .targetId = CheckAPIEvent.targetId, .targetType = TargetTypes.Prescription, .userBarcode = CheckAPIEvent.userBarcode}
                        Result = NotesAPI.PostNote(CheckPrescriptionNoteAPI)
                        ' If PostNote reports an error, its own response is returned unchanged.
                        ' Only a successful post is replaced by the mismatch text, which still has
                        ' WasError False.
                        If Not Result.WasError Then Result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseText = ResultString, .ResponseScannerText = ResultString, .WasError = False}
                    Else
                        'ids do match...
                        ResultString = "Prescripion Id {0} for {1} checked and confirmed!"
                        ' The confirmation text uses the target prescription's id and its first
                        ' patient's name. The ids are equal on this branch.
                        ResultString = ResultString.Replace("{0}", Prescription.PrescriptionID.ToString()).Replace("{1}", If(Not IsNothing(Prescription.Patients) AndAlso Prescription.Patients.Count > 0, Prescription.Patients(0).FullName, ""))
                        CheckPrescriptionNote = _context.GetSystemNote(ApplicationDbContext.SystemNotes.SYSCHECKOK)
                        CheckPrescriptionNoteAPI = New PTSAPINote With {.dateRecorded = CheckAPIEvent.dateRecorded, .NoteId = CheckPrescriptionNote.NoteID, .Text = ResultString, .targetId = CheckAPIEvent.targetId, .targetType = TargetTypes.Prescription, .userBarcode = CheckAPIEvent.userBarcode}
                        Result = NotesAPI.PostNote(CheckPrescriptionNoteAPI)
                        ' A quantity of exactly 1 asks for the prescription to be collected
                        ' straight after a successful check. Any other quantity only confirms the
                        ' check.
                        If Not Result.WasError And CheckAPIEvent.quantity = 1 Then
                            'go ahead and auto collect ?
                            Try
                                ' Collection is done by moving the prescription to the Collected
                                ' status. If that call throws, the exception is swallowed and
                                ' Result keeps the PostNote response rather than the confirmation
                                ' text.
                                Dim EventsAPI As New EventsController
                                'done by changing the status....
                                EventsAPI.ChangePrescriptionStatus(Prescription.PrescriptionID, Prescription.PrescriptionStatus.Collected, CheckAPIEvent.userBarcode, CheckAPIEvent.dateRecorded, Nothing, True, False, False, False, 0)
                                ' The scanner text joins its parts with "|", which the scanner
                                ' responses use as a line break. The display text joins them with
                                ' ". ".
                                Result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseText = ResultString + ". Prescription Collected.", .ResponseScannerText = ResultString + "|Prescription Collected.", .WasError = False}
                            Catch ex As Exception
                                'probably no collect button clicks....
                            End Try
                        ElseIf Not Result.WasError Then
                            ' This branch is reached when the note posted but the quantity is not
                            ' 1. A failed PostNote response falls through unchanged.
                            Result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseText = ResultString, .ResponseScannerText = ResultString, .WasError = False}
                        End If
                    End If
                    ' Result is set on every branch above before this return.
                    Return Result
                Else
                    Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = "Invalid|Prescription|Id(s)", .ResponseText = "Invalid Prescription Id(s)", .WasError = True}
                End If
            End Using
        End Function

        Private Function RecordPrescriptionCheckResult(Prescription As Prescription, CheckPrescription As Prescription, CheckAPIEvent As PTSAPIEvent) As PTSAPIResponse
            Using _context As New ApplicationDbContext
                Dim CheckPrescriptionNote As Note = Nothing
                Dim NotesAPI As New NotesController
                Dim CheckPrescriptionNoteAPI As PTSAPINote = Nothing

                If Prescription.PrescriptionID <> CheckPrescription.PrescriptionID Then
                    'fail
                Else
                    'passed
                    CheckPrescriptionNote = _context.GetSystemNote(ApplicationDbContext.SystemNotes.SYSCHECKOK)
                End If
            End Using
        End Function

#End Region

    End Class
End Namespace
