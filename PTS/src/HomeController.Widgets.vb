Imports System.Web.Mvc
Imports PTS.Constants
Imports PTSModels
Imports System.Data.Entity
Imports System.Linq
Imports System.Net.Http
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports System.Web.Script.Serialization
Imports PTS.Models
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.Optimization
Imports System.Web.Routing
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.Data.Entity.Validation
Imports System.IO
Imports System.Web.UI
Imports PagedList
Imports PagedList.Mvc
Imports PTS.Controllers
Imports PTSPatientLookup.Connect
Imports PTSPatientLookup.Connect.Helpers
Imports PTS.Models.Template
Imports PTS.ModelExtensions
Imports System.Web.Http
Imports Swashbuckle.Swagger.Annotations
Imports System.Web.Http.Description

Partial Public Class HomeController
    Inherits Controller

    ''' <summary>
    ''' Sets which of the signed-in user's dispensaries (for dispensary staff) or wards (for
    ''' everyone else) is the default. The first loop finds and marks the match, and only when there
    ''' is a match does the second loop clear the flag on the other links. An unknown id therefore
    ''' leaves every default as it was and saves nothing. For example, with links to ids 3, 5 and 7
    ''' and an id of 5, link 5 is marked, 3 and 7 are cleared, and one SaveChanges call writes all
    ''' three.
    ''' </summary>
    Function ChangeUsersDefaultDispensary(ByVal userId As String, dispensaryId As Integer) As JsonResult
        Using db As New ApplicationDbContext
            Try
                ' The signed-in user's defaults are changed, whatever id the request names.
                Dim User As PTSUser = db.GetUserDetails(Me.User.Identity.GetUserId, False)
                Dim foundDispensary As Boolean = False
                Dim NewDefaultDispensaryName As String = ""
                If Not IsNothing(User) Then
                    ' Only the exact claim value "True" takes the dispensary branch. Any other
                    ' value, or no claim, falls through to the ward branch, where the same id is
                    ' matched against ward ids instead.
                    If db.GetUserClaimValue(User, "DISPENSARYSTAFF") = "True" Then
                        For Each userDisp As UserDispensary In User.UserDispensaries
                            If userDisp.DispensaryID = dispensaryId Then
                                userDisp.isDefault = True
                                foundDispensary = True
                                ' The success message is built by putting the dispensary
                                ' description in place of the "{0}" marker in the resource text.
                                NewDefaultDispensaryName = My.Resources.DisplayResources.DefaultDispChanged.Replace("{0}", userDisp.Dispensary.Description)
                                Exit For
                            End If
                        Next

                        ' Clearing runs only after a match is found, and it skips links with the
                        ' chosen id, so the newly marked link keeps its flag.
                        If foundDispensary Then
                            For Each userDisp As UserDispensary In User.UserDispensaries
                                If userDisp.DispensaryID <> dispensaryId Then
                                    userDisp.isDefault = False
                                End If
                            Next

                            db.SaveChanges()
                            ' Both branches return the same reply shape, with the message text
                            ' differing only in the resource used.
                            Return Json(New With {.success = True, .error = "", .message = NewDefaultDispensaryName})
                        Else
                            Return Json(New With {.success = False, .error = "Invalid Dispensary"})
                        End If
                    Else
                        For Each userWard As UserWard In User.UserWards
                            If userWard.WardID = dispensaryId Then
                                userWard.IsDefault = True
                                foundDispensary = True
                                NewDefaultDispensaryName = My.Resources.DisplayResources.DefaultWardChanged.Replace("{0}", userWard.Ward.Description)
                                Exit For
                            End If
                        Next

                        If foundDispensary Then
                            For Each userWard As UserWard In User.UserWards
                                If userWard.WardID <> dispensaryId Then
                                    userWard.IsDefault = False
                                End If
                            Next

                            db.SaveChanges()
                            Return Json(New With {.success = True, .error = "", .message = NewDefaultDispensaryName})
                        Else
                            Return Json(New With {.success = False, .error = "Invalid Ward"})
                        End If
                    End If
                Else
                    Return Json(New With {.success = False, .error = My.Resources.DisplayResources.InvalidUser})
                End If
            Catch ex As Exception
                ' An exception anywhere, including the user lookup or the save, is reported with
                ' the same invalid-user text as a missing user.
                Return Json(New With {.success = False, .error = My.Resources.DisplayResources.InvalidUser})
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Changes a prescription's status and returns JSON with the new status, printer path and id,
    ''' prescription type and label type. The extra collection work runs first, and the status
    ''' change itself is handed to the events controller afterwards.
    ''' </summary>
    <System.Web.Mvc.Authorize(), System.Web.Mvc.HttpPost(), ValidateInput(False)>
    Function ChangePrescriptionStatus(prescriptionId As Integer, status As Prescription.PrescriptionStatus, statusDate As DateTime, userId As String, Optional sendTriggerNotes As List(Of PTSAPINote) = Nothing) As JsonResult
        Dim eventsController As New EventsController()
        Dim response As PTSAPIResponse
        Dim NeedsRealtimeUpdate As Boolean = False
        EventsController.CreateController(Of Controllers.LabelController)(Nothing)
        Dim Prescription As Prescription
        Dim defaultPrinter As Printer = Nothing
        Dim labelStyle As PTSModels.Label.LabelTypes = Nothing
        Dim backdateNotes As New List(Of PTSAPINote)
        Try
            ' Only the Collected status loads the prescription, records the event, adjusts the
            ' printer and splits the notes. For any other status, defaultPrinter stays Nothing, so
            ' the reply carries an empty path and printer id 0, and labelStyle stays Nothing.
            If status = Prescription.PrescriptionStatus.Collected Then 'Collected
                Using db As New ApplicationDbContext
                    Prescription = db.GetPrescriptionDetails(prescriptionId, "", False)

                    ' Maps the type's label style to a label type: CD form to CD order,
                    ' requisition form to A4 requisition, and stores to stores label. Any other
                    ' style sends back no label type.
                    Select Case Prescription.PrescriptionType.LabelStyle
                        Case PrescriptionType.LabelStyles.CDForm
                            labelStyle = PTSModels.Label.LabelTypes.CDOrder
                        Case PrescriptionType.LabelStyles.ReqForm
                            labelStyle = PTSModels.Label.LabelTypes.A4Requisition
                        Case PrescriptionType.LabelStyles.Stores
                            labelStyle = PTSModels.Label.LabelTypes.StoresLabel
                        Case Else
                            labelStyle = Nothing
                    End Select

                    ' A result of 0 is treated below as meaning there is no automated printer,
                    ' which leaves the prescription's printer unchanged.
                    Dim printerId As Integer = PTSShared.GetAutomatedDefaultPrinterId(Prescription.DispensaryId, Prescription.PrescriptionTypeId, userId, Prescription.PrescriptionType.LabelStyle)
                    Dim eventToRecord As New PTSAPIEvent()
                    eventToRecord.activityId = ApplicationDbContext.PTSActivities.PrescriptionCollected
                    eventToRecord.dateRecorded = statusDate
                    eventToRecord.quantity = 1
                    eventToRecord.targetId = prescriptionId
                    eventToRecord.targetType = PTSModels.TargetTypes.Prescription
                    eventToRecord.userBarcode = db.GetBarcodeForUser(userId)
                    ' The collection event is recorded before the status change, using statusDate
                    ' as its time so that a collection can be entered after the fact.
                    eventsController.RecordEvent(eventToRecord)

                    ' Reassigning the printer is best effort. If loading or saving fails, the
                    ' error is swallowed and the prescription keeps its current printer.
                    Try
                        If printerId <> 0 AndAlso printerId <> Prescription.PrinterId Then
                            Prescription.Printer = db.GetPrinter(printerId)
                            Prescription.PrinterId = printerId
                            db.SaveChanges()
                        End If
                    Catch ex As Exception

                    End Try

                    ' The printer is read back through PrinterId, so it shows the reassigned
                    ' printer only when the save above succeeded.
                    defaultPrinter = db.GetPrinter(Prescription.PrinterId)
                    NeedsRealtimeUpdate = True

                    If Not IsNothing(sendTriggerNotes) Then
                        ' The loop runs backwards because matching notes are removed from the list
                        ' as it goes. With two "Other" notes, going backwards removes index 1 and
                        ' then index 0, whereas going forwards would shift the second note into
                        ' the removed slot and skip it. The caller's list is changed in place.
                        For i = sendTriggerNotes.Count - 1 To 0 Step -1
                            Dim note = sendTriggerNotes(i)
                            If db.GetNote(note.NoteId).NoteType = PTSModels.Note.NoteTypes.Other Then
                                backdateNotes.Add(note)
                                sendTriggerNotes.Remove(note)
                            End If
                        Next
                    End If
                End Using
            End If

            ' When any "Other" notes were split out, the status change is made with the remaining
            ' notes and with True rather than False as the seventh argument. Each split note is
            ' then posted on its own, and the realtime push is turned off for this path.
            If backdateNotes.Count > 0 Then
                NeedsRealtimeUpdate = False
                ' response is replaced by each PostNote result, so the reply is built from the
                ' last note posted, or from the status change when no split note has a date.
                response = eventsController.ChangePrescriptionStatus(prescriptionId, status, userId, statusDate, sendTriggerNotes, False, True, True, False, 0)
                Dim notesController As New Controllers.API.NotesController()
                For Each noteJson In backdateNotes
                    If noteJson.dateRecorded.HasValue Then
                        ' Each split note is moved one minute past its own recorded time (10:15
                        ' becomes 10:16). Notes with no date are not posted at all.
                        noteJson.dateRecorded = DateAdd(DateInterval.Minute, 1, noteJson.dateRecorded.Value)
                        response = notesController.PostNote(noteJson)
                    End If
                Next
            Else
                ' In the normal path, the dates on the trigger notes are moved forward by one
                ' minute in the same way before they go in with the status change. A list of
                ' Nothing is passed through as it is.
                If Not IsNothing(sendTriggerNotes) Then
                    For Each noteJson In sendTriggerNotes
                        If noteJson.dateRecorded.HasValue Then
                            noteJson.dateRecorded = DateAdd(DateInterval.Minute, 1, noteJson.dateRecorded.Value)
                        End If
                    Next
                End If

                response = eventsController.ChangePrescriptionStatus(prescriptionId, status, userId, statusDate, sendTriggerNotes, False, False, True, False, 0)
            End If


            ' The homepage hub is told only on the Collected path when no notes were split out.
            If NeedsRealtimeUpdate Then
                HomepageHub.StatusChanged(response)
            End If

            If response.WasError Then
                Return Json(New With {.success = False, .error = response.ResponseText})
            Else
                ' When no printer was loaded, printerpath falls back to "" and printerid to 0.
                Return Json(New With {.success = True, .error = "", .status = response.Prescription.Status, .printerpath = If(IsNothing(defaultPrinter), "", defaultPrinter.Path), .printerid = If(IsNothing(defaultPrinter), 0, defaultPrinter.PrinterID), .prescriptiontype = response.Prescription.TypeDescription, .labeltype = labelStyle})
            End If
        Catch ex As Exception
            ' The logging call has its own guard, so a logging failure cannot replace the original
            ' error message in the reply.
            Try
                Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
            Catch exx As Exception

            End Try
            Return Json(New With {.success = False, .error = ex.Message})
        End Try
    End Function
    ''' <summary>
    ''' Splits a list into consecutive groups of nSize, with the last group holding whatever is
    ''' left. For example, 10 items with a size of 4 give groups of 4, 4 and 2. An empty list gives
    ''' an empty outer list.
    ''' </summary>
    Friend Function splitList(Of T)(ByVal locations As List(Of T), Optional ByVal nSize As Integer = 4) As List(Of List(Of T))
        Dim list As New List(Of List(Of T))

        For i = 0 To locations.Count - 1 Step nSize
            list.Add(locations.GetRange(i, Math.Min(nSize, locations.Count - i)))
        Next

        Return list
    End Function

    ''' <summary>
    ''' The menu model is built for the signed-in user, scoped to the controller name that is passed
    ''' in.
    ''' </summary>
    Function loadActionsMenu(ByVal Controller As String) As PartialViewResult

        Dim am As New ActionsMenu(User.Identity.GetUserId, Controller)
        Return PartialView("~/Views/Shared/ActionsMenu.vbhtml", am)
    End Function
    ''' <summary>
    ''' Unlike the loaders that follow, this one has no handler, so a query failure surfaces as an
    ''' error instead of an empty result.
    ''' </summary>
    Public Function LoadRxCompletedToday(ByVal userId As String) As PartialViewResult

        Using db As New ApplicationDbContext
            Return PartialView("~/Views/Shared/HomeRXCompletedToday.vbhtml", db.GetCompletedPrescriptionCountForUser(userId))
        End Using
    End Function
    Public Function LoadRXAverageWaitsToday(ByVal userId As String) As PartialViewResult
        Using db As New ApplicationDbContext
            Return PartialView("~/Views/Shared/HomeRXAverageWaitsToday.vbhtml", db.GetAverageWaitTodayChartsForUser(userId))
        End Using
    End Function
    Public Function LoadRxAverageWaitsLastHour(ByVal userId As String) As PartialViewResult
        Using db As New ApplicationDbContext
            ' On any failure, Nothing is returned, which MVC renders as an empty result, so the
            ' widget shows nothing instead of an error page.
            Try
                Return PartialView("~/Views/Shared/HomeRXAverageWaitsLastHour.vbhtml", db.GetAverageWaitLastHourChartsForUser(userId))
            Catch ex As Exception
                Return Nothing
            End Try
        End Using
    End Function
    Public Function LoadRXActivityRadar(ByVal userId As String) As PartialViewResult
        Using db As New ApplicationDbContext
            Try
                Return PartialView("~/Views/Shared/HomeRXActivityRadars.vbhtml", db.GetActivityRadarChartsForUser(userId))
            Catch ex As Exception
                Return Nothing
            End Try
        End Using
    End Function
    Public Function LoadResponsiblePharmacists(ByVal userId As String) As PartialViewResult
        Using db As New ApplicationDbContext
            Try
                ' The list is shown only when the RESPHARM app setting is exactly "True".
                ' Otherwise, or on failure, Nothing is returned.
                If db.GetAppSetting("RESPHARM") = "True" Then
                    Return PartialView("~/Views/Shared/ResponsiblePharmacistList.vbhtml", db.GetCurrentResponsiblePharmacistsForUser(userId))
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Builds a one-line status-screen label for the responsible pharmacist at the user's default
    ''' dispensary. It joins the resource caption, the dispensary description, " - ", the
    ''' pharmacist's name, and the registration number in parentheses. It returns "" when the
    ''' setting is off, when the list is Nothing, or when no entry matches.
    ''' </summary>
    Public Function LoadResponsiblePharmacistForStatusScreen(ByVal userId As String) As String
        Using db As New ApplicationDbContext
            Dim user As PTSUser = db.GetUserDetails(userId, False)
            If db.GetAppSetting("RESPHARM") = "True" Then
                Dim rps = (db.GetCurrentResponsiblePharmacistsForUser(userId))
                If Not IsNothing(rps) Then
                    For Each rp In rps
                        ' The default dispensary id is worked out again for each entry.
                        ' FirstOrDefault gives 0 when the user has no default, so only an entry
                        ' with dispensary id 0 could match.
                        If rp.DispensaryID = user.UserDispensaries.Where(Function(u) u.isDefault).Select(Function(u) u.DispensaryID).FirstOrDefault() Then
                            ' The first matching entry decides the result. If it has no user
                            ' attached, "" is returned without looking at any later entries.
                            If Not IsNothing(rp.PTSUser) Then
                                Return My.Resources.DisplayResources.ResponsiblePharmacistFor & " " & rp.Dispensary.Description & " - " & rp.PTSUser.Name & " (" & My.Resources.DisplayResources.ProfRegNo & " " & rp.PTSUser.ProfRegNo & ")"
                            Else
                                Return ""
                            End If
                        End If
                    Next
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
            Return ""
        End Using
    End Function
    ''' <summary>
    ''' Returns the chooser listing the responsible pharmacists the given user may pick for that
    ''' dispensary. No return type is declared, so the function returns Object.
    ''' </summary>
    Public Function GetResponsiblePharmacistChooser(ByVal userId As String, ByVal dispensaryId As Integer)
        Using db As New ApplicationDbContext
            Return PartialView("~/Views/Shared/ChooseResponsiblePharmacist.vbhtml", db.GetResponsiblePharmacistsForDispensary(userId, dispensaryId))
        End Using
    End Function
    ''' <summary>
    ''' Cycles through status-screen messages one call at a time. messageIndex is 1-based, and the
    ''' reply carries the index to send next. For example, with 3 messages, index 3 returns the
    ''' third message and 4 as the next index. On the next call, 4 is past the end, so it wraps to
    ''' the first message and returns 2.
    ''' </summary>
    Function GetMessage(userId As String, messageType As StatusScreenMessage.MessageTypes, messageIndex As Integer, tabStyle As Integer) As JsonResult
        Using db As New ApplicationDbContext
            ' A tab style of 3 passes True as the third argument, and every other style passes
            ' False.
            Dim messages = db.GetMessagesForUser(userId, messageType, IIf(tabStyle = 3, True, False))
            If Not IsNothing(messages) Then
                If messages.Count = 0 Then
                    ' An empty list, like the Nothing case below, returns a blank message
                    ' positioned LargeCenter with zero duration, and resets the index to 1.
                    Return Json(New With {.messageindex = 1, .messagetext = "", .messageposition = "LargeCenter", .secondsduration = 0})
                Else
                    If messageIndex > messages.Count Then
                        'start from top
                        messageIndex = 1
                    End If
                    Return Json(New With {.messageindex = messageIndex + 1, .messagetext = messages(messageIndex - 1).MessageText, .messageposition = messages(messageIndex - 1).MessagePosition.ToString(), .secondsduration = messages(messageIndex - 1).SecondsDuration})
                End If
            Else
                Return Json(New With {.messageindex = 1, .messagetext = "", .messageposition = "LargeCenter", .secondsduration = 0})
            End If
        End Using
    End Function
    ''' <summary>
    ''' Rebuilds a status response from the stored prescription and broadcasts it to the homepage
    ''' hub again without changing anything. The response and scanner text are both the status name.
    ''' </summary>
    Public Function repeatPrescriptionStatus(id As Integer) As JsonResult
        Using db As New ApplicationDbContext
            Dim prescription As Prescription = db.GetPrescriptionDetails(id, "", False)

            Dim resp As New PTSAPIResponse() With {
                .Prescription = New PTSModels.SimplePrescriptionAPI() With
                {
                    .DispensaryId = prescription.DispensaryId,
                    .DispensaryDescription = prescription.Dispensary.Description,
                    .PrescriptionId = prescription.PrescriptionID,
                    .TypeId = prescription.PrescriptionTypeId,
                    .TypeDescription = prescription.PrescriptionType.Description,
                    .WardId = prescription.CurrentWardId,
                    .WardDescription = prescription.CurrentWard.Description,
                    .TicketNumber = prescription.formattedTicketNumber,
                    .Status = prescription.Status
                }
            }
            resp.ResponseScannerText = prescription.Status.ToString()
            resp.ResponseText = prescription.Status.ToString()
            resp.WasError = False

            Dim returnPrescription As PTSAPIResponse = resp
            With prescription
                Select Case .Status
                    ' For pending and incomplete prescriptions, the newest Collection note (by
                    ' highest note link id) decides the text. A flag of None gives the incomplete
                    ' text without flagging. A dispensary flag gives the flagged text. NoteText
                    ' uses the note's own text. With no such note, the text is the incomplete one.
                    Case Prescription.PrescriptionStatus.Pending, Prescription.PrescriptionStatus.Incomplete
                        If Not IsNothing(prescription.PrescriptionNotes) Then
                            Dim PatientFlagNote = prescription.PrescriptionNotes.Where(Function(pn) pn.Note.NoteType = Note.NoteTypes.Collection).OrderByDescending(Function(a) a.PrescriptionNoteID).FirstOrDefault()
                            If Not IsNothing(PatientFlagNote) Then
                                Select Case PatientFlagNote.FlagPatient
                                    Case Note.PatientFlagTypes.None
                                        returnPrescription.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusIncomplete
                                    Case Note.PatientFlagTypes.DispensaryCollectionStatusFlagged
                                        returnPrescription.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusFlagged
                                        returnPrescription.Prescription.Flagged = True
                                    Case Note.PatientFlagTypes.NoteText
                                        returnPrescription.Prescription.CollectionStatusText = PatientFlagNote.Text
                                        returnPrescription.Prescription.Flagged = True
                                    Case Else
                                End Select
                            Else
                                returnPrescription.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusIncomplete
                            End If
                        Else
                            returnPrescription.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusIncomplete
                        End If
                    ' For suspended and cancelled prescriptions, Suspension, Cancellation and
                    ' Delivery notes are also considered, so the newest note of any of these four
                    ' types decides the text.
                    Case Prescription.PrescriptionStatus.Suspended, Prescription.PrescriptionStatus.Cancelled
                        If Not IsNothing(prescription.PrescriptionNotes) Then
                            Dim PatientFlagNote = prescription.PrescriptionNotes.Where(Function(pn) pn.Note.NoteType = Note.NoteTypes.Collection Or pn.Note.NoteType = Note.NoteTypes.Suspension Or pn.Note.NoteType = Note.NoteTypes.Cancellation Or pn.Note.NoteType = Note.NoteTypes.Delivery).OrderByDescending(Function(a) a.PrescriptionNoteID).FirstOrDefault()
                            If Not IsNothing(PatientFlagNote) Then
                                Select Case PatientFlagNote.FlagPatient
                                    Case Note.PatientFlagTypes.None
                                        returnPrescription.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusIncomplete
                                    Case Note.PatientFlagTypes.DispensaryCollectionStatusFlagged
                                        returnPrescription.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusFlagged
                                        returnPrescription.Prescription.Flagged = True
                                    Case Note.PatientFlagTypes.NoteText
                                        returnPrescription.Prescription.CollectionStatusText = PatientFlagNote.Text
                                        returnPrescription.Prescription.Flagged = True
                                    Case Else
                                End Select
                            Else
                                returnPrescription.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusIncomplete
                            End If
                        Else
                            returnPrescription.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusIncomplete
                        End If
                    ' For finished or waiting prescriptions, the default is the ready text with
                    ' Flagged set, even when the newest note's flag is None or there is no note.
                    Case Prescription.PrescriptionStatus.Complete, Prescription.PrescriptionStatus.Collected, Prescription.PrescriptionStatus.Delivered, Prescription.PrescriptionStatus.WaitingForCollection, Prescription.PrescriptionStatus.Complete, Prescription.PrescriptionStatus.WaitingForDelivery
                        If Not IsNothing(prescription.PrescriptionNotes) Then
                            Dim PatientFlagNote = prescription.PrescriptionNotes.Where(Function(pn) pn.Note.NoteType = Note.NoteTypes.Collection).OrderByDescending(Function(a) a.PrescriptionNoteID).FirstOrDefault()
                            If Not IsNothing(PatientFlagNote) Then
                                Select Case PatientFlagNote.FlagPatient
                                    Case Note.PatientFlagTypes.None
                                        returnPrescription.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusReady
                                        returnPrescription.Prescription.Flagged = True
                                    Case Note.PatientFlagTypes.DispensaryCollectionStatusFlagged
                                        returnPrescription.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusFlagged
                                        returnPrescription.Prescription.Flagged = True
                                    Case Note.PatientFlagTypes.NoteText
                                        returnPrescription.Prescription.CollectionStatusText = PatientFlagNote.Text
                                        returnPrescription.Prescription.Flagged = True
                                    Case Else
                                End Select
                            Else
                                returnPrescription.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusReady
                                returnPrescription.Prescription.Flagged = True
                            End If
                        Else
                            returnPrescription.Prescription.CollectionStatusText = prescription.Dispensary.CollectionStatusReady
                            returnPrescription.Prescription.Flagged = True
                        End If

                    ' Any other status leaves both the collection text and the flag unset.
                    Case Else
                End Select
            End With

            HomepageHub.StatusChanged(returnPrescription)
        End Using

        ' The reply always reports success once the broadcast has run. Any failure to load the
        ' prescription surfaces as an exception instead.
        Return Json(New With {.success = True, .error = ""})
    End Function
    ''' <summary>
    ''' Looks up a display string under the enum's type name joined to its value name. For example,
    ''' Collected in an enum named PrescriptionStatus looks up "PrescriptionStatusCollected". When
    ''' no resource exists under that key, the value's own name is returned.
    ''' </summary>
    Public Shared Function GetResourceValueForEnumValue(Of TEnum)(ByVal enumValue As TEnum) As String
        Dim resourceKey As String = String.Format("{0}{1}", enumValue.GetType().Name, enumValue)
        Return If(My.Resources.DisplayResources.ResourceManager.GetString(resourceKey), enumValue.ToString())
    End Function

    ''' <summary>
    ''' The chooser receives the full prescription details as its model, looked up by prescription
    ''' id alone.
    ''' </summary>
    Function GetMultiToFollowChooser(ByVal userId As String, ByVal prescriptionId As Integer) As PartialViewResult
        Using db As New ApplicationDbContext
            Return PartialView("~/Views/Shared/ChooseMultiToFollows.vbhtml", db.GetPrescriptionDetails(prescriptionId, "", False))
        End Using
    End Function

End Class
