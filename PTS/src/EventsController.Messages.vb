' Records audit notes against prescriptions after bagging, dispensary, ward, type, item-count and
' to-follow events, and when a user not allocated to a ward collects or delivers. It also checks
' whether a user may bag. Each recorder opens its own ApplicationDbContext, loads a system note
' template by its SystemNotes key and builds PTSAPINote objects, often filling the template's {0},
' {1}… placeholders. It then hands them to a fresh NotesController. Exceptions raised inside each
' recorder's Try are reported to Elmah and swallowed, so a failed note does not fail the event
' that triggered it, and the context is disposed in a Finally.
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports System.Data.Entity
Imports System.Web
Imports System.Security.Claims
Imports System.Collections.Generic
Imports PTSModels
Imports Swashbuckle.Swagger.Annotations
Imports PTSPatientLookup

Partial Public Class EventsController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Writes one note per affected prescription after a dispensary change. A Prescription target
    ''' gets a single note, while a Bag target gets one note for each prescription that
    ''' GetPrescriptionsInBag returns for the bag id. Any other target type leaves NoteList empty,
    ''' so nothing is posted.
    ''' </summary>
    Private Sub RecordDispensaryChangeMessage(ChangeResponse As PTSModels.PTSAPIResponse, ByVal recordedEvent As PTSModels.PTSAPIEvent, originalDispensary As PTSModels.Dispensary)
        Dim CreateNote As Boolean = True
        Dim NotesCont As New PTS.Controllers.API.NotesController
        Dim aNoteToPost As PTSModels.Note
        Dim NewNote As PTSModels.PTSAPINote
        Dim NoteList As New List(Of PTSModels.PTSAPINote)
        Dim db As New PTSModels.ApplicationDbContext

        Try
            'DTA-840 DTA-822 not always just a presciption, could be a bag
            If recordedEvent.targetType = PTSModels.TargetTypes.Prescription Then
                ' On error the response text is stored unchanged, and only the template id marks
                ' it as a failure.
                If ChangeResponse.WasError Then
                    If CreateNote = True Then
                        aNoteToPost = db.GetSystemNote(PTSModels.ApplicationDbContext.SystemNotes.SYSCHANGEDISPENSARYERROR)
                        NoteList.Add(New PTSModels.PTSAPINote With {.dateRecorded = recordedEvent.dateRecorded, .NoteId = aNoteToPost.NoteID, .Text = ChangeResponse.ResponseText, .targetId = recordedEvent.targetId, .targetType = PTSModels.TargetTypes.Prescription, .userBarcode = recordedEvent.userBarcode})
                    End If
                Else
                    aNoteToPost = db.GetSystemNote(PTSModels.ApplicationDbContext.SystemNotes.SYSCHANGEDISPENSARYOK)
                    ' ResponseText acts as the template here: {0} becomes the original dispensary
                    ' and {1} the new one taken from ChangeResponse.Prescription. For example,
                    ' "Moved from {0} to {1}" with "Main" and "Satellite" gives "Moved from Main
                    ' to Satellite". A successful response must therefore carry a Prescription, or
                    ' the resulting exception is logged and no note is posted.
                    NoteList.Add(New PTSModels.PTSAPINote With {.dateRecorded = recordedEvent.dateRecorded, .NoteId = aNoteToPost.NoteID, .Text = ChangeResponse.ResponseText.Replace("{0}", originalDispensary.Description).Replace("{1}", ChangeResponse.Prescription.DispensaryDescription), .targetId = recordedEvent.targetId, .targetType = PTSModels.TargetTypes.Prescription, .userBarcode = recordedEvent.userBarcode})
                End If
            ElseIf recordedEvent.targetType = PTSModels.TargetTypes.Bag Then
                ' Every note below targets an individual prescription rather than the bag, so each
                ' prescription's history shows the change.
                Dim subList As List(Of PTSModels.Prescription) = db.GetPrescriptionsInBag(recordedEvent.targetId, True)
                If ChangeResponse.WasError Then
                    If CreateNote = True Then
                        aNoteToPost = db.GetSystemNote(PTSModels.ApplicationDbContext.SystemNotes.SYSCHANGEDISPENSARYERROR)
                        For Each pres As Prescription In subList
                            NoteList.Add(New PTSModels.PTSAPINote With {.dateRecorded = recordedEvent.dateRecorded, .NoteId = aNoteToPost.NoteID, .Text = ChangeResponse.ResponseText, .targetId = pres.PrescriptionId, .targetType = PTSModels.TargetTypes.Prescription, .userBarcode = recordedEvent.userBarcode})
                        Next
                    End If
                Else
                    aNoteToPost = db.GetSystemNote(PTSModels.ApplicationDbContext.SystemNotes.SYSCHANGEDISPENSARYOK)
                    For Each pres As PTSModels.Prescription In subList
                        ' The new dispensary text comes from the single
                        ' ChangeResponse.Prescription, so every prescription in the bag gets the
                        ' same wording.
                        NoteList.Add(New PTSModels.PTSAPINote With {.dateRecorded = recordedEvent.dateRecorded, .NoteId = aNoteToPost.NoteID, .Text = ChangeResponse.ResponseText.Replace("{0}", originalDispensary.Description).Replace("{1}", ChangeResponse.Prescription.DispensaryDescription), .targetId = pres.PrescriptionId, .targetType = PTSModels.TargetTypes.Prescription, .userBarcode = recordedEvent.userBarcode})
                    Next

                End If
            End If
            ' Notes are posted in list order, and an exception from one PostNote skips every note
            ' after it.
            For Each oneNote As PTSModels.PTSAPINote In NoteList
                NotesCont.PostNote(oneNote)
            Next
        Catch ex As Exception
            ' The inner Try keeps a failure in Elmah itself from escaping the recorder.
            Try
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            Catch

            End Try

        Finally
            If Not db Is Nothing Then
                db.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Posts one note on the prescription naming its old and new type descriptions. The note takes
    ''' the current time because there is no event date to copy.
    ''' </summary>
    Private Sub RecordPrescriptionTypeChangeMessage(ByVal PrescriptionId As Integer, oldTypeId As Integer, newTypeId As Integer, ByVal UserBarcode As String)
        Dim notesController = New PTS.Controllers.API.NotesController()
        Try
            Dim noteToPost As PTSModels.PTSAPINote
            Dim aNoteToPost As PTSModels.Note
            Dim db = New PTSModels.ApplicationDbContext

            ' The inner Try/Finally disposes the context, and the outer Catch logs any failure,
            ' including those from the lookups.
            Try
                Dim OriginalType As PTSModels.PrescriptionType = db.GetPrescriptionType(oldTypeId)
                Dim updatedType As PTSModels.PrescriptionType = db.GetPrescriptionType(newTypeId)
                aNoteToPost = db.GetSystemNote(PTSModels.ApplicationDbContext.SystemNotes.SYSCHANGETYPE)
                ' {0} is the old type's description and {1} the new one's, both substituted into
                ' the template's AbbreviatedText.
                noteToPost = New PTSModels.PTSAPINote With {.NoteId = aNoteToPost.NoteID, .dateRecorded = Date.Now(), .targetId = PrescriptionId, .targetType = PTSModels.TargetTypes.Prescription, .Text = aNoteToPost.AbbreviatedText.Replace("{0}", OriginalType.Description).Replace("{1}", updatedType.Description), .userBarcode = UserBarcode}

                If Not IsNothing(noteToPost) Then
                    notesController.PostNote(noteToPost)
                End If
            Finally
                If Not db Is Nothing Then
                    db.Dispose()
                End If
            End Try
        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            Catch

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Links two prescriptions when items are passed from one to another by posting a note on each.
    ''' Each note's text is wrapped in an anchor whose onclick opens the other prescription, so
    ''' either record can navigate to its partner.
    ''' </summary>
    Private Sub RecordToFollowMessage(FromPrescription As PTSModels.SimplePrescriptionAPI, ToPrescription As PTSModels.SimplePrescriptionAPI, NoOfItems As Integer, ByVal UserBarcode As String)
        Dim notesController = New PTS.Controllers.API.NotesController()
        Try
            Dim noteToPost1 As PTSModels.PTSAPINote
            Dim noteToPost2 As PTSModels.PTSAPINote
            Dim aNoteToPost1 As PTSModels.Note
            Dim aNoteToPost2 As PTSModels.Note
            Dim db = New PTSModels.ApplicationDbContext

            Try
                aNoteToPost1 = db.GetSystemNote(PTSModels.ApplicationDbContext.SystemNotes.SYSTOFOLLOWFROM)
                aNoteToPost2 = db.GetSystemNote(PTSModels.ApplicationDbContext.SystemNotes.SYSTOFOLLOWTO)
                ' Each type supplies the item wording for its own prescription's note: the From
                ' note uses OriginalType and the To note uses updatedType.
                Dim OriginalType As PTSModels.PrescriptionType = db.GetPrescriptionType(FromPrescription.TypeId)
                Dim updatedType As PTSModels.PrescriptionType = db.GetPrescriptionType(ToPrescription.TypeId)

                ' Placeholders: {0} is the item count, and {1} is the item description with "s"
                ' appended when the count is over one, so 3 and "bottle" give "3 bottles" while 1
                ' gives "1 bottle". {2} and {3} are the other prescription's type description and
                ' id.
                noteToPost1 = New PTSModels.PTSAPINote With {.dateRecorded = Date.Now(), .NoteId = aNoteToPost1.NoteID, .Text = "<a href='' style='color: white;' onclick='showPrescriptionDetails(" & ToPrescription.PrescriptionId & ");return false;'>" & aNoteToPost1.AbbreviatedText.Replace("{0}", NoOfItems.ToString).Replace("{1}", If(NoOfItems > 1, OriginalType.ItemsDescription & "s", OriginalType.ItemsDescription)).Replace("{2}", ToPrescription.TypeDescription).Replace("{3}", ToPrescription.PrescriptionId) & "</a>", .targetId = FromPrescription.PrescriptionId, .targetType = PTSModels.TargetTypes.Prescription, .userBarcode = UserBarcode}
                noteToPost2 = New PTSModels.PTSAPINote With {.dateRecorded = Date.Now(), .NoteId = aNoteToPost2.NoteID, .Text = "<a href='' style='color: white;' onclick='showPrescriptionDetails(" & FromPrescription.PrescriptionId & ");return false;'>" & aNoteToPost2.AbbreviatedText.Replace("{0}", NoOfItems.ToString).Replace("{1}", If(NoOfItems > 1, updatedType.ItemsDescription & "s", updatedType.ItemsDescription)).Replace("{2}", FromPrescription.TypeDescription).Replace("{3}", FromPrescription.PrescriptionId) & "</a>", .targetId = ToPrescription.PrescriptionId, .targetType = PTSModels.TargetTypes.Prescription, .userBarcode = UserBarcode}

                If Not IsNothing(noteToPost1) Then
                    ' The From note is posted first, so if it throws, the To note is never posted.
                    notesController.NoteWithPrescription(noteToPost1, Nothing, False)
                End If
                If Not IsNothing(noteToPost2) Then
                    notesController.NoteWithPrescription(noteToPost2, Nothing, False)
                End If
            Finally
                If Not db Is Nothing Then
                    db.Dispose()
                End If
            End Try
        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            Catch

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Posts one note after a ward change, choosing the error or OK template by WasError. In both
    ''' cases the response text is stored unchanged. The target is always recorded as a Prescription
    ''' with the event's targetId.
    ''' </summary>
    Private Sub RecordWardChangeMessage(ChangeResponse As PTSModels.PTSAPIResponse, ByVal recordedEvent As PTSModels.PTSAPIEvent)
        Dim CreateNote As Boolean = True
        Dim NotesCont As New PTS.Controllers.API.NotesController
        Dim aNoteToPost As PTSModels.Note
        Dim NewNote As PTSModels.PTSAPINote = Nothing
        Dim db As New PTSModels.ApplicationDbContext

        Try
            If ChangeResponse.WasError Then
                If CreateNote = True Then
                    aNoteToPost = db.GetSystemNote(PTSModels.ApplicationDbContext.SystemNotes.SYSCHANGEDWARDERROR)
                    NewNote = (New PTSModels.PTSAPINote With {.dateRecorded = recordedEvent.dateRecorded, .NoteId = aNoteToPost.NoteID, .Text = ChangeResponse.ResponseText, .targetId = recordedEvent.targetId, .targetType = PTSModels.TargetTypes.Prescription, .userBarcode = recordedEvent.userBarcode})
                End If
            Else
                aNoteToPost = db.GetSystemNote(PTSModels.ApplicationDbContext.SystemNotes.SYSCHANGEDWARDOK)
                NewNote = (New PTSModels.PTSAPINote With {.dateRecorded = recordedEvent.dateRecorded, .NoteId = aNoteToPost.NoteID, .Text = ChangeResponse.ResponseText, .targetId = recordedEvent.targetId, .targetType = PTSModels.TargetTypes.Prescription, .userBarcode = recordedEvent.userBarcode})
            End If
            If Not IsNothing(NewNote) Then
                NotesCont.PostNote(NewNote)
            End If


        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            Catch

            End Try

        Finally
            If Not db Is Nothing Then
                db.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Posts one note on the prescription after a bagging event. In these events activityId holds
    ''' the bag id and targetId holds the prescription id.
    ''' </summary>
    Private Sub RecordBaggingMessage(baggingResponse As PTSModels.PTSAPIResponse, ByVal recordedEvent As PTSModels.PTSAPIEvent)
        Dim CreateNote As Boolean = True
        Dim NotesCont As New PTS.Controllers.API.NotesController
        Dim aNoteToPost As PTSModels.Note
        Dim NewNote As PTSModels.PTSAPINote = Nothing
        Dim aBag As PTSModels.Bag
        ' The resource text is the template for error notes, and its "#" is replaced by the bag's
        ' name below.
        Dim NoteText As String = My.Resources.DisplayResources.BagErrorNotification

        Dim db As New PTSModels.ApplicationDbContext

        Try
            If baggingResponse.WasError Then
                If CreateNote = True Then
                    aNoteToPost = db.GetSystemNote(PTSModels.ApplicationDbContext.SystemNotes.SYSBAGERROR)
                    aBag = db.GetBag(recordedEvent.activityId)
                    ' Appends the ward list in brackets only when the description doesn't already
                    ' contain it. For example, Description "Bag 12" with WardList "W4" gives "Bag
                    ' 12 (W4)", while a description already containing "W4" is used as is.
                    If aBag.Description.Contains(aBag.WardList) Then
                        NoteText = NoteText.Replace("#", aBag.Description)
                    Else
                        NoteText = NoteText.Replace("#", aBag.Description & " (" & aBag.WardList & ")")
                    End If
                    NewNote = (New PTSModels.PTSAPINote With {.dateRecorded = recordedEvent.dateRecorded, .NoteId = aNoteToPost.NoteID, .Text = NoteText, .targetId = recordedEvent.targetId, .targetType = PTSModels.TargetTypes.Prescription, .userBarcode = recordedEvent.userBarcode})
                End If
            Else

                ' Success is split by comparing the response text exactly with the AddedToBag
                ' resource. Any other successful response is recorded as a removal from the bag.
                If baggingResponse.ResponseText = My.Resources.DisplayResources.AddedToBag Then
                    aNoteToPost = db.GetSystemNote(PTSModels.ApplicationDbContext.SystemNotes.SYSBAGOK)
                    ' The bag is loaded again here to append its description after the "added"
                    ' wording.
                    NewNote = (New PTSModels.PTSAPINote With {.dateRecorded = recordedEvent.dateRecorded, .NoteId = aNoteToPost.NoteID, .Text = My.Resources.DisplayResources.AddedToBag & ": " & db.GetBag(recordedEvent.activityId).Description, .targetId = recordedEvent.targetId, .targetType = PTSModels.TargetTypes.Prescription, .userBarcode = recordedEvent.userBarcode})
                Else
                    aNoteToPost = db.GetSystemNote(PTSModels.ApplicationDbContext.SystemNotes.SYSBAGREMOVED)
                    NewNote = (New PTSModels.PTSAPINote With {.dateRecorded = recordedEvent.dateRecorded, .NoteId = aNoteToPost.NoteID, .Text = My.Resources.DisplayResources.RemovedFromBag, .targetId = recordedEvent.targetId, .targetType = PTSModels.TargetTypes.Prescription, .userBarcode = recordedEvent.userBarcode})
                End If
            End If

            If Not IsNothing(NewNote) Then
                NotesCont.PostNote(NewNote)
            End If

        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            Catch

            End Try

        Finally
            If Not db Is Nothing Then
                db.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Posts one note on the prescription recording the change in its item count. For example, with
    ''' a template "Items changed from {0} to {1}", going from 2 to 5 reads "Items changed from 2 to
    ''' 5".
    ''' </summary>
    Private Sub RecordNoOfItemsChangedMessage(ByVal Prescription As SimplePrescriptionAPI, ByVal oldNoOfItems As Integer, ByVal newNoOfItems As Integer, ByVal UserBarcode As String)
        Dim notesController = New PTS.Controllers.API.NotesController()
        Try
            Dim noteToPost As PTSModels.PTSAPINote
            Dim aNoteToPost As PTSModels.Note
            Dim db = New PTSModels.ApplicationDbContext

            Try
                aNoteToPost = db.GetSystemNote(PTSModels.ApplicationDbContext.SystemNotes.SYSCHANGENOITEMSDISP)
                noteToPost = New PTSModels.PTSAPINote With {.dateRecorded = Date.Now(), .NoteId = aNoteToPost.NoteID, .Text = aNoteToPost.AbbreviatedText.Replace("{0}", oldNoOfItems.ToString).Replace("{1}", newNoOfItems.ToString), .targetId = Prescription.PrescriptionId, .targetType = PTSModels.TargetTypes.Prescription, .userBarcode = UserBarcode}

                If Not IsNothing(noteToPost) Then
                    notesController.PostNote(noteToPost)
                End If
            Finally
                If Not db Is Nothing Then
                    db.Dispose()
                End If
            End Try
        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            Catch

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Friend rather than Private, so code elsewhere in the assembly can record a collection or
    ''' delivery attempt by a user who is not allocated to the prescription's ward. The note's
    ''' userBarcode is the user's UserName.
    ''' </summary>
    Friend Sub RecordUserNotAllocatedToWardMessage(ByVal Prescription As Prescription, ByVal usr As PTSUser, status As Prescription.PrescriptionStatus)
        Dim notesController = New PTS.Controllers.API.NotesController()
        Try
            Dim noteToPost As PTSModels.PTSAPINote
            Dim aNoteToPost As PTSModels.Note
            Dim db = New PTSModels.ApplicationDbContext

            Try

                ' Only Collected uses the collection-error template, and every other status is
                ' treated as a delivery.
                If status = Prescription.PrescriptionStatus.Collected Then
                    aNoteToPost = db.GetSystemNote(PTSModels.ApplicationDbContext.SystemNotes.SYSCOLLECTIONERROR)
                    noteToPost = New PTSModels.PTSAPINote With {.dateRecorded = Date.Now(), .NoteId = aNoteToPost.NoteID, .Text = aNoteToPost.AbbreviatedText.Replace("{0}", usr.Name).Replace("{1}", Prescription.CurrentWard.Description), .targetId = Prescription.PrescriptionID, .targetType = PTSModels.TargetTypes.Prescription, .userBarcode = usr.UserName}
                Else
                    aNoteToPost = db.GetSystemNote(PTSModels.ApplicationDbContext.SystemNotes.SYSDELIVERYERROR)
                    ' Besides the user name ({0}) and ward ({1}), the delivery template takes {2}:
                    ' the WardIfMissing resource with its own {0} replaced by the user's
                    ' DispOrWardList.
                    noteToPost = New PTSModels.PTSAPINote With {.dateRecorded = Date.Now(), .NoteId = aNoteToPost.NoteID, .Text = aNoteToPost.AbbreviatedText.Replace("{0}", usr.Name).Replace("{1}", Prescription.CurrentWard.Description).Replace("{2}", My.Resources.DisplayResources.WardIfMissing.Replace("{0}", usr.DispOrWardList)), .targetId = Prescription.PrescriptionID, .targetType = PTSModels.TargetTypes.Prescription, .userBarcode = usr.UserName}
                End If

                If Not IsNothing(noteToPost) Then
                    notesController.PostNote(noteToPost)
                End If
            Finally
                If Not db Is Nothing Then
                    db.Dispose()
                End If
            End Try
        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            Catch

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Decides whether a user may bag, returning a response whose WasError carries the answer.
    ''' Callers get a message for both display and scanner on refusal.
    ''' </summary>
    Private Overloads Function CanUserBag(usr As PTSUser) As PTSAPIResponse
        Dim OKResponse As PTSAPIResponse = Nothing

        ' A user counts as locked out only while lockout is enabled and the lockout end lies in
        ' the future.
        Dim lockedOutData = usr.LockoutEndDateUtc > Date.UtcNow And usr.LockoutEnabled

        ' if the user doesn't have the right claims discard out now
        If lockedOutData Then
            Dim errorResponse As New PTSModels.PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.InvalidUserScanner, .ResponseText = My.Resources.DisplayResources.InvalidUser, .WasError = True}
            Return errorResponse
        Else
            'For the moment, ADMIN users cannot bag.
            'DTA-1183
            If usr.Claims.Where(Function(c) c.ClaimType = "BAG").Select(Function(c) c.ClaimValue).FirstOrDefault <> "True" Then
                Dim errorResponse As New PTSModels.PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.InvalidUserScanner, .ResponseText = My.Resources.DisplayResources.InvalidUser, .WasError = True}
                Return errorResponse
            Else
                ' On success the scanner text is empty, so nothing is shown on the scanner.
                Dim successResponse As New PTSModels.PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = "", .ResponseText = "User can Bag", .WasError = False}
                Return successResponse
            End If
        End If

        Return OKResponse
    End Function


End Class
