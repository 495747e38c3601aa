Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports Newtonsoft.Json

''' <summary>
''' Note template whose text placeholders drive the derived flags below. The flags are recomputed
''' from Text on every read and are not stored (NotMapped).
''' </summary>
Public Class Note

  Public Property NoteID As Integer

  ''' <summary>
  ''' Defaults to "" so the placeholder getters never see Nothing on a new instance. Required still
  ''' rejects an empty string, so Text must be set before validation passes. Setting it to Nothing
  ''' makes every placeholder getter throw NullReferenceException.
  ''' </summary>
  <Required>
  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="NoteText")>
  Public Property Text As String = ""

  <Required>
  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="AbbreviatedText")>
  <MaxLength(50, ErrorMessage:="The field Abbreviated Text can be a maximum of 50 characters long.")>
  Public Property AbbreviatedText As String

  ''' <summary>
  ''' Entity Framework stores this as the enum's integer, but JSON carries the member name. Renaming
  ''' a member changes the JSON, and renumbering one changes the meaning of stored rows.
  ''' </summary>
  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="NoteType")>
  <JsonConverter(GetType(Converters.StringEnumConverter))>
  Public Property NoteType As NoteTypes = NoteTypes.Suspension

  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="NoteMinPrescriptionDisplayStatus")>
  Public Property NoteMinPrescriptionDisplayStatus As Prescription.PrescriptionStatus

  ''' <summary>
  ''' Indicates that the @ symbol in the text may be substituded with a date and time entered by the user
  ''' </summary>
  <Display(Name:="Prompt for date & time?", Description:="If selected any @ symbols in the note text will be replaced with a user-entered date & time. If there is no @ symbol in the note text the date & time will be appended to the note text.")>
  <Schema.NotMapped()>
  Public ReadOnly Property PromptForDateTime As Boolean
    Get
      ' Contains is ordinal and case-sensitive, and a single-character marker matches anywhere in
      ' the text. Any literal @ in the wording therefore turns on the date prompt, and the same
      ' holds for ^, |, ~ and #.
      If Text.Contains("@") Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Indicates that any ^ symbols in the text may be substituded with the user-entered text
  ''' </summary>
  <Display(Name:="Prompt for additional-text?", Description:="If selected any ^ symbols in the note text will be replaced with a user-entered text. If there is no ^ symbol in the note text the user-entered text will be appended to the note text.")>
  <Schema.NotMapped()>
  Public ReadOnly Property PromptForFreeText As Boolean
    Get
      If Text.Contains("^") Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Indicates that any user-entered signature (drawn) can be added to the note
  ''' </summary>
  <Display(Name:="Prompt for signature?", Description:="If selected a user-entered signature will be added to the note. As this will be drawn it will be displayed separately from the note text.")>
  <Schema.NotMapped()>
  Public ReadOnly Property PromptForSignature As Boolean
    Get
      If Text.Contains("|") Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Indicates that any user-entered drug dispensed will be replaced in the note text
  ''' </summary>
  <Schema.NotMapped()>
  Public ReadOnly Property PromptForDrugDispensed As Boolean
    Get
      If Text.Contains("[DRUGDISPENSED]") Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Indicates that any user-entered drug requested will be replaced in the note text
  ''' </summary>
  <Schema.NotMapped()>
  Public ReadOnly Property PromptForDrugRequested As Boolean
    Get
      If Text.Contains("[DRUGREQUESTED]") Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Indicates that a QR Code for the patient confirming their status should be added to the Suspension Note
  ''' </summary>
  <Schema.NotMapped()>
  Public ReadOnly Property ShowPatientCheckQRCode As Boolean
    Get
      ' "[PCQRCOLLECT]" does not contain "[PCQR]". When both appear, only the collect QR code is
      ' shown, so this and ShowPatientCheckAndCollectQRCode are never both true.
      If Text.Contains("[PCQR]") AndAlso Not Text.Contains("[PCQRCOLLECT]") Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Indicates that a QR Code for the patient confirming they have collected or received as well as their status should be added to the Suspension Note
  ''' </summary>
  <Schema.NotMapped()>
  Public ReadOnly Property ShowPatientCheckAndCollectQRCode As Boolean
    Get
      If Text.Contains("[PCQRCOLLECT]") Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Indicates that a status QR Code should be added to the note
  ''' </summary>
  <Schema.NotMapped()>
  Public ReadOnly Property ShowStatusQRCode As Boolean
    Get
      If Text.Contains("[SQR]") Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Indicates that the user-entered average wait time should be displayed in the note text.
  ''' </summary>
  <Schema.NotMapped()>
  Public ReadOnly Property ShowAverageWait As Boolean
    Get
      If Text.Contains("[AVG]") Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Indicates that the patientname needs to be displayed
  ''' </summary>
  <Schema.NotMapped()>
  Public ReadOnly Property ShowPatientName As Boolean
    Get
      If Text.Contains("~") Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Indicates that a ticket ID needs to be displayed on the note
  ''' </summary>
  <Schema.NotMapped()>
  Public ReadOnly Property ShowTicketNumber As Boolean
    Get
      If Text.Contains("#") Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Indicates that the [CHANGEREQUIREDDATE] text should be replaced with a new required date or cleared
  ''' </summary>
  <Schema.NotMapped()>
  Public ReadOnly Property ChangeRequiredDate As Boolean
    Get
      If Text.Contains("[CHANGEREQUIREDDATE]") Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Indicates that the [CHANGEREQUESTEDDATE] text should be replaced with a new requested or cleared date
  ''' </summary>
  <Schema.NotMapped()>
  Public ReadOnly Property ChangeRequestedDate As Boolean
    Get
      If Text.Contains("[CHANGEREQUESTEDDATE]") Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="DisplayOnLabel")>
  <UIHint("YesNo")>
  Public Property DisplayOnLabel As Boolean = True

  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="DisplayOnTicket")>
  <UIHint("YesNo")>
  Public Property DisplayOnTicket As Boolean = False

  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="FlagPatient")>
  <UIHint("YesNo")>
  Public Property FlagPatient As PatientFlagTypes = PatientFlagTypes.None

  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="Icon")>
  <MaxLength(30)>
  Public Property Icon As String = "fa-comment"

  ''' <summary>
  ''' Six characters fit a hex colour with no leading #, as in the default.
  ''' </summary>
  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="IconColour")>
  <MaxLength(6)>
  Public Property IconColour As String = "3366ff"

  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="SendPatientTextMessage")>
  <UIHint("YesNo")>
  Public Property SendPatientTextMessage As Boolean = False

  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="SendPatientEMailMessage")>
  <UIHint("YesNo")>
  Public Property SendPatientEMailMessage As Boolean = False

  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="SendWardTextMessage")>
  <UIHint("YesNo")>
  Public Property SendWardTextMessage As Boolean = False

  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="SendWardEMailMessage")>
  <UIHint("YesNo")>
  Public Property SendWardEMailMessage As Boolean = False

  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="SendDispensaryTextMessage")>
  <UIHint("YesNo")>
  Public Property SendDispensaryTextMessage As Boolean = False

  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="SendDispensaryEMailMessage")>
  <UIHint("YesNo")>
  Public Property SendDispensaryEMailMessage As Boolean = False

  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="SuspendDuration")>
  Public Property SuspendDuration As Integer

  Public Property ErrorActivityID As Integer?

  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="HideOnResumption")>
  <UIHint("YesNo")>
  Public Property HideOnResumption As Boolean = False

  ''' <summary>
  ''' Default is 1 Or 2 Or 4 = 7, which is every place except MobileApp.
  ''' </summary>
  Public Property ShowWhere As MenuShown = MenuShown.Bookin Or _
                                           MenuShown.Details Or _
                                           MenuShown.ActionsMenu

  ''' <summary>
  ''' True when any of the seven prompting or date-changing placeholders is present. Display-only
  ''' markers such as [PCQR], [SQR], ~ and # do not count.
  ''' </summary>
  Function RequiresUserInput() As Boolean
    If Not ChangeRequestedDate And _
    Not ChangeRequiredDate And _
    Not PromptForDateTime And _
    Not PromptForDrugDispensed And _
    Not PromptForDrugRequested And _
    Not PromptForFreeText And _
    Not PromptForSignature Then
      Return False
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' ErrorActivityID is nullable, so a note may have no error activity. JsonIgnore keeps this
  ''' navigation property out of JSON output.
  ''' </summary>
  <JsonIgnore()>
  <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ErrorActivity")>
  <ForeignKey("ErrorActivityID")>
  Public Overridable Property ErrorActivity As Activity

  ''' <summary>
  ''' Starts as an empty list, so a new Note never holds Nothing here. JsonIgnore keeps permissions
  ''' out of JSON output.
  ''' </summary>
  <JsonIgnore()>
  Public Overridable Property NoteRolePermissions As List(Of NoteRolePermission) = New List(Of NoteRolePermission)

  ''' <summary>
  ''' Values are powers of two so places combine with Or. Test membership with HasFlag or And, since
  ''' equality fails on combined values.
  ''' </summary>
  <Flags()>
  Enum MenuShown
    Bookin = 1
    Details = 2
    ActionsMenu = 4
    MobileApp = 8
  End Enum

  ''' <summary>
  ''' Numbers are explicit and stored. System is 6 although listed last, so a new member needs an
  ''' unused number rather than the next one in the list.
  ''' </summary>
  Enum NoteTypes
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="NoteTypeCancellation")>
    Cancellation = 0
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="NoteTypeSuspension")>
    Suspension = 1
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="NoteTypeOther")>
    Other = 2
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="NoteTypeErrorOnly")>
    ErrorOnly = 3
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="NoteTypeErrorWithSuspension")>
    ErrorWithSuspension = 4
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="NoteTypeErrorWithCancellation")>
    ErrorWithCancellation = 5
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="NoteTypeCollection")>
    Collection = 7
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="NoteTypeDelivery")>
    Delivery = 8
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="NoteTypeSystem")>
    System = 6
  End Enum

  ''' <summary>
  ''' Values are implicit (None = 0, DispensaryCollectionStatusFlagged = 1, NoteText = 2) and
  ''' stored, so new members go only at the end.
  ''' </summary>
  Enum PatientFlagTypes
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="FlagNone")>
    None
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="FlagDispensaryCollectionStatusFlagged")>
    DispensaryCollectionStatusFlagged
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="FlagNoteText")>
    NoteText
  End Enum

End Class
