Imports System.Data.Entity
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Cors
Imports System.Web.Http.Description
Imports Microsoft.AspNet.Identity
Imports PTSModels
Imports PTS.My.Resources
Imports PagedList
Imports System.Collections

Partial Public Class EventsController
    Inherits System.Web.Http.ApiController

#Region "API Methods"


    '''<summary>
    '''Change the status of all prescriptions in a ward or ward group to the status passed to the method.
    '''</summary>
    ''' <param name="id">the Id of the Ward</param>
    ''' <param name="targetType">Specifies Ward or WardGroup as input for the id parameter</param>
    ''' <param name="status">the status to change to.  Collected picks the prescriptions waiting for collection, any other status picks the prescriptions in progress for the user.</param>
    ''' <param name="userId">the Id of the user for the activated event</param>
    ''' <param name="statusDate">the date that this status update is recorded as</param>
    ''' <param name="sendTriggerNotes"> a LIST of note codes to be attached to the event.</param>
    ''' <param name="userIdIsBarcode">TRUE is the userId is a barcode and should be looked up against barcodes, FALSE if it is userId Id</param>
    ''' <returns></returns>
    <HttpPost()>
    Public Function ChangeWardOrWardGroupPrescriptionsStatus(id As Integer, targetType As TargetTypes, status As Prescription.PrescriptionStatus, userId As String, statusDate As Date, sendTriggerNotes As List(Of PTSAPINote), Optional userIdIsBarcode As Boolean = False) As PTSAPIResponse
        Using _context As New ApplicationDbContext
            Dim theResponse As PTSAPIResponse = Nothing 'this gets set to non-nothing if we should exit with an error state

            Dim Notes As New List(Of Note)
            Dim validateNoteRequirements As Boolean = True

            Dim ps As IEnumerable(Of SimplePrescriptionAPI) ' list of pts to alter
            Dim theUser As PTSUser = Nothing

            If status = Prescription.PrescriptionStatus.Collected Then
                'This is a 'universal collect', collect all who are 'waiting for collection'.
                ps = _context.GetPrescriptionsOfStatusForWardOrWardGroup(id, targetType, Prescription.PrescriptionStatus.WaitingForCollection, "")
            Else
                'This is not a collect all so we need to check the status of the user and what they are allowed to do.
                'check for existance of user first.  If they have physical prresence in system then we don't need to 
                theUser = _context.GetUserDetailsFromBarcode(userId, False)

                If IsNothing(theUser) Then
                    theUser = _context.GetUserDetails(userId, False)
                End If

                If IsNothing(theUser) Then
                    theResponse = New PTSAPIResponse With {
                        .Prescription = Nothing,
                        .ResponseScannerText = DisplayResources.InvalidUserScanner,
                        .ResponseText = DisplayResources.InvalidUser,
                        .WasError = True
                    }
                    ps = Nothing

                Else
                    'get list of prescriptions
                    ps = _context.GetPrescriptionsOfStatusForWardOrWardGroup(id, targetType, Prescription.PrescriptionStatus.WaitingForDelivery, theUser.Id)
                End If

            End If
            'set required notes as we need these no matter the new status
            Dim triggers As PrescriptionTypeNote.SendTriggers = IIf(status = Prescription.PrescriptionStatus.Collected, PrescriptionTypeNote.SendTriggers.Collection, PrescriptionTypeNote.SendTriggers.Delivery)

            Try
                ' iterate through list using the ChangePrescription Status Method.

                If Not IsNothing(ps) Then
                    '  get the list of prescription types
                    Dim PrescriptionTypeIds As List(Of Integer) = (From t In ps Select t.TypeId).Distinct().ToList()
                    For Each PrescriptionTypeID In PrescriptionTypeIds
                        'and make a list of all the pts to pick notes from 
                        Dim pTNotes As List(Of Note) = _context.getNotesForPrescriptionTypeSendTrigger(PrescriptionTypeID, triggers)
                        If Not IsNothing(pTNotes) Then

                            For Each ptNote As Note In pTNotes

                                'make sure not to find them if already in the list.
                                If IsNothing(Notes.Find(Function(n As Note) n.NoteID = ptNote.NoteID)) Then
                                    'if not there add them.
                                    Notes.Add(ptNote)
                                End If
                            Next


                        End If
                        pTNotes = Nothing
                    Next

                    If Not IsNothing(Notes) AndAlso Notes.Count > 0 Then
                        If IsNothing(sendTriggerNotes) Then
                            For Each n In Notes
                                If n.PromptForDateTime = True Or n.PromptForFreeText = True Or n.PromptForSignature = True Then
                                    validateNoteRequirements = False
                                    Exit For
                                End If
                            Next
                        Else
                            For Each n In Notes
                                If n.PromptForDateTime = True Or n.PromptForFreeText = True Or n.PromptForSignature = True Then
                                    If IsNothing(sendTriggerNotes.Where(Function(sendNote) sendNote.NoteId = n.NoteID).FirstOrDefault) Then
                                        validateNoteRequirements = False
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If
                    If Not validateNoteRequirements Then
                        theResponse = New PTSAPIResponse With {
                                     .Prescription = Nothing,
                                     .ResponseScannerText = DisplayResources.NoStatusChangeNotesScanner,
                                     .ResponseText = DisplayResources.NoStatusChangeNotes,
                                     .WasError = True
                                 }
                    End If
                    If validateNoteRequirements Then


                        If userIdIsBarcode = True Then
                            Dim barcodeUser As PTSUser = _context.GetUserDetailsFromBarcode(userId, False)
                            If IsNothing(barcodeUser) Then
                                Return New PTSAPIResponse With {
                                    .Prescription = Nothing,
                                    .ResponseScannerText = DisplayResources.InvalidUserScanner,
                                    .ResponseText = DisplayResources.InvalidUser,
                                    .WasError = True
                                }
                            End If
                            userId = barcodeUser.Id
                            'convert signed by barcodes ti puids
                            If Not IsNothing(sendTriggerNotes) Then
                                For Each n In sendTriggerNotes
                                    If n.signaturePTSUserID <> "" Then
                                        n.signaturePTSUserID = _context.GetUserDetailsFromBarcode(n.signaturePTSUserID, False).Id
                                    End If
                                Next
                            End If

                        End If

                        For Each p In ps
                            Dim thePrescription As Prescription = _context.GetPrescriptionDetails(p.PrescriptionId, "", False)
                            'get the pt

                            If thePrescription.PrescriptionType.ExcludeFromGroupCollection = False Then

                                Dim pResponse As PTSAPIResponse = ChangePrescriptionStatus(thePrescription, status, statusDate, userId, 0, sendTriggerNotes, False, False, False)
                                If IsNothing(theResponse) OrElse Not theResponse.WasError Then
                                    theResponse = pResponse
                                End If
                                _context.SaveChanges()
                            End If
                        Next
                    End If
                End If
                If IsNothing(theResponse) Then
                    theResponse = New PTSAPIResponse With {
                        .Prescription = Nothing,
                        .ResponseScannerText = DisplayResources.NoSearchResults,
                        .ResponseText = DisplayResources.NoSearchResults,
                        .WasError = True
                    }
                End If
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch
                End Try
                theResponse = New PTSAPIResponse With {
                    .Prescription = Nothing,
                    .ResponseScannerText = ex.Message,
                    .ResponseText = ex.Message,
                    .WasError = True
                }
            End Try

            Return theResponse


        End Using
    End Function

    ''' <summary>
    ''' Change the Status of a Prescription.
    ''' </summary>
    ''' <param name="prescriptionId">Id of the Prescription whose status is changing</param>
    ''' <param name="status">the new Status to change the prescription to</param>
    ''' <param name="userId">the Id of the User for the Activated Event</param>
    ''' <param name="statusDate">the dateTime that this status update is recorded against</param>
    ''' <param name="sendTriggerNotes">a  <see cref="List(Of PTSAPINote)"/> list of notes to be attached to the event. It can be a string containing
    ''' the one character note code.</param>
    ''' <param name="userIdIsBarcode">Optional: TRUE is the UserId passed in is a barcode requiring a lookup, FALSE if it is the UserId</param>
    ''' <param name="BypassRequiredNotes">Optional:  </param>
    ''' <param name="printLabels"></param>
    ''' <param name="DontUseAutomatedDefault"></param>
    ''' <param name="SuspendDuration"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' A user cannot collect or deliver their own preparations.  As such if a user wishes to collect or deliver their own prepared PTs a different UserID 
    ''' must be supplied from theactivating user to alow this.
    ''' </remarks>
    <HttpPost()>
    Public Function ChangePrescriptionStatus(prescriptionId As Integer, status As Prescription.PrescriptionStatus, userId As String, statusDate As Date, sendTriggerNotes As List(Of PTSAPINote), Optional userIdIsBarcode As Boolean = False, Optional BypassRequiredNotes As Boolean = False, Optional printLabels As Boolean = False, Optional DontUseAutomatedDefault As Boolean = False, Optional SuspendDuration As Integer = 0) As PTSAPIResponse

        Using _context As New ApplicationDbContext

            Dim theResponse As PTSAPIResponse = Nothing
            Dim thePrescription As Prescription = _context.GetPrescriptionDetails(prescriptionId, "", False)
            Dim Notes As List(Of Note) = Nothing
            Dim validateNoteRequirements As Boolean = True
            Dim statusHasChanged As Boolean = False


            Try
                'check user is allocated to a ward for collect and deliver PTS
                If status = Prescription.PrescriptionStatus.Cancelled Or
                    status = Prescription.PrescriptionStatus.Collected Or
                    status = Prescription.PrescriptionStatus.Delivered Or
                    status = Prescription.PrescriptionStatus.Suspended Then
                    Dim activeUser As PTSUser
                    If userIdIsBarcode Then
                        activeUser = _context.GetUserDetailsFromBarcode(userId, False)
                    Else
                        activeUser = _context.GetUserDetails(userId, False)
                    End If
                    If Not IsNothing(activeUser) Then


                        Select Case status
                            Case Prescription.PrescriptionStatus.Cancelled
                                theResponse = CanUserCancel(activeUser)
                            Case Prescription.PrescriptionStatus.Collected
                                theResponse = CanUserCollect(activeUser, thePrescription)
                            Case Prescription.PrescriptionStatus.Delivered
                                theResponse = CanUserDeliver(activeUser, thePrescription)
                            Case Prescription.PrescriptionStatus.Suspended
                                theResponse = CanUserSuspend(activeUser)
                        End Select
                        If theResponse.WasError Then
                            If theResponse.ResponseText = DisplayResources.UserNotAllocatedToWard Then
                                'write event to track this.
                                RecordUserNotAllocatedToWardMessage(thePrescription, activeUser, status)
                                'prep the response to the requesting app
                                theResponse = New PTSAPIResponse() With {.Prescription = _context.GetSimplePrescriptionDetails(thePrescription, "", True, "", False, False), .ResponseScannerText = DisplayResources.InvalidUserScanner, .ResponseText = DisplayResources.UserNotAllocatedToWard, .WasError = True}
                            Else

                                theResponse = New PTSAPIResponse() With {.Prescription = _context.GetSimplePrescriptionDetails(thePrescription, "", True, "", False, False), .ResponseScannerText = DisplayResources.InvalidUserScanner, .ResponseText = DisplayResources.ActivityNoPermission.Replace("{0}", activeUser.Name).Replace("{1}", IIf(status = Prescription.PrescriptionStatus.Collected, DisplayResources.Collection, DisplayResources.Delivery)), .WasError = True}

                            End If

                            Return theResponse
                        End If

                    Else
                        theResponse = New PTSAPIResponse() With {.Prescription = _context.GetSimplePrescriptionDetails(thePrescription, "", True, "", False, False), .ResponseScannerText = DisplayResources.InvalidUserScanner, .ResponseText = DisplayResources.InvalidUser, .WasError = True}
                        Return theResponse
                    End If
                End If
                'set required notes as we need these no matter the new status
                If BypassRequiredNotes = True Then
                    validateNoteRequirements = True
                    Notes = Nothing 'stops later null checking from failing.
                Else
                    If status = Prescription.PrescriptionStatus.Incomplete Then
                        Notes = _context.getNotesForPrescriptionTypeSendTrigger(thePrescription.PrescriptionTypeId, PrescriptionTypeNote.SendTriggers.Restart)
                    ElseIf status = Prescription.PrescriptionStatus.Collected Then
                        Notes = _context.getNotesForPrescriptionTypeSendTrigger(thePrescription.PrescriptionTypeId, PrescriptionTypeNote.SendTriggers.Collection)
                    ElseIf status = Prescription.PrescriptionStatus.Delivered Then
                        Notes = _context.getNotesForPrescriptionTypeSendTrigger(thePrescription.PrescriptionTypeId, PrescriptionTypeNote.SendTriggers.Delivery)
                    End If
                End If

                'if we have required notes check for them.
                If Not IsNothing(Notes) AndAlso Notes.Count > 0 Then
                    'if we ahve and are not passed any in error
                    If IsNothing(sendTriggerNotes) Then
                        For Each n As Note In Notes
                            If n.PromptForDateTime = True Or n.PromptForFreeText = True Or n.PromptForSignature = True Then
                                validateNoteRequirements = False
                                Exit For
                            End If
                        Next
                    Else
                        For Each n As Note In Notes
                            If n.PromptForDateTime = True Or n.PromptForFreeText = True Or n.PromptForSignature = True Or n.ChangeRequestedDate = True Or n.ChangeRequiredDate = True Then
                                If IsNothing(sendTriggerNotes.Where(Function(sendNote) sendNote.NoteId = n.NoteID).FirstOrDefault) Then
                                    validateNoteRequirements = False
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
                'if we need note check failed then exit the function
                If validateNoteRequirements = False Then
                    theResponse = New PTSAPIResponse With {
                        .Prescription = _context.GetSimplePrescriptionDetails(thePrescription, "", True, "", False, False),
                        .ResponseScannerText = DisplayResources.NoStatusChangeNotesScanner,
                        .ResponseText = DisplayResources.NoStatusChangeNotes,
                        .WasError = True
                    }
                    Return theResponse
                End If

                'if not then carry on as normal.
                If userIdIsBarcode = True Then
                    Dim barcodeUser As PTSUser = _context.GetUserDetailsFromBarcode(userId, False)
                    If IsNothing(barcodeUser) Then
                        theResponse = New PTSAPIResponse() With {.Prescription = _context.GetSimplePrescriptionDetails(thePrescription, "", True, "", False, False), .ResponseScannerText = DisplayResources.InvalidUserScanner, .ResponseText = DisplayResources.InvalidUser, .WasError = True}
                        Return theResponse
                    End If
                    userId = barcodeUser.Id
                    'convert signed by barcodes ti puids
                    If Not IsNothing(sendTriggerNotes) Then
                        For Each n In sendTriggerNotes
                            If n.signaturePTSUserID <> "" Then
                                n.signaturePTSUserID = _context.GetUserDetailsFromBarcode(n.signaturePTSUserID, False).Id
                            End If
                        Next
                    End If
                End If

                Select Case status
                    Case Prescription.PrescriptionStatus.Collected 'we havent collected, create a fake collection for tracking purposes
                        If thePrescription.Status <> Prescription.PrescriptionStatus.WaitingForCollection Then
                            'if we have ot been collected created a false collection.
                            statusHasChanged = True
                        End If
                    Case Prescription.PrescriptionStatus.Delivered
                        If thePrescription.Status <> Prescription.PrescriptionStatus.WaitingForDelivery Then
                            If thePrescription.Status = Prescription.PrescriptionStatus.WaitingForCollection And BypassRequiredNotes = True Then
                                statusHasChanged = False
                            Else
                                statusHasChanged = True
                            End If
                        End If
                    Case Prescription.PrescriptionStatus.Pending
                        If thePrescription.Status <> Prescription.PrescriptionStatus.Incomplete Then
                            statusHasChanged = True
                        Else
                            'check the last event to see if status change is needed.

                            Dim pendingEvent As [Event] = thePrescription.Events.OrderBy(Function(e) e.EventID).Select(Function(e) e).LastOrDefault
                            Dim lastActivity As Integer = thePrescription.PrescriptionType.PrescriptionTypeScanningSequences.OrderBy(Function(e) e.Sequence).Select(Function(e) e.ActivityId).LastOrDefault
                            If pendingEvent.ActivityID <> lastActivity Then
                                statusHasChanged = True
                            End If
                        End If
                End Select

                'process the status change request, passing the notes so they are attached to the event.
                theResponse = ChangePrescriptionStatus(thePrescription, status, statusDate, userId, SuspendDuration, sendTriggerNotes, printLabels, BypassRequiredNotes, DontUseAutomatedDefault)

                _context.SaveChanges()


                'fake an activity note to show status changes where none have occured.
                If statusHasChanged = True Then
                    'create a note
                    Dim faker As PTSAPINote = New PTSAPINote With {
                        .dateRecorded = New Date?(statusDate),
                        .targetId = New Integer?(prescriptionId),
                        .targetType = PTSModels.TargetTypes.Prescription,
                        .userBarcode = _context.GetUserDetails(userId, False)?.UserName
                        }

                    Select Case status
                        Case Prescription.PrescriptionStatus.Incomplete
                            faker = Nothing
                        Case Prescription.PrescriptionStatus.Pending
                            faker.Note = _context.GetSystemNote(ApplicationDbContext.SystemNotes.SYSFIXEDCOMPLETION)
                        Case Prescription.PrescriptionStatus.Collected
                            faker.Note = _context.GetSystemNote(ApplicationDbContext.SystemNotes.SYSMANUALCOLLECT)
                        Case Prescription.PrescriptionStatus.Delivered
                            faker.Note = _context.GetSystemNote(ApplicationDbContext.SystemNotes.SYSMANUALDELIVER)
                    End Select
                    If Not IsNothing(faker) Then

                        faker.NoteId = faker.Note.NoteID
                        faker.Text = faker.Note.AbbreviatedText

                        Try
                            Dim notesControler As New Controllers.API.NotesController
                            notesControler.PostNote(faker)
                        Catch ex As Exception
                            Try
                                Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                            Catch
                            End Try

                        End Try
                    End If

                End If
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch
                    ' do nothing, we exit back to the client with the api response built below
                End Try
                theResponse = New PTSAPIResponse() With {.Prescription = _context.GetSimplePrescriptionDetails(thePrescription, "", True, "", False, False), .ResponseScannerText = ex.Message, .ResponseText = ex.Message, .WasError = True}
            End Try
            Return theResponse
        End Using
    End Function


#End Region

    
End Class
