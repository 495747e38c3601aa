' A flattened view of one prescription, built for display and JSON output: ward, dispensary, type,
' timing targets, who acted at each stage, and lists of notes, drugs and events. Three read-only
' properties turn the stored state into text for the screen. GroupHeader picks a heading from
' whichever field GroupingProperty names, PatientStatusMessage builds a patient-facing sentence
' from Status and the matching timestamp, and RAGColour maps RAG strings to hex colours.
' GroupHeader and PatientStatusMessage read the caller-set Status, dates and descriptions, so
' those must be filled in before the text is read.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports Newtonsoft.Json
Imports System.Web.Mvc
Imports PTSModels.My.Resources.DisplayResources

Public Class SimplePrescriptionAPI
    ''' <summary>
    ''' Marks PrescriptionId as the entity key for data-annotation-aware mappers.
    ''' </summary>
    <Key>
    Public Property PrescriptionId As Integer
    ''' <summary>
    ''' Nullable, so a prescription can exist with no parent; it pairs with the ChildPrescriptions
    ''' list below.
    ''' </summary>
    Public Property ParentPrescriptionID As Integer?

    Public Property TypeId As Integer
    Public Property TypeDescription As String
    Public Property TypeColour As String
    Public Property WardId As Integer

    Public Property WardDescription As String
    Public Property PatientDescription As String  =""
    Public Property DispensaryId As Integer
    Public Property DispensaryDescription As String
    ''' <summary>
    ''' Both percentages start at 0 when nothing sets them.
    ''' </summary>
    Public Property PercentageOfTarget As Double = 0
    Public Property PercentageOfDeliveryTarget As Double = 0

    Public Property TargetCompletionTime As Date
    Public Property TargetDeliveryTime As Date
    Public Property Status As Prescription.PrescriptionStatus
    ''' <summary>
    ''' RAGColour matches these two strings case-sensitively against "red", "amber" and "green", so
    ''' "Red" or an empty value falls through to the red colour.
    ''' </summary>
    Public Property RAGStatus As String  ="green"
    Public Property DeliveryRAGStatus As String  ="green"
    Public Property LastActivity As String  =""
    ''' <summary>
    ''' Holds a property name as text; GroupHeader compares it exactly, so an unlisted or misspelt
    ''' name gives an empty heading.
    ''' </summary>
    Public Property GroupingProperty As String  =""
    Public Property PrinterId As Integer =1
    ''' <summary>
    ''' NotMapped keeps this computed heading out of the database mapping; it is rebuilt on each
    ''' read.
    ''' </summary>
    <NotMapped>
    Public ReadOnly Property GroupHeader As String
        Get
            ' Any exception in a branch, such as string work on a missing value, is caught below
            ' and yields an empty heading.
            Try
                Select Case GroupingProperty
                    Case "DispensaryDescription"
                        Return DispensaryDescription
                    Case "WardDescription"
                        Return WardDescription
                    Case "TypeDescription"
                        Return TypeDescription
                    Case "Status"
                        ' Splits the enum name at case changes, e.g. WaitingForDelivery becomes
                        ' "Waiting For Delivery"; a capital at the very start gets no leading
                        ' space.
                        Return System.Text.RegularExpressions.Regex.Replace(Status.ToString, "((?<=\p{Ll})\p{Lu})|((?!\A)\p{Lu}(?>\p{Ll}))", " $0")
                    Case "BagDescription"
                        Return BagDescription
                    Case "LastActivity"
                        ' Keeps the text before " recorded at"; if that marker is absent InStr
                        ' gives 0, the length becomes -1, Strings.Left throws and the Catch
                        ' returns "".
                        Return Strings.Left(LastActivity, (InStr(LastActivity, " recorded at") - 1))'so that sorting by last activity wil have nice group headings
                    Case "StartedByDescription"
                        ' This case and the five below join the person value and its description
                        ' with one space.
                        Return StartedBy + " " + StartedByDescription
                    Case "CompletedByDescription"
                        Return CompletedBy + " " + CompletedByDescription
                    Case "CollectedByDescription"
                        Return CollectedBy + " " + CollectedByDescription
                    Case "DeliveredByDescription"
                        Return DeliveredBy + " " + DeliveredByDescription
                    Case "CancelledByDescription"
                        Return CancelledBy + " " + CancelledByDescription
                    Case "BaggedByDescription"
                        Return BaggedBy + " " + BaggedByDescription
                    Case Else
                        Return ""
                End Select
            Catch ex As Exception
                Return ""
            End Try

        End Get
    End Property
    Public Property Requested As Date
    Public Property Started As Date?
    Public Property Completed As Date?
    Public Property Collected As Date?
    Public Property Delivered As Date?

    Public Property Cancelled As Date?
    Public Property Suspended As Date?
    Public Property RepeatDate As Date?
    Public Property Bagged As Date?
    Public Property BagId As Integer?

    Public Property BagDescription As String  =""
    Public Property LastActivityStart As Date?
    Public Property LastNonWaitingActivityStart As Date?
    Public Property NoteIcons As  String  =""
    Public Property TicketNumber As  String  =""
    Public Property PatientId As String  =""
    Public Property PatientIdDesc As String  =""
    Public Property RequiresCollection As Boolean  =False
    Public Property RequiresDelivery As Boolean  =False
    Public Property PatientAddress As  String  =""
    Public ReadOnly Property PatientStatusMessage() As String
        Get
            Dim Result As String = ""
            Try
                ' Each status family reads its own timestamp; if that timestamp is Nothing, or the
                ' status is not listed, the result stays "".
                Select Case Status
                    Case Prescription.PrescriptionStatus.Cancelled
                        If Not IsNothing(Cancelled) Then
                            ' Resource templates use "@" for the formatted time and "^" for the
                            ' dispensary name, so those characters must stay in the resource text.
                            Result = PatientCancelledMessage.Replace("@", formattedDate(Cancelled)) + " " + PatientPleaseContactMessage.Replace("^", DispensaryDescription)
                        End If
                    Case Prescription.PrescriptionStatus.Collected, Prescription.PrescriptionStatus.WaitingForDelivery, Prescription.PrescriptionStatus.Delivered
                        If Not IsNothing(Collected) Then
                            Result = PatientCollectedMessage.Replace("@", formattedDate(Collected))

                        End If
                    Case Prescription.PrescriptionStatus.Complete, Prescription.PrescriptionStatus.WaitingForCollection
                        If Not IsNothing(Completed) Then
                            Result = PatientCompletedMessage.Replace("@", formattedDate(Completed)) + " " + PatientPleaseReturnMessage.Replace("^", DispensaryDescription)
                        End If
                    Case Prescription.PrescriptionStatus.Incomplete
                        If Not IsNothing(Started) Then
                            Result = PatientIncompleteMessage.Replace("@", formattedDate(Started))
                        End If
                    Case Prescription.PrescriptionStatus.Pending
                        ' Pending shares the incomplete wording but dates it from Requested, which
                        ' is never null, so it always yields a message.
                        Result = PatientIncompleteMessage.Replace("@", formattedDate(Requested))
                    Case Prescription.PrescriptionStatus.Suspended
                        ' Suspended carries no time, only the contact sentence.
                        Result = PatientSuspendedMessage + " " + PatientPleaseContactMessage.Replace("^", DispensaryDescription)
                End Select
            Catch ex As Exception
                ' On failure the exception text itself becomes the patient message, not an empty
                ' string.
                Result = ex.Message
            End Try
            Return Result

        End Get
    End Property

    Public Property RequestedByDescription As String
    Public Property StartedByDescription As String
    Public Property CompletedByDescription As String
    Public Property CollectedByDescription As String
    Public Property DeliveredByDescription As String
    Public Property CancelledByDescription As String
    Public Property BaggedByDescription As String
    Public Property NoOfItems As Integer

    Public Property CollectionStatusText As String
    Public Property Flagged As Boolean
    Public Property LastActivityColour As String

    Public Property ShowDoses As Boolean
    ''' <summary>
    ''' A repeat dispensing of an earlier prescription; TypeCode is the prescription form's code (such as S.4A) and IsFitNote marks a fit note.
    ''' </summary>
    Public Property IsRedispense As Boolean
    Public Property TypeCode As String = ""
    Public Property IsFitNote As Boolean
    Public ReadOnly Property RAGColour As String
        Get
            ' Delivery-stage statuses are coloured by DeliveryRAGStatus and every other status by
            ' RAGStatus; both use the same three hex values.
            Select Case Status
                Case Prescription.PrescriptionStatus.Delivered, Prescription.PrescriptionStatus.WaitingForDelivery
                    Select Case DeliveryRAGStatus
                        Case "red"
                            Return "#E9585B"
                        Case "amber"
                            Return "#FFC107"
                        Case "green"
                            Return "#42b382"
                        Case Else
                            Return "#E9585B"
                    End Select
                Case Else

                    Select Case RAGStatus
                        Case "red"
                            Return "#E9585B"
                        Case "amber"
                            Return "#FFC107"
                        Case "green"
                            Return "#42b382"
                        Case Else
                            Return "#E9585B"
                    End Select

            End Select
        End Get
    End Property

    <AllowHtmlAttribute>
    Public Property AttachmentsIcon As  String

    ''' <summary>
    ''' Produces "&lt;At&gt; HH:mm &lt;today&gt;" for a time on the current local date, else
    ''' "&lt;At&gt; HH:mm &lt;On&gt; dd/MM/yyyy"; a time of 09:30 on an earlier day gives the second
    ''' form with 09:30 and that day's date.
    ''' </summary>
    Private Function formattedDate(dateToFormat As Date) As String
        Dim formatted = ""
        Dim DateFormatString As String = "dd/MM/yyyy"

        If IsNothing(dateToFormat) Then
            formatted = _At + " " + Date.Now.ToString("HH:mm") + " " + My.Resources.DisplayResources.Today.ToLower
        ElseIf dateToFormat.ToString(DateFormatString) = Date.Now.ToString(DateFormatString) Then
            formatted = _At + " " + dateToFormat.ToString("HH:mm") + " " + My.Resources.DisplayResources.Today.ToLower

        Else
            formatted = _At + " " + dateToFormat.ToString("HH:mm") + " " + _On + " " + dateToFormat.ToString(DateFormatString)

        End If
        Return formatted
    End Function

    ''' <summary>
    ''' The collections start empty rather than Nothing, so callers can add to them or loop over
    ''' them at once.
    ''' </summary>
    Public Overridable Property Notes As New List(Of SimpleNoteAPI)
    Public Overridable Property NotesForCollection As New List(Of SimpleNoteAPI)
    Public Overridable Property NotesForDelivery As New List(Of SimpleNoteAPI)
    ''' <summary>
    ''' Excluded from JSON output, so serialised prescriptions carry no nested child prescriptions.
    ''' </summary>
    <JsonIgnore>
    Public Overridable Property ChildPrescriptions As New List(Of SimplePrescriptionAPI)
    ''' <summary>
    ''' Raw regimen items are excluded from JSON; PrescriptionDrugs below is the serialised drug
    ''' list.
    ''' </summary>
    <JsonIgnore>
    Public Overridable Property Drugs As New List(Of RegimenItem)
    Public Overridable Property PrescriptionDrugs As New List(Of SimpleDrugAPI)
    Public Overridable Property Events As New List(Of EventViewModel)
End Class
