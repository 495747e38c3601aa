' Builds HTML fragments for the booking-in screen, plus one integer that picks a print button.
' Each action looks up prescription types, drugs, wards, dispensaries, notes and settings through
' db, fills a fresh view model and hands it to a shared editor template or list view. AddPatient,
' AddBatch and AddDrug create new rows for the page to insert. AddNote and ReloadNotes give each
' note a default date chosen by the note's flags. ViewBag and ViewData carry the lists and flags
' that the templates read alongside the model.
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mvc
Imports PagedList
Imports PTSModels
Imports System.ComponentModel.DataAnnotations
Imports System.Security.Claims
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports PTS.Modules.HL7interface
Imports PTS.Modules.Context
Namespace Controllers
Partial Public Class BookingInController
    Inherits System.Web.Mvc.Controller

#Region "Partial Views"
    ''' <summary>
    ''' Copies the prescription type's Show flags onto a blank patient so the template renders only
    ''' the fields that type uses. BookingInViewModelID must be a Guid string, otherwise New Guid
    ''' throws. The code assumes pt is found, because it is dereferenced straight away.
    ''' </summary>
    Function AddPatient(prescriptionTypeId As Integer, Index As Integer, BookingInViewModelID As String) As PartialViewResult
        Dim pt As PrescriptionType = db.GetPrescriptionType(prescriptionTypeId)
        ' FirstOrDefault yields Nothing when the setting row is absent, and that Nothing is passed
        ' on unchanged as the field description.
        Dim LocalIdDesc As String = (From l In db.AppSettings Where l.AppSettingID = "LOCALID" Select l.Value).FirstOrDefault
        Dim NationalIdDesc As String = (From l In db.AppSettings Where l.AppSettingID = "NATIONALID" Select l.Value).FirstOrDefault
        'Create a new patient
        Dim patient As PatientViewModel = New PatientViewModel() With {
            .BookingInViewModelID = New Guid(BookingInViewModelID),
            .ShowEMail = pt.ShowEMail,
            .ShowAddress = pt.ShowAddress,
            .ShowGender = pt.ShowGender,
            .ShowLocalID = pt.ShowLocalID,
            .ShowMobile = pt.ShowMobile,
            .ShowNationalID = pt.ShowNationalID,
            .ShowTitle = pt.ShowTitle,
            .ShowForename = pt.ShowForename,
            .ShowFamilyname = pt.ShowFamilyname,
            .ShowDOB = pt.ShowDOB,
            .ShowDrugs = pt.ShowDrugs,
            .ShowVisitNumber = pt.ShowVisitNumber,
            .LocalIDDescription = LocalIdDesc,
            .NationalIDDescription = NationalIdDesc,
            .ItemsDescription = pt.ItemsDescription,
            .ShowPatientNo = IIf(pt.NoOfPatientsForBookingIn > 1, True, False),
            .ShowCostCentre = pt.ShowCostCentres
        }
        ' Defaults are set only for fields that are shown, so hidden fields keep their type
        ' defaults. The patient-number field is shown only when more than one patient can be
        ' booked in: a value of 2 shows it, and 1 hides it.
        If pt.ShowGender Then
            patient.Gender = PatientViewModel.Genders.Unknown
        End If
        If pt.ShowDOB Then
            patient.DOB = DateTime.Now
        End If
        If pt.ShowDrugs Then
            patient.Drugs = New List(Of PatientDrugViewModel)
        End If
        'Supplying CostCentres
        ViewBag.CostCentres = New SelectList(db.GetCostCentres(False), "CostCentreID", "Description")
        ' Index reaches the template through ViewData rather than the model.
        ViewData.Add("Index", Index)
        Return PartialView("~/Views/Shared/EditorTemplates/PatientViewmodel.vbhtml", patient)
    End Function

    <HttpPost()>
    Function AddBatch(ExistingBatches As List(Of RegimenItemViewModel), Doses As Decimal, DrugID As String, PrescriptionTypeID As Integer, Requested As Date, Index As Integer, DispensaryID As Integer) As PartialViewResult
        ' Each posted item has its Drug entity re-read by DrugID so the list view can render it. A
        ' Nothing list, meaning nothing was posted, becomes an empty list, so the new batch ends
        ' up as the only item.
        If Not IsNothing(ExistingBatches) Then
            For Each r In ExistingBatches
                r.Drug = db.Drugs.FirstOrDefault(Function(d) d.DrugID = r.DrugID)
            Next
        Else
            ExistingBatches = New List(Of RegimenItemViewModel)()
        End If
        Dim pt As PrescriptionType = db.GetPrescriptionType(PrescriptionTypeID)
        Dim Batch As New RegimenItemViewModel() With {
            .Doses = Doses,
            .DrugID = DrugID,
            .PrescriptionTypeID = PrescriptionTypeID,
            .Requested = Requested,
            .ShowDoses = pt.ShowDoseUnits
        }

        ' The drug is Nothing if DrugID matches no row; the batch is still added.
        Batch.Drug = db.Drugs.FirstOrDefault(Function(d) d.DrugID = DrugID)
        ExistingBatches.Add(Batch)

        ' Offers the prescription types this user may Create for the given dispensary.
        ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(User.Identity.GetUserId(), PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, DispensaryID), "PrescriptionTypeID", "Description", DispensaryID)
        ' The same query runs again to get a list that can be filtered down to non-regimen batch
        ' types.
        Dim BatchTypes As List(Of PrescriptionType) = db.getPrescriptionTypeListForUser(User.Identity.GetUserId(), PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, DispensaryID).ToList
        'remove regimens
        For i As Integer = BatchTypes.Count - 1 To 0 Step -1
            ' The loop walks backwards so RemoveAt cannot shift unvisited items. With three items,
            ' removing index 2 leaves indexes 0 and 1 where they were.
            If BatchTypes.Item(i).isRegimen = True Then
                BatchTypes.RemoveAt(i)
            End If
        Next
        ViewBag.BatchTypes = New SelectList(BatchTypes, "PrescriptionTypeID", "Description")
        Dim ptsUser As PTSUser = db.GetUserDetails(User.Identity.GetUserId(), False)
        ' Note choices default to those for Pending prescriptions.
        ViewBag.NotesList = db.GetNotesByType(Note.NoteTypes.Other, Prescription.PrescriptionStatus.Pending, ptsUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.Bookin)
        ' For types that always start as e-prescriptions, the note list switches to notes for
        ' Incomplete prescriptions, and a list of suspension notes is added.
        If pt.EPrescribeStartType = PrescriptionType.EPrescribeStartTypes.Always Then
            ViewBag.NotesList = db.GetNotesByType(Note.NoteTypes.Other, Prescription.PrescriptionStatus.Incomplete, ptsUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.Bookin)
            ViewBag.Suspendlist = db.GetNotesByType(Note.NoteTypes.Suspension, Prescription.PrescriptionStatus.Incomplete, ptsUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.Bookin)
        End If
        Return PartialView("~/Views/Shared/RegimenItemViewmodelList.vbhtml", ExistingBatches)
    End Function

    Function AddNote(noteid As Integer, prescriptionid As String, Optional prescriptiontypeid As Integer = 0) As PartialViewResult
        Dim userid As Double = (TryCast(User.Identity, ClaimsIdentity)).Claims.Where(Function(c) c.Type = "DELETENOTE").Select(Function(c) c.Value).FirstOrDefault
        Dim n As Note = db.Notes.FirstOrDefault(Function(m) m.NoteID = noteid)
        If Not IsNothing(n) Then
            Dim noteModel As New NoteViewModel() With {
                .Note = n,
                .NoteId = n.NoteID,
                .Text = n.Text
            }
            ' Picks the default note date. Notes that prompt for a time or change the requested
            ' date start at now. Notes that change the required date start at now plus the type's
            ' TargetCompletionMins, so 90 minutes at 10:00 gives 11:30.
            If n.PromptForDateTime Or n.ChangeRequestedDate Then
                noteModel.noteDate = DateTime.Now
            Else
                If n.ChangeRequiredDate Then
                    ' Any exception from the type lookup or the date arithmetic, including
                    ' dereferencing a Nothing type, falls back to now.
                    Try
                        If Not IsNothing(prescriptiontypeid) Then
                            noteModel.noteDate = DateAdd(DateInterval.Minute, db.GetPrescriptionType(prescriptiontypeid).TargetCompletionMins, DateTime.Now)
                        Else
                            noteModel.noteDate = DateTime.Now
                        End If
                    Catch ex As Exception
                        noteModel.noteDate = DateTime.Now
                    End Try
                End If
            End If
            ' amendTargetTime is set only for required-date notes. Otherwise it is left unset, and
            ' the view sees whatever ViewBag already holds.
            If n.ChangeRequiredDate Then
                ViewBag.amendTargetTime = False
            End If


            Return PartialView("~/Views/Shared/EditorTemplates/NoteViewmodel.vbhtml", noteModel)
        End If
        ' An unknown note id returns Nothing instead of a view.
        Return Nothing
    End Function

    Function ReloadNotes(sendTrigger As PrescriptionTypeNote.SendTriggers, prescriptionId As String, prescriptionTypeId As Integer) As PartialViewResult
        Dim ptsUser As PTSUser = db.GetUserDetails(User.Identity.GetUserId(), False)
        Dim pt As PrescriptionType = db.GetPrescriptionType(prescriptionTypeId)
        ViewBag.BookingInViewModelID = prescriptionId
        Dim notes As List(Of Note) = Nothing
        Dim noteviewmodels As New List(Of NoteViewModel)
        ' The Start trigger collects the Creation notes and then appends the Start notes, so a
        ' note linked to both appears twice. Any other trigger leaves notes as Nothing, which
        ' produces an empty list.
        Select Case sendTrigger
            Case PrescriptionTypeNote.SendTriggers.Creation
                notes = db.getNotesForPrescriptionTypeSendTrigger(pt.PrescriptionTypeID, PrescriptionTypeNote.SendTriggers.Creation)
            Case PrescriptionTypeNote.SendTriggers.Start
                notes = db.getNotesForPrescriptionTypeSendTrigger(pt.PrescriptionTypeID, PrescriptionTypeNote.SendTriggers.Creation)
                notes.AddRange(db.getNotesForPrescriptionTypeSendTrigger(pt.PrescriptionTypeID, PrescriptionTypeNote.SendTriggers.Start))
        End Select
        ViewBag.NotesList = db.GetNotesByType(Note.NoteTypes.Other, Prescription.PrescriptionStatus.Pending, ptsUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.Bookin)
        Dim allowContinueDelete As Boolean = False
        ' Deletion is allowed only when the user's DELETENOTE claim value is exactly "2". The same
        ' flag applies to every note in the list.
        If db.GetUserClaimValue(ptsUser, "DELETENOTE") = "2" Then allowContinueDelete = True
        If Not IsNothing(notes) Then
            For Each n In notes
                Dim noteModel As New NoteViewModel() With {
                    .Note = n,
                    .NoteId = n.NoteID,
                    .Text = n.Text,
                    .allowDeletion = allowContinueDelete
                }
                ' Uses the same date defaults as AddNote, this time reusing the already-loaded pt,
                ' with now as the fallback when pt is Nothing.
                If n.PromptForDateTime Or n.ChangeRequestedDate Then
                    noteModel.noteDate = DateTime.Now
                Else
                    If n.ChangeRequiredDate Then
                        Try
                            If Not IsNothing(pt) Then
                                noteModel.noteDate = DateAdd(DateInterval.Minute, pt.TargetCompletionMins, DateTime.Now)
                            Else
                                noteModel.noteDate = DateTime.Now
                            End If
                        Catch ex As Exception
                            noteModel.noteDate = DateTime.Now
                        End Try
                    End If
                End If
                ' The ViewBag flag is shared by the whole list, so once any note changes the
                ' required date it stays False for the rendered list.
                If n.ChangeRequiredDate Then
                    ViewBag.amendTargetTime = False
                End If

                noteviewmodels.Add(noteModel)
            Next
        End If
        Return PartialView("NotesList", noteviewmodels)
    End Function
    ''' <summary>
    ''' Returns the chosen BarcodeTypes value as an Integer. The base choice is None when
    ''' PrintLabels is below 1, QR when the dispensary uses QR codes, and Normal otherwise. The
    ''' type's label-print status can then force the choice to None.
    ''' </summary>
    Function ReloadPrintButton(sendTrigger As PrescriptionTypeNote.SendTriggers, prescriptionTypeId As Integer, dispensaryId As Integer) As Integer
        Dim pt As PrescriptionType = db.GetPrescriptionType(prescriptionTypeId)
        Dim d As Dispensary = db.GetDispensary(dispensaryId)

        ' Example: PrintLabels 2 at a QR dispensary with status Incomplete only gives QR for the
        ' Start trigger but None for Creation.
        Dim buttonVisibility As BookingInViewModel.BarcodeTypes
        If Not IsNothing(pt) Then
            If pt.PrintLabels < 1 Then
                buttonVisibility = BookingInViewModel.BarcodeTypes.None
            Else
                If d.UseQRCodes Then
                    buttonVisibility = BookingInViewModel.BarcodeTypes.QR
                Else
                    buttonVisibility = BookingInViewModel.BarcodeTypes.Normal
                End If
            End If

            ' A Nothing status becomes 0 through GetValueOrDefault, so it carries no flags and
            ' forces None. With the Pending flag set, the base choice is kept whatever the other
            ' flags are.
            If Not pt.PrintLabelStatus.GetValueOrDefault().HasFlag(PrescriptionType.LabelPrintStatus.Pending) Then
                If pt.PrintLabelStatus.GetValueOrDefault().HasFlag(PrescriptionType.LabelPrintStatus.Incomplete) Then
                    If sendTrigger = PrescriptionTypeNote.SendTriggers.Creation Then
                        buttonVisibility = BookingInViewModel.BarcodeTypes.None
                    End If
                Else
                    buttonVisibility = BookingInViewModel.BarcodeTypes.None
                End If

            End If
        Else
            ' An unknown prescription type never shows a button.
            buttonVisibility = BookingInViewModel.BarcodeTypes.None
        End If

        Return buttonVisibility
    End Function
    ''' <summary>
    ''' Builds one drug row for a patient. A drug found in the ward's stock list is marked
    ''' IsWardStock. Every other case, including an unknown ward or a ward with no stock list, gives
    ''' a non-ward-stock row with one dose requested and one dispensed. patientid must be a Guid
    ''' string.
    ''' </summary>
    Function AddDrug(drugid As String, patientid As String, containerPrefix As String, showdrugs As PrescriptionType.DrugEntry, Optional WardID As Integer = 0, Optional ShowDoseUnits As Boolean = False, Optional ShowDoseFrequency As Boolean = False) As PartialViewResult
        Dim d As Drug = db.Drugs.FirstOrDefault(Function(m) m.DrugID = drugid)
        Dim patientWard As Ward = db.GetWard(WardID, False)
        If Not IsNothing(d) Then
            Dim drugViewModel As PatientDrugViewModel
            If Not IsNothing(patientWard) Then
                If Not IsNothing(patientWard.WardStockList) Then
                    If patientWard.WardStockList.Where(Function(ws) ws.DrugId = drugid).Count > 0 Then
                        ' For ward stock with dose units shown, the row starts at 0 doses with
                        ' nothing recorded as dispensed, so the user enters the amount. Without
                        ' dose units, it starts at 1 dose with 1 dispensed.
                        If ShowDoseUnits Then
                            drugViewModel = New PatientDrugViewModel() With {.PatientViewModelID = New Guid(patientid), .NoOfDoses = 0, .NoOfDosesDispensed = Nothing, .Drug = d, .DrugID = drugid, .IsWardStock = True, .ShowDoseUnits = ShowDoseUnits, .ShowDoseFrequency = ShowDoseFrequency}
                        Else
                            drugViewModel = New PatientDrugViewModel() With {.PatientViewModelID = New Guid(patientid), .NoOfDoses = 1, .NoOfDosesDispensed = 1, .Drug = d, .DrugID = drugid, .IsWardStock = True, .ShowDoseUnits = ShowDoseUnits, .ShowDoseFrequency = ShowDoseFrequency}
                        End If
                    Else
                        drugViewModel = New PatientDrugViewModel() With {.PatientViewModelID = New Guid(patientid), .NoOfDoses = 1, .NoOfDosesDispensed = 1, .Drug = d, .DrugID = drugid, .IsWardStock = False, .ShowDoseUnits = ShowDoseUnits, .ShowDoseFrequency = ShowDoseFrequency}
                    End If
                Else
                    drugViewModel = New PatientDrugViewModel() With {.PatientViewModelID = New Guid(patientid), .NoOfDoses = 1, .NoOfDosesDispensed = 1, .Drug = d, .DrugID = drugid, .IsWardStock = False, .ShowDoseUnits = ShowDoseUnits, .ShowDoseFrequency = ShowDoseFrequency}
                End If
            Else
                drugViewModel = New PatientDrugViewModel() With {.PatientViewModelID = New Guid(patientid), .NoOfDoses = 1, .NoOfDosesDispensed = 1, .Drug = d, .DrugID = drugid, .IsWardStock = False, .ShowDoseUnits = ShowDoseUnits, .ShowDoseFrequency = ShowDoseFrequency}
            End If

            ' The template reads these values. showDrugs is the enum's numeric value as text, and
            ' the footer id is "newDrugFooter" joined to patientid, which ties it to that patient.
            ViewData("containerPrefix") = containerPrefix
            ViewData("showDrugs") = CInt(showdrugs).ToString
            ViewData("newdrugfooterid") = "newDrugFooter" & patientid
            Return PartialView("~/Views/Shared/EditorTemplates/PatientDrugViewModel.vbhtml", drugViewModel)
        End If
        ' An unknown drug id returns Nothing instead of a view.
        Return Nothing
    End Function
#End Region


End Class
End Namespace
