Imports System.Web.Mvc
Imports PTS.Controllers.API
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports PTSModels
Imports System.Web
Imports System.Data.Entity
Imports PTSExceptions
Imports System

Imports System.Net.Mail
Imports System.Configuration
Imports PTSMessaging
Imports System.Data.Entity.Infrastructure
Imports PTSSmsMessage
Imports System.Security.AccessControl
Imports PTSEventLogging
Imports PagedList

Partial Public Class HomeController
    Inherits System.Web.Mvc.Controller


    ''' <summary>
    ''' Returns the note editor partial for a note that needs input, after filling its placeholders
    ''' from the prescription. Placeholders are replaced only when PrescriptionID is above zero and
    ''' both the note and the prescription are found. Otherwise the text goes out unchanged. When
    ''' the note is missing or sets no prompt flag, the result is Nothing.
    ''' </summary>
    <Authorize()>
    Function GetNoteHTML(NoteId As Integer, Optional PrescriptionID As Integer = 0) As PartialViewResult
        Using Db As New ApplicationDbContext
            Dim Note As Note = Db.GetNote(NoteId)
            If PrescriptionID > 0 AndAlso Not IsNothing(Note) Then
                Dim Prescription As Prescription = Db.GetPrescriptionDetails(PrescriptionID, "", False)
                If Not IsNothing(Prescription) Then
                    Dim Val As String = ""
                    ' "~" becomes the patients' full names joined by ", ", so Ann Lee and Bo Kay
                    ' give "Ann Lee, Bo Kay". When Patients is Nothing it becomes the Patient
                    ' display text, and an empty list gives an empty string.
                    If Note.Text.Contains("~") Then
                        If Not IsNothing(Prescription.Patients) Then
                            Val = String.Join(", ", Prescription.Patients.Select(Function(f) f.FullName))

                        Else
                            Val = My.Resources.DisplayResources.Patient
                        End If
                        Note.Text = Note.Text.Replace("~", Val)
                    End If
                    ' "#" becomes the PrescriptionID when there is no ticket or the ticket is 0.
                    ' Otherwise it becomes the plain ticket number, or, when the dispensary has a
                    ' TicketNumberFormat, that format with its own "#" replaced, so "RX-#" with
                    ' ticket 42 gives "RX-42". Both single-character markers are handled before
                    ' the bracketed tokens, so a ~ or # inside a value inserted later is left
                    ' alone.
                    If Note.Text.Contains("#") Then
                        If IsNothing(Prescription.TicketNumber) Then
                            Val = Prescription.PrescriptionID.ToString
                        Else
                            If Prescription.TicketNumber = 0 Then
                                Val = Prescription.PrescriptionID.ToString
                            Else
                                If IsNothing(Prescription.Dispensary.TicketNumberFormat) Then
                                    Val = Prescription.TicketNumber.ToString
                                Else
                                    Val = Prescription.Dispensary.TicketNumberFormat.Replace("#", Prescription.TicketNumber)

                                End If
                            End If
                        End If
                        Note.Text = Note.Text.Replace("#", Val)
                    End If

                    ' Each date token becomes "Not" plus the step name when the date is Nothing.
                    ' Otherwise the date is turned into text by Visual Basic's implicit
                    ' conversion.
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONREQUESTED]", Prescription.Requested)
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONSTARTED]", If(IsNothing(Prescription.Started), My.Resources.DisplayResources._Not & " " & My.Resources.DisplayResources.Started, Prescription.Started))
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONCOMPLETED]", If(IsNothing(Prescription.Completed), My.Resources.DisplayResources._Not & " " & My.Resources.DisplayResources.Completed, Prescription.Completed))
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONCOLLECTED]", If(IsNothing(Prescription.Collected), My.Resources.DisplayResources._Not & " " & My.Resources.DisplayResources.Collected, Prescription.Collected))
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONDELIVERED]", If(IsNothing(Prescription.Delivered), My.Resources.DisplayResources._Not & " " & My.Resources.DisplayResources.Delivered, Prescription.Delivered))
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONCANCELLED]", If(IsNothing(Prescription.Cancelled), My.Resources.DisplayResources._Not & " " & My.Resources.DisplayResources.Cancelled, Prescription.Cancelled))
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONBAGGED]", If(IsNothing(Prescription.Bagged), My.Resources.DisplayResources._Not & " " & My.Resources.DisplayResources.Bagged, Prescription.Bagged))
                    ' TargetCompletionTime fills [PRESCRIPTIONREQUIRED] and also the word
                    ' PRESCRIPTIONTARGETCOMPLETIONTIME with or without brackets. In the bracketed
                    ' form the brackets stay around the time.
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONREQUIRED]", Prescription.TargetCompletionTime).Replace("PRESCRIPTIONTARGETCOMPLETIONTIME", Prescription.TargetCompletionTime)
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONTARGETDELIVERYTIME]", If(IsNothing(Prescription.TargetDeliveryTime), My.Resources.DisplayResources.No & " " & My.Resources.DisplayResources.TargetDeliveryTime, Prescription.TargetDeliveryTime))
                    ' [PRESCRIPTIONBAG] is replaced only when a Bag is loaded; otherwise the token
                    ' stays in the text.
                    If Not IsNothing(Prescription.Bag) Then
                        Note.Text = Note.Text.Replace("[PRESCRIPTIONBAG]", If(IsNothing(Prescription.BagId), My.Resources.DisplayResources._Not & " " & My.Resources.DisplayResources.Bagged, Prescription.Bag.Description))
                    End If
                    ' These read navigation properties directly, so they need
                    ' GetPrescriptionDetails to have loaded the dispensary, printer, both wards,
                    ' the type and the requesting user.
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONDISPENSARY]", Prescription.Dispensary.Description)
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONPRINTER]", Prescription.Printer.Description)
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONORIGINATINGWARD]", Prescription.OriginatingWard.Description)
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONCURRENTWARD]", Prescription.CurrentWard.Description)
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONTYPE]", Prescription.PrescriptionType.Description)
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONREQUESTEDBY]", Prescription.RequestedByUser.Name)
                    ' The started-by name is chosen by the Started date. The completed, collected,
                    ' delivered and cancelled "BY" tokens are replaced only when that user is
                    ' loaded, and left in place otherwise.
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONSTARTEDBY]", If(IsNothing(Prescription.Started), My.Resources.DisplayResources._Not & " " & My.Resources.DisplayResources.Started, Prescription.StartedByUser.Name))
                    If Not IsNothing(Prescription.CompletedByUser) Then
                        Note.Text = Note.Text.Replace("[PRESCRIPTIONCOMPLETEDBY]", If(IsNothing(Prescription.Completed), My.Resources.DisplayResources._Not & " " & My.Resources.DisplayResources.Completed, Prescription.CompletedByUser.Name))
                    End If
                    If Not IsNothing(Prescription.CollectedByUser) Then

                        Note.Text = Note.Text.Replace("[PRESCRIPTIONCOLLECTEDBY]", If(IsNothing(Prescription.Collected), My.Resources.DisplayResources._Not & " " & My.Resources.DisplayResources.Collected, Prescription.CollectedByUser.Name))
                    End If
                    If Not IsNothing(Prescription.DeliveredByUser) Then

                        Note.Text = Note.Text.Replace("[PRESCRIPTIONDELIVEREDBY]", If(IsNothing(Prescription.Delivered), My.Resources.DisplayResources._Not & " " & My.Resources.DisplayResources.Delivered, Prescription.DeliveredByUser.Name))
                    End If
                    If Not IsNothing(Prescription.Bag) Then
                        ' The bagged-by token depends on Bag being loaded, not on BaggedByUser.
                        Note.Text = Note.Text.Replace("[PRESCRIPTIONBAGGEDBY]", If(IsNothing(Prescription.Bagged), My.Resources.DisplayResources._Not & " " & My.Resources.DisplayResources.Bagged, Prescription.BaggedByUser.Name))
                    End If
                    If Not IsNothing(Prescription.CancelledByUser) Then
                        Note.Text = Note.Text.Replace("[PRESCRIPTIONCANCELLEDBY]", If(IsNothing(Prescription.Cancelled), My.Resources.DisplayResources._Not & " " & My.Resources.DisplayResources.Cancelled, Prescription.CancelledByUser.Name))

                    End If
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONFIXEDCOMPLETIONTIME]", Prescription.FixedCompletionTime.ToString)
                    Note.Text = Note.Text.Replace("[PRESCRIPTIONSTATUS]", Prescription.Status.ToString)
                    ' Local and national ids are joined with ", " like the names. With no
                    ' Patients, the text is "No" followed by the id's display name.
                    If Note.Text.Contains("[PRESCRIPTIONLOCALID]") Then
                        If Not IsNothing(Prescription.Patients) Then
                            Note.Text = Note.Text.Replace("[PRESCRIPTIONLOCALID]", String.Join(", ", Prescription.Patients.Select(Function(f) f.LocalID)))
                        Else
                            Note.Text = Note.Text.Replace("[PRESCRIPTIONLOCALID]", "No " & My.Resources.DisplayResources.LocalID)
                        End If

                    End If
                    If Note.Text.Contains("[PRESCRIPTIONNATIONALID]") Then
                        If Not IsNothing(Prescription.Patients) Then
                            Note.Text = Note.Text.Replace("[PRESCRIPTIONNATIONALID]", String.Join(", ", Prescription.Patients.Select(Function(f) f.NationalID)))
                        Else
                            Note.Text = Note.Text.Replace("[PRESCRIPTIONNATIONALID]", "No " & My.Resources.DisplayResources.NationalID)
                        End If
                    End If

                End If

            End If
            If Not IsNothing(Note) Then
                ' The editor is shown only when at least one prompt or date-change flag is set.
                ' Its model starts at the current time with the signed-in user as signer, the user
                ' name as userBarcode, and the text after substitution.
                If Note.PromptForDateTime Or Note.ChangeRequiredDate Or Note.PromptForFreeText Or Note.PromptForSignature Or Note.PromptForDrugDispensed Or Note.PromptForDrugRequested Or Note.ChangeRequestedDate Then
                    Dim PNote As New PTSAPINote With {.dateRecorded = Date.Now, .Note = Note, .NoteId = Note.NoteID, .signaturePTSUserID = User.Identity.GetUserId, .signatureText = "", .signatureType = 0, .targetId = 0, .targetType = 1, .Text = Note.Text, .userBarcode = User.Identity.GetUserName, .noteDate = Date.Now}
                    Return PartialView("~/Views/Shared/EditorTemplates/PTSAPINote.vbhtml", PNote)
                End If

            End If
            ' Returning Nothing from this action gives an empty response, so a missing note or one
            ' without prompts produces no markup.
            Return Nothing
        End Using
    End Function

    ''' <summary>
    ''' Returns the prescription count for one of the signed-in user's views. Any exception is
    ''' swallowed and the function ends without a Return, so the caller gets Integer's default of 0.
    ''' </summary>
    <Authorize()>
    <HttpGet()>
    Function GetTabCount(userViewID As Integer) As Integer
        Using DB As New ApplicationDbContext
            Try

                Dim UserView As UserView = DB.GetUserView(User.Identity.GetUserId, userViewID)

                Return db.GetPrescriptionCountForUserView(UserView.UserViewID, User.Identity.GetUserId, False)
            Catch ex As Exception

            End Try
        End Using
    End Function



    ''' <summary>
    ''' Creates noOfPrescriptions prescriptions through PrescriptionsController.PostPrescription and
    ''' returns a summary of how many succeeded and failed. Each one gets a random dispensary and
    ''' ward, a random type and printer from that dispensary, the ADMIN user as requester and
    ''' starter, and one looked-up patient. A count of zero or less skips the loop and reports 0
    ''' created and 0 failed.
    ''' </summary>
    <Authorize()>
    Public Function GenerateTestData(noOfPrescriptions As Integer) As PTSAPIResponse
        Dim rec As Integer = noOfPrescriptions
        Dim pc As New PrescriptionsController
        Dim Prescription As Prescription
        Dim Created As Integer = 0
        Dim Failed As Integer = 0
        Using db As New ApplicationDbContext
            For r As Integer = 1 To rec Step 1
                ' In LINQ to Entities, ordering by Guid.NewGuid is translated into ordering by a
                ' new random id per row, so the first row is a random one. An empty table gives
                ' Nothing.
                Dim dispensary As Dispensary = db.Dispensaries.OrderBy(Function(g) Guid.NewGuid).Take(1).FirstOrDefault
                Dim Ward As Ward = db.Wards.OrderBy(Function(g) Guid.NewGuid).Take(1).FirstOrDefault
                ' Type and printer are drawn from the chosen dispensary's own collections, so each
                ' one belongs to that dispensary.
                Dim PT As PrescriptionType = dispensary.PrescriptionTypes.OrderBy(Function(g) Guid.NewGuid).Take(1).FirstOrDefault
                Dim DP As DispensaryPrinter = dispensary.DispensaryPrinters.OrderBy(Function(g) Guid.NewGuid).Take(1).FirstOrDefault
                Dim user = (From i In db.Users Where i.UserName = "ADMIN" Select i.Id).FirstOrDefault
                Dim rand As New Random
                Dim patients As New List(Of Patient)
                ' Next(1, 100000) gives 1 to 99999, and "d6" pads the number to six digits, so 42
                ' becomes "000042" as the local id.
                Dim PatientNumber As Integer = rand.Next(1, 100000)

                ' The lookup uses the chosen prescription type and the DefaultConnection string,
                ' and only its first returned patient is copied into the new Patient.
                Dim BookingDetails = PTSPatientLookup.PatientLookup.GetPatientDetails(PatientNumber.ToString("d6"), PTSPatientLookup.PatientLookup.PatientIdTypes.Local, PT, System.Configuration.ConfigurationManager.ConnectionStrings("DefaultConnection").ConnectionString)
                Dim Patient = New Patient With {.FamilyName = BookingDetails.Patients(0).FamilyName,
                                                .Forename = BookingDetails.Patients(0).Forename,
                                                .Gender = BookingDetails.Patients(0).Gender,
                                                .LocalID = BookingDetails.Patients(0).LocalID,
                                                .NationalID = BookingDetails.Patients(0).NationalID,
                                                .NoOfItems = BookingDetails.Patients(0).NoOfItems,
                                                .NoOfItemsDispensed = BookingDetails.Patients(0).NoOfItemsDispensed,
                                                .Title = BookingDetails.Patients(0).Title,
                                                .VisitNumber = BookingDetails.Patients(0).VisitNumber}
                patients.Add(Patient)

                ' Both the navigation objects and their ids are set. The targets are now plus the
                ' type's minutes, so a TargetCompletionMins of 30 makes the target 30 minutes
                ' after creation.
                Prescription = New Prescription With {.Dispensary = dispensary, .DispensaryId = dispensary.DispensaryID, .OriginatingWardId = Ward.WardID, .PrescriptionTypeId = PT.PrescriptionTypeID, .PrinterId = DP.PrinterID,
                                                     .OriginalDispensaryId = .Dispensary.DispensaryID,
                                                     .OriginatingWard = Ward,
                                                     .CurrentWard = Ward,
                                                     .PrescriptionType = PT,
                                                     .Patients = patients,
                                                     .Printer = DP.Printer,
                                                     .Requested = DateTime.Now,
                                                     .Started = DateTime.Now,
                                                     .TargetCompletionTime = DateAdd(DateInterval.Minute, PT.TargetCompletionMins, Date.Now),
                                                     .TargetDeliveryTime = DateAdd(DateInterval.Minute, PT.TargetDeliveryMins, Now),
                                                     .StartedBy = user, .RequestedBy = user}


                ' One controller instance is reused for every post, and the WasError flag of each
                ' response decides which counter goes up.
                If pc.PostPrescription(Prescription, Nothing, Nothing, False).WasError Then
                    Failed += 1
                Else
                    Created += 1
                End If

            Next



        End Using

        ' The message reports both counters, so a run of 5 with one failure reports 4 created and
        ' 1 failed.
        Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = "", .ResponseText = "Created " & Created.ToString & "Prescriptipons successfully. Failed to Create " & Failed.ToString & " prescriptions"}

    End Function


End Class
