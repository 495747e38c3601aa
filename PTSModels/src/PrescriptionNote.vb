' A note attached to a prescription and linked to a Note by NoteID. It holds display flags for
' label and ticket, a patient flag, and the icon and colour used to show it. It also keeps one
' delivery status per channel for text and e-mail messages to the patient, the ward and the
' dispensary. It can carry an optional written or typed signature and references to requested and
' dispensed drugs. The constructor sets the flag and icon defaults.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Web.Mvc

Public Class PrescriptionNote

    Public Sub New()

        FlagPatient = Note.PatientFlagTypes.None
        ' A Font Awesome icon class name; values must stay within the 30-character limit.
        Icon = "fa-comment"
        ' A hex colour without a leading '#', so its six characters fit MaxLength(6).
        IconColour = "3366ff"

    End Sub

    ''' <summary>
    ''' None of the six status properties is set in the constructor, so each starts at the first
    ''' member, NotApplicable.
    ''' </summary>
    Enum NoteMessageStatus

        NotApplicable
        Pending
        Sent
        SendFailedNoAddress
        SendFailedInvalidNumber
        SendFailedInvalidEMail
        SendFailedProviderError
        SendFailedAPISettingsError
        SendFailedOtherError

    End Enum

    Enum SignatureTypes

        Written
        Typed

    End Enum

    Public Property PrescriptionNoteID As Integer

    Public Property PrescriptionID As Integer

    Public Property NoteID As Integer

    <MaxLength(128)>
    Public Property RecordedByID As String

    Public Property DateRecorded As Date

    Public Property Text As String

    Public Property DisplayOnLabel As Boolean

    Public Property DisplayOnTicket As Boolean

    Public Property FlagPatient As Note.PatientFlagTypes

    <MaxLength(30)>
    Public Property Icon As String

    <MaxLength(6)>
    Public Property IconColour As String

    Public Property PatientTextMessageStatus As NoteMessageStatus

    Public Property PatientEMailMessageStatus As NoteMessageStatus

    Public Property WardTextMessageStatus As NoteMessageStatus

    Public Property WardEMailMessageStatus As NoteMessageStatus

    Public Property DispensaryTextMessageStatus As NoteMessageStatus

    Public Property DispensaryEMailMessageStatus As NoteMessageStatus

    ''' <summary>
    ''' Nullable, so a note without a signature is distinct from one marked Written.
    ''' </summary>
    Public Property SignatureType As SignatureTypes?

    ''' <summary>
    ''' Lets MVC model binding accept markup in the signature instead of rejecting it in request
    ''' validation.
    ''' </summary>
    <AllowHtml>
    Public Property Signature As String

    <MaxLength(128)>
    Public Property SignatureUserID As String

    <MaxLength(100)>
    Public Property DrugDispensedID As String

    <MaxLength(100)>
    Public Property DrugRequestedID As String

    <ForeignKey("DrugDispensedID")>
    Public Overridable Property DrugDispensed As Drug

    <ForeignKey("DrugRequestedID")>
    Public Overridable Property DrugRequested As Drug

    Public Overridable Property Prescription As Prescription

    Public Overridable Property Note As Note

    ''' <summary>
    ''' Two PTSUser navigations exist, so each names its own string key explicitly; otherwise the
    ''' mapping could not tell which key belongs to which user.
    ''' </summary>
    <ForeignKey("RecordedByID")>
    Public Overridable Property recordedByUser As PTSUser

    <ForeignKey("SignatureUserID")>
    Public Overridable Property SignatureUser As PTSUser

End Class
