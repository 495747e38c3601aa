' Builds an HTML fragment of status badges showing how one prescription note's messages fared, for
' a page to embed next to that note. GetPrescriptionMessageLabels loads the note by its ID and
' then checks six delivery statuses in a fixed sequence: patient e-mail, patient text, ward
' e-mail, ward text, dispensary e-mail and dispensary text. Each status that is not NotApplicable
' and matches one of the listed cases appends one Bootstrap-style span with a line break before
' it, so the badges stack vertically in that sequence. The visible wording comes from
' DisplayResources with the recipient word put in place of a tilde placeholder, and failure badges
' carry the failure reason as a tooltip.
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)


    ''' <summary>
    ''' Returns an HTML string, never Nothing. It is empty when no note has the given ID, when all
    ''' six statuses are NotApplicable, or when every status holds a value outside the listed cases,
    ''' because no Select Case below has a Case Else. Otherwise it is one or more spans, each led by
    ''' "&lt;br/&gt;", so the first badge already starts on a new line when the result is appended
    ''' after other content.
    ''' </summary>
    Private Function GetPrescriptionMessageLabels(prescriptionNoteID As Integer) As String
        ' Starts empty and is only ever appended to. None of the six blocks resets it, so the
        ' final order of badges equals the order of the blocks.
        Dim result As String = ""
        ' The filter runs against PrescriptionNotes on every call, so each call costs one lookup.
        ' FirstOrDefault yields Nothing rather than throwing when no row matches, and if several
        ' rows matched, only the first one returned would be used.
        Dim note = PrescriptionNotes.Where(Function(n) n.PrescriptionNoteID = prescriptionNoteID).FirstOrDefault
        ' Guards every property read below. Without it, an unknown ID would raise a null reference
        ' on the first status check instead of returning the empty string.
        If Not IsNothing(note) Then

            ' The Select Case alone would also add nothing for NotApplicable, since it has no case
            ' for that value. The outer If therefore just marks which channels take part.
            If note.PatientEMailMessageStatus <> PrescriptionNote.NoteMessageStatus.NotApplicable Then
                ' Patient e-mail channel. The six SendFailed cases share one visible text,
                ' NoteMessageSendFailedEMail with "~" replaced by the Patient resource, and differ
                ' only in the tooltip title that names the reason. Sent and Pending get no
                ' tooltip.
                Select Case note.PatientEMailMessageStatus
                    ' Failure badges use label-danger plus data-toggle and data-placement
                    ' attributes. Bootstrap's tooltip script reads these to show the title text
                    ' below the badge once tooltips are initialised on the page.
                    Case PrescriptionNote.NoteMessageStatus.SendFailedAPISettingsError
                        ' Replace swaps every "~" in the resource text for the recipient word. For
                        ' example, a resource reading "~ e-mail failed" would render as the
                        ' Patient resource followed by " e-mail failed". A resource without "~" is
                        ' shown unchanged.
                        result = result + "<br/><span class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusAPISettingsError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Patient) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedInvalidEMail
                        result = result + "<br/><span class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusInvalidEMail + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Patient) + "</span>"
                    ' An invalid-number reason is still rendered on an e-mail channel, using the
                    ' same e-mail failure text with the number tooltip. Every failure reason is
                    ' accepted on every one of the six channels.
                    Case PrescriptionNote.NoteMessageStatus.SendFailedInvalidNumber
                        ' HTML attribute names are case-insensitive, so "Class" here and "class"
                        ' elsewhere produce the same styling.
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusInvalidNumber + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Patient) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                        result = result + "<br/><span class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusNoAddress + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Patient) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedOtherError
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusOtherError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Patient) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedProviderError
                        result = result + "<br/><span class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusProviderError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Patient) + "</span>"
                    ' Sent uses the e-mail-specific success text. The recipient word is the only
                    ' part that differs between the patient, ward and dispensary e-mail blocks.
                    Case PrescriptionNote.NoteMessageStatus.Sent
                        result = result + "<br/><span Class='label label-primary'>" + Replace(My.Resources.DisplayResources.NoteMessageStatusSentEmail, "~", My.Resources.DisplayResources.Patient) + "</span>"
                    ' Pending gets label-warning, the third of the three badge classes used here:
                    ' danger for any failure, primary for sent and warning for pending.
                    Case PrescriptionNote.NoteMessageStatus.Pending
                        result = result + "<br/><span class='label label-warning'>" + Replace(My.Resources.DisplayResources.NoteMessageStatusPendingEMail, "~", My.Resources.DisplayResources.Patient) + "</span>"
                End Select
            End If

            ' Patient text channel. It has the same structure as the e-mail block above but uses
            ' the Text variants of the failure, sent and pending resources, so a note sent to the
            ' patient by both e-mail and text yields two separate badges.
            If note.PatientTextMessageStatus <> PrescriptionNote.NoteMessageStatus.NotApplicable Then
                Select Case note.PatientTextMessageStatus
                    Case PrescriptionNote.NoteMessageStatus.SendFailedAPISettingsError
                        ' Failure tooltips reuse the same reason resources as the e-mail blocks.
                        ' Only the visible text switches to NoteMessageSendFailedText.
                        result = result + "<br/><span class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusAPISettingsError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Patient) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedInvalidEMail
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusInvalidEMail + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Patient) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedInvalidNumber
                        result = result + "<br/><span class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusInvalidNumber + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Patient) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusNoAddress + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Patient) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedOtherError
                        result = result + "<br/><span class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusOtherError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Patient) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedProviderError
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusProviderError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Patient) + "</span>"
                    ' Worked example: with PatientEMailMessageStatus = Sent,
                    ' PatientTextMessageStatus = Pending and all other channels NotApplicable, the
                    ' result is two spans. The first is the label-primary sent-e-mail badge and
                    ' the second is the label-warning pending-text badge, each preceded by
                    ' "<br/>".
                    Case PrescriptionNote.NoteMessageStatus.Sent
                        result = result + "<br/><span class='label label-primary'>" + Replace(My.Resources.DisplayResources.NoteMessageStatusSentText, "~", My.Resources.DisplayResources.Patient) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.Pending
                        ' The text Pending resource is separate from the e-mail one, so a pending
                        ' text and a pending e-mail to the same recipient render as distinct
                        ' badges.
                        result = result + "<br/><span Class='label label-warning'>" + Replace(My.Resources.DisplayResources.NoteMessageStatusPendingText, "~", My.Resources.DisplayResources.Patient) + "</span>"
                End Select
            End If

            ' Ward e-mail channel. Its case handling is identical to the patient e-mail block,
            ' with the Ward resource put in place of "~" instead of Patient.
            If note.WardEMailMessageStatus <> PrescriptionNote.NoteMessageStatus.NotApplicable Then
                Select Case note.WardEMailMessageStatus
                    Case PrescriptionNote.NoteMessageStatus.SendFailedAPISettingsError
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusAPISettingsError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Ward) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedInvalidEMail
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusInvalidEMail + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Ward) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedInvalidNumber
                        result = result + "<br/><span class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusInvalidNumber + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Ward) + "</span>"
                    ' Example: if WardEMailMessageStatus is SendFailedNoAddress, this case appends
                    ' a label-danger span whose title is NoteMessageStatusNoAddress and whose text
                    ' is NoteMessageSendFailedEMail with "~" replaced by the Ward resource.
                    Case PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusNoAddress + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Ward) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedOtherError
                        result = result + "<br/><span class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusOtherError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Ward) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedProviderError
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusProviderError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Ward) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.Sent
                        result = result + "<br/><span class='label label-primary'>" + Replace(My.Resources.DisplayResources.NoteMessageStatusSentEmail, "~", My.Resources.DisplayResources.Ward) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.Pending
                        result = result + "<br/><span Class='label label-warning'>" + Replace(My.Resources.DisplayResources.NoteMessageStatusPendingEMail, "~", My.Resources.DisplayResources.Ward) + "</span>"
                End Select
            End If


            ' Ward text channel. It mirrors the patient text block, with the Ward resource as the
            ' recipient word.
            If note.WardTextMessageStatus <> PrescriptionNote.NoteMessageStatus.NotApplicable Then
                Select Case note.WardTextMessageStatus
                    Case PrescriptionNote.NoteMessageStatus.SendFailedAPISettingsError
                        result = result + "<br/><span class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusAPISettingsError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Ward) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedInvalidEMail
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusInvalidEMail + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Ward) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedInvalidNumber
                        result = result + "<br/><span class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusInvalidNumber + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Ward) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusNoAddress + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Ward) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedOtherError
                        result = result + "<br/><span class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusOtherError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Ward) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedProviderError
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusProviderError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Ward) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.Sent
                        result = result + "<br/><span class='label label-primary'>" + Replace(My.Resources.DisplayResources.NoteMessageStatusSentText, "~", My.Resources.DisplayResources.Ward) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.Pending
                        result = result + "<br/><span Class='label label-warning'>" + Replace(My.Resources.DisplayResources.NoteMessageStatusPendingText, "~", My.Resources.DisplayResources.Ward) + "</span>"
                End Select
            End If

            ' Dispensary e-mail channel, the fifth of the six. Its badges appear after all patient
            ' and ward badges whenever the messages were sent, because ordering follows these
            ' blocks and not any timestamp.
            If note.DispensaryEMailMessageStatus <> PrescriptionNote.NoteMessageStatus.NotApplicable Then
                Select Case note.DispensaryEMailMessageStatus
                    Case PrescriptionNote.NoteMessageStatus.SendFailedAPISettingsError
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusAPISettingsError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Dispensary) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedInvalidEMail
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusInvalidEMail + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Dispensary) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedInvalidNumber
                        result = result + "<br/><span class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusInvalidNumber + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Dispensary) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusNoAddress + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Dispensary) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedOtherError
                        result = result + "<br/><span class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusOtherError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Dispensary) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedProviderError
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusProviderError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedEMail, "~", My.Resources.DisplayResources.Dispensary) + "</span>"
                    ' Like every Sent case, no title attribute is emitted, so this badge has no
                    ' tooltip.
                    Case PrescriptionNote.NoteMessageStatus.Sent
                        result = result + "<br/><span class='label label-primary'>" + Replace(My.Resources.DisplayResources.NoteMessageStatusSentEmail, "~", My.Resources.DisplayResources.Dispensary) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.Pending
                        result = result + "<br/><span Class='label label-warning'>" + Replace(My.Resources.DisplayResources.NoteMessageStatusPendingEMail, "~", My.Resources.DisplayResources.Dispensary) + "</span>"
                End Select
            End If


            ' Dispensary text channel, the last block. When present, its badge is always the final
            ' span in the result.
            If note.DispensaryTextMessageStatus <> PrescriptionNote.NoteMessageStatus.NotApplicable Then
                Select Case note.DispensaryTextMessageStatus
                    Case PrescriptionNote.NoteMessageStatus.SendFailedAPISettingsError
                        result = result + "<br/><span class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusAPISettingsError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Dispensary) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedInvalidEMail
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusInvalidEMail + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Dispensary) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedInvalidNumber
                        result = result + "<br/><span class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusInvalidNumber + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Dispensary) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedNoAddress
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusNoAddress + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Dispensary) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedOtherError
                        result = result + "<br/><span class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusOtherError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Dispensary) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.SendFailedProviderError
                        result = result + "<br/><span Class='label label-danger' data-toggle='tooltip' data-placement='bottom' title='" + My.Resources.DisplayResources.NoteMessageStatusProviderError + "'>" + Replace(My.Resources.DisplayResources.NoteMessageSendFailedText, "~", My.Resources.DisplayResources.Dispensary) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.Sent
                        result = result + "<br/><span class='label label-primary'>" + Replace(My.Resources.DisplayResources.NoteMessageStatusSentText, "~", My.Resources.DisplayResources.Dispensary) + "</span>"
                    Case PrescriptionNote.NoteMessageStatus.Pending
                        result = result + "<br/><span Class='label label-warning'>" + Replace(My.Resources.DisplayResources.NoteMessageStatusPendingText, "~", My.Resources.DisplayResources.Dispensary) + "</span>"
                End Select
            End If

        End If

        ' Returns the accumulated fragment, or the empty string set at the start when no block
        ' appended anything.
        Return result
    End Function


End Class
