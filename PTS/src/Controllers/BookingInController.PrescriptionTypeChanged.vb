' Rebuilds the booking-in form after the user picks a different prescription type, and returns it
' as the "Index" partial view. The posted model first passes two early exits: a zero type id gets
' a bare 200 response, and an unknown current user gets a 400. Next, the user's claims are read
' into ViewBag flags, the patient, note and batch collections are reset, and every type-specific
' default is set from the chosen type and dispensary. The order of steps matters because the
' StartType chosen in that block later decides which note lists are loaded and whether barcode
' printing is switched off. Finally, the dropdown lists, the printer and barcode defaults, the
' wards, the regimens and the dispensary contact text are filled in, so the view needs nothing
' else from the request.
Imports System.Data.Entity
Imports System.Net
Imports System.Web.Http
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports PTSModels

Namespace Controllers
Partial Public Class BookingInController
    Inherits System.Web.Mvc.Controller

#Region "BookingInController"
    ''' <summary>
    ''' Takes the whole form as bound into BookingInViewModel. The result is either a bare status
    ''' code or the re-rendered partial view, so the client has to handle both.
    ''' </summary>
    <System.Web.Mvc.HttpPost>
    Function PrescriptionTypeChanged(BookingInViewModel As BookingInViewModel) As ActionResult
        ' A zero type id means no type was chosen, so the posted model is left untouched and only
        ' a 200 with no view is sent back.
        If BookingInViewModel.PrescriptionTypeId = 0 Then
            'nothings changed
            PrescriptionTypeChanged = New System.Web.Mvc.HttpStatusCodeResult(HttpStatusCode.OK)
            Exit Function
        End If

        ' MVC HTML helpers prefer values in ModelState over model values, so it must be cleared or
        ' the view would show the posted fields instead of the defaults set below.
        ModelState.Clear()

        'Get Current User
        Dim CurrentUser As PTSUser = db.GetUserDetails(User.Identity.GetUserId, False)

        ' Every claim, list and permission below depends on this user, so processing stops here
        ' with a 400 rather than rendering a partial form.
        If IsNothing(CurrentUser) Then
            'If there is no current user then Return Bad Request
            PrescriptionTypeChanged = New System.Web.Mvc.HttpStatusCodeResult(HttpStatusCode.BadRequest)
            Exit Function
        End If

        'Get user claims that drive the views
        Dim allowPrescriptionEdit As Boolean =
                    CBool(db.GetUserClaimValue(CurrentUser, "BOOKINUSER"))
        ' Kept as a string and compared to the literal "True" at each later check, so any other
        ' value counts as not dispensary staff.
        Dim isDispensaryStaff As String =
            db.GetUserClaimValue(CurrentUser, "DISPENSARYSTAFF")
        ' Attachment override is granted only when the ATTACHMENTS claim is exactly "ADMIN". Every
        ' other value gives False.
        Dim hasOverrideAttachCheck As Boolean =
            If(CStr(db.GetUserClaimValue(CurrentUser, "ATTACHMENTS")) = "ADMIN", True, False)

        ViewBag.isDispensaryStaff = isDispensaryStaff
        ViewBag.createNotes = db.GetUserClaimValue(CurrentUser, "CREATENOTES")
        ' Can be switched to False further down when a default note changes the required date.
        ViewBag.amendTargetTime = db.GetUserClaimValue(CurrentUser, "BOOKINTARGET")
        ViewBag.changeUser = allowPrescriptionEdit
        ViewBag.canAttach = hasOverrideAttachCheck

        'Get prescription types
        Dim prescType As PrescriptionType = db.GetPrescriptionType(BookingInViewModel.PrescriptionTypeId)

        'Get Dispensary
        Dim dispensary As Dispensary = db.GetDispensary(BookingInViewModel.DispensaryId)

        'Set request date and moved dates 
        Dim passedDate As DateTime = DateTime.Now

        ' Patient rows are rebuilt from the new type's patient count, so rows from the previous
        ' type must not carry over.
        If Not IsNothing(BookingInViewModel.Patients) Then
            BookingInViewModel.Patients.Clear()
        Else
            'Setup List for Patient
            BookingInViewModel.Patients = New List(Of PatientViewModel)
        End If

        ' Default notes are rebuilt from the new type's triggers, so notes from the previous type
        ' are dropped.
        If Not IsNothing(BookingInViewModel.Notes) Then
            BookingInViewModel.Notes.Clear()
        Else
            BookingInViewModel.Notes = New List(Of NoteViewModel)
        End If

        ' Batches are set to Nothing rather than emptied, so the view receives no batch list after
        ' a type change.
        If Not IsNothing(BookingInViewModel.Batches) Then
            BookingInViewModel.Batches = Nothing
        End If

        ' When the id does not resolve to a type, Patients and Notes stay as empty lists,
        ' StartType keeps its posted value, and the barcode type is set to None further down.
        If Not IsNothing(prescType) Then
            BookingInViewModel.PrescriptionType = prescType

            BookingInViewModel.requiresPassword = prescType.requiresPassword

            ' RepeatFrequency counts days. For example, 7 with a posted requested time T gives T
            ' plus 7 days. This uses the posted RequestedDateTime because it is only overwritten
            ' with the current time further down.
            If prescType.RepeatFrequency < 1 Then
                BookingInViewModel.RepeatDate = Nothing
            Else
                BookingInViewModel.RepeatDate = DateAdd(DateInterval.Day, prescType.RepeatFrequency, BookingInViewModel.RequestedDateTime)
            End If


            'Setup Patient
            For i = 1 To prescType.NoOfPatientsForBookingIn
                ' One patient row is added per NoOfPatientsForBookingIn, and a count of 0 or less
                ' adds none. The patient number is shown only when the count is above 1, so 2
                ' patients gives ShowPatientNo True on both rows and 1 patient gives False.
                BookingInViewModel.Patients.Add(New PatientViewModel With {
                     .BookingInViewModelID = BookingInViewModel.BookingInViewModelID,
                     .ShowDOB = prescType.ShowDOB,
                     .ShowEMail = prescType.ShowEMail,
                     .ShowAddress = prescType.ShowAddress,
                     .ShowGender = prescType.ShowGender,
                     .ShowLocalID = prescType.ShowLocalID,
                     .ShowMobile = prescType.ShowMobile,
                     .ShowNationalID = prescType.ShowNationalID,
                     .ShowTitle = prescType.ShowTitle,
                     .ShowForename = prescType.ShowForename,
                     .ShowFamilyname = prescType.ShowFamilyname,
                     .ShowDrugs = prescType.ShowDrugs,
                     .ShowVisitNumber = prescType.ShowVisitNumber,
                     .LocalIDDescription = db.GetAppSetting("LOCALID"),
                     .NationalIDDescription = db.GetAppSetting("NATIONALID"),
                     .ItemsDescription = prescType.ItemsDescription,
                     .ShowPatientNo = IIf(prescType.NoOfPatientsForBookingIn > 1, True, False),
                     .isRegimen = prescType.isRegimen,
                     .ShowCostCentre = prescType.ShowCostCentres
                 })
                ' The list was cleared before the loop and the loop counts from 1, so the row just
                ' added sits at index i - 1.
                If prescType.ShowDrugs Then BookingInViewModel.Patients(i - 1).Drugs = New List(Of PatientDrugViewModel)
            Next

            'Get start type options on prescription type
            Select Case prescType.EPrescribeStartType
                ' Always starts at once. IfDispensaryIsOpen follows the dispensary's IsOpen flag
                ' and falls back to book-in only when no dispensary was found. Never is book-in
                ' only. Any other enum value leaves the posted StartType as it was.
                Case PrescriptionType.EPrescribeStartTypes.Always
                    BookingInViewModel.StartType = BookingInViewModel.StartTypes.BookinAndStart
                Case PrescriptionType.EPrescribeStartTypes.IfDispensaryIsOpen
                    If Not IsNothing(dispensary) Then
                        'Set to the current status of the dispensary
                        If dispensary.IsOpen = True Then
                            BookingInViewModel.StartType = BookingInViewModel.StartTypes.BookinAndStart
                        Else
                            BookingInViewModel.StartType = BookingInViewModel.StartTypes.Bookin
                        End If
                    Else
                        'If dispensary nothing, then probably first time in
                        BookingInViewModel.StartType = BookingInViewModel.StartTypes.Bookin
                    End If
                Case PrescriptionType.EPrescribeStartTypes.Never
                    'Force to Date Passed 
                    BookingInViewModel.StartType = BookingInViewModel.StartTypes.Bookin
            End Select

            'Readonly 
            BookingInViewModel.ShowRequestedDateTime = prescType.ShowRequestedDateTime

            'Set Time, Ensure Show Time setting is SHOWTIME_DEFAULT_OPTIONS 
            'Otherwise will not BookingIn Paper Prescriptions
            BookingInViewModel.RequestedDateTime = passedDate
            ' Requested and started times share one captured timestamp, so both are identical and
            ' also match the base of the target calculations.
            BookingInViewModel.StartedDateTime = passedDate

            'Set to Calculated Time
            BookingInViewModel.RequiredByDateTime =
                                PTSHelpers.CalcTargetDateTime(passedDate, prescType, dispensary, "TargetCompletionTime")
            ' The required-by and delivered-by times are both computed from that same timestamp,
            ' type and dispensary, and differ only in the field name passed to CalcTargetDateTime.
            BookingInViewModel.DeliveredByDateTime =
                                PTSHelpers.CalcTargetDateTime(passedDate, prescType, dispensary, "TargetDeliveryTime")

            '2.2.2 Note Changes
            'Get default report voices
            Dim reportVoices = New List(Of Note)

            'Get Report voices on type of booking in(start type)
            Select Case BookingInViewModel.StartType
                ' Book-in only loads just the notes whose send trigger is Creation.
                Case BookingInViewModel.StartTypes.Bookin
                    'On Date, just get the send trigger notes
                    reportVoices = db.getNotesForPrescriptionTypeSendTrigger(prescType.PrescriptionTypeID, PrescriptionTypeNote.SendTriggers.Creation)
                Case BookingInViewModel.StartTypes.BookinAndStart
                    ' Book-in-and-start loads the Creation notes first and then appends the Start
                    ' notes, so creation notes come first in the list. Any other StartType leaves
                    ' the list empty.
                    reportVoices = db.getNotesForPrescriptionTypeSendTrigger(prescType.PrescriptionTypeID, PrescriptionTypeNote.SendTriggers.Creation)
                    reportVoices.AddRange(db.getNotesForPrescriptionTypeSendTrigger(prescType.PrescriptionTypeID, PrescriptionTypeNote.SendTriggers.Start))
            End Select

            'Add user permission check to report voices
            'If user can delete note, add delete permission
            Dim allowdelete As Boolean = False
            ' Only a DELETENOTE claim value of "2" allows deletion, and the same flag applies to
            ' every default note added below.
            Select Case db.GetUserClaimValue(CurrentUser, "DELETENOTE")
                Case "2"
                    allowdelete = True
            End Select

            For Each noteItem In reportVoices
                Dim rpt = New NoteViewModel() With {.Note = noteItem, .NoteId = noteItem.NoteID, .Text = noteItem.Text, .allowDeletion = allowdelete}
                ' Notes that prompt for a time or change the requested date default to now. Notes
                ' that change the required date default to now plus the type's
                ' TargetCompletionMins, for example 240 minutes gives now plus 4 hours. Any other
                ' note keeps no date.
                If noteItem.PromptForDateTime = True Or noteItem.ChangeRequestedDate = True Then
                    rpt.noteDate = DateTime.Now
                ElseIf noteItem.ChangeRequiredDate = True Then
                    ' The type is read again by id here, and any exception while doing so falls
                    ' back to the current time rather than failing the whole form.
                    Try
                        If Not IsNothing(BookingInViewModel.PrescriptionTypeId) Then
                            rpt.noteDate = DateAdd(DateInterval.Minute, db.GetPrescriptionType(BookingInViewModel.PrescriptionTypeId).TargetCompletionMins, DateTime.Now)
                        Else
                            rpt.noteDate = DateTime.Now
                        End If

                    Catch ex As Exception
                        rpt.noteDate = DateTime.Now
                    End Try
                End If
                ' A default note that moves the required date takes target-time editing away from
                ' the user, whatever the BOOKINTARGET claim said.
                If noteItem.ChangeRequiredDate = True Then ViewBag.amendTargetTime = False
                BookingInViewModel.Notes.Add(rpt)
            Next

            'Should we show Quantity Dose Unit Dropdown items?
            If prescType.ShowDoseUnits = True Then ViewBag.ShowDoseUnits = "true" Else ViewBag.ShowDoseUnits = "false"

            'Should we show Quantity Dose Frequency dropdown
            If prescType.ShowDoseFrequency = True Then ViewBag.ShowDoseFrequency = "true" Else ViewBag.ShowDoseFrequency = "false"

        End If

        'Get dispensaries for user, use current if not set
        Dim DispensaryId As Integer = BookingInViewModel.DispensaryId

        ' Dispensary staff choose from every dispensary GetDispensaryListForUser returns, with the
        ' posted one pre-selected. Other users get a single-entry list holding the resolved
        ' dispensary.
        If isDispensaryStaff = "True" Then
            ViewBag.Dispensaries = New SelectList(db.GetDispensaryListForUser(CurrentUser.Id),
                                                      "DispensaryID", "Description", BookingInViewModel.DispensaryId)
        Else
            'Show only the defined dad
            Dim dispensarylist As New List(Of Dispensary)
            dispensarylist.Add(dispensary)
            ViewBag.Dispensaries = New SelectList(dispensarylist,
                                                     "DispensaryID", "Description", DispensaryId)
        End If

        'Get Printers for User
        ViewBag.Printers = New SelectList(db.GetPrintersForUser(CurrentUser.Id,
                                          BookingInViewModel.DispensaryId,
                                          BookingInViewModel.PrescriptionTypeId),
                                          "PrinterID", "Description", BookingInViewModel.PrinterId)


        'Populate Cost Centre list
        ViewBag.CostCentres = New SelectList(db.GetCostCentres(False), "CostCentreID", "Description")

        'Get Prescription User Options (Requestor, Attacher, Fulfiller.. etc)
        If allowPrescriptionEdit = True Then
            ' Staff with no resolved dispensary get an empty user list, because the dispensary's
            ' user links are needed to build one.
            If isDispensaryStaff = "True" AndAlso IsNothing(dispensary) Then
                ViewBag.Users = New SelectList(New List(Of SelectListItem), "value", "text")
            ElseIf isDispensaryStaff = "True" Then
                ' Pairs each user linked to the dispensary with each of that user's claims. A pair
                ' is kept when the user is not locked out, meaning lockout is disabled, has no end
                ' date or ended before now in UTC. The claim must also be BOOKIN set to "True",
                ' and template users are skipped. Key fields make the anonymous items compare by
                ' value, so Distinct leaves one entry per user.
                ViewBag.Users = New SelectList(dispensary.UserDispensaries.SelectMany(Function(u) u.PTSUser.Claims, Function(u, c) New With {.u = u, .c = c}) _
                        .Where(Function(a) (Not a.u.PTSUser.LockoutEnabled OrElse IsNothing(a.u.PTSUser.LockoutEndDateUtc) OrElse a.u.PTSUser.LockoutEndDateUtc < DateTime.UtcNow) _
                            AndAlso a.c.ClaimType = "BOOKIN" AndAlso a.c.ClaimValue = "True" AndAlso Not a.u.PTSUser.IsTemplate) _
                        .OrderBy(Function(a) a.u.PTSUser.Name) _
                        .Select(Function(a) New With {Key .value = a.u.PTSUser.Id, Key .text = a.u.PTSUser.Name}) _
                        .Distinct, "value", "text")

            Else
                ' Non-staff users are offered the users who share any of their wards, with the
                ' same lockout, claim and template filter. Distinct collapses a user who is
                ' reached through several shared wards.
                ViewBag.Users = New SelectList(CurrentUser.UserWards.Select(Function(x) x.Ward).SelectMany(Function(u) u.UserWards, Function(u, c) New With {.u = u, .c = c}) _
                        .SelectMany(Function(a) a.c.PTSUser.Claims, Function(a, claims) New With {.a = a, .claims = claims}) _
                        .Where(Function(a) (Not a.a.c.PTSUser.LockoutEnabled OrElse IsNothing(a.a.c.PTSUser.LockoutEndDateUtc) OrElse a.a.c.PTSUser.LockoutEndDateUtc < DateTime.UtcNow) _
                            AndAlso a.claims.ClaimType = "BOOKIN" AndAlso a.claims.ClaimValue = "True" AndAlso Not a.a.c.PTSUser.IsTemplate) _
                        .OrderBy(Function(a) a.a.c.PTSUser.Name) _
                        .Select(Function(a) New With {Key .value = a.a.c.PTSUser.Id, Key .text = a.a.c.PTSUser.Name}) _
                        .Distinct, "value", "text")

            End If
        Else
            ' Without the BOOKINUSER claim the list holds only the current user, already selected,
            ' so the request cannot be booked in under anyone else.
            Dim userlist As New List(Of SelectListItem)
            userlist.Add(New SelectListItem With {.Value = CurrentUser.Id, .Text = CurrentUser.Name})
            ViewBag.Users = New SelectList(userlist, "value", "text", CurrentUser.Id)
        End If

        'Get system notes allowed on New Order page
        ViewBag.NotesList = db.GetNotesByType(Note.NoteTypes.Other, Prescription.PrescriptionStatus.Pending, CurrentUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.Bookin)

        ' Starting at once swaps the Pending-status note list for the Incomplete-status one and
        ' adds the suspension notes. For book-in only, Suspendlist is never set.
        If BookingInViewModel.StartType = BookingInViewModel.StartTypes.BookinAndStart Then

            'Get suspend notes list
            ViewBag.NotesList = db.GetNotesByType(Note.NoteTypes.Other, Prescription.PrescriptionStatus.Incomplete, CurrentUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.Bookin)

            ViewBag.Suspendlist = db.GetNotesByType(Note.NoteTypes.Suspension, Prescription.PrescriptionStatus.Incomplete, CurrentUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.Bookin)

        End If

        'Get possible Prescription Types to change to, use current prescription if none given
        Try
            ' Checks whether the posted type is available to the posted UserId at this dispensary.
            ' If so, the logged-in user's type list pre-selects it, otherwise no type is selected.
            ' An exception during the check also falls back to the list without a selection.
            Dim hasPrescription As PrescriptionType =
                db.getPrescriptionTypeListForUser(
                    BookingInViewModel.UserId,
                    PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create,
                    True,
                    DispensaryId) _
            .Where(Function(x) x.PrescriptionTypeID = BookingInViewModel.PrescriptionTypeId).FirstOrDefault

            If Not IsNothing(hasPrescription) Then
                ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(User.Identity.GetUserId,
                        PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, DispensaryId),
                            "PrescriptionTypeID", "Description", BookingInViewModel.PrescriptionTypeId)
            Else
                ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(User.Identity.GetUserId,
                        PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, DispensaryId),
                            "PrescriptionTypeID", "Description")

            End If
        Catch Ex As Exception
            ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(User.Identity.GetUserId,
                                        PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, DispensaryId),
                                        "PrescriptionTypeID", "Description")

        End Try

        'Get possible Batch Item Types to change to
        Dim bitypes As List(Of PrescriptionType) =
                db.getPrescriptionTypeListForUser(User.Identity.GetUserId,
                                PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, DispensaryId).ToList
        ' The loop runs backwards so RemoveAt does not shift items not yet visited. For example,
        ' with 3 items, removing index 1 still leaves index 0 to be checked next. Regimen types
        ' are dropped from the batch type list.
        For i = bitypes.Count - 1 To 0 Step -1
            If bitypes.Item(i).isRegimen = True Then bitypes.RemoveAt(i)
        Next
        ViewBag.BatchTypes = New SelectList(bitypes, _
                                           "PrescriptionTypeID", "Description")

        'Set Label printing options
        If Not IsNothing(prescType) Then

            'Default Barcode Printing State
            'Qr codes?
            If prescType.PrintLabels < 1 Then
                ' With PrintLabels below 1 no barcode is printed. Otherwise QR is used when a
                ' dispensary was resolved and has UseQRCodes set, and a normal barcode in every
                ' other case.
                BookingInViewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.None
            ElseIf Not IsNothing(dispensary) AndAlso dispensary.UseQRCodes = True Then
                BookingInViewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.QR
            Else
                BookingInViewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.Normal
            End If

            'Adjust for print on states
            If Not prescType.PrintLabelStatus.GetValueOrDefault.HasFlag(PrescriptionType.LabelPrintStatus.Pending) Then
                ' This applies when labels do not print at Pending. If they print at Incomplete,
                ' barcodes stay on only when the request starts at once. For example, Incomplete
                ' with book-in only gives None.
                If prescType.PrintLabelStatus.GetValueOrDefault.HasFlag(PrescriptionType.LabelPrintStatus.Incomplete) Then
                    If Not BookingInViewModel.StartType = BookingInViewModel.StartTypes.BookinAndStart Then _
                        BookingInViewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.None
                Else
                    ' Neither flag is set here, which includes a null status because
                    ' GetValueOrDefault gives 0, so barcodes are switched off.
                    BookingInViewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.None
                End If
            End If

            'Populate Print labels
            Dim prevProcedureTypeId As String = Request.Form.Item("originalPrescriptionTypeId")

            ' The earlier type id comes straight from the form. When it is present, the default
            ' printer is recalculated, and the printer list reloaded, only if the label style
            ' differs from the new type's. Otherwise the posted PrinterId is kept.
            If Not prevProcedureTypeId = "" AndAlso Not IsNothing(prevProcedureTypeId) Then
                Dim prevProcedure As PrescriptionType = db.GetPrescriptionType(CInt(prevProcedureTypeId))
                If prevProcedure.LabelStyle <> prescType.LabelStyle Then
                    BookingInViewModel.PrinterId = PTSShared.GetAutomatedDefaultPrinterId(BookingInViewModel.DispensaryId, prescType.PrescriptionTypeID, CurrentUser.Id, prescType.LabelStyle)

                    'Reset list for label style
                    ViewBag.Printers = New SelectList(db.GetPrintersForUser(CurrentUser.Id,
                          BookingInViewModel.DispensaryId,
                          BookingInViewModel.PrescriptionTypeId),
                          "PrinterID", "Description", BookingInViewModel.PrinterId)

                End If
            Else
                If prescType.LabelStyle = PrescriptionType.LabelStyles.Normal Or prescType.LabelStyle = PrescriptionType.LabelStyles.Stores Or prevProcedureTypeId = "" OrElse IsNothing(prevProcedureTypeId) Then
                    If prevProcedureTypeId = "" OrElse IsNothing(prevProcedureTypeId) Then
                        ' On a first selection, CDForm labels pass the current user's id when
                        ' picking the default printer and other styles do not. The printer list is
                        ' then reloaded so it pre-selects that printer.
                        If prescType.LabelStyle = PrescriptionType.LabelStyles.CDForm Then
                            BookingInViewModel.PrinterId = PTSShared.GetAutomatedDefaultPrinterId(BookingInViewModel.DispensaryId, prescType.PrescriptionTypeID, CurrentUser.Id, prescType.LabelStyle)
                        Else
                            BookingInViewModel.PrinterId = PTSShared.GetAutomatedDefaultPrinterId(BookingInViewModel.DispensaryId, prescType.PrescriptionTypeID, "", prescType.LabelStyle)
                        End If
                        'Reload printers
                        ViewBag.Printers = New SelectList(db.GetPrintersForUser(CurrentUser.Id,
                          BookingInViewModel.DispensaryId,
                          BookingInViewModel.PrescriptionTypeId),
                          "PrinterID", "Description", BookingInViewModel.PrinterId)
                    Else
                        BookingInViewModel.PrinterId = PTSShared.GetAutomatedDefaultPrinterId(BookingInViewModel.DispensaryId, prescType.PrescriptionTypeID, "", prescType.LabelStyle)
                    End If
                End If
            End If


        Else
            ' With no resolved type there are no label settings, so barcode printing defaults to
            ' off.
            BookingInViewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.None
        End If

        'Populate Wards if Dispensary User
        If isDispensaryStaff = "True" AndAlso IsNothing(dispensary) Then
            ' Staff with a dispensary see its open wards, and other users see their own open
            ' wards. Both lists are sorted by description and pre-select the posted WardId, while
            ' staff with no dispensary get an empty list.
            ViewBag.Wards = New SelectList(New List(Of SelectListItem), "Value", "Text")
        ElseIf isDispensaryStaff = "True" Then
            ViewBag.Wards = New SelectList(dispensary.Wards _
                                                    .Where(Function(w) w.Ward.IsOpen) _
                                                    .OrderBy(Function(w) w.Ward.Description) _
                                                        .Select(Function(w) w.Ward) _
                                                            , "WardID", "Description", BookingInViewModel.WardId)
        Else
            'Only show wards user has been assigned to
            ViewBag.Wards = New SelectList(CurrentUser.UserWards _
                            .Where(Function(w) w.Ward.IsOpen) _
                            .OrderBy(Function(w) w.Ward.Description) _
                                .Select(Function(w) w.Ward) _
                                    , "WardID", "Description", BookingInViewModel.WardId)
        End If

        'turn off auto focus
        ViewBag.NoFocus = True

        'Get any API keys
        ViewBag.postcodeAPIKey = db.GetAppSetting("GETADDAPI")

        'regimin?
        BookingInViewModel.isRegimin = Not IsNothing(prescType) AndAlso prescType.isRegimen
        ' The regimen flag follows the new type and is False when no type was found. Any regimen
        ' chosen earlier is reset to 0 on every type change.
        BookingInViewModel.selectedRegimenID = 0
        ViewBag.Regimens = New SelectList(db.GetRegimensForUser(CurrentUser.Id), "RegimenID", "Description")

        'Any dispensary Contact Information?
        Dim conInformation = ""
        ' Each distinct ward-dispensary link with non-empty contact text adds one line ending in
        ' "<br/>". The dispensary's description is prefixed only when there is more than one link,
        ' for example "A: x<br/>B: y<br/>" for two dispensaries.
        For Each wardDis In CurrentUser.UserWards.SelectMany(Function(x) x.Ward.Dispensaries).Distinct
            If Not IsNothing(wardDis.Dispensary.ContactInformation) AndAlso Not wardDis.Dispensary.ContactInformation = "" Then
                conInformation += IIf(CurrentUser.UserWards.SelectMany(Function(x) x.Ward.Dispensaries).Distinct.Count = 1, "", wardDis.Dispensary.Description & ": ") & wardDis.Dispensary.ContactInformation & "<br/>"
            End If
        Next

        'ensure removed last br
        If conInformation.EndsWith("<br/>") Then
            ' Drops the final 5-character "<br/>", so "A: x<br/>B: y<br/>" becomes "A: x<br/>B:
            ' y".
            Dim conWithoutBR As String = Left(conInformation, conInformation.Length - 5)
            conInformation = conWithoutBR
        End If
        ViewBag.ContactDetails = conInformation

        ' Returns a partial view so the client can swap the form content in place, using the
        ' rebuilt model and all the ViewBag lists set above.
        PrescriptionTypeChanged = PartialView("Index", BookingInViewModel)

    End Function


#End Region

  
End Class
End Namespace
