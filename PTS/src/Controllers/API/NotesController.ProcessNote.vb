Imports PTSModels
Imports DisplayResources = PTS.My.Resources.DisplayResources

Namespace Controllers.API
    Partial Public Class NotesController

        ''' <summary>
        ''' Records a checked note against a prescription, sends the messages the note asks for and
        ''' answers with the updated prescription.
        ''' </summary>
        Private Function ProcessNote(userId As String, recordedNote As PTSAPINote, prescription As Prescription) As PTSAPIResponse
            ' The id is copied out inside the first context so that the value assigned by
            ' SaveChanges is still available after that context is disposed.
            Dim prescriptionNoteId As Integer
            ' A prescription is passed in only by a status change posting its trigger notes; their
            ' collection or delivery is that change itself, so it is not made again.
            Dim changeStatus = prescription Is Nothing
            Using db As New ApplicationDbContext
                Dim baseNote As Note = db.GetNote(recordedNote.NoteId)
                ' Validation runs before the prescription lookup and before anything is saved. A
                ' note missing its prompted date, free text, signature or drug id is rejected, and
                ' nothing is written.
                Dim check = DoesNoteContainAllRequiredData(baseNote, recordedNote)
                If check.WasError Then Return check
                ' This lookup comes after changeStatus was taken. A note posted without a
                ' prescription therefore still counts as status-changing, even though prescription
                ' is filled in here.
                If prescription Is Nothing Then prescription = db.GetPrescriptionDetails(recordedNote.targetId, "", False)
                If prescription Is Nothing Then
                    Return New PTSAPIResponse With {.ResponseScannerText = DisplayResources.UnknownPrescriptionScanner, .ResponseText = DisplayResources.UnknownPrescription, .WasError = True}
                End If
                ' Pending marks a channel for ProcessNoteTasks to send. NotApplicable means that
                ' channel is left alone.
                Dim messageStatus = Function(send As Boolean) If(send, PrescriptionNote.NoteMessageStatus.Pending, PrescriptionNote.NoteMessageStatus.NotApplicable)
                Dim text = If(recordedNote.Text <> "", recordedNote.Text, baseNote.Text)
                ' Free text replaces every caret in the note text, or is appended after a space
                ' when there is no caret. For example, "Called ^ about stock" with "ward 4"
                ' becomes "Called ward 4 about stock", while "Called" becomes "Called ward 4".
                If recordedNote.noteFreeText <> "" Then text = If(text.Contains("^"), text.Replace("^", recordedNote.noteFreeText), text & " " & recordedNote.noteFreeText)
                ' The date is appended only for notes that prompt for one and only when a value
                ' was supplied. It is written as day/month/year with 24-hour time.
                If baseNote.PromptForDateTime AndAlso recordedNote.noteDate.HasValue Then text &= " " & recordedNote.noteDate.Value.ToString("dd/MM/yyyy HH:mm")
                ' Missing values fall back as follows: DateRecorded to server time,
                ' SignatureUserID to the recording user, SignatureType to Nothing when no
                ' signature text was typed, and empty drug ids to Nothing.
                Dim pn As New PrescriptionNote With {
                    .PrescriptionID = prescription.PrescriptionID, .NoteID = baseNote.NoteID, .RecordedByID = userId,
                    .DateRecorded = recordedNote.dateRecorded.GetValueOrDefault(Date.Now), .Text = text,
                    .DisplayOnLabel = baseNote.DisplayOnLabel, .DisplayOnTicket = baseNote.DisplayOnTicket, .FlagPatient = baseNote.FlagPatient,
                    .Icon = baseNote.Icon, .IconColour = baseNote.IconColour,
                    .PatientTextMessageStatus = messageStatus(baseNote.SendPatientTextMessage), .PatientEMailMessageStatus = messageStatus(baseNote.SendPatientEMailMessage),
                    .WardTextMessageStatus = messageStatus(baseNote.SendWardTextMessage), .WardEMailMessageStatus = messageStatus(baseNote.SendWardEMailMessage),
                    .DispensaryTextMessageStatus = messageStatus(baseNote.SendDispensaryTextMessage), .DispensaryEMailMessageStatus = messageStatus(baseNote.SendDispensaryEMailMessage),
                    .Signature = recordedNote.signatureText, .SignatureUserID = If(recordedNote.signaturePTSUserID, userId),
                    .SignatureType = If(recordedNote.signatureText <> "", recordedNote.signatureType, CType(Nothing, PrescriptionNote.SignatureTypes?)),
                    .DrugDispensedID = If(recordedNote.DrugDispensedId = "", Nothing, recordedNote.DrugDispensedId),
                    .DrugRequestedID = If(recordedNote.DrugRequestedId = "", Nothing, recordedNote.DrugRequestedId)}
                db.PrescriptionNotes.Add(pn)
                db.SaveChanges()
                prescriptionNoteId = pn.PrescriptionNoteID
            End Using
            ' This runs after the first context is closed, so the new row is committed by the time
            ' ProcessNoteTasks reloads it in its own context. changeStatus decides whether a
            ' Collection or Delivery note also moves the prescription's status.
            ProcessNoteTasks(prescriptionNoteId, changeStatus)
            Using db As New ApplicationDbContext
                ' A fresh context reads the prescription again, so the response reflects any
                ' status, target time or message status changes that ProcessNoteTasks saved.
                Return New PTSAPIResponse With {
                    .Prescription = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(prescription.PrescriptionID, "", False), "", True, "", True, False),
                    .ResponseScannerText = DisplayResources.Note & DisplayResources.SuccessfullCreationScanner,
                    .ResponseText = DisplayResources.Note & " " & DisplayResources.SuccessfullCreation, .WasError = False}
            End Using
        End Function

    End Class
End Namespace
