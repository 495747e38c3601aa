Imports System.Data.Entity
Imports PTSModels
Imports System.Web.Mvc
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports System.Net
Imports Microsoft.AspNet.Identity
Imports PTS.MiscFunctions
Imports System.Net.Http
Imports System.Web
Imports System.Data.Entity.SqlServer
Imports PTS.Common
Imports PTS.Controllers.API

Partial Public Class HomeController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Builds the partial view used to pick a new regimen item for an existing prescription. The
    ''' type list holds the types the current user may create at that prescription's dispensary,
    ''' minus any regimen types. The view model starts with one dose and both times set to now.
    ''' </summary>
    Function AddRegimenItemChooser(PrescriptionId As Integer) As PartialViewResult
        Using db As New ApplicationDbContext

            Dim PrescriptionBeingEdited As Prescription = db.GetPrescriptionDetails(PrescriptionId)
            ' An unknown prescription ID returns Nothing, which MVC turns into an empty response
            ' rather than an error status.
            If IsNothing(PrescriptionBeingEdited) Then Return Nothing

            ' ToList gives a list that can be changed, so regimen types can be removed below. The
            ' query is limited to the Create permission and to the prescription's own dispensary.
            Dim psTypes As List(Of PrescriptionType) = db.getPrescriptionTypeListForUser(User.Identity.GetUserId, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, False, PrescriptionBeingEdited.DispensaryId).ToList
            'remove any regimens as these already have regimen items
            For i As Integer = psTypes.Count - 1 To 0 Step -1
                ' The loop walks the list from the end so RemoveAt never shifts an item that has
                ' not been checked yet. With types [A, R1, R2], it removes R2 at index 2, then R1
                ' at index 1, leaving [A].
                If psTypes.Item(i).isRegimen Then psTypes.RemoveAt(i)
            Next i


            ' The drop-down posts PrescriptionTypeID as its value and shows Description as its
            ' text. AddRegimenItemToPrescription receives that ID in the view model.
            ViewBag.PrescriptionTypes = New SelectList(psTypes, "PrescriptionTypeID", "Description")
            Dim pvm As New RegimenItemViewModel
            pvm.Doses = 1
            pvm.Requested = Date.Now
            pvm.TargetCompletionTime = Date.Now
            Return PartialView(pvm)
        End Using
    End Function

    ''' <summary>
    ''' Creates a child prescription under ParentPrescriptionId for one regimen item. Ward,
    ''' dispensary and printer fields come from the parent, type and times come from the posted
    ''' model, and the current user is recorded as requester. The result is only a status code: 404
    ''' when the parent or its patient is missing, 400 on an API error or any exception, and 200 on
    ''' success.
    ''' </summary>
    <HttpPost>
    Public Function AddRegimenItemToPrescription(ParentPrescriptionId As Integer, ByVal RegimenItemViewModel As RegimenItemViewModel) As ActionResult
        Using db = New ApplicationDbContext
            Try
                Dim CurrentScriptDetails As Prescription = db.GetPrescriptionDetails(ParentPrescriptionId)
                Dim PrescriptionTypeDetails As PrescriptionType = db.GetPrescriptionType(RegimenItemViewModel.PrescriptionTypeID)
                ' The API controller is created directly and called in-process, not over HTTP.
                Dim prescriptionAPI As New Controllers.API.PrescriptionsController

                If Not IsNothing(CurrentScriptDetails) Then
                    'create new prescription with master from template
                    Dim newpresc = New Prescription With {
                        .Created = DateTime.Now,
                        .CurrentWardId = CurrentScriptDetails.CurrentWardId,
                        .DispensaryId = CurrentScriptDetails.DispensaryId,
                        .OriginalDispensaryId = CurrentScriptDetails.OriginalDispensaryId,
                        .OriginatingWardId = CurrentScriptDetails.OriginatingWardId,
                        .ParentPrescriptionID = ParentPrescriptionId,
                        .PrescriptionTypeId = RegimenItemViewModel.PrescriptionTypeID,
                        .PrinterId = CurrentScriptDetails.PrinterId,
                        .Requested = RegimenItemViewModel.Requested,
                        .TargetCompletionTime = RegimenItemViewModel.TargetCompletionTime,
                        .RequestedBy = User.Identity.GetUserId}

                    newpresc.Patients = New List(Of PTSModels.Patient)
                    ' This check runs before anything is posted, so a parent without patients
                    ' yields 404 and no child prescription is created.
                    If IsNothing(CurrentScriptDetails.Patients) OrElse CurrentScriptDetails.Patients.Count = 0 Then Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
                    ' Only the parent's first patient is copied, into a new Patient object, so the
                    ' child prescription carries its own patient record.
                    newpresc.Patients.Add(New PTSModels.Patient With {.Address = CurrentScriptDetails.Patients(0).Address,
                                          .DOB = CurrentScriptDetails.Patients(0).DOB,
                                          .EMail = CurrentScriptDetails.Patients(0).EMail,
                                          .FamilyName = CurrentScriptDetails.Patients(0).FamilyName,
                                          .Forename = CurrentScriptDetails.Patients(0).Forename,
                                          .Gender = CurrentScriptDetails.Patients(0).Gender,
                                          .LocalID = CurrentScriptDetails.Patients(0).LocalID,
                                          .Mobile = CurrentScriptDetails.Patients(0).Mobile,
                                          .NationalID = CurrentScriptDetails.Patients(0).NationalID,
                                          .NoOfItems = CurrentScriptDetails.Patients(0).NoOfItems,
                                          .NoOfItemsDispensed = CurrentScriptDetails.Patients(0).NoOfItemsDispensed,
                                          .PrescriptionId = newpresc.PrescriptionID,
                                          .Title = CurrentScriptDetails.Patients(0).Title,
                                          .VisitNumber = CurrentScriptDetails.Patients(0).VisitNumber})

                    ' Adds the single drug line for this regimen item. Dispensed doses are set
                    ' equal to requested doses, so a model with Doses = 3 gives NoOfDoses 3 and
                    ' NoOfDosesDispensed 3.
                    newpresc.Patients(0).Drugs.Add(New PatientDrug With {
                            .NoOfDoses = RegimenItemViewModel.Doses,
                            .NoOfDosesDispensed = RegimenItemViewModel.Doses,
                            .DrugID = RegimenItemViewModel.DrugID,
                            .PatientID = newpresc.Patients(0).PatientID})

                    ' ignoreDuplicateCheck is passed as True, so the API's duplicate check is
                    ' bypassed when the regimen item is posted.
                    Dim APIResponse = prescriptionAPI.PostPrescription(newpresc, ignoreDuplicateCheck:=True)
                    If APIResponse.WasError Then
                        Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                    Else
                        Return New HttpStatusCodeResult(HttpStatusCode.OK)
                    End If
                Else
                    Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
                End If
            Catch ex As Exception
                ' Any failure, including one from the database lookups above, is logged through
                ' Elmah and reported to the client as 400.
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Answers, as JSON, whether a prescription appears on any homepage tab in the user's views.
    ''' Each view's tab is queried in turn with the fixed arguments 1 and 50, and the first match
    ''' returns true.
    ''' </summary>
    Function IsPrescriptionOnHomepageTab(UserViewId As Integer, PrescriptionId As Integer) As JsonResult
        Using db As New ApplicationDbContext

            Dim myUserViews = db.GetUserDetails(User.Identity.GetUserId).UserViews

            Dim prescriptionInfo As Prescription = db.GetPrescriptionDetails(PrescriptionId)
            ' A missing prescription is reported as not on any tab rather than as an error.
            If IsNothing(prescriptionInfo) Then Return Json(New With {.isonhomepagetab = False}, JsonRequestBehavior.AllowGet)

            For Each uv In myUserViews
                ' The fourth argument is True only when the prescription has Incomplete status.
                ' IIf returns it as an Object.
                Dim IDsInTabs = db.GetPrescriptionsForHomepageTab(uv.HomepageTabID, User.Identity.GetUserId, uv.HomepageTab.TabStyle, IIf(prescriptionInfo.Status = Prescription.PrescriptionStatus.Incomplete, True, False), 1, 50)
                Try
                    ' A match needs exactly one row with this ID. Zero rows moves on to the next
                    ' view.
                    If (From c In IDsInTabs Where c.PrescriptionID = PrescriptionId).Count = 1 Then
                        Return Json(New With {.isonhomepagetab = True}, JsonRequestBehavior.AllowGet)
                    End If
                Catch ex As Exception
                    ' An exception while checking one view ends the whole check with false. The
                    ' remaining views are not tried.
                    Return Json(New With {.isonhomepagetab = False}, JsonRequestBehavior.AllowGet)
                End Try
            Next
            Return Json(New With {.isonhomepagetab = False}, JsonRequestBehavior.AllowGet)
        End Using
    End Function

    ''' <summary>
    ''' Records one activity against a prescription through the events API, with the upper-cased
    ''' user name as the barcode. The JSON body is true on success, or the API's response text as a
    ''' string on error, so callers must tell the two apart by type.
    ''' </summary>
    <HttpPost>
    <Authorize>
    Function RecordEvent(PrescriptionId As Integer, ActivityId As Integer) As JsonResult
        Dim EventsController As New EventsController
        Dim NewEvent As New PTSAPIEvent With {
            .activityId = ActivityId,
            .dateRecorded = Date.Now,
            .quantity = 1,
            .targetId = PrescriptionId,
            .targetType = 1,
            .userBarcode = User.Identity.GetUserName.ToUpper}
        Dim APIResponse As PTSAPIResponse = EventsController.RecordEvent(NewEvent)
        If APIResponse.WasError = True Then
            Return Json(APIResponse.ResponseText, JsonRequestBehavior.AllowGet)
        End If
        Return Json(True, JsonRequestBehavior.AllowGet)
    End Function

    ''' <summary>
    ''' Posts one note against a prescription through the notes API. ValidateInput(False) lets note
    ''' and signature text contain markup without ASP.NET request validation rejecting the request.
    ''' Optional dates that are left out arrive as the DateTime default value, and SignatureType
    ''' defaults to 0.
    ''' </summary>
    <HttpPost>
    <Authorize>
    <ValidateInput(False)>
    Function RecordNote(PrescriptionId As Integer, NoteId As Integer, NoteText As String, Optional ByVal NoteDate As DateTime = Nothing, Optional NoteFreeText As String = "", Optional Signature As String = "", Optional SignatureType As PrescriptionNote.SignatureTypes = 0, Optional DrugDispensedId As String = "", Optional DrugRequestedId As String = "", Optional requiredNoteDate As DateTime = Nothing, Optional requestedNoteDate As DateTime = Nothing) As JsonResult
        Dim NotesController As New Controllers.API.NotesController
        Try
            ' The signature is tied to the signed-in user's ID. userBarcode uses the upper-cased
            ' user name, as in RecordEvent.
            Dim NewNote As New PTSAPINote With {
                .dateRecorded = Date.Now,
                .NoteId = NoteId,
                .targetId = PrescriptionId,
                .targetType = 1,
                .Text = NoteText,
                .userBarcode = User.Identity.GetUserName.ToUpper,
                .noteDate = NoteDate,
                .noteFreeText = NoteFreeText,
                .signatureText = Signature,
                .signatureType = SignatureType,
                .signaturePTSUserID = User.Identity.GetUserId,
                .DrugDispensedId = DrugDispensedId,
                .DrugRequestedId = DrugRequestedId,
                .requiredNoteDate = requiredNoteDate,
                .requestedNoteDate = requestedNoteDate
                }

            Dim APIResponse As PTSAPIResponse = NotesController.PostNote(NewNote)
            If APIResponse.WasError = True Then
                Return Json(APIResponse.ResponseText, JsonRequestBehavior.AllowGet)
            End If
            Return Json(True, JsonRequestBehavior.AllowGet)
        Catch ex As Exception
            ' Logging is wrapped so that a failure inside Elmah cannot replace the original
            ' exception.
            Try
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            Catch ex2 As Exception
            End Try
            ' On an exception the result is its message as a JSON string, the same shape as an API
            ' error text.
            Return Json(ex.Message, JsonRequestBehavior.AllowGet)
        End Try
    End Function



    ''' <summary>
    ''' Renders the PatientDrug editor template for a new drug row, preset to one dose requested and
    ''' one dispensed. Returns Nothing, an empty response, when either the drug or the patient
    ''' cannot be found.
    ''' </summary>
    Function AddDrug(drugid As String, patientid As Integer, containerPrefix As String) As PartialViewResult
        Using db As New ApplicationDbContext
            Dim myDrug As Drug = db.GetDrug(drugid)
            Dim myPatient As Patient = db.GetPatient(patientid)
            If Not IsNothing(myDrug) AndAlso Not IsNothing(myPatient) Then
                Dim newItem As New PatientDrug With {.PatientID = patientid,
                                                     .NoOfDoses = 1, .NoOfDosesDispensed = 1,
                                                     .Drug = myDrug, .DrugID = drugid,
                                                 .Patient = myPatient}
                ' The caller's container prefix reaches the editor template through ViewData.
                ViewData("containerPrefix") = containerPrefix
                ' A new row has no change history, so the template gets an empty audit list and is
                ' marked editable.
                ViewBag.Changes = New List(Of PrescriptionChangeAudit)
                ViewBag.canEdit = True
                Return PartialView("~/Views/Shared/EditorTemplates/PatientDrug.vbhtml", newItem)
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Posts the same note to each prescription in turn. The first API error stops the loop and
    ''' returns its text, and notes already posted for earlier IDs are not undone here. An empty ID
    ''' array returns true without posting anything.
    ''' </summary>
    <HttpPost>
    <Authorize>
    <ValidateInput(False)>
    Function RecordNoteForMultiplePrescriptions(PrescriptionIds() As Integer, NoteId As Integer, NoteText As String, Optional ByVal NoteDate As DateTime = Nothing, Optional NoteFreeText As String = "", Optional Signature As String = "", Optional SignatureType As PrescriptionNote.SignatureTypes = 0, Optional DrugDispensedId As String = "", Optional DrugRequestedId As String = "", Optional requiredNoteDate As DateTime = Nothing, Optional requestedNoteDate As DateTime = Nothing) As JsonResult
        Dim NotesController As New Controllers.API.NotesController
        For Each presc In PrescriptionIds
            ' Each note is built fresh with the current time, so notes from one call can differ in
            ' dateRecorded.
            Dim NewNote As New PTSAPINote With {
                    .dateRecorded = Date.Now,
                    .NoteId = NoteId,
                    .targetId = presc,
                    .targetType = 1,
                    .Text = NoteText,
                    .userBarcode = User.Identity.GetUserName.ToUpper,
                    .noteDate = NoteDate,
                    .noteFreeText = NoteFreeText,
                    .signatureText = Signature,
                    .signatureType = SignatureType,
                    .signaturePTSUserID = User.Identity.GetUserId,
                    .DrugDispensedId = DrugDispensedId,
                    .DrugRequestedId = DrugRequestedId,
                    .requiredNoteDate = requiredNoteDate,
                    .requestedNoteDate = requestedNoteDate
                    }
            Dim APIResponse As PTSAPIResponse = NotesController.PostNote(NewNote)
            If APIResponse.WasError = True Then
                Return Json(APIResponse.ResponseText, JsonRequestBehavior.AllowGet)
            End If
        Next
        Return Json(True, JsonRequestBehavior.AllowGet)
    End Function

    ''' <summary>
    ''' Deletes a prescription note through the notes API by sending an event whose activityId
    ''' carries the PrescriptionNoteID. The reply is an object with success and error, not
    ''' RecordNote's bare true or text.
    ''' </summary>
    <HttpPost>
    <Authorize>
    Function DeleteNote(PrescriptionID As Integer, PrescriptionNoteID As Integer) As JsonResult
        Dim NotesController As New Controllers.API.NotesController
        ' Here userBarcode is the user name as stored, not upper-cased as in RecordEvent and
        ' RecordNote.
        Dim NewEvent As New PTSAPIEvent With {
            .activityId = PrescriptionNoteID,
            .dateRecorded = Date.Now,
            .quantity = 1,
            .targetId = PrescriptionID,
            .targetType = 1,
            .userBarcode = User.Identity.GetUserName}

        Dim APIResponse As PTSAPIResponse = NotesController.DeleteNote(NewEvent)
        If APIResponse.WasError = True Then
            Return Json(New With {.success = False, .[error] = APIResponse.ResponseText}, JsonRequestBehavior.AllowGet)
        End If
        Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
    End Function

    <Authorize>
    Function EventRecorded() As ActionResult
        ' Renders the EventRecorded view with no model.
        Return View()
    End Function

End Class
