' Handles a posted booking-in form after its dispensary selection changes, and returns the Index
' view as a partial view with the form rebuilt for that dispensary. It first fills the ViewBag
' with the current user's claim flags and with lists scoped to the dispensary: users, printers,
' wards and cost centres. It then settles on one prescription type from the posted value, the
' user's default or the dispensary's only type. From that type it derives the barcode type, start
' mode, target times, patient entry slots and auto-attached notes. If no type resolves, or the
' type is not offered by the dispensary, it falls back to a plain prescription type list and skips
' the per-type defaults.
Imports Newtonsoft.Json
Imports System.Data.Entity
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Microsoft.AspNet.Identity

Imports PTS.Models
Imports PTS.Filters
Imports PTSModels
Imports System.Net.Mail
Imports System.Web

Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.AspNet.Identity.Owin
Imports System.Data.Entity.Validation
Imports System.Data.SqlClient
Imports System.Web.Mvc

Namespace Controllers
Partial Public Class BookingInController
    Inherits System.Web.Mvc.Controller

    ' POST: /BookingIn/DispensaryChanged
    Function DispensaryChanged(ByVal BookingInViewModel As BookingInViewModel) As ActionResult
        ' Clearing ModelState makes the HTML helpers render the values this action writes into the
        ' model, not the originally posted values.
        ModelState.Clear()


        Dim DispensaryId As Integer = BookingInViewModel.DispensaryId
        ' Captured once, so the requested, started, repeat and target times all derive from the
        ' same instant.
        Dim dtNow As DateTime = Date.Now

        ' With no matching user record the request ends with 400 Bad Request before any list is
        ' built.
        Dim usr = db.GetUserDetails(User.Identity.GetUserId, False)
        If IsNothing(usr) Then
            Return (New HttpStatusCodeResult(HttpStatusCode.BadRequest))
        End If

        Dim IsDispStaff As String = db.GetUserClaimValue(usr, "DISPENSARYSTAFF")
        ' Attachment rights are granted only when the claim value is exactly "ADMIN".
        Dim CanAttach As Boolean = If(db.GetUserClaimValue(usr, "ATTACHMENTS") = "ADMIN", True, False)
        ViewBag.isDispensaryStaff = IsDispStaff
        ViewBag.canAttach = CanAttach
        ViewBag.createNotes = db.GetUserClaimValue(usr, "CREATENOTES")
        ViewBag.amendTargetTime = db.GetUserClaimValue(usr, "BOOKINTARGET")
        ViewBag.changeUser = db.GetUserClaimValue(usr, "BOOKINUSER")

        ' This dispensary record supplies the user, ward and prescription type lists, the QR flag
        ' and the open check used below.
        Dim selDisp As PTSModels.Dispensary = db.GetDispensary(BookingInViewModel.DispensaryId)

        ' Built without a prescription type filter (-1); replaced further down once a valid type
        ' is resolved.
        ViewBag.Printers = New SelectList(db.GetPrintersForUser(usr.Id(), BookingInViewModel.DispensaryId, -1), "PrinterID", "Description", BookingInViewModel.PrinterId)
        ViewBag.Dispensaries = New SelectList(db.GetDispensaryListForUser(usr.Id()), "DispensaryID", "Description", BookingInViewModel.DispensaryId)
        ViewBag.CostCentres = New SelectList(db.GetCostCentres(False), "CostCentreID", "Description")

        ' The claim is held as a string, so only the exact text "True" counts as dispensary staff.
        If IsDispStaff = "True" Then
            ' Staff may book in for any user of this dispensary who has BOOKIN = "True", is not a
            ' template, and is not currently locked out (lockout disabled, no end date, or an end
            ' date already passed); the current user is preselected.
            ViewBag.Users = New SelectList((From u In selDisp.UserDispensaries
                             From c In u.PTSUser.Claims
                             Where c.ClaimType = "BOOKIN" And c.ClaimValue = "True" And Not u.PTSUser.IsTemplate AndAlso (Not u.PTSUser.LockoutEnabled OrElse (u.PTSUser.LockoutEnabled AndAlso (IsNothing(u.PTSUser.LockoutEndDateUtc) OrElse u.PTSUser.LockoutEndDateUtc < DateTime.UtcNow)))
                             Order By u.PTSUser.Name
                             Select value = u.PTSUser.Id, text = u.PTSUser.Name).Distinct(), "value", "text", usr.Id())
        Else
            ' Non-staff users can only book in as themselves, so the list holds a single entry.
            Dim lstU As New List(Of SelectListItem)
            lstU.Add(New SelectListItem With {.Value = usr.Id(), .Text = usr.Name()})
            ViewBag.Users = New SelectList(lstU, "value", "text", BookingInViewModel.UserId)
        End If

        ' Default notes list for incomplete prescriptions with job role 0; replaced when the type
        ' starts immediately.
        ViewBag.NotesList = db.GetNotesByType(Note.NoteTypes.Other, PTSModels.Prescription.PrescriptionStatus.Incomplete, 0, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.Bookin)

        If IsDispStaff = "True" Then
            ' Staff see the open wards of the chosen dispensary, others only their own open wards;
            ' both preselect the ward held in the user's BookingInDefaultWardId claim.
            ViewBag.Wards = New SelectList(selDisp.Wards.Where(Function(w) w.Ward.IsOpen).OrderBy(Function(w) w.Ward.Description).Select(Function(w) w.Ward), "WardID", "Description", db.GetUserClaimValue(usr, "BookingInDefaultWardId"))
        Else
            ViewBag.Wards = New SelectList(usr.UserWards.Where(Function(w) w.Ward.IsOpen).OrderBy(Function(w) w.Ward.Description).Select(Function(w) w.Ward), "WardID", "Description", db.GetUserClaimValue(usr, "BookingInDefaultWardId"))
        End If

        ' Posted patients and notes belong to the previous selection; patients are rebuilt only
        ' when a valid type resolves, otherwise they stay Nothing.
        If Not IsNothing(BookingInViewModel.Patients) Then
            BookingInViewModel.Patients = Nothing
        End If
        If Not IsNothing(BookingInViewModel.Notes) Then
            BookingInViewModel.Notes.Clear()
        Else
            BookingInViewModel.Notes = New List(Of NoteViewModel)
        End If

        ' A posted type of 0 falls back to the user's default; any exception while reading it
        ' leaves 0, meaning no type.
        Dim PrescriptionTypeId As Integer = BookingInViewModel.PrescriptionTypeId
        Try
            If PrescriptionTypeId = 0 Then
                PrescriptionTypeId = usr.DefaultBookinPrescriptionTypeID
            End If
        Catch ex As Exception
            PrescriptionTypeId = 0
        End Try
        ' Types the chosen dispensary offers, sorted by description; also used to check the
        ' resolved type below.
        Dim DispensaryPrescriptionTypesList As SelectList = New SelectList((selDisp.PrescriptionTypes).OrderBy(Function(t) t.Description), "PrescriptionTypeID", "Description")
        Try
            ' A dispensary with exactly one type overrides both the posted and the default choice;
            ' a failed conversion of its value gives 0.
            If DispensaryPrescriptionTypesList.Count = 1 Then
                PrescriptionTypeId = DispensaryPrescriptionTypesList(0).Value
            End If
        Catch ex As Exception
            PrescriptionTypeId = 0
        End Try

        ' 0 means no type could be resolved, which leads to the fallback branch at the end.
        If PrescriptionTypeId <> 0 Then
            ' The resolved type counts only if the chosen dispensary offers it; otherwise the
            ' plain list fallback runs.
            If Not IsNothing(DispensaryPrescriptionTypesList.Where(Function(t) CInt(t.Value) = PrescriptionTypeId).FirstOrDefault) Then
                Dim pres As PrescriptionType = db.PrescriptionTypes.Where(Function(t) t.PrescriptionTypeID = PrescriptionTypeId).FirstOrDefault()

                ' Set default barcode type for DispensaryPrescriptionType

                If pres.PrintLabels < 1 Then
                    BookingInViewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.None
                Else
                    If selDisp.UseQRCodes Then
                        BookingInViewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.QR
                    Else
                        BookingInViewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.Normal
                    End If
                End If

                ' Set startType
                Select Case pres.EPrescribeStartType
                    ' Any other start type value leaves the posted StartType unchanged.
                    Case PrescriptionType.EPrescribeStartTypes.Always
                        BookingInViewModel.StartType = BookingInViewModel.StartTypes.BookinAndStart
                    Case PrescriptionType.EPrescribeStartTypes.IfDispensaryIsOpen
                        If Not IsNothing(selDisp) Then
                            ' Starting at booking-in happens only when the dispensary reports
                            ' itself open; a closed dispensary just books in.
                            If selDisp.IsOpen(Date.MinValue) Then
                                BookingInViewModel.StartType = BookingInViewModel.StartTypes.BookinAndStart
                            Else
                                BookingInViewModel.StartType = BookingInViewModel.StartTypes.Bookin
                            End If
                        Else
                            BookingInViewModel.StartType = BookingInViewModel.StartTypes.Bookin
                        End If
                    Case PrescriptionType.EPrescribeStartTypes.Never
                        BookingInViewModel.StartType = BookingInViewModel.StartTypes.Bookin
                End Select

                ' When the prescription starts immediately, the notes list switches to
                ' suspended-status notes for the user's job role, and suspension notes are offered
                ' too.
                If BookingInViewModel.StartType = BookingInViewModel.StartTypes.BookinAndStart Then
                    ViewBag.NotesList = db.GetNotesByType(Note.NoteTypes.Other, PTSModels.Prescription.PrescriptionStatus.Suspended, usr.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.Bookin)
                    ViewBag.Suspendlist = db.GetNotesByType(Note.NoteTypes.Suspension, PTSModels.Prescription.PrescriptionStatus.Suspended, usr.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.Bookin)
                End If

                ' Select Case True takes the first flag that matches: Pending keeps the barcode
                ' chosen above, Incomplete keeps it only for BookinAndStart, and any other status
                ' clears it. A status with both flags hits Pending first, so the barcode is kept.
                Select Case True
                    Case pres.PrintLabelStatus.GetValueOrDefault().HasFlag(PrescriptionType.LabelPrintStatus.Pending)
                    Case pres.PrintLabelStatus.GetValueOrDefault().HasFlag(PrescriptionType.LabelPrintStatus.Incomplete)
                        If BookingInViewModel.StartType <> BookingInViewModel.StartTypes.BookinAndStart Then
                            BookingInViewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.None
                        End If
                    Case Else
                        BookingInViewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.None
                End Select

                ' Printers are now narrowed to those usable for this prescription type.
                ViewBag.Printers = New SelectList(db.GetPrintersForUser(usr.Id(), BookingInViewModel.DispensaryId, pres.PrescriptionTypeID), "PrinterID", "Description", BookingInViewModel.PrinterId)
                BookingInViewModel.requiresPassword = pres.requiresPassword
                ' For example, RepeatFrequency 28 sets the repeat date 28 days after dtNow; values
                ' below 1 mean no repeat.
                If pres.RepeatFrequency < 1 Then
                    BookingInViewModel.RepeatDate = Nothing
                Else
                    BookingInViewModel.RepeatDate = DateAdd(DateInterval.Day, pres.RepeatFrequency, dtNow)
                End If
                ' One patient entry per patient the type requires, each with the type's field
                ' visibility; patient numbers show only when more than one is required, and 0
                ' leaves the list empty.
                BookingInViewModel.Patients = New List(Of PatientViewModel)
                For t As Integer = 1 To pres.NoOfPatientsForBookingIn
                    BookingInViewModel.Patients.Add(New PatientViewModel With {.ShowDOB = pres.ShowDOB, .ShowEMail = pres.ShowEMail, .ShowAddress = pres.ShowAddress, .ShowGender = pres.ShowGender, .ShowLocalID = pres.ShowLocalID, .ShowMobile = pres.ShowMobile, .ShowNationalID = pres.ShowNationalID, .ShowTitle = pres.ShowTitle, .ShowForename = pres.ShowForename, .ShowFamilyname = pres.ShowFamilyname, .ShowDrugs = pres.ShowDrugs, .ShowVisitNumber = pres.ShowVisitNumber, .LocalIDDescription = db.GetAppSetting("LOCALID"), .NationalIDDescription = db.GetAppSetting("NATIONALID"), .ItemsDescription = pres.ItemsDescription, .ShowPatientNo = IIf(pres.NoOfPatientsForBookingIn > 1, True, False), .ShowCostCentre = pres.ShowCostCentres})
                Next
                ' Written before the notes loop, which reads this property to compute
                ' required-date notes.
                BookingInViewModel.PrescriptionTypeId = PrescriptionTypeId
                BookingInViewModel.ShowRequestedDateTime = pres.ShowRequestedDateTime
                ' For example, TargetCompletionMins 90 with dtNow at 10:00 gives 11:30; the
                ' delivery time comes from the helper using the type and dispensary.
                BookingInViewModel.RequiredByDateTime = DateAdd(DateInterval.Minute, pres.TargetCompletionMins, dtNow)
                BookingInViewModel.DeliveredByDateTime = PTSHelpers.CalcTargetDateTime(dtNow, pres, selDisp, "TargetDeliveryTime")
                Try
                    ' The type is preselected only if the user may create it at this dispensary;
                    ' otherwise, or on any exception, the list is shown with nothing selected.
                    If Not IsNothing(db.getPrescriptionTypeListForUser(usr.Id(), PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, DispensaryId).Where(Function(t) CInt(t.PrescriptionTypeID) = PrescriptionTypeId).FirstOrDefault) Then
                        ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(usr.Id(), PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, DispensaryId), "PrescriptionTypeID", "Description", PrescriptionTypeId)
                    Else
                        ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(usr.Id(), PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, DispensaryId), "PrescriptionTypeID", "Description")
                    End If
                Catch ex As Exception
                    ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(usr.Id(), PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, DispensaryId), "PrescriptionTypeID", "Description")
                End Try

                ' Batch types are the permitted types minus regimen types; walking backwards keeps
                ' RemoveAt from shifting unvisited items.
                Dim BatchTypeList As List(Of PrescriptionType) = db.getPrescriptionTypeListForUser(User.Identity.GetUserId(), PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, DispensaryId).ToList
                For t As Integer = BatchTypeList.Count - 1 To 0 Step -1
                    If BatchTypeList(t).isRegimen Then
                        BatchTypeList.RemoveAt(t)
                    End If
                Next
                ViewBag.BatchTypes = New SelectList(BatchTypeList, "PrescriptionTypeID", "Description")

                ' Notes the type attaches on creation and on start are combined; a note configured
                ' for both triggers appears twice.
                Dim ntesc As List(Of PTSModels.Note) = db.getNotesForPrescriptionTypeSendTrigger(pres.PrescriptionTypeID, PrescriptionTypeNote.SendTriggers.Creation)
                ntesc.AddRange(db.getNotesForPrescriptionTypeSendTrigger(pres.PrescriptionTypeID, PrescriptionTypeNote.SendTriggers.Start))


                Dim canDelete As Boolean = False
                ' Notes can be deleted only when the DELETENOTE claim is exactly "2".
                If db.GetUserClaimValue(usr, "DELETENOTE") = "2" Then
                    canDelete = True
                End If

                For Each nte As Note In ntesc
                    Dim ntv As New NoteViewModel With {
                        .Note = nte,
                        .NoteId = nte.NoteID,
                        .Text = nte.Text,
                        .allowDeletion = canDelete
                        }

                    ' Notes that prompt for a date or change the requested date default to now.
                    ' Notes that change the required date default to now plus the type's target
                    ' minutes, or to now if that lookup fails. Any other note keeps no date.
                    If nte.PromptForDateTime Or nte.ChangeRequestedDate Then
                        ntv.noteDate = Date.Now()
                    ElseIf nte.ChangeRequiredDate Then
                        Try
                            If Not IsNothing(BookingInViewModel.PrescriptionTypeId) Then
                                ntv.noteDate = DateAdd(DateInterval.Minute, db.GetPrescriptionType(BookingInViewModel.PrescriptionTypeId).TargetCompletionMins, Date.Now())
                            Else
                                ntv.noteDate = Date.Now()
                            End If
                        Catch ex As Exception
                            ntv.noteDate = Date.Now()
                        End Try
                    End If

                    ' A note that sets the required date takes over the target time, so amending
                    ' it is switched off, overriding the claim value set earlier.
                    If nte.ChangeRequiredDate Then
                        ViewBag.amendTargetTime = False
                    End If

                    BookingInViewModel.Notes.Add(ntv)

                Next


                ' Stored as lowercase strings rather than Booleans for the view to consume.
                If pres.ShowDoseUnits = True Then
                    ViewBag.ShowDoseUnits = "true"
                Else
                    ViewBag.ShowDoseUnits = "false"
                End If

                If pres.ShowDoseFrequency = True Then
                    ViewBag.ShowDoseFrequency = "true"
                Else
                    ViewBag.ShowDoseFrequency = "false"
                End If
            Else
                ' The resolved type is not offered here, so the permitted list is shown
                ' unselected, unless it holds exactly one type, which is then selected.
                ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(usr.Id(), PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, DispensaryId), "PrescriptionTypeID", "Description")
                If CType(ViewBag.PrescriptionTypes, SelectList).Count = 1 Then
                    PrescriptionTypeId = CType(ViewBag.PrescriptionTypes, SelectList)(0).Value
                    ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(usr.Id(), PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, DispensaryId), "PrescriptionTypeID", "Description", PrescriptionTypeId)
                End If
                BookingInViewModel.PrescriptionTypeId = PrescriptionTypeId
                ' Only the entity and the dose display flags are set here; barcode, start mode,
                ' patients and notes are left as they are.
                BookingInViewModel.PrescriptionType = db.GetPrescriptionType(PrescriptionTypeId)

                If BookingInViewModel.PrescriptionType.ShowDoseUnits = True Then
                    ViewBag.ShowDoseUnits = "true"
                Else
                    ViewBag.ShowDoseUnits = "false"
                End If

                If BookingInViewModel.PrescriptionType.ShowDoseFrequency = True Then
                    ViewBag.ShowDoseFrequency = "true"
                Else
                    ViewBag.ShowDoseFrequency = "false"
                End If

                Dim BatchTypeList As List(Of PrescriptionType) = db.getPrescriptionTypeListForUser(User.Identity.GetUserId(), PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, DispensaryId).ToList
                For t As Integer = BatchTypeList.Count - 1 To 0 Step -1
                    If BatchTypeList(t).isRegimen Then
                        BatchTypeList.RemoveAt(t)
                    End If
                Next
                ViewBag.BatchTypes = New SelectList(BatchTypeList, "PrescriptionTypeID", "Description")
            End If
        Else
            ' No type resolved: no barcode, and the same single-type auto-selection and plain list
            ' setup as the branch above.
            BookingInViewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.None
            ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(usr.Id(), PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, DispensaryId), "PrescriptionTypeID", "Description")
            If CType(ViewBag.PrescriptionTypes, SelectList).Count = 1 Then
                PrescriptionTypeId = CType(ViewBag.PrescriptionTypes, SelectList)(0).Value
                ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(usr.Id(), PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, DispensaryId), "PrescriptionTypeID", "Description", PrescriptionTypeId)
            End If
            BookingInViewModel.PrescriptionTypeId = PrescriptionTypeId
            BookingInViewModel.PrescriptionType = db.GetPrescriptionType(PrescriptionTypeId)

            If BookingInViewModel.PrescriptionType.ShowDoseUnits = True Then
                ViewBag.ShowDoseUnits = "true"
            Else
                ViewBag.ShowDoseUnits = "false"
            End If

            If BookingInViewModel.PrescriptionType.ShowDoseFrequency = True Then
                ViewBag.ShowDoseFrequency = "true"
            Else
                ViewBag.ShowDoseFrequency = "false"
            End If

            Dim BatchTypeList As List(Of PrescriptionType) = db.getPrescriptionTypeListForUser(User.Identity.GetUserId(), PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, DispensaryId).ToList
            For t As Integer = BatchTypeList.Count - 1 To 0 Step -1
                If BatchTypeList(t).isRegimen Then
                    BatchTypeList.RemoveAt(t)
                End If
            Next
            ViewBag.BatchTypes = New SelectList(BatchTypeList, "PrescriptionTypeID", "Description")
        End If

        ' Both timestamps use the same captured instant as the derived targets.
        BookingInViewModel.RequestedDateTime = dtNow
        BookingInViewModel.StartedDateTime = dtNow

        ViewBag.postcodeAPIKey = db.GetAppSetting("GETADDAPI")
        ViewBag.Regimens = New SelectList(db.GetRegimensForUser(usr.Id()), "RegimenID", "Description")

        Dim ContactDetails As String = ""
        ' Contact details come from every dispensary linked to the user's wards, not only the
        ' chosen dispensary.
        Dim wards As IEnumerable(Of WardDispensary) = (usr.UserWards.SelectMany(Function(x) x.Ward.Dispensaries)).Distinct()
        For Each w As WardDispensary In wards
            If Not IsNothing(w.Dispensary.ContactInformation) AndAlso w.Dispensary.ContactInformation <> "" Then
                ' The dispensary description prefixes each entry only when several links exist,
                ' e.g. "A: 123<br/>B: 456"; with one link only its contact text is shown.
                ContactDetails += IIf(wards.Count = 1, "", w.Dispensary.Description & ": ") & w.Dispensary.ContactInformation & "<br/>"
            End If
        Next
        If ContactDetails.EndsWith("<br/>") Then
            ' remove trailing <br/>
            ContactDetails = Left(ContactDetails, ContactDetails.Length - 5)
        End If
        ' Empty when none of those dispensaries has contact information.
        ViewBag.ContactDetails = ContactDetails

        ' Rendered as a partial, without a layout, using the rebuilt model.
        Return PartialView("Index", BookingInViewModel)
    End Function

End Class
End Namespace
