Imports System.Net
Imports System.Data.Entity
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports PTSModels
Namespace Controllers
Partial Public Class BookingInController
    Inherits System.Web.Mvc.Controller
    '
    ' GET: /BookingIn/
    <System.Web.Mvc.Authorize()>
    <System.Web.Mvc.ValidateInput(False)>
    Function Index(Optional defaultdispensaryId As Integer = 0, Optional defaultprinterId As Integer = 0, Optional defaultprescriptiontypeId As Integer = 0, Optional defaultwardId As Integer = 0, Optional printingPrescriptionId As String = "", Optional printingPrinterId As Integer = 0, Optional printingPrinterPath As String = "", Optional notification As String = "", Optional printingBarcodeType As Integer = 0, Optional selectedUserId As String = "", Optional printingPrintTicket As Boolean = False, Optional printingPrintNotes As Boolean = False, Optional printingPrintAddress As Boolean = False, Optional printingLabelQuantity As Integer = 1, Optional printingLabelStyle As PTSModels.PrescriptionType.LabelStyles = 0, Optional repeatPrescriptionId As Integer = 0, Optional attachmentPrescriptionId As String = "") As System.Web.Mvc.ActionResult
        ' Builds the booking-in form. It picks the acting user, then picks defaults for
        ' dispensary, printer, prescription type and ward, fills the ViewBag lists and returns a
        ' partial view around the view model. Each default comes from the explicit parameter when
        ' it is non-zero, otherwise from a repeated prescription, otherwise from the user's saved
        ' defaults.
        Dim viewModel As New BookingInViewModel
        ' The booking-in instant is taken once. The requested, started, required-by, delivered-by
        ' and repeat dates below all derive from this same value.
        Dim bookindatetime As DateTime = Date.Now
        Dim currentUser As PTSUser
        Dim isDispensaryStaff As String
        Dim changeUser As Boolean
        Dim attachmentAdmin As Boolean
        Dim repeatPrescription As Prescription = Nothing

        ' Only a user who may book in for others (BOOKINUSER) works as the selected user.
        If selectedUserId <> "" AndAlso db.GetUserClaimValue(db.GetUserDetails(User.Identity.GetUserId), "BOOKINUSER") = "True" Then
            ' selectedUserId is first tried as a user Id. If no user matches, it is tried as a
            ' barcode, and on a match it is replaced by that user's real Id so later code only
            ' sees Ids.
            currentUser = db.GetUserDetails(selectedUserId)
            If IsNothing(currentUser) Then
                currentUser = db.GetUserDetailsFromBarcode(selectedUserId)
                If Not IsNothing(currentUser) Then
                    selectedUserId = currentUser.Id
                End If
            End If
        Else
            ' Without the BOOKINUSER claim, or when no user was selected, the logged-in user is
            ' the acting user. A selectedUserId sent by a user without that claim is ignored.
            currentUser = db.GetUserDetails(User.Identity.GetUserId)
        End If

        ' Either lookup can return Nothing for an unknown Id or barcode. Every later step
        ' dereferences currentUser, so the request ends here with a 400.
        If IsNothing(currentUser) Then
            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If

        ' Claims are read from the acting user, who may not be the logged-in one, so the
        ' booked-in-for user's permissions shape the form. isDispensaryStaff stays a string and is
        ' compared with the literals "True" and "False" throughout.
        isDispensaryStaff = db.GetUserClaimValue(currentUser, "DISPENSARYSTAFF")
        changeUser = db.GetUserClaimValue(currentUser, "BOOKINUSER")

        ' Only the exact claim value "ADMIN" grants attachment rights. Any other value gives
        ' False.
        attachmentAdmin = If(db.GetUserClaimValue(currentUser, "ATTACHMENTS") = "ADMIN", True, False)

        ViewBag.isDispensaryStaff = isDispensaryStaff
        ViewBag.createNotes = db.GetUserClaimValue(currentUser, "CREATENOTES")
        ViewBag.canAttach = attachmentAdmin
        ' This may later be forced to False when a prescription type note changes the required
        ' date.
        ViewBag.amendTargetTime = db.GetUserClaimValue(currentUser, "BOOKINTARGET")
        ViewBag.changeUser = changeUser

        '*********************************************
        '               Repeating a prescription
        If repeatPrescriptionId > 0 Then
            ' The repeated prescription supplies the dispensary, printer, type and ward defaults,
            ' and also patient details further down. It is loaded before the BOOKIN check, but
            ' nothing is returned from it unless that check passes.
            repeatPrescription = db.GetPrescriptionDetails(repeatPrescriptionId, "")
            viewModel.RepeatedPrescriptionId = repeatPrescriptionId
        End If
        '*********************************************

        Dim ubookin = db.GetUserClaimValue(currentUser, "BOOKIN")
        ' BOOKIN must be exactly "True" for the acting user. Any other value returns 400 with a
        ' message.
        If ubookin <> "True" Then
            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest, My.Resources.DisplayResources.NoPermissionToView)
        End If

        '*********************************************
        '                   Dispensary
        '*********************************************

        If defaultdispensaryId = 0 Then
            ' The repeat prescription's dispensary wins over the user's default. The user default
            ' is the first UserDispensaries row flagged isDefault, and FirstOrDefault yields 0
            ' when there is none.
            If Not IsNothing(repeatPrescription) Then
                defaultdispensaryId = repeatPrescription.DispensaryId
            Else
                defaultdispensaryId = (From d In currentUser.UserDispensaries
                                      Where d.isDefault = True
                                      Select d.DispensaryID).FirstOrDefault
            End If
        End If

        '********************************************
        '                   Printer
        '********************************************
        If defaultprinterId = 0 Then
            ' The catch is empty, so any failure leaves defaultprinterId at 0. A printer is then
            ' sought automatically once a prescription type is known.
            Try
                If Not IsNothing(repeatPrescription) Then
                    defaultprinterId = repeatPrescription.PrinterId
                Else
                    ' The saved default printer is used only when one is set; otherwise the value
                    ' stays 0.
                    If currentUser.DefaultBookinPrinterID.HasValue Then defaultprinterId = currentUser.DefaultBookinPrinterID.Value
                End If
            Catch ex As Exception

            End Try
        End If

        '*********************************************
        '               Prescription Type
        '*********************************************
        Dim pid As Integer = defaultprescriptiontypeId
        ' pid carries the chosen prescription type through the rest of the method. A value of 0
        ' means no type is chosen yet, and it selects the list-building branch further down.
        If pid = 0 Then
            Try
                If Not IsNothing(repeatPrescription) Then
                    pid = repeatPrescription.PrescriptionTypeId
                Else
                    If currentUser.DefaultBookinPrescriptionTypeID.HasValue Then pid = currentUser.DefaultBookinPrescriptionTypeID.Value
                End If
            Catch ex As Exception

            End Try
        End If

        '*********************************************
        '                   Ward
        '*********************************************
        If defaultwardId = 0 Then
            ' Same precedence as above. For non-staff users the ward is later reset to their
            ' default UserWards entry regardless of what is set here.
            Try
                If Not IsNothing(repeatPrescription) Then
                    defaultwardId = repeatPrescription.CurrentWardId
                Else
                    If currentUser.DefaultBookinWardID.HasValue Then defaultwardId = currentUser.DefaultBookinWardID.Value
                End If
            Catch ex As Exception

            End Try
        End If

        Dim dispensary As Dispensary
        ' Reached when no parameter, repeat prescription or default UserDispensaries row gave a
        ' dispensary. Staff try their default dispensary rows again, and other users take the
        ' first dispensary linked to a default ward. Each failure returns a small HTML page
        ' through Content instead of an error status.
        If defaultdispensaryId = 0 Then
            If isDispensaryStaff = "True" Then
                If Not IsNothing(currentUser.UserDispensaries) Then
                    If currentUser.UserDispensaries.Count > 0 Then
                        defaultdispensaryId = (From d In currentUser.UserDispensaries
                                  Where d.isDefault = True
                                  Select d.DispensaryID).FirstOrDefault
                        If defaultdispensaryId = 0 Then
                            Return Content("<html>" & My.Resources.DisplayResources.CannotDetermineDispensary & "</html>")
                        End If
                        dispensary = db.GetDispensary(defaultdispensaryId)

                    Else
                        Return Content("<html>" & My.Resources.DisplayResources.CannotDetermineDispensary & "</html>")
                    End If
                Else
                    Return Content("<html>" & My.Resources.DisplayResources.CannotDetermineDispensary & "</html>")
                End If
            Else


                If Not IsNothing(currentUser.UserWards) Then
                    If currentUser.UserWards.Count > 0 Then
                        ' Flattens the dispensaries of each default ward and takes the first. For
                        ' example, a default ward linked to dispensaries 4 and 9, returned in that
                        ' order, yields 4.
                        defaultdispensaryId = (From w In currentUser.UserWards
                                                Where w.IsDefault = True
                                                From dd In w.Ward.Dispensaries
                                                Select dd.DispensaryID).FirstOrDefault
                        If defaultdispensaryId = 0 Then
                            Return Content("<html>" & My.Resources.DisplayResources.CannotDetermineDispensary & "</html>")
                        End If
                        dispensary = db.GetDispensary(defaultdispensaryId)
                    Else
                        Return Content("<html>" & My.Resources.DisplayResources.CannotDetermineDispensary & "</html>")
                    End If
                Else
                    Return Content("<html>" & My.Resources.DisplayResources.CannotDetermineDispensary & "</html>")
                End If
            End If
        Else
            ' A dispensary Id already known from a parameter, a repeat prescription or a user
            ' default is loaded directly.
            dispensary = db.GetDispensary(defaultdispensaryId)
        End If
        ' Staff can choose among all the dispensaries returned for them. Other users get a
        ' one-entry list holding only the resolved dispensary, so they cannot switch.
        If isDispensaryStaff = "True" Then
            ViewBag.Dispensaries = New SelectList(db.GetDispensaryListForUser(currentUser.Id), "DispensaryID", "Description", defaultdispensaryId)
        Else
            Dim listDispensaries As New List(Of Dispensary)
            listDispensaries.Add(dispensary)

            ViewBag.Dispensaries = New SelectList(listDispensaries, "DispensaryID", "Description", defaultdispensaryId)
        End If


        ViewBag.CostCentres = New SelectList(db.GetCostCentres, "CostCentreID", "Description")
        ' Recorded now; the prescription type fallback below may overwrite DispensaryId.
        viewModel.DispensaryId = defaultdispensaryId
        viewModel.PrinterId = defaultprinterId

        ' With BOOKINUSER, the user list holds everyone who can book in: staff see users of the
        ' current dispensary, others see users who share any of their wards. A user qualifies when
        ' not locked out (lockout disabled, no end date, or end date already passed), holds BOOKIN
        ' = "True" and is not a template. Distinct removes duplicates caused by several matching
        ' claims or shared wards.
        If changeUser = True Then
            If isDispensaryStaff = "True" Then
                ViewBag.Users = New SelectList((From u In dispensary.UserDispensaries
                                                From c In u.PTSUser.Claims
                                                Where (Not u.PTSUser.LockoutEnabled OrElse (u.PTSUser.LockoutEnabled AndAlso (IsNothing(u.PTSUser.LockoutEndDateUtc) OrElse u.PTSUser.LockoutEndDateUtc < Date.UtcNow))) And (c.ClaimType = "BOOKIN" And c.ClaimValue = "True" And Not u.PTSUser.IsTemplate)
                                                Order By u.PTSUser.Name
                                                Select New With {.value = u.PTSUser.Id, .text = u.PTSUser.Name}).Distinct, "value", "text")
            Else
                ' Flattens the user's wards into their UserWards rows (u is the Ward, c the row),
                ' then into each row's user claims. As a result, a.a.c reaches the PTSUser and
                ' a.claims is the claim being tested.
                ViewBag.Users = New SelectList((From a In (From x In currentUser.UserWards
                                                           Select x.Ward).SelectMany(Function(u) u.UserWards,
                                                                                     Function(u, c) New With {u, c}).SelectMany(Function(a) a.c.PTSUser.Claims,
                                                                                                                                Function(a, claims) New With {a, claims})
                                                Where (Not a.a.c.PTSUser.LockoutEnabled OrElse (a.a.c.PTSUser.LockoutEnabled AndAlso (IsNothing(a.a.c.PTSUser.LockoutEndDateUtc) OrElse a.a.c.PTSUser.LockoutEndDateUtc < Date.UtcNow))) And (a.claims.ClaimType = "BOOKIN" And a.claims.ClaimValue = "True" And Not a.a.c.PTSUser.IsTemplate)
                                                Order By a.a.c.PTSUser.Name
                                                Select New With {.value = a.a.c.PTSUser.Id, .text = a.a.c.PTSUser.Name}).Distinct, "value", "text")
            End If

        Else
            ' Without BOOKINUSER the only choice is the acting user, preselected.
            Dim usercombo As New List(Of SelectListItem)
            usercombo.Add(New SelectListItem() With {.Value = currentUser.Id, .Text = currentUser.Name})
            ViewBag.Users = New SelectList(usercombo, "value", "text", currentUser.Id)
        End If

        ' Non-staff users always get their own Id prefilled. Staff get it only when the
        ' dispensary's ClearBookedInBy is False, and never when the dispensary is Nothing. The
        ' second test needs the literal "False", so any other claim value behaves like staff here.
        If (Not IsNothing(dispensary) AndAlso dispensary.ClearBookedInBy = False) OrElse isDispensaryStaff = "False" Then
            viewModel.UserId = currentUser.Id
        End If

        ' Default Actions-menu notes for a Pending prescription. They are replaced by
        ' Incomplete-status notes when the chosen type also starts the prescription on booking in.
        ViewBag.NotesList = db.GetNotesByType(Note.NoteTypes.Other, Prescription.PrescriptionStatus.Pending, currentUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.ActionsMenu)

        If pid = 0 Then
            ' No type chosen: list the types the user may create at the resolved dispensary. If
            ' there are none, the list is retried across all dispensaries (argument 0). When that
            ' finds types, the dispensary switches to the first dispensary of the first such type,
            ' and the dispensary list narrows to that one entry.
            ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(currentUser.Id, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, defaultdispensaryId), "PrescriptionTypeID", "Description")
            If CType(ViewBag.PrescriptionTypes, SelectList).Count = 0 OrElse IsNothing(CType(ViewBag.PrescriptionTypes, SelectList)) Then
                ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(currentUser.Id, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, 0), "PrescriptionTypeID", "Description")
                If CType(ViewBag.PrescriptionTypes, SelectList).Count > 0 Then
                    ' For example, if the first returned type is linked to dispensaries 5 and 8 in
                    ' that order, the dispensary becomes 5.
                    defaultdispensaryId = (From t In db.getPrescriptionTypeListForUser(currentUser.Id, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, 0)
                               From d In t.Dispensaries
                               Select d).FirstOrDefault.DispensaryID
                    viewModel.DispensaryId = defaultdispensaryId
                    dispensary = db.GetDispensary(defaultdispensaryId)
                    Dim listDispensaries As New List(Of Dispensary)
                    listDispensaries.Add(dispensary)

                    ViewBag.Dispensaries = New SelectList(listDispensaries, "DispensaryID", "Description", defaultdispensaryId)

                End If
            End If

            ' A single available type is selected automatically: pid takes its value and the list
            ' is rebuilt with it preselected, so the type-specific setup below runs. With two or
            ' more types, pid stays 0 and the form opens without type details.
            If CType(ViewBag.PrescriptionTypes, SelectList).Count = 1 Then
                pid = CInt(CType(ViewBag.PrescriptionTypes, SelectList)(0).Value)
                ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(currentUser.Id, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, defaultdispensaryId), "PrescriptionTypeID", "Description", pid)
            End If
        Else
            '*********************************************
            '           Prescription Type Combo
            '*********************************************
            Try
                ' A known pid is preselected only if it is among the types the user may create at
                ' this dispensary. Otherwise the list is shown with no selection and pid is
                ' corrected further down. Any query failure also falls back to the unselected
                ' list.
                If Not IsNothing((From t In db.getPrescriptionTypeListForUser(currentUser.Id, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, defaultdispensaryId) Where t.PrescriptionTypeID = pid).FirstOrDefault) Then
                    ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(currentUser.Id, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, defaultdispensaryId), "PrescriptionTypeID", "Description", pid)
                Else
                    ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(currentUser.Id, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, defaultdispensaryId), "PrescriptionTypeID", "Description")
                End If
            Catch ex As Exception
                ViewBag.PrescriptionTypes = New SelectList(db.getPrescriptionTypeListForUser(currentUser.Id, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, defaultdispensaryId), "PrescriptionTypeID", "Description")
            End Try
        End If
        '*********************************************
        '               Batch Types Combo
        '*********************************************
        Dim batchtypes As List(Of PrescriptionType) = db.getPrescriptionTypeListForUser(User.Identity.GetUserId, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, defaultdispensaryId).ToList
        ' Regimen types are removed from the batch list. Walking from the end keeps indexes valid
        ' while RemoveAt shifts later items. This list is queried with the logged-in user's Id
        ' rather than the acting user's.
        For idx As Integer = batchtypes.Count - 1 To 0 Step -1
            If batchtypes(idx).isRegimen = True Then
                batchtypes.RemoveAt(idx)
            End If
        Next
        ViewBag.BatchTypes = New SelectList(batchtypes, "PrescriptionTypeID", "Description")
        ' Staff see every open ward of the dispensary, ordered by description. Other users see
        ' only their own open wards, and their ward default is reset to their default UserWards
        ' entry (0 if none), replacing any parameter or repeat value.
        If isDispensaryStaff = "True" Then
            ViewBag.Wards = New SelectList((From w In dispensary.Wards
                        Where w.Ward.IsOpen = True
            Order By w.Ward.Description
                       Select w.Ward), "WardID", "Description", defaultwardId)
        Else
            defaultwardId = (From w In currentUser.UserWards
                       Where w.IsDefault = True
                       Select w.WardID).FirstOrDefault

            ViewBag.Wards = New SelectList((From w In currentUser.UserWards
                        Where w.Ward.IsOpen = True
                        Order By w.Ward.Description
                       Select w.Ward), "WardID", "Description", defaultwardId)
        End If

        viewModel.WardId = defaultwardId


        If pid <> 0 Then
            ' If pid is not in the final type list, for example a saved default not allowed at
            ' this dispensary, it falls back to the first listed type. With list values 3 and 7
            ' and pid 5, pid becomes 3.
            If (From w In CType(ViewBag.PrescriptionTypes, SelectList)
                       Where CInt(w.Value) = pid).Count = 0 Then
                pid = CInt(CType(ViewBag.PrescriptionTypes, SelectList)(0)?.Value)
            End If
        End If

        If pid <> 0 Then
            ' Everything up to the Else below depends on the loaded prescription type pt.
            Dim pt = db.GetPrescriptionType(pid)

            viewModel.PrescriptionType = pt

            ' StartType decides whether booking in also starts the prescription.
            ' IfDispensaryIsOpen follows the dispensary's current open flag; with no dispensary,
            ' StartType keeps the value it already had.
            Select Case pt.EPrescribeStartType
                Case PrescriptionType.EPrescribeStartTypes.Always
                    viewModel.StartType = BookingInViewModel.StartTypes.BookinAndStart

                Case PrescriptionType.EPrescribeStartTypes.IfDispensaryIsOpen
                    If Not IsNothing(dispensary) Then
                        If dispensary.IsOpen Then
                            viewModel.StartType = BookingInViewModel.StartTypes.BookinAndStart
                        Else
                            viewModel.StartType = BookingInViewModel.StartTypes.Bookin
                        End If
                    End If

                Case PrescriptionType.EPrescribeStartTypes.Never
                    viewModel.StartType = BookingInViewModel.StartTypes.Bookin
            End Select

            If viewModel.StartType = BookingInViewModel.StartTypes.BookinAndStart Then
                ' The note lists switch to the Incomplete status because the prescription will be
                ' started straight away.
                ViewBag.NotesList = db.GetNotesByType(Note.NoteTypes.Other, Prescription.PrescriptionStatus.Incomplete, currentUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.ActionsMenu)
                ViewBag.Suspendlist = db.GetNotesByType(Note.NoteTypes.Suspension, Prescription.PrescriptionStatus.Incomplete, currentUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.ActionsMenu)
            End If

            viewModel.Patients = New List(Of PatientViewModel)

            ' Barcode default: None when the type prints no labels, QR when the dispensary uses QR
            ' codes, Normal otherwise. The label-status check below can still reduce it to None.
            If pt.PrintLabels < 1 Then
                viewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.None
            Else
                If Not IsNothing(dispensary) AndAlso dispensary.UseQRCodes = True Then
                    viewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.QR
                Else
                    viewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.Normal
                End If
            End If

            ' Labels stay on only if the status flags include Pending, or include Incomplete while
            ' booking in also starts. For example, flags of Incomplete only with StartType Bookin
            ' give None, while the same flags with BookinAndStart keep the barcode chosen above. A
            ' null status counts as no flags.
            If Not pt.PrintLabelStatus.GetValueOrDefault.HasFlag(PrescriptionType.LabelPrintStatus.Pending) Then
                If pt.PrintLabelStatus.GetValueOrDefault.HasFlag(PrescriptionType.LabelPrintStatus.Incomplete) Then
                    If viewModel.StartType <> BookingInViewModel.StartTypes.BookinAndStart Then
                        viewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.None
                    End If
                Else
                    viewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.None
                End If
            End If

            ' With no printer from the parameters, the repeat or the user's defaults, an automatic
            ' printer is sought for the dispensary, type, user and label style. Only a positive
            ' result is stored, and failures are ignored.
            If defaultprinterId = 0 Then
                Try
                    defaultprinterId = PTSShared.GetAutomatedDefaultPrinterId(viewModel.DispensaryId, pt.PrescriptionTypeID, currentUser.Id, pt.LabelStyle)
                    If defaultprinterId > 0 Then
                        viewModel.PrinterId = defaultprinterId
                    End If
                Catch ex As Exception

                End Try
            End If

            ' The printer list is filtered by user, dispensary and type, with the chosen printer
            ' preselected.
            ViewBag.Printers = New SelectList(db.GetPrintersForUser(currentUser.Id, defaultdispensaryId, pt.PrescriptionTypeID), "PrinterID", "Description", defaultprinterId)
            viewModel.requiresPassword = pt.requiresPassword
            ' RepeatDate is the booking-in time plus RepeatFrequency days. A frequency of 28 at
            ' 10:00 gives 10:00 four weeks later; zero or a negative value gives no repeat date.
            If pt.RepeatFrequency < 1 Then
                viewModel.RepeatDate = Nothing
            Else
                viewModel.RepeatDate = DateAdd(DateInterval.Day, pt.RepeatFrequency, bookindatetime)
            End If
            ' Captions for the local and national patient ID fields come from app settings and are
            ' shared by all patient entries.
            Dim localid As String = db.GetAppSetting("LOCALID")
            Dim nationalid As String = db.GetAppSetting("NATIONALID")

            ' One blank patient entry is created per NoOfPatientsForBookingIn, with patient
            ' numbers shown only when there is more than one. Field visibility copies the type's
            ' Show flags. A drug list is created only when ShowDrugs is above 0, which is what
            ' lets drugs be added to it below.
            For idx As Integer = 1 To pt.NoOfPatientsForBookingIn
                viewModel.Patients.Add(New PatientViewModel With {.BookingInViewModelID = viewModel.BookingInViewModelID, .ShowDOB = pt.ShowDOB, .ShowEMail = pt.ShowEMail, .ShowAddress = pt.ShowAddress, .ShowGender = pt.ShowGender, .ShowLocalID = pt.ShowLocalID, .ShowMobile = pt.ShowMobile, .ShowNationalID = pt.ShowNationalID, .ShowTitle = pt.ShowTitle, .ShowForename = pt.ShowForename, .ShowFamilyname = pt.ShowFamilyname, .ShowDrugs = pt.ShowDrugs, .ShowVisitNumber = pt.ShowVisitNumber, .LocalIDDescription = localid, .NationalIDDescription = nationalid, .ItemsDescription = pt.ItemsDescription, .ShowPatientNo = IIf(pt.NoOfPatientsForBookingIn > 1, True, False), .ShowCostCentre = pt.ShowCostCentres})
                If pt.ShowDrugs > 0 Then
                    viewModel.Patients(idx - 1).Drugs = New List(Of PatientDrugViewModel)
                End If
            Next

            If Not IsNothing(repeatPrescription) Then
                ' Repeat details are copied pairwise by position, up to the smaller count. For
                ' example, 3 original patients into a type allowing 2 copies only the first two.
                ' Only fields the current type shows are copied, so hidden fields stay empty.
                For patientIdx As Integer = 0 To Math.Min(repeatPrescription.Patients.Count, viewModel.Patients.Count) - 1
                    Dim viewPatient As PatientViewModel = viewModel.Patients(patientIdx)
                    If Not IsNothing(viewPatient) Then
                        Dim origPatient As Patient = repeatPrescription.Patients(patientIdx)

                        If Not IsNothing(origPatient) Then
                            If pt.ShowDOB Then
                                viewPatient.DOB = origPatient.DOB
                            End If
                            If pt.ShowEMail Then
                                viewPatient.EMail = origPatient.EMail
                            End If
                            If pt.ShowAddress Then
                                viewPatient.Address = origPatient.Address
                            End If
                            If pt.ShowGender Then
                                viewPatient.Gender = origPatient.Gender
                            End If
                            If pt.ShowMobile Then
                                viewPatient.Mobile = origPatient.Mobile
                            End If
                            If pt.ShowNationalID Then
                                viewPatient.NationalID = origPatient.NationalID
                            End If
                            If pt.ShowTitle Then
                                viewPatient.Title = origPatient.Title
                            End If
                            If pt.ShowForename Then
                                viewPatient.Forename = origPatient.Forename
                            End If
                            If pt.ShowFamilyname Then
                                viewPatient.FamilyName = origPatient.FamilyName
                            End If
                            If pt.ShowVisitNumber Then
                                viewPatient.VisitNumber = origPatient.VisitNumber
                            End If
                            If pt.ShowLocalID Then
                                viewPatient.LocalID = origPatient.LocalID
                            End If
                            If pt.ShowCostCentres Then
                                ' The null-conditional leaves CostCentre empty when the original
                                ' patient had none.
                                viewPatient.CostCentre = origPatient.CostCentre?.CostCentreID
                            End If

                            If pt.ShowDrugs > 0 Then
                                ' Drugs are copied with their dose counts and dispensed counts,
                                ' and IsWardStock is always reset to False. The Drugs list exists
                                ' because it was created above under the same ShowDrugs test.
                                For Each drug As PatientDrug In origPatient.Drugs
                                    viewPatient.Drugs.Add(New PatientDrugViewModel With
                                            {.DoseFrequency = drug.DoseFrequency,
                                            .DrugID = drug.DrugID,
                                            .Drug = drug.Drug,
                                            .NoOfDoses = drug.NoOfDoses,
                                            .NoOfDosesDispensed = drug.NoOfDosesDispensed,
                                            .PatientViewModelID = viewPatient.PatientViewModelID,
                                            .ShowDoseFrequency = pt.ShowDoseFrequency,
                                            .ShowDoseUnits = pt.ShowDoseUnits,
                                            .IsWardStock = False})
                                Next
                            End If
                        End If
                    End If
                Next
            End If

            ' Required-by and delivered-by times are each computed from the booking instant, the
            ' type and the dispensary, using the named target field.
            viewModel.PrescriptionTypeId = pid
            viewModel.ShowRequestedDateTime = pt.ShowRequestedDateTime
            viewModel.RequiredByDateTime = PTSHelpers.CalcTargetDateTime(bookindatetime, pt, dispensary, "TargetCompletionTime")
            viewModel.DeliveredByDateTime = PTSHelpers.CalcTargetDateTime(bookindatetime, pt, dispensary, "TargetDeliveryTime")

            viewModel.Notes = New List(Of NoteViewModel)
            viewModel.isRegimin = pt.isRegimen

            ' Creation-trigger notes of the type are always added. Start-trigger notes are
            ' appended after them only when booking in also starts the prescription.
            Dim notesfromtype As New List(Of Note)
            Select Case viewModel.StartType
                Case BookingInViewModel.StartTypes.Bookin
                    notesfromtype = db.getNotesForPrescriptionTypeSendTrigger(pid, PrescriptionTypeNote.SendTriggers.Creation)

                Case BookingInViewModel.StartTypes.BookinAndStart
                    notesfromtype = db.getNotesForPrescriptionTypeSendTrigger(pid, PrescriptionTypeNote.SendTriggers.Creation)
                    notesfromtype.AddRange(db.getNotesForPrescriptionTypeSendTrigger(pid, PrescriptionTypeNote.SendTriggers.Start))
            End Select

            Dim candelete As Boolean = False
            ' Only the DELETENOTE value "2" lets the user remove these preset notes from the form.
            If db.GetUserClaimValue(currentUser, "DELETENOTE") = "2" Then
                candelete = True
            End If

            For Each nt As Note In notesfromtype
                Dim n As New NoteViewModel With {.Note = nt, .NoteId = nt.NoteID, .Text = nt.Text}
                n.allowDeletion = candelete
                ' Notes that prompt for a date or change the requested date default to now. Notes
                ' that change the required date default to now plus the type's
                ' TargetCompletionMins, so 120 minutes at 09:00 gives 11:00, and to now if that
                ' lookup fails. Notes with none of these flags leave noteDate unset.
                If nt.PromptForDateTime = True Or nt.ChangeRequestedDate Then
                    n.noteDate = DateTime.Now
                ElseIf nt.ChangeRequiredDate Then
                    Try
                        If Not IsNothing(viewModel.PrescriptionTypeId) Then
                            n.noteDate = DateAdd(DateInterval.Minute, db.GetPrescriptionType(viewModel.PrescriptionTypeId).TargetCompletionMins, DateTime.Now)
                        Else
                            n.noteDate = DateTime.Now
                        End If
                    Catch ex As Exception
                        n.noteDate = DateTime.Now
                    End Try
                End If
                ' A note that sets the required date takes over the target time, so manual
                ' amendment is switched off for the whole form.
                If nt.ChangeRequiredDate = True Then
                    ViewBag.amendTargetTime = False
                End If
                viewModel.Notes.Add(n)
            Next
            ' These flags reach the view as the strings "true" and "false", not as Booleans.
            If pt.ShowDoseUnits Then
                ViewBag.ShowDoseUnits = "true"
            Else
                ViewBag.ShowDoseUnits = "false"
            End If
            If pt.ShowDoseFrequency Then
                ViewBag.ShowDoseFrequency = "true"
            Else
                ViewBag.ShowDoseFrequency = "false"
            End If
        Else
            ' With no type selected, neutral defaults let the view render without type-specific
            ' details. The printer query receives -1 in place of a type Id.
            viewModel.RequiredByDateTime = bookindatetime
            viewModel.DefaultBarcodeType = BookingInViewModel.BarcodeTypes.None
            viewModel.StartType = BookingInViewModel.StartTypes.Bookin
            viewModel.requiresPassword = False
            viewModel.PrescriptionType = Nothing
            viewModel.RepeatDate = Nothing
            viewModel.isRegimin = False
            ViewBag.Printers = New SelectList(db.GetPrintersForUser(currentUser.Id, defaultdispensaryId, -1), "PrinterID", "Description", defaultprinterId)
            ViewBag.ShowDoseUnits = "false"
            ViewBag.ShowDoseUnits = "false"
        End If

        ' Requested and started times are the booking-in instant whichever branch ran.
        viewModel.RequestedDateTime = bookindatetime
        viewModel.StartedDateTime = bookindatetime

        If notification <> "" Then ViewBag.Notification = notification

        ' Print settings are passed back only when a prescription Id to print was supplied; the
        ' Booleans become strings through ToString.
        If printingPrescriptionId <> "" Then
            ViewBag.printingPrescriptionId = printingPrescriptionId
            ViewBag.printingPrinterId = printingPrinterId
            ViewBag.printingPrinterPath = printingPrinterPath
            ViewBag.printingBarcodeType = printingBarcodeType
            ViewBag.printingPrintTicket = printingPrintTicket.ToString
            ViewBag.printingPrintNotes = printingPrintNotes.ToString
            ViewBag.printingPrintAddress = printingPrintAddress.ToString
            ViewBag.printingLabelQuantity = printingLabelQuantity
            ViewBag.printingLabelStyle = printingLabelStyle
        End If

        If attachmentPrescriptionId <> "" Then
            ViewBag.attachmentPrescriptionId = attachmentPrescriptionId
        End If

        ' The value of the GETADDAPI app setting is passed to the view as postcodeAPIKey.
        ViewBag.postcodeAPIKey = db.GetAppSetting("GETADDAPI")

        ' The regimen selection starts at 0, and the regimen list is limited to those available to
        ' the acting user.
        viewModel.selectedRegimenID = 0
        ViewBag.Regimens = New SelectList(db.GetRegimensForUser(currentUser.Id), "RegimenID", "Description")

        ' Contact information is gathered from every dispensary linked to any of the user's wards,
        ' deduplicated by Id, skipping empty entries, and joined with <br/> into one HTML string.
        ' For example, contact texts A and B give "A<br/>B". Any failure leaves the string empty.
        Dim ContactDetails As String = ""
        Try
            Dim dispensarylist As New List(Of Integer)
            For Each w In currentUser.UserWards.SelectMany(Function(x) x.Ward.Dispensaries).Distinct
                If Not dispensarylist.Contains(w.DispensaryID) Then
                    dispensarylist.Add(w.DispensaryID)

                End If
            Next
            If dispensarylist.Count > 0 Then
                ContactDetails = String.Join("<br/>", (From d In db.Dispensaries Where dispensarylist.Contains(d.DispensaryID) And d.ContactInformation.ToString <> "" Select d.ContactInformation).ToList)
            End If
        Catch ex As Exception

        End Try
        ViewBag.ContactDetails = ContactDetails
        ' The form is returned as a partial view, matching the HTML fragments returned through
        ' Content above.
        Return PartialView(viewModel)
    End Function

End Class
End Namespace
