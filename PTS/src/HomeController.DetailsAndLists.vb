Imports System.Web.Mvc
Imports PTSModels
Imports Microsoft.AspNet.Identity
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Security.Claims
Imports System.Web
Imports System.Data.Entity
Imports System.Net.Mail
Imports PagedList
Imports System.Web.UI.WebControls

Partial Public Class HomeController


    Inherits System.Web.Mvc.Controller

    ' POST: /Home/Details/5

    <Authorize()>
    <HttpPost()>
    Function Details(prescription As Prescription) As ActionResult
        ' When the model is invalid, the whole update is skipped and only the joined validation
        ' messages are returned. When an exception is caught below, execution also falls through
        ' to that return; with a valid model the errors string is then empty.
        If ModelState.IsValid Then
            Using db As New ApplicationDbContext
                Try
                    Dim thisPatientDrug As PatientDrug = Nothing


                    ' The stored prescription, with its patients and their drugs, is the object
                    ' whose values are changed and saved. The posted prescription only supplies
                    ' values.
                    Dim foundPrescription As Prescription = db.GetPrescriptionDetails(prescription.PrescriptionID, "", False)


                    If Not IsNothing(foundPrescription) Then


                        ' Changes are logged before any posted values are copied, so the log
                        ' compares the stored values against the posted ones.
                        PTSShared.LogPrescriptionChanges(User.Identity.GetUserId(), foundPrescription, prescription)
                        ' When no patient list is posted, the stored patients and drugs are left
                        ' as they are, and only the prescription's own values are updated.
                        If Not IsNothing(prescription.Patients) Then


                            For Each p As Patient In prescription.Patients
                                Dim pat As Patient
                                ' Pat is Nothing for a posted patient whose PatientID matches no
                                ' stored patient. Such a patient is added by the catch below.
                                pat = foundPrescription.Patients.FirstOrDefault(Function(t) t.PatientID = p.PatientID)
                                Try
                                    ' A missing or empty CostCentreID leaves the posted CostCentre
                                    ' as it is.
                                    If p.CostCentreID <> "" Then

                                        p.CostCentre = db.GetCostCentre(p.CostCentreID)
                                    End If
                                    PTSShared.LogPatientChanges(pat, p, User.Identity.GetUserId(), foundPrescription)
                                    db.Entry(pat).CurrentValues.SetValues(p)
                                    ' Walks backwards so the indexes stay valid if marking a drug
                                    ' Deleted removes it from pat.Drugs. A stored drug missing
                                    ' from the posted list is deleted; a matched one takes the
                                    ' posted values.
                                    For i = pat.Drugs.Count - 1 To 0 Step -1
                                        Try
                                            ' If p.Drugs is Nothing, the lookup throws and is
                                            ' treated as no match. Every stored drug of that
                                            ' patient is then deleted.
                                            thisPatientDrug = p.Drugs.FirstOrDefault(Function(t) t.PatientDrugID = pat.Drugs(i).PatientDrugID)

                                        Catch ex As Exception
                                            thisPatientDrug = Nothing
                                        End Try

                                        If IsNothing(thisPatientDrug) Then
                                            db.Entry(pat.Drugs(i)).State = EntityState.Deleted
                                        Else
                                            db.Entry(pat.Drugs(i)).CurrentValues.SetValues(thisPatientDrug)
                                        End If
                                    Next

                                    If Not IsNothing(p.Drugs) Then
                                        If IsNothing(pat.Drugs) Then pat.Drugs = New List(Of PatientDrug)
                                        For Each d As PatientDrug In p.Drugs


                                            ' Only drugs with PatientDrugID 0 count as new. A
                                            ' posted drug with a nonzero ID that matches no stored
                                            ' drug is ignored.
                                            If d.PatientDrugID = 0 Then
                                                pat.Drugs.Add(d)
                                            End If
                                        Next
                                    End If
                                Catch ex As Exception
                                    ' A failure for an existing patient is rethrown to the outer
                                    ' handler. Only a posted patient with no stored match is added
                                    ' as a new patient.
                                    If Not IsNothing(pat) Then Throw
                                    db.Patients.Add(p)
                                End Try
                            Next
                            ' Stored patients that are missing from the posted list are deleted,
                            ' with their drugs marked Deleted first. Patients added above are not
                            ' in this list.
                            For i = foundPrescription.Patients.Count - 1 To 0 Step -1
                                Dim oldpatient As Patient = foundPrescription.Patients(i)
                                If Not IsNothing(oldpatient) Then
                                    If IsNothing(prescription.Patients.FirstOrDefault(Function(t) t.PatientID = oldpatient.PatientID)) Then

                                        If Not IsNothing(oldpatient.Drugs) Then
                                            For j = oldpatient.Drugs.Count - 1 To 0 Step -1
                                                db.Entry(oldpatient.Drugs(j)).State = EntityState.Deleted
                                            Next

                                        End If
                                        db.Entry(oldpatient).State = EntityState.Deleted
                                    End If
                                End If
                            Next


                        End If
                        ' Only the prescription's own property values are copied; patients and
                        ' drugs were handled above.
                        db.Entry(foundPrescription).CurrentValues.SetValues(prescription)

                        ' Patient, drug and prescription changes are committed together in this
                        ' one save.
                        db.SaveChanges()
                        ' The test relies on the status enum's numeric order, so only statuses
                        ' numbered above Collected archive events.
                        If prescription.Status > Prescription.PrescriptionStatus.Collected Then
                            db.ArchiveEvents(0)
                        End If

                        Try
                            Dim notes As List(Of PTSModels.Note) = db.getNotesForPrescriptionTypeSendTrigger(foundPrescription.PrescriptionTypeId, PrescriptionTypeNote.SendTriggers.NothingToDispense)

                            ' The dispensed items are summed over all patients. A prescription
                            ' with no patients, or whose patients each dispensed 0, gives 0 and
                            ' triggers the notes.
                            Dim dispensedCount As Integer = foundPrescription.Patients.Select(Function(a) a).Sum(Function(b) b.NoOfItemsDispensed)

                            If Not IsNothing(notes) AndAlso notes.Count > 0 AndAlso dispensedCount = 0 Then
                                Dim nc As New Controllers.API.NotesController
                                For Each n As Note In notes
                                    ' A note already attached to the prescription is not posted
                                    ' again, so repeated saves do not duplicate it.
                                    If foundPrescription.PrescriptionNotes.Where(Function(a) a.NoteId = n.NoteID).Count = 0 Then
                                        ' Any failure while posting these notes is swallowed, and
                                        ' the response still reports success.
                                        nc.PostNote(New PTSAPINote With {.dateRecorded = DateTime.Now, .NoteId = n.NoteID, .targetId = foundPrescription.PrescriptionID, .targetType = TargetTypes.Prescription, .userBarcode = User.Identity.Name})
                                    End If
                                Next
                            End If
                        Catch ex As Exception

                        End Try
                        ' Batches are the prescriptions whose ParentPrescriptionID is this one.
                        ' ToList never returns Nothing, so the Count test decides whether any
                        ' follow-up work is done.
                        Dim batchList As List(Of Prescription) = db.Prescriptions.Where(Function(batches) batches.ParentPrescriptionID = prescription.PrescriptionID).ToList
                        If Not IsNothing(batchList) AndAlso batchList.Count > 0 Then

                            For Each b As Prescription In batchList
                                ' The ward is moved only for batches in one of these four open
                                ' statuses. Batches in any other status keep their ward.
                                If b.Status = Prescription.PrescriptionStatus.Incomplete Or b.Status = Prescription.PrescriptionStatus.Pending Or b.Status = Prescription.PrescriptionStatus.Suspended Or b.Status = Prescription.PrescriptionStatus.WaitingForCollection Then
                                    If b.CurrentWardId <> prescription.CurrentWardId Then b.CurrentWardId = prescription.CurrentWardId
                                End If
                                For Each pat As Patient In b.Patients
                                    For Each pa As Patient In prescription.Patients
                                        Dim matched As Boolean = False
                                        ' A posted patient with a LocalID is matched only on
                                        ' LocalID, and NationalID is used only when LocalID is
                                        ' Nothing. For example, posted LocalID A against batch
                                        ' LocalID B does not match even if the NationalIDs are
                                        ' equal.
                                        If Not IsNothing(pa.LocalID) Then
                                            If pa.LocalID = pat.LocalID Then
                                                matched = True
                                            End If
                                        ElseIf Not IsNothing(pa.NationalID) Then
                                            If pa.NationalID = pat.NationalID Then
                                                matched = True
                                            End If
                                        End If
                                        If (matched) Then
                                            ' Only these identity and contact fields are copied to
                                            ' the matched batch patient; drugs and cost centre
                                            ' stay as they are.
                                            pat.Address = pa.Address
                                            pat.DOB = pa.DOB
                                            pat.EMail = pa.EMail
                                            pat.FamilyName = pa.FamilyName
                                            pat.Forename = pa.Forename
                                            pat.Gender = pa.Gender
                                            pat.LocalID = pa.LocalID
                                            pat.Mobile = pa.Mobile
                                            pat.NationalID = pa.NationalID
                                            pat.Title = pa.Title

                                        End If

                                    Next

                                Next
                            Next
                            ' Batch changes are saved separately, after the prescription's own
                            ' changes were already committed by the first save.
                            db.SaveChanges()
                        End If
                        Return Json(New With {.success = True})


                    Else
                        Return Json(New With {.success = False, .errors = "Unknown Prescription"})
                    End If
                Catch ex As Exception


                    ' A failure to log is ignored, so the handler itself never throws.
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch ex2 As Exception
                    End Try

                End Try
            End Using
        End If
        Dim errorFields As String = String.Join(",", ModelState.Values.Where(Function(E) E.Errors.Count > 0).SelectMany(Function(E) E.Errors).Select(Function(E) E.ErrorMessage).ToArray)
        Return Json(New With {.success = False, .errors = errorFields})

    End Function


    ' GET: /Home/LoadEvents
    <Authorize>
    Function LoadEvents(userViewID As Integer) As Object
        Try
            ' Events come from a directly created EventsController, and the view's tab ID is
            ' passed rather than the user view ID.
            Dim ec As New EventsController
            Dim tab As UserView
            Dim sr As IEnumerable(Of EventSearchResult)
            Using db As New ApplicationDbContext
                ' The view is looked up for the current user. If no view is found, reading tab's
                ' members throws and the request returns 404.
                tab = db.GetUserView(User.Identity.GetUserId(), userViewID)
                sr = ec.GetEvents(tab.HomepageTabID, User.Identity.GetUserId(), 1)

                ViewBag.HomePageTab = tab.HomepageTab
                ViewBag.TabStyle = tab.HomepageTab.TabStyle
                ViewBag.ShowProgressBar = tab.HomepageTab.ShowProgressBar
                ViewBag.Filters = db.GetUserViewFilterDescription(userViewID, User.Identity.GetUserId(), False)
                ViewBag.reportsURL = db.GetAppSetting("REPORTSURL")
                ViewBag.reportsMax = db.GetAppSetting("REPORTMAX")
                ViewBag.reportsversion = db.GetAppSetting("REPORTSVER")
            End Using

            ' The tab settings placed in ViewBag above are read by this shared results list.
            Return PartialView("EventSearchResultsList", sr)
        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
            Catch ex2 As Exception
            End Try
            Return HttpNotFound()

        End Try
    End Function

    ' GET: /Home/LoadPrescriptions
    <Authorize>
    Function LoadPrescriptions(userViewID As Integer, CollapsedIndices As List(Of Integer), Optional page As Integer = 1, Optional forceUpdate As Boolean = False, Optional ExpandedBatches As List(Of Integer) = Nothing) As ActionResult
        Try
            If IsNothing(User.Identity) Then
                RedirectToAction("Login", "Account")
            End If
        Catch ex As Exception

        End Try


        Dim prescription As IEnumerable(Of SimplePrescriptionAPI)
        ' Prescriptions are fetched through a directly created API controller instead of an HTTP
        ' call.
        Dim p As Controllers.API.PrescriptionsController = New Controllers.API.PrescriptionsController
        Dim tab As UserView
        ' The paging, collapsed groups and expanded batches are echoed back, so the view can
        ' redraw in the state the client sent.
        ViewBag.UserViewID = userViewID
        ViewBag.CollapsedIndices = CollapsedIndices
        ViewBag.DeliveryStatusPage = page
        ViewBag.ExpandedBatches = ExpandedBatches
        Try

            Using db As New ApplicationDbContext
                tab = db.GetUserView(User.Identity.GetUserId(), userViewID)
                Dim prescriptionIds As List(Of Integer) = New List(Of Integer)
                ' The ID list is passed only for DispensaryDisplay tabs, which lets
                ' GetPrescriptions fill it. Other tab styles pass Nothing.
                prescription = p.GetPrescriptions(userViewID, User.Identity.GetUserId(), page, forceUpdate, If(tab.HomepageTab.TabStyle = HomepageTab.TabStyles.DispensaryDisplay, prescriptionIds, Nothing))
                ' The IDs are sent comma-joined, such as 12,15,20, and only when at least one was
                ' collected.
                If Not IsNothing(prescriptionIds) AndAlso prescriptionIds.Count > 0 Then ViewBag.prescriptionIds = String.Join(",", prescriptionIds)
                ViewBag.HomePageTab = tab.HomepageTab
                ViewBag.TabStyle = tab.HomepageTab.TabStyle
                ViewBag.ShowProgressBar = tab.HomepageTab.ShowProgressBar
                ViewBag.Filters = db.GetUserViewFilterDescription(userViewID, User.Identity.GetUserId(), False)
                ViewBag.reportsURL = db.GetAppSetting("REPORTSURL")
                ViewBag.reportsMax = db.GetAppSetting("REPORTMAX")
                ViewBag.reportsversion = db.GetAppSetting("REPORTSVER")
                ' Group checkboxes need the ENDOFDAY claim to be exactly "True". Delivery tabs
                ' then turn them off whatever the claim is.
                If (db.GetUserClaimValue(TryCast(User.Identity, ClaimsIdentity), "ENDOFDAY") = "True") Then
                    ViewBag.showGroupCheckboxes = True
                Else
                    ViewBag.showGroupCheckboxes = False
                End If

                If (tab.HomepageTab.TabStyle = HomepageTab.TabStyles.DeliveryDisplay) Then
                    ViewBag.showGroupCheckboxes = False
                End If

                If Not IsNothing(prescription) Then
                    If tab.HomepageTab.TabStyle = HomepageTab.TabStyles.DeliveryDisplay Then
                        ' Printers are loaded only for delivery tabs.
                        ViewBag.printerlist = db.GetPrintersForUser(User.Identity.GetUserId(), -1, -1)

                    End If
                    ViewBag.page = page
                    ' Counts pages of 50 with floating division rounded up. For example, 101
                    ' prescriptions give 2.02, which rounds up to 3 pages, and 0 give 0 pages.
                    ViewBag.pagecount = Math.Ceiling(db.GetPrescriptionCountForUserView(tab.UserViewID, User.Identity.GetUserId(), False) / 50)
                    ' The partial view is chosen by the tab style's enum name, so each style needs
                    ' a view of that name.
                    Return PartialView(tab.HomepageTab.TabStyle.ToString, prescription)
                ElseIf tab.HomepageTab.TabStyle = HomepageTab.TabStyles.OnScreenScanner Then
                    Return PartialView(tab.HomepageTab.TabStyle.ToString, prescription)
                Else
                    Return HttpNotFound()
                End If
            End Using
        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
            Catch ex2 As Exception
            End Try
            Return HttpNotFound()
        End Try
    End Function



    ''' <summary>
    ''' Builds the simple form of one prescription with the same two-step load used for regimen
    ''' batches, and renders it with the shared display template named by its full path.
    ''' </summary>
    Function LoadPrescription(PrescriptionId As Integer, TabStyle As PTSModels.HomepageTab.TabStyles, ShowProgressBar As Boolean) As PartialViewResult
        Dim pr As PTSModels.SimplePrescriptionAPI
        ViewBag.TabStyle = TabStyle
        ViewBag.ShowProgressBar = ShowProgressBar
        Using db As New PTSModels.ApplicationDbContext
            pr = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(PrescriptionId, "", False), "", True, "", False, False)
        End Using
        Return PartialView("~/Views/Shared/DisplayTemplates/SimplePrescriptionAPI.vbhtml", pr)
    End Function


End Class
