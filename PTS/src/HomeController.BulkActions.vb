Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.VisualBasic.CompilerServices
Imports PTSModels
Imports System.Data.Entity
Imports System.Data.Entity.Migrations
Imports System.Data.Entity.Validation
Imports System.Web.Mvc
Imports Elmah

Partial Public Class HomeController
    Inherits Controller

    ''' <summary>
    ''' Fills the drop-downs for the scanner test page. The user list holds users who have a
    ''' RECORDACTIVITY claim, shown by user name and display name. The event list holds all
    ''' activities sorted by description, followed by two extra entries, CAN and RES.
    ''' </summary>
    <AuthorizeAttribute>
    Function TestScanner() As ActionResult
        Using _Context As New ApplicationDbContext()
            Dim users = _Context.Users
            ' Claims are filtered in the query itself. Nothing is loaded until ToList on the next
            ' line.
            Dim users1 = users.Where(Function(u) u.Claims.Any(Function(a) a.ClaimType = "RECORDACTIVITY"))
            Dim users2 = users1.Select(Function(u) New SelectListItem() With {.Value = u.UserName, .Text = u.Name}).ToList()
            ViewBag.users = New SelectList(users2, "Value", "Text")
            Dim l = From e In _Context.Activities Order By e.Description Select New SelectListItem() With {.Value = e.ActivityID, .Text = e.Description}
            Dim l1 As List(Of SelectListItem) = l.ToList()
            ' These two entries are appended after the sorted activities, so they always appear
            ' last. Their string values sit in the same list as the activity IDs.
            l1.Add(New SelectListItem With {.Value = "CAN", .Text = "Cancel"})
            l1.Add(New SelectListItem With {.Value = "RES", .Text = "Become Responsible Pharmacist"})
            ViewBag.events = New SelectList(l1, "Value", "Text")
        End Using
        Return View()
    End Function

    ''' <summary>
    ''' Runs a prescription search for the current user and renders the SearchResults partial.
    ''' noOfDays defaults to 2 and is passed to the view along with the showProgressBar value.
    ''' </summary>
    <AuthorizeAttribute>
    Public Function PrescriptionSearch(q As String, Optional noOfDays As Integer = 2) As ActionResult
        Using _Context As New ApplicationDbContext()
            Dim prescriptions As List(Of SimplePrescriptionAPI)
            Dim showProgressBar As Boolean
            ' The search call sits outside the Try below, so an exception from it is not caught or
            ' logged here.
            prescriptions = _Context.PrescriptionSearch(User.Identity.GetUserId(), q, showProgressBar, noOfDays)
            Try
                If Not IsNothing(prescriptions) Then
                    ViewBag.noOfDays = noOfDays
                    ViewBag.ShowProgressBar = showProgressBar
                    Return PartialView("SearchResults", prescriptions)
                Else
                    ' A Nothing result from the search becomes 404, the same answer as a failure
                    ' while building the view.
                    Return HttpNotFound()
                End If
            Catch ex As Exception
                Try
                    ' A failure inside Elmah itself is swallowed so the action still answers 404.
                    ErrorSignal.FromCurrentContext().Raise(ex)
                Catch Exs As Exception

                End Try
                Return HttpNotFound()
            End Try

        End Using
    End Function

    ''' <summary>
    ''' Puts a prescription into a bag through the events API, passing the bag ID as the event's
    ''' activityId. The JSON is built from True and an empty string on success, or from False and
    ''' the API response text on error.
    ''' </summary>
    <AuthorizeAttribute>
    Public Function AddToBag(bagId As Integer, prescriptionId As Integer) As JsonResult
        Dim eventAPI As New EventsController()
        Dim apiResponse As PTSAPIResponse = Nothing
        Using _Context As New ApplicationDbContext()
            apiResponse = eventAPI.AddToBag(New PTSAPIEvent With {.activityId = bagId, .dateRecorded = Date.Now, .quantity = 1, .targetId = prescriptionId, .targetType = TargetTypes.Prescription, .userBarcode = User.Identity.GetUserName()})
            If apiResponse.WasError Then
                Return Json(New AM(Of Boolean, String)(False, apiResponse.ResponseText), JsonRequestBehavior.AllowGet)
            Else
                Return Json(New AM(Of Boolean, String)(True, ""), JsonRequestBehavior.AllowGet)
            End If
        End Using
    End Function

    <AuthorizeAttribute>
    Public Function RemoveFromBag(prescriptionId As Integer) As JsonResult
        Dim eventAPI As New EventsController()
        Dim apiResponse As PTSAPIResponse = Nothing
        Using _Context As New ApplicationDbContext()
            ' No activityId is sent, so the events API is given only the prescription, user and
            ' time.
            apiResponse = eventAPI.RemoveFromBag(New PTSAPIEvent With {.dateRecorded = Date.Now, .quantity = 1, .targetId = prescriptionId, .targetType = TargetTypes.Prescription, .userBarcode = User.Identity.GetUserName()})
            If apiResponse.WasError Then
                Return Json(New AM(Of Boolean, String)(False, apiResponse.ResponseText), JsonRequestBehavior.AllowGet)
            Else
                Return Json(New AM(Of Boolean, String)(True, ""), JsonRequestBehavior.AllowGet)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Removes each prescription from its bag in turn and stops at the first API error, returning
    ''' its text. Earlier removals stand. An empty array returns success without any call.
    ''' </summary>
    <AuthorizeAttribute>
    Public Function RemoveFromBagForMultiplePrescriptions(prescriptionIds As Integer()) As JsonResult
        Dim eventAPI As New EventsController()
        Dim apiResponse As PTSAPIResponse = Nothing
        Using _Context As New ApplicationDbContext()
            For Each prescriptionId In prescriptionIds
                apiResponse = eventAPI.RemoveFromBag(New PTSAPIEvent With {.dateRecorded = Date.Now, .quantity = 1, .targetId = prescriptionId, .targetType = TargetTypes.Prescription, .userBarcode = User.Identity.GetUserName()})
                If apiResponse.WasError Then
                    Return Json(New AM(Of Boolean, String)(False, apiResponse.ResponseText), JsonRequestBehavior.AllowGet)
                End If
            Next
        End Using
        Return Json(New AM(Of Boolean, String)(True, ""), JsonRequestBehavior.AllowGet)
    End Function

    ''' <summary>
    ''' Builds the form of notes the user must fill in before a status change on one prescription.
    ''' Only notes of the prescription's type for this trigger are kept, and only those that prompt
    ''' for a date and time, a required or requested date change, free text or a signature. Each is
    ''' prefilled with now, an empty typed signature and the current user.
    ''' </summary>
    <Authorize>
    Public Function GetStatusNotes(prescriptionId As Integer, sendTrigger As PrescriptionTypeNote.SendTriggers) As PartialViewResult
        Using _Context As New ApplicationDbContext()
            Dim currentPrescription As Prescription = _Context.GetPrescriptionDetails(prescriptionId, "", False)
            Dim notes = _Context.getNotesForPrescriptionTypeSendTrigger(currentPrescription.PrescriptionTypeId, sendTrigger)
            Dim apiNotes As List(Of PTSAPINote) = New List(Of PTSAPINote)()
            For Each currentNote In notes
                If currentNote.PromptForDateTime Or currentNote.ChangeRequiredDate Or currentNote.PromptForFreeText Or currentNote.PromptForSignature Or currentNote.ChangeRequestedDate Then
                    apiNotes.Add(New PTSAPINote With {.dateRecorded = Date.Now, .Note = currentNote, .NoteId = currentNote.NoteID, .signaturePTSUserID = User.Identity.GetUserId(), .signatureText = "", .signatureType = PrescriptionNote.SignatureTypes.Typed, .targetId = prescriptionId, .targetType = TargetTypes.Prescription, .Text = currentNote.Text, .userBarcode = User.Identity.GetUserName(), .noteDate = Date.Now})
                End If
            Next
            If Not IsNothing(apiNotes) Then
                ' When no note needs input the result is Nothing, which reaches the client as an
                ' empty response.
                If apiNotes.Count > 0 Then
                    Try
                        Return PartialView("~/Views/Shared/CompleteChangeStatusNotes.vbhtml", apiNotes)
                    Catch ex As Exception
                        Try
                            ErrorSignal.FromCurrentContext().Raise(ex)
                        Catch Exs As Exception

                        End Try
                        Return Nothing
                    End Try
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Builds one shared notes form for a status change on several prescriptions. Notes are
    ''' gathered for every prescription and kept only if they prompt for input. Each NoteID is added
    ''' once, so the form shows a note a single time however many prescriptions carry it.
    ''' </summary>
    <Authorize>
    Public Function GetStatusNotesForMultiplePrescriptions(prescriptionIds As Integer(), sendTrigger As PrescriptionTypeNote.SendTriggers) As PartialViewResult
        Dim apiNotes As List(Of PTSAPINote) = New List(Of PTSAPINote)()
        Dim notes As List(Of Note) = New List(Of Note)()
        Using _Context As New ApplicationDbContext()
            For Each prescriptionId In prescriptionIds
                Dim currentPrescription As Prescription = _Context.GetPrescriptionDetails(prescriptionId, "", False)
                ' For the Completion trigger, earlier-stage notes are added as well. A Complete or
                ' Pending prescription also gets its Creation and Start notes, a Suspended one
                ' gets its Start notes, and every status gets its Completion notes. Any other
                ' trigger gathers only its own notes.
                Select Case sendTrigger
                    Case PrescriptionTypeNote.SendTriggers.Completion
                        Select Case currentPrescription.Status
                            Case Prescription.PrescriptionStatus.Complete, Prescription.PrescriptionStatus.Pending
                                notes.AddRange(_Context.getNotesForPrescriptionTypeSendTrigger(currentPrescription.PrescriptionTypeId, PrescriptionTypeNote.SendTriggers.Creation))
                                notes.AddRange(_Context.getNotesForPrescriptionTypeSendTrigger(currentPrescription.PrescriptionTypeId, PrescriptionTypeNote.SendTriggers.Start))
                            Case Prescription.PrescriptionStatus.Suspended
                                notes.AddRange(_Context.getNotesForPrescriptionTypeSendTrigger(currentPrescription.PrescriptionTypeId, PrescriptionTypeNote.SendTriggers.Start))
                        End Select
                        notes.AddRange(_Context.getNotesForPrescriptionTypeSendTrigger(currentPrescription.PrescriptionTypeId, sendTrigger))
                    Case Else
                        notes.AddRange(_Context.getNotesForPrescriptionTypeSendTrigger(currentPrescription.PrescriptionTypeId, sendTrigger))
                End Select
                ' notes keeps growing across prescriptions and is rescanned on each pass. The
                ' NoteID check below stops this from adding duplicates.
                For Each currentNote In notes
                    ' Unlike GetStatusNotes, ChangeRequestedDate on its own does not qualify a
                    ' note here.
                    If currentNote.PromptForDateTime Or currentNote.ChangeRequiredDate Or currentNote.PromptForFreeText Or currentNote.PromptForSignature Then

                        ' For example, two prescriptions of the same type both return note 7. The
                        ' first pass adds it, and on the second pass the lookup finds it and skips
                        ' it.
                        If IsNothing(apiNotes.Where(Function(n) n.NoteId = currentNote.NoteID).FirstOrDefault) Then
                            ' targetId is 0 because one filled-in note is shared by all the
                            ' selected prescriptions rather than tied to one.
                            apiNotes.Add(New PTSAPINote With {.dateRecorded = Date.Now, .Note = currentNote, .NoteId = currentNote.NoteID, .signaturePTSUserID = User.Identity.GetUserId(), .signatureText = "", .signatureType = PrescriptionNote.SignatureTypes.Typed, .targetId = 0, .targetType = TargetTypes.Prescription, .Text = currentNote.Text, .userBarcode = User.Identity.GetUserName(), .noteDate = Date.Now})
                        End If

                    End If
                Next
            Next
        End Using
        If Not IsNothing(apiNotes) Then
            If apiNotes.Count > 0 Then
                Try
                    Return PartialView("~/Views/Shared/CompleteChangeStatusNotes.vbhtml", apiNotes)
                Catch ex As Exception
                    Return Nothing
                End Try
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Changes the status of each listed prescription and announces the start and end of the bulk
    ''' update through HomepageHub. The announcements carry the first prescription's summary, so the
    ''' array must hold at least one ID. The first exception stops the loop and returns failure with
    ''' its message, while prescriptions changed before it keep their new status.
    ''' </summary>
    <AuthorizeAttribute>
    <HttpPost>
    <ValidateInput(False)>
    Public Function ChangePrescriptionStatusForMultiplePrescriptions(prescriptionIds As Integer(), status As Prescription.PrescriptionStatus, statusDate As Date, userId As String, Optional sendTriggerNotes As List(Of PTSAPINote) = Nothing) As JsonResult
        Dim eventAPI As New EventsController()
        Dim notesAPI As New PTS.Controllers.API.NotesController()
        Using _Context As New ApplicationDbContext()
            Dim simplePrescription = _Context.GetSimplePrescriptionDetails(_Context.GetPrescriptionDetails(prescriptionIds(0), "", False), "", True, "", False, False)
            PTS.HomepageHub.BulkUpdateStarted(New PTSAPIResponse With
                                                    {
                                                        .Prescription = simplePrescription,
                                                        .ResponseScannerText = "",
                                                        .ResponseText = "Bulk Update Started"
                                                    })
            For Each prescriptionId In prescriptionIds
                Try
                    ' A move to Incomplete first records an event with activity ID 1, dated
                    ' statusDate. It then changes the status and skips to the next ID.
                    If status = Prescription.PrescriptionStatus.Incomplete Then
                        Dim apies = New PTSAPIEvent With {.activityId = 1, .dateRecorded = statusDate, .quantity = 1, .targetId = prescriptionId, .targetType = TargetTypes.Prescription, .userBarcode = User.Identity.GetUserName()}
                        eventAPI.RecordEvent(apies)
                        eventAPI.ChangePrescriptionStatus(prescriptionId, status, userId, statusDate, sendTriggerNotes, False, False, True, False, 0)
                        Continue For
                    End If
                    Dim p As Prescription = _Context.GetPrescriptionDetails(prescriptionId, "", False)
                    Select Case status
                        Case 5
                            If p.Status = 4 Then
                            Else
                            End If
                        Case 7
                        Case Else
                    End Select
                    ' Every ID is changed with the same user, date and sendTriggerNotes.
                    eventAPI.ChangePrescriptionStatus(prescriptionId, status, userId, statusDate, sendTriggerNotes, False, False, True, False, 0)

                Catch ex As Exception
                    Try
                        ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch Exs As Exception

                    End Try
                    ' The completion broadcast is also sent on failure, so listeners see the bulk
                    ' update end before the error is returned.
                    PTS.HomepageHub.BulkUpdateCompleted(New PTSAPIResponse With
                                                    {
                                                        .Prescription = simplePrescription,
                                                        .ResponseScannerText = "",
                                                        .ResponseText = "Bulk Update Completed"
                                                    })
                    Return Json(New AM(Of Boolean, String)(False, ex.Message), JsonRequestBehavior.AllowGet)
                End Try
            Next
            PTS.HomepageHub.BulkUpdateCompleted(New PTSAPIResponse With
                                                    {
                                                        .Prescription = simplePrescription,
                                                        .ResponseScannerText = "",
                                                        .ResponseText = "Bulk Update Completed"
                                                    })
        End Using
        Return Json(New AM(Of Boolean, String)(True, ""), JsonRequestBehavior.AllowGet)
    End Function

    ''' <summary>
    ''' Moves one prescription to another ward through the events API, passing the ward ID as
    ''' activityId. The reply is built the same way as in AddToBag.
    ''' </summary>
    <AuthorizeAttribute>
    <HttpPost>
    Public Function ChangeWard(prescriptionId As Integer, wardId As Integer) As JsonResult
        Dim eventAPI As New EventsController()
        Dim apiResponse As PTSAPIResponse = Nothing
        apiResponse = eventAPI.RecordWardChange(New PTSAPIEvent With {.activityId = wardId, .dateRecorded = Date.Now, .quantity = 1, .targetId = prescriptionId, .targetType = TargetTypes.Prescription, .userBarcode = User.Identity.GetUserName()})
        If apiResponse.WasError Then
            Return Json(New AM(Of Boolean, String)(False, apiResponse.ResponseText), JsonRequestBehavior.AllowGet)
        Else
            Return Json(New AM(Of Boolean, String)(True, ""), JsonRequestBehavior.AllowGet)
        End If
    End Function

    <AuthorizeAttribute>
    <HttpPost>
    Public Function ChangeWardForMultiplePrescriptions(prescriptionIds As Integer(), wardId As Integer) As JsonResult
        Try
            For Each prescriptionId In prescriptionIds
                Dim result = ChangeWard(prescriptionId, wardId)
                If Not DirectCast(result.Data, AM(Of Boolean, String)).success Then Return result
            Next
            Return Json(New AM(Of Boolean, String)(True, ""), JsonRequestBehavior.AllowGet)
        Catch ex As Exception
            Return Json(New AM(Of Boolean, String)(False, ex.Message), JsonRequestBehavior.AllowGet)
        End Try

    End Function


End Class
