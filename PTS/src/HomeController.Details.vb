' Details builds the detail partial view for one prescription. It reads the user's edit and
' attachment rights from identity claims, then loads the prescription, the user's profile and
' every supporting list from ApplicationDbContext inside one Try block. Any failure there is
' logged through Elmah. The lists start empty, so the view can still render with whatever was
' loaded before the failure. For prescriptions that are not cancelled, it narrows the prescription
' types that may follow this one and drops notes marked with ChangeRequestedDate. Everything is
' handed to the view through ViewBag, with the prescription as the model.
Imports System.Data.Entity
Imports System.Net
Imports System.Security.Claims
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports PTS.Modules
Imports PTSModels
Imports Elmah
Imports System.Web.Http.Cors

Partial Public Class HomeController
    Inherits Controller

    ' GET: /Home/Details/5
    <Authorize()>
    <HttpGet()>
    Function Details(ByVal id As Integer) As ActionResult
        'check the id is valid
        If IsNothing(id) Then Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        ' thePrescription stays Nothing unless the lookup succeeds, and the check after the Using
        ' block depends on that to return a not-found result when an exception stopped the load.
        Dim thePrescription As Prescription = Nothing
        Dim CurrentUserId As String = User.Identity.GetUserId
        Dim UserDetails As PTSUser
        ' Each list starts empty rather than Nothing, so an exception partway through loading
        ' still leaves the view with empty lists for the parts not yet filled.
        Dim allowedDispensariesSelectList As New List(Of Dispensary)
        Dim allowedWardsSelectList As New List(Of Ward)
        Dim activeWards As New List(Of Ward)
        Dim possibleBags As New List(Of Bag)
        Dim canUserEdit As Boolean = False
        Dim cancellist As New List(Of PTSModels.Note)
        Dim suspendlist As New List(Of PTSModels.Note)
        Dim noteslist As New List(Of PTSModels.Note)
        Dim errorlist As New List(Of PTSModels.Note)
        Dim collectNoteList As New List(Of Note)
        Dim deliverNoteList As New List(Of Note)
        Dim printerList As New List(Of Printer)
        Dim costCentres As New List(Of CostCentre)
        Dim timeline As New List(Of TimelineEvent)
        'get the types of prescription that can be created to follow this one:
        Dim createtofollowtypes As New List(Of PrescriptionType)
        Dim simplepres As New List(Of SimplePrescriptionAPI)
        ' Only the exact value "True" on the first EDITPRESCRIPTIONS claim grants editing. A
        ' missing claim gives Nothing, which does not equal "True", so editing stays off.
        If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "EDITPRESCRIPTIONS").Select(Function(c) c.Value).FirstOrDefault = "True") Then
            canUserEdit = True
        End If
        ViewBag.canedit = canUserEdit
        ' Attachments can be deleted only when the first ATTACHMENTS claim is exactly "ADMIN". Any
        ' other value, or no claim, turns deletion off.
        If (TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "ATTACHMENTS").Select(Function(c) c.Value).FirstOrDefault = "ADMIN") Then
            ViewBag.CanDeleteAttachments = True
        Else
            ViewBag.CanDeleteAttachments = False
        End If
        Using db As New ApplicationDbContext
            Try
                Dim results As String = ""
                ' results is passed into the lookup, and when no prescription comes back its text
                ' becomes the message of the exception logged below.
                thePrescription = db.GetPrescriptionDetails(id, results, True)
                UserDetails = db.GetUserDetails(CurrentUserId, False)

                ' A prescription that cannot be found is logged and answered with Bad Request
                ' here, before any of the lists below are queried.
                If IsNothing(thePrescription) Then
                    ErrorSignal.FromCurrentContext.Raise(New Exception(results))
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If
                allowedDispensariesSelectList = db.GetDispensaryListForUser(CurrentUserId).OrderBy(Function(o) o.Description).ToList
                allowedWardsSelectList = db.GetWardListForUser(CurrentUserId, False).OrderBy(Function(o) o.Description).ToList
                ' Bags are offered only when the prescription qualifies. Otherwise possibleBags is
                ' set to Nothing, so the view receives Nothing rather than an empty list.
                If PTSShared.CanBeBagged(thePrescription) Then
                    possibleBags = db.getValidBagsForPrescription(thePrescription).ToList
                Else
                    possibleBags = Nothing
                End If

                ' usingbags turns on as soon as any bag exists in the table, whether or not this
                ' prescription can be bagged.
                If db.Bags.Count >= 1 Then
                    ViewBag.usingbags = True
                Else
                    ViewBag.usingbags = False
                End If
                ViewBag.useQR = db.GetUsingQRDefaultForUser(User.Identity.GetUserId)

                ' All these note queries use the user's job role, View permission and the Details
                ' menu. The cancel and suspend lists each combine the plain type with the matching
                ' error type. errorlist gathers error-only notes plus both combined types, so an
                ' ErrorWithCancellation note appears in both cancellist and errorlist.
                cancellist = db.GetNotesByType(PTSModels.Note.NoteTypes.Cancellation, PTSModels.Prescription.PrescriptionStatus.Cancelled, UserDetails.JobRoleID, PTSModels.PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, PTSModels.Note.MenuShown.Details)
                cancellist.AddRange(db.GetNotesByType(PTSModels.Note.NoteTypes.ErrorWithCancellation, PTSModels.Prescription.PrescriptionStatus.Cancelled, UserDetails.JobRoleID, PTSModels.PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, PTSModels.Note.MenuShown.Details))
                suspendlist = db.GetNotesByType(PTSModels.Note.NoteTypes.Suspension, PTSModels.Prescription.PrescriptionStatus.Cancelled, UserDetails.JobRoleID, PTSModels.PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, PTSModels.Note.MenuShown.Details)
                suspendlist.AddRange(db.GetNotesByType(PTSModels.Note.NoteTypes.ErrorWithSuspension, PTSModels.Prescription.PrescriptionStatus.Cancelled, UserDetails.JobRoleID, PTSModels.PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, PTSModels.Note.MenuShown.Details))
                errorlist = db.GetNotesByType(PTSModels.Note.NoteTypes.ErrorOnly, PTSModels.Prescription.PrescriptionStatus.Cancelled, UserDetails.JobRoleID, PTSModels.PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, PTSModels.Note.MenuShown.Details)
                errorlist.AddRange(db.GetNotesByType(PTSModels.Note.NoteTypes.ErrorWithCancellation, PTSModels.Prescription.PrescriptionStatus.Cancelled, UserDetails.JobRoleID, PTSModels.PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, PTSModels.Note.MenuShown.Details))
                errorlist.AddRange(db.GetNotesByType(PTSModels.Note.NoteTypes.ErrorWithSuspension, PTSModels.Prescription.PrescriptionStatus.Cancelled, UserDetails.JobRoleID, PTSModels.PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, PTSModels.Note.MenuShown.Details))

                'get the list of dispensary notes:
                noteslist = db.GetNotesByType(PTSModels.Note.NoteTypes.Other, thePrescription.Status, UserDetails.JobRoleID, PTSModels.PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, PTSModels.Note.MenuShown.Details)
                printerList = db.GetPrintersForUser(User.Identity.GetUserId, -1, -1)
                'get a list of cost centres
                costCentres = db.GetCostCentres(True)
                'Get the timeline data
                timeline = db.GetPrescriptionTimeline(thePrescription, User.Identity.GetUserId)
                ' Collection and delivery notes are fetched with role 0 instead of the user's job
                ' role.
                collectNoteList = db.GetNotesByType(PTSModels.Note.NoteTypes.Collection, PTSModels.Prescription.PrescriptionStatus.COLLECTED, 0, PTSModels.PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, PTSModels.Note.MenuShown.Details)
                deliverNoteList = db.GetNotesByType(PTSModels.Note.NoteTypes.Delivery, PTSModels.Prescription.PrescriptionStatus.COLLECTED, 0, PTSModels.PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, PTSModels.Note.MenuShown.Details)

                ' The candidates for the types that may follow are the prescription types
                ' available to the current user.
                Dim Possibles As List(Of PrescriptionType) = db.getPrescriptionTypeListForUser(User.Identity.GetUserId, -1, False).ToList
                Dim currenttype As PrescriptionType = thePrescription.PrescriptionType
                ' A cancelled prescription keeps every candidate type and skips both the type
                ' filtering and the ChangeRequestedDate removal below.
                If thePrescription.Status = Prescription.PrescriptionStatus.Cancelled Then
                    createtofollowtypes.AddRange(Possibles)
                Else
                    'remove any prescription types that have scanning sequences that are not part of the current prescription type
                    Dim removeType As Boolean
                    ' A candidate is kept only when every activity in its scanning sequences also
                    ' appears in the current type's sequences. For example, with current
                    ' activities {1,2,3}, a candidate with {1,3} is kept, while {1,4} is dropped
                    ' at activity 4. A candidate with no sequences is kept.
                    For Each ptype In Possibles
                        removeType = True
                        For Each seq In ptype.PrescriptionTypeScanningSequences
                            If currenttype.PrescriptionTypeScanningSequences.Where(Function(p) p.ActivityId = seq.ActivityId).Count = 0 Then
                                removeType = False
                                Exit For
                            End If
                        Next
                        If removeType Then
                            createtofollowtypes.Add(ptype)
                        End If
                    Next
                    'now remove ones that are ok, but have different possible medicine - mainly needed because 
                    'the same scanning sequences are used both for tablets and injectables
                    For i = createtofollowtypes.Count - 1 To 0 Step -1
                        ' The loop runs backwards so that RemoveAt(i) only shifts entries already
                        ' visited. Each type is reloaded by ID to read its ShowDrugs and
                        ' ShowDoseUnits settings.
                        Dim type As PrescriptionType = db.GetPrescriptionType(createtofollowtypes(i).PrescriptionTypeID)
                        ' When the current type is NoDrug, candidates with ShowDrugs above zero
                        ' are removed. Otherwise candidates with ShowDrugs of zero are removed,
                        ' and when the current type shows dose units the candidate must show them
                        ' too.
                        Select Case currenttype.ShowDrugs
                            Case PrescriptionType.DrugEntry.NoDrug
                                'the type must be without any drug questions 
                                If type.ShowDrugs > 0 Then createtofollowtypes.RemoveAt(i)
                            Case Else
                                If type.ShowDrugs = 0 Then
                                    'remove this type - as current one has drug strength or form
                                    createtofollowtypes.RemoveAt(i)
                                ElseIf currenttype.ShowDoseUnits AndAlso Not type.ShowDoseUnits Then
                                    'remove this type as it needs to have dose units included in the questions
                                    createtofollowtypes.RemoveAt(i)
                                End If
                        End Select
                    Next

                    'and one last check to remove any notes changerequested
                    For i = noteslist.Count - 1 To 0 Step -1
                        ' Notes whose ChangeRequestedDate test is true are removed from all four
                        ' lists, each walked backwards for the same index reason as above.
                        If noteslist(i).ChangeRequestedDate Then
                            noteslist.RemoveAt(i)
                        End If
                    Next
                    For i = cancellist.Count - 1 To 0 Step -1
                        If cancellist(i).ChangeRequestedDate Then
                            cancellist.RemoveAt(i)
                        End If
                    Next
                    For i = suspendlist.Count - 1 To 0 Step -1
                        If suspendlist(i).ChangeRequestedDate Then
                            suspendlist.RemoveAt(i)
                        End If
                    Next
                    For i = errorlist.Count - 1 To 0 Step -1
                        If errorlist(i).ChangeRequestedDate Then
                            errorlist.RemoveAt(i)
                        End If
                    Next
                End If
                'add the postcode API
                ViewBag.postcodeAPIKey = db.GetAppSetting("GETADDAPI")
                'get a simple Prescription object for each prescription of a Regimen
                If thePrescription.PrescriptionType.isRegimen Then
                    ' For a regimen, the children are the prescriptions whose ParentPrescriptionID
                    ' matches this one. Each is loaded in full and then reduced to a simple form,
                    ' and ViewBag.Batches is set only in this case.
                    Dim plist As List(Of Prescription) = db.Prescriptions.Where(Function(p) p.ParentPrescriptionID = thePrescription.PrescriptionID).ToList
                    For Each item In plist
                        simplepres.Add(db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(item.PrescriptionID, "", False), "", True, "", False, False))
                    Next
                    ViewBag.Batches = simplepres
                End If
            Catch ex As Exception
                ' The inner Try swallows any failure of the logging itself, so the request still
                ' goes on to render or return not found.
                Try
                    ErrorSignal.FromCurrentContext.Raise(ex)
                Catch innerex As Exception

                End Try

            End Try
        End Using

        ' Reaching here with Nothing means an exception occurred before the prescription was
        ' assigned, because a lookup that merely returns Nothing has already returned Bad Request.
        If IsNothing(thePrescription) Then
            Return HttpNotFound()
        Else
            ' The dispensary and both ward dropdowns preselect the prescription's current values.
            ' Both ward lists share the same allowed wards, so the originating ward is only
            ' preselected when the user is allowed that ward.
            ViewBag.dispensaries = New SelectList(allowedDispensariesSelectList, "DispensaryID", "Description", thePrescription.Dispensary.DispensaryID)
            ViewBag.currentwards = New SelectList(allowedWardsSelectList, "WardID", "Description", thePrescription.CurrentWardId)
            ViewBag.originatingwards = New SelectList(allowedWardsSelectList, "WardID", "Description", thePrescription.OriginatingWardId)
            'gets the wards that can have a prescription discharged to them:
            activeWards = allowedWardsSelectList.Where(Function(w) w.IsDischargeLounge And w.IsOpen).ToList
            Try
                ViewBag.bags = possibleBags
            Catch ex As Exception
                Try
                    ErrorSignal.FromCurrentContext.Raise(ex)
                Catch innerex As Exception
                End Try
            End Try
            ' Collection and delivery recording are switched on per prescription type, not per
            ' user.
            If (thePrescription.PrescriptionType.RecordCollection = True) Then
                ViewBag.usingcollection = True
            Else
                ViewBag.usingcollection = False
            End If
            If (thePrescription.PrescriptionType.RecordDelivery = True) Then
                ViewBag.usingdelivery = True
            Else
                ViewBag.usingdelivery = False
            End If
            ViewBag.cancellist = cancellist
            ViewBag.suspendlist = suspendlist
            ViewBag.errorlist = errorlist
            ViewBag.NotesList = noteslist
            ViewBag.printerlist = printerList
            ViewBag.collectList = collectNoteList
            ViewBag.deliverList = deliverNoteList
            ' Discharge lounges are the user's allowed wards that are flagged as a discharge
            ' lounge and are currently open.
            ViewBag.dischargeLounges = activeWards
            ViewBag.timeline = timeline
            ViewBag.createtofollowtypes = createtofollowtypes
            ' The cost centre list is built without a preselected value.
            ViewBag.costCentres = New SelectList(costCentres, "CostCentreID", "Description")
            ' The result is a partial view with the prescription as its model, so it is rendered
            ' inside a host page.
            Return PartialView(thePrescription)
        End If
    End Function

End Class
