Imports PTSModels
Imports PagedList
Imports Microsoft.AspNet.Identity
Imports System.Data.Entity
Imports System.Net
Imports System.Web
Imports System.Web.Mvc
Imports System.Security.Claims
Namespace Controllers
''' <summary>
''' Admin controller for prescription types. Most actions check that the "TYPES" claim equals
''' "ADMIN" and answer 403 Forbidden otherwise. Edits to child lists (scanning sequences,
''' dispensaries, notes, ePrescribe mappings) save at once, then return the list's partial view so
''' the form can swap that section in place. Each action opens its own ApplicationDbContext and
''' disposes it before returning.
''' </summary>
Public Class PrescriptionTypesController
    Inherits System.Web.Mvc.Controller

    ' GET: /PrescriptionTypes
    Function Index() As ActionResult
        ' Renders the default view with no model; the create and edit forms are loaded as partial
        ' views by the other actions.
        Return View()
    End Function

    ' GET: /Admin/PrescriptionTypes/Create
    Function Create() As ActionResult
        ' The new prescription type is saved to the database during this GET, so Create and Edit
        ' can share one form. The partial view always receives a row that already has a
        ' PrescriptionTypeID.
        Using db As New ApplicationDbContext

            '   Check this user has permission to be here or HTTP Forbidden
            If (CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "TYPES").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN") Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)

            ' Whether collection and delivery are in use is read once here. The values seed
            ' RecordCollection/RecordDelivery on the new type and are passed to the view.
            Dim usingCollection As Boolean = CBool(db.GetAppSetting("COLLECTION"))
            ' CBool turns the stored setting into a Boolean; the same setting is passed raw to the
            ' view by the Edit actions.
            Dim usingDelivery As Boolean = CBool(db.GetAppSetting("DELIVERY"))

            ' Every default is set here because the row is persisted before the user sees the
            ' form. Anything left unset takes the entity's own default.
            Dim prescriptionType As PrescriptionType = New PrescriptionType

            With prescriptionType
                ' The abbreviation is the localised "New" resource in upper case, and the
                ' description joins the "New", "Prescription" and "Type" resources with spaces.
                ' Both are placeholders the user renames in the Edit form.
                .Abbreviation = My.Resources.DisplayResources._New.ToUpper()
                .Active = True
                .AmberMethod = 0
                ' The existing comment gives 75 as minutes; AmberMethod 0 is stored with it
                ' unchanged.
                .AmberNumber = 75                   ' Default to 75 minutes
                ' The IIf only copies the Boolean setting, so collection and delivery recording
                ' start on exactly when the site uses them.
                .RecordCollection = IIf(usingCollection, True, False)
                .RecordDelivery = IIf(usingDelivery, True, False)
                .Description = My.Resources.DisplayResources._New & " " & My.Resources.DisplayResources.Prescription & " " & My.Resources.DisplayResources.Type
                .ItemsDescription = My.Resources.DisplayResources.Item
                .NoOfPatientsForBookingIn = 1
                .PrintLabels = 1
                .PrintTickets = 0
                .RestartDays = 0
                .ShowAddress = False
                .ShowDOB = False
                .ShowDrugs = 0
                .ShowEMail = False
                .ShowGender = False
                .ShowLocalID = True
                .ShowNationalID = False
                .ShowMobile = False
                .ShowRequestedDateTime = False
                .ShowTitle = False
                ' Default targets are 120 minutes to completion and 180 minutes to delivery.
                .TargetCompletionMins = 120
                .TargetDeliveryMins = 180
                ' The colour is stored as a six-character hex string without a leading #.
                .Colour = "000000"
                ' The public status check starts on the "LOCALID" key; the same field set is
                ' offered in the PublicStatusCheckSecurityFields dropdown below.
                .PublicStatusCheckSecurityField = "LOCALID"
                .EPrescribeStartType = PrescriptionType.EPrescribeStartTypes.Always
                .PrintLabelStatus = PrescriptionType.LabelPrintStatus.Pending
                .ShowOnHomepageStats = True
                .RecalculateTargetCompletionTimeOnStart = True
                .SendHL7StatusChangeMessages = False
                .isRegimen = False
                .LabelStyle = PrescriptionType.LabelStyles.Normal
            End With

            ' Takes the first dispensary in the user's list; Nothing if the user has none. It is
            ' linked to the new type after the first save.
            Dim myDispensary = db.GetDispensaryListForUser(User.Identity.GetUserId()).FirstOrDefault()

            ' Every new type starts with exactly one scanning step, activity 1 at sequence 1. It
            ' is mandatory and marked as the ePrescribe cut-off, which meets the Edit POST rules
            ' of a non-optional last step and one cut-off.
            Dim myScanSeq As New PrescriptionTypeScanningSequence With {.ActivityId = 1, .IsOptional = False, .Sequence = 1, .ePrescribeCutOff = True}
            ' The printer is the first DispensaryPrinters entry of that dispensary. It is Nothing
            ' when there is no dispensary or it has no printers, which selects the zero printer id
            ' below.
            Dim myPrinter = If(IsNothing(myDispensary), Nothing, myDispensary.DispensaryPrinters.FirstOrDefault)

            ' Wrap the insert and Renrario users relationship
            '   A: So any errors due to incomplete Renrario settings doesnt affect the entire Save
            Try
                ' A fresh list is created so the single default step is the only scanning sequence
                ' saved with the type.
                prescriptionType.PrescriptionTypeScanningSequences = New List(Of PrescriptionTypeScanningSequence)
                prescriptionType.PrescriptionTypeScanningSequences.Add(myScanSeq)

                '   Setup the permissions for this Prescription Type to the current user's roles
                '       May be replaced by the current active users of the PT
                For Each RenrarioUser In db.Users.Where(Function(t) t.IsTemplate = True).ToList
                    '   Get the staff level for the user - Practitioner have access to everything except delete
                    Dim myStaffLevel As PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions = If(RenrarioUser.Claims.Where(Function(c) c.ClaimType = "DISPENSARYSTAFF").Select(Function(c) c.ClaimValue).FirstOrDefault = "True", PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View)
                    ' One permission row is added per template user, keyed by that user's
                    ' JobRoleID. For example, a template user with DISPENSARYSTAFF = "True" gives
                    ' Create; any other value, or a missing claim, gives View.
                    prescriptionType.PrescriptionTypeRolePermissions.Add(New PrescriptionTypeRolePermission With {.JobRoleID = RenrarioUser.JobRoleID, .Permission = myStaffLevel, .PrescriptionTypeID = prescriptionType.PrescriptionTypeID})
                Next

                ' Adding the type also inserts its scanning sequence and role permissions, because
                ' they hang off its navigation collections.
                db.PrescriptionTypes.Add(prescriptionType)
                ' SaveChanges gives the type its real PrescriptionTypeID, which the dispensary
                ' link and the reload below both need.
                db.SaveChanges()

                ' Add the first Prescription Type that has just been setup to the Users first Dispensary
                Try
                    ' With a printer, that printer becomes the automated default for this type at
                    ' the dispensary. Without one, printer id 0 is passed, so no printer matches
                    ' and the type is only removed from every printer's default list.
                    If Not IsNothing(myPrinter) Then
                        ' The call goes through the public action, so it runs its own ADMIN check
                        ' and its own context; its view result is discarded. A failure is
                        ' swallowed by the empty Catch and does not undo the type already saved.
                        AddDispensaryToPrescriptionType(prescriptionType.PrescriptionTypeID, myDispensary.DispensaryID, myPrinter.PrinterID)
                    Else
                        ' The zero printer id still links the dispensary to the type; only the
                        ' automated-default assignment is skipped.
                        AddDispensaryToPrescriptionType(prescriptionType.PrescriptionTypeID, myDispensary.DispensaryID, 0)
                    End If
                Catch ex As Exception
                End Try

                '   Refresh the prescription type
                prescriptionType = db.GetPrescriptionType(prescriptionType.PrescriptionTypeID)

            Catch ex As Exception
                ' Any failure in the insert block is logged to Elmah. The form is still returned
                ' with whatever prescriptionType holds, so the user sees the defaults even if the
                ' save failed.
                Try
                    ' Elmah logging is itself wrapped, so a logging failure cannot surface from
                    ' this action.
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch ex2 As Exception
                End Try
            End Try

            ' A new type has used only activity 1, so adding to its scanning sequence is offered
            ' without asking the database.
            ViewBag.canAddToScanningSequence = True

            ' The dropdown takes its value from "Key" and its text from "Value" of each entry that
            ' GetPublicStatusCheckSecurityFields returns.
            ViewBag.PublicStatusCheckSecurityFields = New SelectList(db.GetPublicStatusCheckSecurityFields, "Key", "Value")
            ViewBag.usingDelivery = usingDelivery
            ViewBag.usingCollection = usingCollection
            ' The raw CDLICKEY setting decides below whether the drug source dropdown includes the
            ' ward stock lists.
            ViewBag.usingCDRegister = db.GetAppSetting("CDLICKEY")

            ' Enum.GetValues gives every LabelStyles value; Cast makes it a typed sequence for the
            ' query.
            Dim listOfLabelLabelStylesCol As IEnumerable(Of PrescriptionType.LabelStyles) = [Enum].GetValues(GetType(PrescriptionType.LabelStyles)).Cast(Of PrescriptionType.LabelStyles)()
            ' Normal is left out of the choices; the query is deferred and only runs when the view
            ' enumerates ViewBag.labelStyleList.
            Dim listOfLabelLabelStyles = (From e As PrescriptionType.LabelStyles In listOfLabelLabelStylesCol Where e <> PrescriptionType.LabelStyles.Normal
                                          Select New SelectListItem With {.Value = CInt(e).ToString(), .Text = GetDisplayName(e)})
            ' Each option's value is the enum's integer as a string, so the posted form binds
            ' straight back to LabelStyle.
            ViewBag.labelStyleList = listOfLabelLabelStyles
            ' Uses a CDR system?
            If ViewBag.usingCDRegister = True Then
                ' Setup the DropList
                Dim listOfSourceListCol As IEnumerable(Of PrescriptionType.DrugSourceLists) = [Enum].GetValues(GetType(PrescriptionType.DrugSourceLists)).Cast(Of PrescriptionType.DrugSourceLists)()
                ' With the CD register setting on, every DrugSourceLists value is offered, sorted
                ' alphabetically by display name rather than enum order.
                Dim listOfSourceList = (From e As PrescriptionType.DrugSourceLists In listOfSourceListCol
                                        Select New SelectListItem With {.Value = CInt(e).ToString(), .Text = GetDisplayName(e)}).OrderBy(Function(f) f.Text)

                ' The same ViewBag key is set in both branches, so the view reads one list
                ' whatever the setting.
                ViewBag.mydrugSourceList = listOfSourceList
            Else
                ' Setup the DropList
                Dim listOfSourceListCol As IEnumerable(Of PrescriptionType.DrugSourceLists) = [Enum].GetValues(GetType(PrescriptionType.DrugSourceLists)).Cast(Of PrescriptionType.DrugSourceLists)()
                ' Without the CD register, WardStockList and WardStockListNoStockCheck are removed
                ' before sorting. The And evaluates both tests, which is harmless on enum values.
                Dim listOfSourceList = (From e As PrescriptionType.DrugSourceLists In listOfSourceListCol Where e <> PrescriptionType.DrugSourceLists.WardStockList And e <> PrescriptionType.DrugSourceLists.WardStockListNoStockCheck
                                        Select New SelectListItem With {.Value = CInt(e).ToString(), .Text = GetDisplayName(e)}).OrderBy(Function(f) f.Text)

                ' The view gets the filtered list under the same key as the CD branch.
                ViewBag.mydrugSourceList = listOfSourceList

            End If

            ' The Edit partial is named explicitly, since the view would otherwise default to one
            ' named after this action.
            Return PartialView("Edit", prescriptionType)
        End Using
    End Function

    ' GET: /Admin/PrescriptionTypes/Edit
    Function Edit(ByVal id As Integer?) As ActionResult
        ' A missing id is answered with 400 Bad Request before any database work.
        If IsNothing(id) Then
            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If
        Using db As New ApplicationDbContext
            ' GetPrescriptionType loads the type for the form; an unknown id returns Nothing and
            ' leads to 404.
            Dim prescriptionType As PrescriptionType = db.GetPrescriptionType(CInt(id))
            If IsNothing(prescriptionType) Then
                Return HttpNotFound()
            End If

            ' Deletion is offered only while no prescription uses this type; one referencing
            ' prescription is enough to hide it.
            If db.Prescriptions.Where(Function(p) p.PrescriptionTypeId = id).Count > 0 Then
                ViewBag.canDelete = False
            Else
                ViewBag.canDelete = True
            End If

            ' An empty list of remaining activities means every activity is already in the
            ' scanning sequence, so the add button is hidden.
            If db.getRemainingActivitiesForPrecriptionType(prescriptionType.PrescriptionTypeID).Count = 0 Then
                ViewBag.canAddToScanningSequence = False
            Else
                ViewBag.canAddToScanningSequence = True
            End If
            ' From here the ViewBag setup matches Create and the invalid branch of the POST; all
            ' three must stay in step for the shared Edit view.
            ViewBag.PublicStatusCheckSecurityFields = New SelectList(db.GetPublicStatusCheckSecurityFields, "Key", "Value")
            ' Unlike Create, the raw settings are passed without CBool conversion.
            ViewBag.usingDelivery = db.GetAppSetting("DELIVERY")
            ViewBag.usingCollection = db.GetAppSetting("COLLECTION")
            ViewBag.usingCDRegister = db.GetAppSetting("CDLICKEY")

            Dim listOfLabelLabelStylesCol As IEnumerable(Of PrescriptionType.LabelStyles) = [Enum].GetValues(GetType(PrescriptionType.LabelStyles)).Cast(Of PrescriptionType.LabelStyles)()
            ' Normal is again left out of the label style choices, as in Create.
            Dim listOfLabelLabelStyles = (From e As PrescriptionType.LabelStyles In listOfLabelLabelStylesCol Where e <> PrescriptionType.LabelStyles.Normal
                                          Select New SelectListItem With {.Value = CInt(e).ToString(), .Text = GetDisplayName(e)})
            ViewBag.labelStyleList = listOfLabelLabelStyles
            ' Uses a CDR system?
            If ViewBag.usingCDRegister = True Then
                ' Setup the DropList
                Dim listOfSourceListCol As IEnumerable(Of PrescriptionType.DrugSourceLists) = [Enum].GetValues(GetType(PrescriptionType.DrugSourceLists)).Cast(Of PrescriptionType.DrugSourceLists)()
                ' All drug source lists are offered, ordered by display text.
                Dim listOfSourceList = (From e As PrescriptionType.DrugSourceLists In listOfSourceListCol
                                        Select New SelectListItem With {.Value = CInt(e).ToString(), .Text = GetDisplayName(e)}).OrderBy(Function(f) f.Text)

                ' The full list is stored under the key the view reads.
                ViewBag.mydrugSourceList = listOfSourceList
            Else
                ' Setup the DropList
                Dim listOfSourceListCol As IEnumerable(Of PrescriptionType.DrugSourceLists) = [Enum].GetValues(GetType(PrescriptionType.DrugSourceLists)).Cast(Of PrescriptionType.DrugSourceLists)()
                ' The two ward stock sources are removed when there is no CD register.
                Dim listOfSourceList = (From e As PrescriptionType.DrugSourceLists In listOfSourceListCol Where e <> PrescriptionType.DrugSourceLists.WardStockList And e <> PrescriptionType.DrugSourceLists.WardStockListNoStockCheck
                                        Select New SelectListItem With {.Value = CInt(e).ToString(), .Text = GetDisplayName(e)}).OrderBy(Function(f) f.Text)

                ' The filtered list is stored under the same key.
                ViewBag.mydrugSourceList = listOfSourceList

            End If

            ' No GET permission check is made here; the POST handler checks the ADMIN claim before
            ' saving.
            Return PartialView(prescriptionType)
        End Using
    End Function

    ' POST: /Admin/PrescriptionTypes/Edit
    <HttpPost()>
    <ValidateAntiForgeryToken()>
    Function Edit(ByVal prescriptionType As PrescriptionType) As ActionResult
        ' The POST saves the bound type, then applies rules to notes and scanning sequences, then
        ' saves again. It answers JSON on success and redisplays the form on invalid input.
        Using db As New ApplicationDbContext

            '   Check this user has permission to be here or HTTP Forbidden
            If (CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "TYPES").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN") Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)

            ' Only a valid model is written. Otherwise the form is rebuilt with ViewBag data and
            ' missing relations so the user can correct it.
            If ModelState.IsValid Then

                ' Posted role permissions are attached as Modified, so each bound row overwrites
                ' its stored row. Rows not posted are left as they are.
                If Not IsNothing(prescriptionType.PrescriptionTypeRolePermissions) Then
                    For Each permission In prescriptionType.PrescriptionTypeRolePermissions
                        ' Setting the state attaches the detached permission to this context, so
                        ' it is updated by the SaveChanges below.
                        db.Entry(permission).State = EntityState.Modified
                    Next
                End If

                ' Marking the root Modified writes all its scalar columns from the posted values.
                db.Entry(prescriptionType).State = EntityState.Modified

                ' The first save must come before the reload, so the reload sees the new
                ' RecordCollection/RecordDelivery values that the note rules test.
                db.SaveChanges()

                '   Refresh to ensure the relational data is up to date
                prescriptionType = db.GetPrescriptionType(prescriptionType.PrescriptionTypeID)

                ' The loop walks backwards so indexes still to visit stay valid if a note marked
                ' deleted drops out of the collection.
                For cnt As Integer = prescriptionType.PrescriptionTypeNotes.Count - 1 To 0 Step -1
                    With prescriptionType.PrescriptionTypeNotes(cnt)
                        ' A note triggered by collection is kept only while collection is
                        ' recorded. If RecordCollection was just turned off, its collection notes
                        ' are removed.
                        If .SendTrigger = PrescriptionTypeNote.SendTriggers.Collection Then
                            '   If collection is set to false
                            If Not prescriptionType.RecordCollection Then
                                db.Entry(prescriptionType.PrescriptionTypeNotes(cnt)).State = EntityState.Deleted

                            End If
                        ' Delivery notes follow the same rule with RecordDelivery; notes with
                        ' other triggers are never touched here.
                        ElseIf .SendTrigger = PrescriptionTypeNote.SendTriggers.Delivery Then
                            '   If delivery is set to false
                            If Not prescriptionType.RecordDelivery Then
                                db.Entry(prescriptionType.PrescriptionTypeNotes(cnt)).State = EntityState.Deleted
                            End If

                        End If
                    End With

                Next
                '   When setting this new PrescriptionType is there an Optional sequence in the previous PrescriptionType?
                Dim lastSequence = prescriptionType.PrescriptionTypeScanningSequences.OrderByDescending(Function(a) a.Sequence).FirstOrDefault

                '   Quick solution to stop 2 optional sequences being allowed. Obviously if you remove the last sequence then you need to make the previous one optional.
                If Not IsNothing(lastSequence) Then
                    ' The highest-numbered step is forced to be mandatory. For example, steps 1,
                    ' 2(optional) and 3(optional) end as 1, 2(optional) and 3.
                    If lastSequence.IsOptional Then lastSequence.IsOptional = False : db.Entry(lastSequence).State = EntityState.Modified
                End If

                '   Check if the Prescribing cut off point exists and if not set to default - 1st 
                Dim firstSequence = prescriptionType.PrescriptionTypeScanningSequences.OrderBy(Function(a) a.Sequence).FirstOrDefault
                ' If no step is the ePrescribe cut-off, the lowest-numbered one becomes it. For
                ' example, steps 1, 2 and 3 with none flagged leave step 1 flagged. With no steps
                ' at all, nothing changes.
                If prescriptionType.PrescriptionTypeScanningSequences.Where(Function(a) a.ePrescribeCutOff).Count = 0 AndAlso Not IsNothing(firstSequence) Then firstSequence.ePrescribeCutOff = True

                ' This second save persists the note deletions and the sequence adjustments made
                ' after the reload.
                db.SaveChanges()

                ' Success answers JSON rather than a view, so the client closes or refreshes the
                ' form itself.
                Return Json(New With {.success = True}, JsonRequestBehavior.AllowGet)

            Else

                ' The rest of this branch repeats the Edit GET ViewBag setup, because the same
                ' partial view is returned.
                If db.Prescriptions.Where(Function(p) p.PrescriptionTypeId = prescriptionType.PrescriptionTypeID).Count > 0 Then
                    ViewBag.canDelete = False
                Else
                    ViewBag.canDelete = True
                End If

                ' Add is offered only while some activity is not yet in this type's scanning
                ' sequence.
                If db.getRemainingActivitiesForPrecriptionType(prescriptionType.PrescriptionTypeID).Count = 0 Then
                    ViewBag.canAddToScanningSequence = False
                Else
                    ViewBag.canAddToScanningSequence = True
                End If
                ' The dropdown is rebuilt from the database, since ViewBag data does not survive
                ' the post.
                ViewBag.PublicStatusCheckSecurityFields = New SelectList(db.GetPublicStatusCheckSecurityFields, "Key", "Value")
                ViewBag.usingDelivery = db.GetAppSetting("DELIVERY")
                ViewBag.usingCollection = db.GetAppSetting("COLLECTION")
                ' The raw CD register setting again chooses which drug source lists are shown.
                ViewBag.usingCDRegister = db.GetAppSetting("CDLICKEY")

                Dim listOfLabelLabelStylesCol As IEnumerable(Of PrescriptionType.LabelStyles) = [Enum].GetValues(GetType(PrescriptionType.LabelStyles)).Cast(Of PrescriptionType.LabelStyles)()
                ' Normal is left out of the label style list as in the other actions.
                Dim listOfLabelLabelStyles = (From e As PrescriptionType.LabelStyles In listOfLabelLabelStylesCol Where e <> PrescriptionType.LabelStyles.Normal
                                              Select New SelectListItem With {.Value = CInt(e).ToString(), .Text = GetDisplayName(e)})
                ViewBag.labelStyleList = listOfLabelLabelStyles

                ' Uses a CDR system? - Can we import drugs and update automatically?
                If ViewBag.usingCDRegister = True Then
                    ' Setup the DropList
                    Dim listOfSourceListCol As IEnumerable(Of PrescriptionType.DrugSourceLists) = [Enum].GetValues(GetType(PrescriptionType.DrugSourceLists)).Cast(Of PrescriptionType.DrugSourceLists)()
                    ' All drug source lists are offered, ordered by display text.
                    Dim listOfSourceList = (From e As PrescriptionType.DrugSourceLists In listOfSourceListCol
                                            Select New SelectListItem With {.Value = CInt(e).ToString(), .Text = GetDisplayName(e)}).OrderBy(Function(f) f.Text)

                    ' The full list goes under the usual key.
                    ViewBag.mydrugSourceList = listOfSourceList
                Else
                    ' Setup the DropList
                    Dim listOfSourceListCol As IEnumerable(Of PrescriptionType.DrugSourceLists) = [Enum].GetValues(GetType(PrescriptionType.DrugSourceLists)).Cast(Of PrescriptionType.DrugSourceLists)()
                    ' The ward stock sources are removed without a CD register.
                    Dim listOfSourceList = (From e As PrescriptionType.DrugSourceLists In listOfSourceListCol Where e <> PrescriptionType.DrugSourceLists.WardStockList And e <> PrescriptionType.DrugSourceLists.WardStockListNoStockCheck
                                            Select New SelectListItem With {.Value = CInt(e).ToString(), .Text = GetDisplayName(e)}).OrderBy(Function(f) f.Text)

                    ' The filtered list goes under the same key.
                    ViewBag.mydrugSourceList = listOfSourceList

                End If


                '   Check here if all relationships have been bound for view model
                Dim prescriptionTypeTEST As PrescriptionType = db.GetPrescriptionType(prescriptionType.PrescriptionTypeID)

                ' A fresh copy from the database supplies any relation the post did not bind, so
                ' the view can still render its child lists. Collections that were bound are kept
                ' as posted.
                If IsNothing(prescriptionType.PrescriptionTypeScanningSequences) Then prescriptionType.PrescriptionTypeScanningSequences = prescriptionTypeTEST.PrescriptionTypeScanningSequences
                If IsNothing(prescriptionType.PrescriptionTypeNotes) Then prescriptionType.PrescriptionTypeNotes = prescriptionTypeTEST.PrescriptionTypeNotes

                ' Dispensaries and ePrescribe mappings are filled in the same way when the post
                ' left them unbound.
                If IsNothing(prescriptionType.Dispensaries) Then prescriptionType.Dispensaries = prescriptionTypeTEST.Dispensaries
                If IsNothing(prescriptionType.EPrescribeOrderTypeMappings) Then prescriptionType.EPrescribeOrderTypeMappings = prescriptionTypeTEST.EPrescribeOrderTypeMappings

                ' Role permissions are always taken from the database, so any posted permission
                ' edits are dropped when the form is redisplayed.
                prescriptionType.PrescriptionTypeRolePermissions = prescriptionTypeTEST.PrescriptionTypeRolePermissions
                prescriptionTypeTEST = Nothing


                ' The posted object, now padded with stored relations, keeps the user's entries
                ' and the ModelState errors on the form.
                Return PartialView(prescriptionType)
            End If
        End Using
    End Function

    ' POST: /Admin/PrescriptionTypes/Delete/
    <HttpPost()>
    <ActionName("Delete")>
    Function DeleteConfirm(ByVal id As Integer) As ActionResult
        ' Deletion deletes the type's role permissions, removes the type and saves in one call. It
        ' answers JSON with success and an error message.
        Using db As New ApplicationDbContext
            '   Check this user has permission to be here or HTTP Forbidden
            If (CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "TYPES").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN") Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)

            ' Find returns Nothing for an unknown id; the reference that follows then fails inside
            ' the Try and comes back as success = False.
            Dim prescriptionType As PrescriptionType = db.PrescriptionTypes.Find(id)
            Try


                If Not IsNothing(prescriptionType.PrescriptionTypeRolePermissions) Then
                    ' Permissions are marked deleted from last to first so indexes stay valid if a
                    ' deleted row drops out of the collection.
                    For cnt As Integer = prescriptionType.PrescriptionTypeRolePermissions.Count - 1 To 0 Step -1
                        Dim permission = prescriptionType.PrescriptionTypeRolePermissions(cnt)
                        db.Entry(permission).State = EntityState.Deleted

                    Next
                End If

                ' The type is removed after its permissions are marked, so SaveChanges handles
                ' both in one call.
                db.PrescriptionTypes.Remove(prescriptionType)

                db.SaveChanges()

                ' The client reads success and an empty error string on success.
                Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
            Catch ex As Exception
                ' Failures, such as the type still being referenced, are logged to Elmah, and the
                ' exception message is returned as error.
                Try
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch ex2 As Exception
                End Try
                ' The failure reply has the same shape as the success reply, with success False.
                Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Serves the search box; the matches depend on both the text and the current user.
    ''' </summary>
    Function PrescriptionTypesSearch(q As String) As System.Web.Mvc.JsonResult
        Using db As New ApplicationDbContext

            ' In Visual Basic, a Nothing string equals "", so both an empty and a missing q skip
            ' the search and return Nothing.
            If q <> "" Then
                ' SearchPrescriptionTypesForUser decides which types and fields are returned for
                ' this user; the result is serialised as it stands.
                Dim myJSON = db.SearchPrescriptionTypesForUser(User.Identity.GetUserId(), q)
                Return Json(myJSON, JsonRequestBehavior.AllowGet)

            End If
            Return Nothing
        End Using
    End Function

    ''' <summary>
    ''' Lets the client ask whether the add-activity control should be shown, using the same
    ''' remaining-activities test as Edit.
    ''' </summary>
    Public Function CanAddActivityToSequence(ByVal prescriptionTypeId As Integer) As Web.Mvc.JsonResult

        Using db As New ApplicationDbContext

            Try
                ' Zero remaining activities means every activity is already in the sequence, so
                ' the reply is canAdd = False.
                If db.getRemainingActivitiesForPrecriptionType(prescriptionTypeId).Count < 1 Then
                    Return Json(New With {.canAdd = False}, JsonRequestBehavior.AllowGet)
                Else
                    Return Json(New With {.canAdd = True}, JsonRequestBehavior.AllowGet)
                End If
            Catch ex As Exception
                ' An error is treated as "cannot add", so the client never offers an add that the
                ' query could not confirm.
                Return Json(New With {.canAdd = False}, JsonRequestBehavior.AllowGet)
            End Try


        End Using


    End Function

    ''' <summary>
    ''' Adds one step to a type's scanning sequence with the sequence number the client supplies; no
    ''' other step is renumbered.
    ''' </summary>
    <HttpPost()>
    Public Function AddActivityToSequence(ByVal prescriptionTypeId As Integer, ByVal activityId As Integer, ByVal sequence As Integer, ByVal isOptional As Boolean, ByVal ePrescribeCutOff As Boolean) As ActionResult

        '   Check this user has permission to be here or HTTP Forbidden
        If (CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "TYPES").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN") Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)


        '   Used so existing sequences numbers are not affected by reindexing etc
        Dim prescriptionTypeScanningSequence As New PrescriptionTypeScanningSequence With {.PrescriptionTypeId = prescriptionTypeId, .ActivityId = activityId, .IsOptional = isOptional, .Sequence = sequence, .ePrescribeCutOff = If(isOptional, False, ePrescribeCutOff)}

        ' The step is built before the context opens. An optional step is never the ePrescribe
        ' cut-off, so cut-off is forced False when isOptional is True.
        Using db As New ApplicationDbContext
            ' The new row is only staged, so the query below does not return it.
            db.PrescriptionTypeScanningSequences.Add(prescriptionTypeScanningSequence)

            '   Set the ePresribeCutOff to false on other Seqs if this one is set as true.
            If ePrescribeCutOff Then
                ' When the caller asks for a cut-off, the flag is cleared on the type's stored
                ' steps whose activity differs from the new one.
                For Each seq In db.PrescriptionTypeScanningSequences.Where(Function(ptss) ptss.PrescriptionTypeId = prescriptionTypeId And ptss.ActivityId <> activityId).ToList()
                    seq.ePrescribeCutOff = False
                Next

            End If

            ' One save commits the new step and any cleared flags together.
            db.SaveChanges()

            ' The list is reloaded with Activity and PrescriptionType eagerly loaded, because the
            ' context is disposed before the partial view renders.
            Dim myList = db.PrescriptionTypeScanningSequences.Where(Function(s) s.PrescriptionTypeId = prescriptionTypeId).Include(Function(a) a.Activity).Include(Function(b) b.PrescriptionType).ToList
            ' maxsequence is the type's step count. For example, three steps give 3, which the
            ' list view can use for the highest position.
            ViewBag.maxsequence = db.PrescriptionTypeScanningSequences.Where(Function(c) c.PrescriptionTypeId = prescriptionTypeId).Count

            ' The refreshed scanning sequence list replaces the old one on the client.
            Return PartialView("ScanningSequencesList", myList)
        End Using
    End Function

    ''' <summary>
    ''' Removes one step by its own id; prescriptionTypeId only chooses which list to return.
    ''' </summary>
    Public Function RemoveActivityFromSequence(ByVal prescriptionTypeScanningSequenceId As Integer, ByVal prescriptionTypeId As Integer) As ActionResult

        Using db As New ApplicationDbContext

            '   Check this user has permission to be here or HTTP Forbidden
            If (CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "TYPES").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN") Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)

            ' FirstOrDefault returns Nothing for an unknown id; the Remove that follows does not
            ' check for it.
            Dim scanningSequence = db.PrescriptionTypeScanningSequences.Where(Function(s) s.PrescriptionTypeScanningSequenceId = prescriptionTypeScanningSequenceId).FirstOrDefault
            ' Remaining steps keep their numbers, so removing a middle step leaves a gap, such as
            ' 1 and 3 after removing 2.
            db.PrescriptionTypeScanningSequences.Remove(scanningSequence)
            db.SaveChanges()

            ' The list is reloaded with its related entities included, as in
            ' AddActivityToSequence.
            Dim myList = db.PrescriptionTypeScanningSequences.Where(Function(s) s.PrescriptionTypeId = prescriptionTypeId).Include(Function(a) a.Activity).Include(Function(b) b.PrescriptionType).ToList
            ' maxsequence is recounted after the delete, so it counts the remaining steps.
            ViewBag.maxsequence = db.PrescriptionTypeScanningSequences.Where(Function(c) c.PrescriptionTypeId = prescriptionTypeId).Count

            ' Returns the same partial view as the add action.
            Return PartialView("ScanningSequencesList", myList)
        End Using
    End Function

    ''' <summary>
    ''' Links a dispensary to a type and rewrites every printer's comma-separated isAutomatedDefault
    ''' list for that dispensary. Create also calls it.
    ''' </summary>
    Public Function AddDispensaryToPrescriptionType(ByVal prescriptionTypeId As Integer, ByVal dispensaryId As Integer, ByVal printerId As Integer) As ActionResult

        Using db As New ApplicationDbContext

            '   Check this user has permission to be here or HTTP Forbidden
            If (CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "TYPES").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN") Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)

            ' Both entities are loaded into this context so the many-to-many link can be added
            ' through the Dispensaries collection.
            Dim prescriptionType As PrescriptionType = db.PrescriptionTypes.Where(Function(p) p.PrescriptionTypeID = prescriptionTypeId).FirstOrDefault
            Dim dispensary = db.Dispensaries.Where(Function(d) d.DispensaryID = dispensaryId).FirstOrDefault

            ' The link is only staged here; it is saved by the SaveChanges inside the Try below.
            prescriptionType.Dispensaries.Add(dispensary)

            '   Do we need to update the printers isautomated default?
            Try
                ' Every printer at the dispensary is visited, not only the chosen one, so the type
                ' ends up in at most the one list that matches printerId.
                Dim myPrinters = db.DispensaryPrinters.Where(Function(p) p.DispensaryID = dispensaryId).ToList
                For Each printer In myPrinters
                    ' isAutomatedDefault holds prescription type ids joined by commas; empty
                    ' entries are dropped. For example, "3,,7" becomes 3 and 7.
                    Dim autoDefaults = printer.isAutomatedDefault.Split({","c}, StringSplitOptions.RemoveEmptyEntries).ToList
                    If printer.PrinterID = printerId Then
                        ' For the chosen printer the id is appended. For example, "3,7" with type
                        ' 9 becomes "3,7,9".
                        autoDefaults.Add(prescriptionTypeId.ToString)

                    Else
                        ' For every other printer the first matching id is removed. For example,
                        ' "3,9,7" without 9 becomes "3,7". Printer id 0 matches no printer, so the
                        ' type is removed everywhere.
                        autoDefaults.Remove(prescriptionTypeId.ToString)

                    End If
                    ' The list is joined back without spaces, in the same format it was read.
                    printer.isAutomatedDefault = String.Join(",", autoDefaults)
                Next
                ' This save also commits the dispensary link added above, so a failure here leaves
                ' neither the link nor the printer changes saved.
                db.SaveChanges()
            Catch ex As Exception
                Try
                    ' The error is only logged; the action goes on to return the list as the
                    ' database now holds it.
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch ex2 As Exception
                End Try
            End Try
            ' End of code to update printers isautomateddefault

            Dim myList = db.PrescriptionTypes.SelectMany(Function(p) p.Dispensaries, Function(p, d) New With {.p = p, .d = d}).Where(Function(x) x.p.PrescriptionTypeID = prescriptionTypeId).Select(Function(b) b.d).ToList
            ' The type id is passed to the list view alongside the dispensaries.
            ViewBag.PrescriptionTypeId = prescriptionTypeId

            ' Returns the refreshed dispensary list partial for this type.
            Return PartialView("PrescriptionTypeDispensariesList", myList)
        End Using
    End Function

    ''' <summary>
    ''' Unlinks one dispensary from a type. Printer isAutomatedDefault lists are left as they are.
    ''' </summary>
    Public Function RemoveDispensaryFromPrescriptionType(ByVal dispensaryId As Integer, ByVal prescriptionTypeId As Integer) As ActionResult

        Using db As New ApplicationDbContext

            '   Check this user has permission to be here or HTTP Forbidden
            If (CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "TYPES").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN") Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)

            ' The type and the linked dispensary are loaded into the same context, so removing
            ' from Dispensaries deletes only the link row.
            Dim prescriptionType As PrescriptionType = db.PrescriptionTypes.Where(Function(p) p.PrescriptionTypeID = prescriptionTypeId).FirstOrDefault
            ' The dispensary is found through the type's own link, so it is Nothing unless the two
            ' are currently linked.
            Dim dispensary = db.PrescriptionTypes.SelectMany(Function(p) p.Dispensaries, Function(p, d) New With {.p = p, .d = d}).Where(Function(x) x.p.PrescriptionTypeID = prescriptionTypeId And x.d.DispensaryID = dispensaryId).Select(Function(c) c.d).FirstOrDefault

            ' Removing from the collection stages deletion of the link row only; the dispensary
            ' record stays.
            prescriptionType.Dispensaries.Remove(dispensary)

            Try


                ' Save failures are logged and swallowed; the list below then shows what the
                ' database still holds.
                db.SaveChanges()
            Catch ex As Exception
                Try
                    ' Logging is guarded so an Elmah failure cannot escape.
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch ex2 As Exception
                End Try
            End Try

            ' The remaining linked dispensaries are re-queried through the type for the list
            ' partial.
            Dim myList = db.PrescriptionTypes.SelectMany(Function(p) p.Dispensaries, Function(p, d) New With {.p = p, .d = d}).Where(Function(x) x.p.PrescriptionTypeID = prescriptionTypeId).Select(Function(b) b.d).ToList
            ' The list view gets the type id again to build its own links.
            ViewBag.PrescriptionTypeId = prescriptionTypeId

            ' Returns the same partial view as AddDispensaryToPrescriptionType.
            Return PartialView("PrescriptionTypeDispensariesList", myList)
        End Using
    End Function

    ''' <summary>
    ''' Attaches a note to a type with a send trigger. The integer trigger is cast straight to the
    ''' SendTriggers enum.
    ''' </summary>
    Public Function AddNoteToPrescriptionType(ByVal prescriptionTypeId As Integer, ByVal noteId As Integer, ByVal sendTrigger As Integer) As ActionResult

        '   Check this user has permission to be here or HTTP Forbidden
        If (CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "TYPES").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN") Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)

        ' The note link is built before the context opens; the Edit POST later deletes Collection
        ' or Delivery notes if recording of those is turned off.
        Dim prescriptionTypeNote As New PrescriptionTypeNote With {.PrescriptionTypeID = prescriptionTypeId, .NoteID = noteId, .SendTrigger = CType(sendTrigger, PrescriptionTypeNote.SendTriggers)}

        Using db As New ApplicationDbContext

            ' Each call inserts a new link row.
            db.PrescriptionTypeNotes.Add(prescriptionTypeNote)

            ' The note is saved at once, independent of the Edit form's own save.
            db.SaveChanges()

            ' Notes are reloaded with Note and PrescriptionType included, so the partial can
            ' render after the context is disposed.
            Dim myList = db.PrescriptionTypeNotes.Where(Function(s) s.PrescriptionTypeID = prescriptionTypeId).Include(Function(a) a.Note).Include(Function(b) b.PrescriptionType).ToList

            ' The refreshed notes list replaces the old one on the client.
            Return PartialView("PrescriptionTypeNotesList", myList)
        End Using
    End Function

    ''' <summary>
    ''' Removes one note link by its own id; prescriptionTypeId only chooses which list is returned.
    ''' </summary>
    Public Function RemoveNoteFromPrescriptionType(ByVal prescriptionTypeNoteId As Integer, ByVal prescriptionTypeId As Integer) As ActionResult

        '   Check this user has permission to be here or HTTP Forbidden
        If (CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "TYPES").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN") Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)

        ' The permission check has already run, so the context opens only for an ADMIN.
        Using db As New ApplicationDbContext

            ' FirstOrDefault gives Nothing for an unknown link id, and Remove is called without
            ' checking for it.
            Dim prescriptionTypeNote = db.PrescriptionTypeNotes.Where(Function(n) n.PrescriptionTypeNoteID = prescriptionTypeNoteId).FirstOrDefault
            ' Only the link row is removed; the note itself stays.
            db.PrescriptionTypeNotes.Remove(prescriptionTypeNote)

            ' The deletion is saved at once.
            db.SaveChanges()

            ' The remaining notes are reloaded with their related entities.
            Dim myList = db.PrescriptionTypeNotes.Where(Function(s) s.PrescriptionTypeID = prescriptionTypeId).Include(Function(a) a.Note).Include(Function(b) b.PrescriptionType).ToList

            ' Returns the same partial view as the add action.
            Return PartialView("PrescriptionTypeNotesList", myList)
        End Using
    End Function

    ''' <summary>
    ''' Maps an ePrescribe order type and subtype pair to this type. The strings are stored as
    ''' given.
    ''' </summary>
    Public Function AddEPrescribeMappingToPrescriptionType(ByVal prescriptionTypeId As Integer, ByVal orderType As String, ByVal subType As String) As ActionResult

        '   Check this user has permission to be here or HTTP Forbidden
        If (CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "TYPES").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN") Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)

        ' The permission check has already run before the context opens.
        Using db As New ApplicationDbContext


            ' The mapping links to the type through PrescriptionTypeID only, without loading the
            ' type.
            Dim myMapping As New PTSModels.EPrescribeOrderTypeMapping With {.PrescriptionTypeID = prescriptionTypeId, .OrderType = orderType, .SubType = subType}
            ' Each call inserts a new mapping row.
            db.EPrescribeOrderTypeMappings.Add(myMapping)

            ' The mapping is saved at once.
            db.SaveChanges()

            ' Mappings are read back through the type with their PrescriptionType included, so the
            ' partial view can render after the context is disposed.
            Dim myList = db.PrescriptionTypes.SelectMany(Function(p) p.EPrescribeOrderTypeMappings, Function(p, e) New With {.p = p, .e = e}).Where(Function(f) f.p.PrescriptionTypeID = prescriptionTypeId).Select(Function(g) g.e).Include(Function(h) h.PrescriptionType).ToList

            ' Returns the refreshed mapping list partial.
            Return PartialView("EPrescribeList", myList)

        End Using

    End Function

    ''' <summary>
    ''' Deletes one mapping by its own id; prescriptionTypeId only chooses which list is returned.
    ''' </summary>
    Public Function RemoveEPrescribeMappingFromPrescriptionType(ByVal EPrescribeId As Integer, ByVal prescriptionTypeId As Integer) As ActionResult

        '   Check this user has permission to be here or HTTP Forbidden
        If (CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "TYPES").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN") Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)

        ' The context opens only after the permission check passes.
        Using db As New ApplicationDbContext

            ' FirstOrDefault gives Nothing for an unknown mapping id; Remove is called without
            ' checking for it.
            Dim mapping = db.EPrescribeOrderTypeMappings.Where(Function(e) e.EPrescribeOrderTypeMappingID = EPrescribeId).FirstOrDefault
            ' Only the mapping row is removed.
            db.EPrescribeOrderTypeMappings.Remove(mapping)

            ' The deletion is saved at once.
            db.SaveChanges()

            ' The remaining mappings are re-queried through the type, as in the add action.
            Dim myList = db.PrescriptionTypes.SelectMany(Function(p) p.EPrescribeOrderTypeMappings, Function(p, e) New With {.p = p, .e = e}).Where(Function(f) f.p.PrescriptionTypeID = prescriptionTypeId).Select(Function(g) g.e).Include(Function(h) h.PrescriptionType).ToList
            ' Returns the same partial view as the add action.
            Return PartialView("EPrescribeList", myList)
        End Using
    End Function

    ''' <summary>
    ''' Renders the current user's ward list; nothing in this action checks the ADMIN claim.
    ''' </summary>
    Public Function GetWardListForUser() As PartialViewResult
        Using db As New ApplicationDbContext
            ' The user id comes from the ASP.NET Identity claims on the request.
            Dim userId = User.Identity.GetUserId()
            ' The second argument to GetWardListForUser is fixed at False for this view.
            Dim myWardList = db.GetWardListForUser(userId, False)
            ' The wards are passed straight to the WardList partial view.
            Return PartialView("WardList", myWardList)
        End Using
    End Function

    ''' <summary>
    ''' Builds the note picker. It shows notes not yet attached and the send triggers allowed by the
    ''' unsaved collection and delivery switches on the form.
    ''' </summary>
    Public Function GetPrescriptionTypeNotesChooser(ByVal prescriptionTypeId As Integer, ByVal recordCollection As Boolean, ByVal recordDelivery As Boolean) As PartialViewResult
        Using db As New ApplicationDbContext
            ' Only notes not already linked to this type are listed.
            Dim myNotes As IEnumerable(Of Note) = db.getRemainingPrescriptionTypeNotesForPrescriptionType(prescriptionTypeId)
            ' The type's RenrarioIntegration flag is read from the database; an unknown id gives
            ' Nothing and fails on the property access.
            Dim isRenrarioIntegration As Boolean = db.PrescriptionTypes.FirstOrDefault(Function(x) x.PrescriptionTypeID = prescriptionTypeId).RenrarioIntegration
            ' The trigger list is built from the form's current switches and the stored
            ' integration flag.
            Dim sendtrigger = db.GetPrescriptionTypeSendTriggers(recordCollection, recordDelivery, isRenrarioIntegration)
            ' The view reads the trigger choices from ViewBag.sendtriggerlist.
            ViewBag.sendtriggerlist = sendtrigger
            ' The remaining notes are the model of the chooser partial.
            Return PartialView("ChoosePrescriptionTypeNotesList", myNotes)
        End Using
    End Function

    ''' <summary>
    ''' Lists only activities not yet in this type's scanning sequence, the same test that drives
    ''' canAddToScanningSequence.
    ''' </summary>
    Public Function GetPrescriptionTypeScanningSequencesChooser(ByVal prescriptionTypeId As Integer) As PartialViewResult
        Using db As New ApplicationDbContext
            ' The remaining activities go straight to the chooser view.
            Dim myList As IEnumerable(Of Activity) = db.getRemainingActivitiesForPrecriptionType(prescriptionTypeId)
            Return PartialView("ChooseScanningSequencesList", myList)
        End Using
    End Function

    ''' <summary>
    ''' Lists dispensaries not yet linked to this type, for the add-dispensary picker.
    ''' </summary>
    Public Function GetPrescriptionTypeDispensariesChooser(ByVal prescriptionTypeId As Integer) As PartialViewResult
        Using db As New ApplicationDbContext
            ' Already linked dispensaries are left out of the picker.
            Dim myList As IEnumerable(Of Dispensary) = db.getRemainingDispensariesForPrecriptionType(prescriptionTypeId)
            ' ShowPrinters asks the picker to offer a printer choice, which feeds the printerId of
            ' AddDispensaryToPrescriptionType.
            ViewBag.ShowPrinters = True
            ViewBag.prescriptionTypeId = prescriptionTypeId

            ' The type id goes to the view so the chosen dispensary can be posted back with it.
            Return PartialView("ChooseDispensariesList", myList)
        End Using
    End Function

    ''' <summary>
    ''' The ePrescribe chooser needs no data; the order type and subtype are typed in by the user.
    ''' </summary>
    Public Function GetEPrescribeChooser() As PartialViewResult
        Return PartialView("ChooseEPrescribe")
    End Function

    ''' <summary>
    ''' Builds the printer dropdown for one dispensary together with the type the choice is for.
    ''' </summary>
    Public Function GetDispensaryPrinterList(ByVal prescriptionTypeID As Integer, ByVal dispensaryID As Integer) As PartialViewResult
        Using db As New ApplicationDbContext
            ' Printers reach a dispensary through DispensaryPrinters. The first ToList runs the
            ' query; the SelectListItem projection is then built in memory, with PrinterID as
            ' value and Description as text.
            Dim myList As List(Of SelectListItem) = db.Printers.SelectMany(Function(p) p.DispensaryPrinters, Function(p, d) New With {.p = p, .d = d}).Where(Function(x) x.d.DispensaryID = dispensaryID).Select(Function(x) x.p).ToList.Select(Function(x) New SelectListItem With {.Value = x.PrinterID.ToString, .Text = x.Description}).ToList
            ' The full type is loaded for the view alongside the printer list.
            ViewBag.PrescriptionType = db.GetPrescriptionType(prescriptionTypeID)
            ' Returns the printer list partial.
            Return PartialView("PrescriptionTypePrintersList", myList)
        End Using
    End Function
End Class
End Namespace
