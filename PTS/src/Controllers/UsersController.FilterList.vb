' Builds the key/label pairs used to fill the sort or filter choices on report screens. The caller
' picks a list kind and a report type, and the method returns field keys, each paired with display
' text. Most of the text comes from DisplayResources. Patient identifier labels come from two
' application settings, read once at the start. Before returning, the whole list is ordered by its
' display text, so the order in which entries are added never reaches the caller.
Imports System.Collections.Generic
Imports System.Data.Entity
Imports System.Linq
Imports System.Web
Imports System.Web.Mvc
Imports PTS.Models
Imports PTSModels
Imports PTS.My.Resources
Imports System.Net.Mime.MediaTypeNames
Imports PagedList
Imports Microsoft.Owin.Security
Imports PTSModels.Models.Audit
Imports System.Web.Script.Serialization
Imports Microsoft.AspNet.Identity
Imports System.Runtime.Caching
Imports System.Net.Mail

Namespace Controllers
Partial Public Class UsersController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Returns a new list on every call, so callers may change it freely. Only the value Sort
    ''' selects a sort list; every other filterListType value yields the filter list. When
    ''' reportType is omitted, it defaults to Prescription. Each Key is a field name and each Value
    ''' is user-facing text, so keys must stay stable while labels can be reworded.
    ''' </summary>
    Private Function GetFilterList(ByVal whichList As filterListType, Optional ByVal reportType As ReportType = ReportType.Prescription) As List(Of KeyValuePair(Of String, String))
        Dim LocalIDLabel As String
        Dim NationalIDLabel As String
        ' The context is opened only to read the two identifier labels and is disposed before any
        ' list work starts. Both labels are read on every call, even for lists that never use
        ' them, such as the Activity sort list.
        Using _context As New ApplicationDbContext
            LocalIDLabel = _context.GetAppSetting("LOCALID")
            NationalIDLabel = _context.GetAppSetting("NATIONALID")
        End Using

        Dim filterList As New List(Of KeyValuePair(Of String, String))

        ' The sort branch has separate sets for Activity, CDRegister and Prescription. Any other
        ' report type matches none of them, and the method then returns an empty list.
        If whichList = filterListType.Sort Then
            ' Activity sorting has only five fields: activity, start date, and the user's own id,
            ' dispensary and job role.
            If reportType = ReportType.Activity Then
                filterList.Add(New KeyValuePair(Of String, String)("ActivityId", DisplayResources.Activity))
                filterList.Add(New KeyValuePair(Of String, String)("Started", DisplayResources.Started & " " & DisplayResources._Date))
                filterList.Add(New KeyValuePair(Of String, String)("PTSUserId", DisplayResources.User))
                filterList.Add(New KeyValuePair(Of String, String)("PTSUserDispensaryId", DisplayResources.Dispensary))
                filterList.Add(New KeyValuePair(Of String, String)("PTSUserJobRoleId", DisplayResources.JobRole))
            ElseIf reportType = ReportType.CDRegister Then
                filterList.Add(New KeyValuePair(Of String, String)("TransactionDate", "Transaction Date"))
                filterList.Add(New KeyValuePair(Of String, String)("RequisitionNumber", "Requisition no."))
                ' A single key carries both configured labels, joined by "/ ". For example,
                ' settings "A" and "B" give the label "A/ B".
                filterList.Add(New KeyValuePair(Of String, String)("PatientId", LocalIDLabel & "/ " & NationalIDLabel))
                filterList.Add(New KeyValuePair(Of String, String)("PatientName", DisplayResources.Patient & " " & DisplayResources.Name))
                filterList.Add(New KeyValuePair(Of String, String)("PrescriptionID", DisplayResources.PrescriptionID))
                filterList.Add(New KeyValuePair(Of String, String)("TransactionType", DisplayResources.Type))
                filterList.Add(New KeyValuePair(Of String, String)("InstigatorID", "Instigator / Key Giver"))
                filterList.Add(New KeyValuePair(Of String, String)("WitnessID", "Witness / Key Receiver"))
                filterList.Add(New KeyValuePair(Of String, String)("Supplier", "Supplier"))
                ' Ward, dispensary and drug keys in this list end in "Id". The CDRegister filter
                ' list spells the same fields "ID", so the two lists carry different key strings
                ' for them.
                filterList.Add(New KeyValuePair(Of String, String)("WardId", DisplayResources.Wards))
                filterList.Add(New KeyValuePair(Of String, String)("DispensaryId", DisplayResources.Dispensaries))
                filterList.Add(New KeyValuePair(Of String, String)("DrugId", DisplayResources.Drugs))
            ElseIf reportType = ReportType.Prescription Then
                filterList.Add(New KeyValuePair(Of String, String)("Status", DisplayResources.Status))
                filterList.Add(New KeyValuePair(Of String, String)("RAGStatus", DisplayResources.RAGStatus))
                filterList.Add(New KeyValuePair(Of String, String)("PrescriptionId", DisplayResources.PrescriptionID))
                filterList.Add(New KeyValuePair(Of String, String)("TicketNumber", DisplayResources.TicketNo))
                filterList.Add(New KeyValuePair(Of String, String)("BagId", DisplayResources.Bag))
                filterList.Add(New KeyValuePair(Of String, String)("PrinterId", DisplayResources.Printer))
                filterList.Add(New KeyValuePair(Of String, String)("OriginatingWardId", DisplayResources.OriginatingWard))
                filterList.Add(New KeyValuePair(Of String, String)("CurrentWardId", DisplayResources.CurrentWard))
                filterList.Add(New KeyValuePair(Of String, String)("CurrentWardGroupId", DisplayResources.WardGroup))
                filterList.Add(New KeyValuePair(Of String, String)("PrescriptionTypeId", DisplayResources.PrescriptionType))
                filterList.Add(New KeyValuePair(Of String, String)("DispensaryId", DisplayResources.Dispensary))
                filterList.Add(New KeyValuePair(Of String, String)("ActivityId", DisplayResources.Activity))
                ' Date-type columns get the resource _Date appended after a space, for example
                ' "Started" + " " + date text. The filter list uses the bare labels for the same
                ' keys, so the same key shows different text in the two lists.
                filterList.Add(New KeyValuePair(Of String, String)("Requested", DisplayResources.RequestedDateTime & " " & DisplayResources._Date))
                filterList.Add(New KeyValuePair(Of String, String)("Started", DisplayResources.Started & " " & DisplayResources._Date))
                filterList.Add(New KeyValuePair(Of String, String)("Completed", DisplayResources.Completed & " " & DisplayResources._Date))
                filterList.Add(New KeyValuePair(Of String, String)("Collected", DisplayResources.Collected & " " & DisplayResources._Date))
                filterList.Add(New KeyValuePair(Of String, String)("Delivered", DisplayResources.Delivered & " " & DisplayResources._Date))
                filterList.Add(New KeyValuePair(Of String, String)("Cancelled", DisplayResources.Cancelled & " " & DisplayResources._Date))
                filterList.Add(New KeyValuePair(Of String, String)("Bagged", DisplayResources.Bagged & " " & DisplayResources._Date))
                ' Target and percentage-of-target columns sort on values per prescription. Their
                ' labels come straight from resources with no suffix.
                filterList.Add(New KeyValuePair(Of String, String)("TargetCompletionTime", DisplayResources.TargetCompletionTime))
                filterList.Add(New KeyValuePair(Of String, String)("TargetDeliveryTime", DisplayResources.TargetDeliveryTime))
                filterList.Add(New KeyValuePair(Of String, String)("PercentOfTarget", DisplayResources.PercentageOfTarget))
                filterList.Add(New KeyValuePair(Of String, String)("PercentOfDeliveryTarget", DisplayResources.PercentageOfDeliveryTarget))
                ' These keys name per-prescription lists of errors, suspensions, cancellations,
                ' notes, collections and deliveries. They are offered as sort columns alongside
                ' the plain fields.
                filterList.Add(New KeyValuePair(Of String, String)("ErrorId", DisplayResources.ErrorList))
                filterList.Add(New KeyValuePair(Of String, String)("SuspensionId", DisplayResources.SuspensionsList))
                filterList.Add(New KeyValuePair(Of String, String)("CancellationId", DisplayResources.CancellationsList))
                filterList.Add(New KeyValuePair(Of String, String)("SystemNoteId", DisplayResources.SystemList))
                filterList.Add(New KeyValuePair(Of String, String)("NoteId", DisplayResources.NotesList))
                filterList.Add(New KeyValuePair(Of String, String)("CollectionId", DisplayResources.CollectionsList))
                filterList.Add(New KeyValuePair(Of String, String)("DeliveryId", DisplayResources.DeliveriesList))
                ' Day-of-week and time-of-day variants exist for each of the five main lifecycle
                ' events. Each event can therefore be sorted by date, by weekday or by clock time.
                filterList.Add(New KeyValuePair(Of String, String)("RequestedDOW", DisplayResources.RequestedDOW))
                filterList.Add(New KeyValuePair(Of String, String)("StartedDOW", DisplayResources.StartedDOW))
                filterList.Add(New KeyValuePair(Of String, String)("CompletedDOW", DisplayResources.CompletedDOW))
                filterList.Add(New KeyValuePair(Of String, String)("CollectedDOW", DisplayResources.CollectedDOW))
                filterList.Add(New KeyValuePair(Of String, String)("DeliveredDOW", DisplayResources.DeliveredDOW))
                filterList.Add(New KeyValuePair(Of String, String)("RequestedTime", DisplayResources.RequestedTime))
                filterList.Add(New KeyValuePair(Of String, String)("StartedTime", DisplayResources.StartedTime))
                filterList.Add(New KeyValuePair(Of String, String)("CompletedTime", DisplayResources.CompletedTime))
                filterList.Add(New KeyValuePair(Of String, String)("CollectedTime", DisplayResources.CollectedTime))
                filterList.Add(New KeyValuePair(Of String, String)("DeliveredTime", DisplayResources.DeliveredTime))
                ' The "By" keys sort on who performed each step, one key per lifecycle event.
                filterList.Add(New KeyValuePair(Of String, String)("StartedBy", DisplayResources.StartedBy))
                filterList.Add(New KeyValuePair(Of String, String)("CompletedBy", DisplayResources.CompletedBy))
                filterList.Add(New KeyValuePair(Of String, String)("CollectedBy", DisplayResources.CollectedBy))
                filterList.Add(New KeyValuePair(Of String, String)("DeliveredBy", DisplayResources.DeliveredBy))
                filterList.Add(New KeyValuePair(Of String, String)("CancelledBy", DisplayResources.CancelledBy))
                ' Duration keys cover the gaps between consecutive steps: request to start, start
                ' to completion, completion to collection, and collection to delivery. Suspension
                ' time has its own key.
                filterList.Add(New KeyValuePair(Of String, String)("DurationReqestedToStart", DisplayResources.DurationReqestedToStart))
                filterList.Add(New KeyValuePair(Of String, String)("DurationStartToCompletion", DisplayResources.DurationStartToCompletion))
                filterList.Add(New KeyValuePair(Of String, String)("DurationCompletionToCollection", DisplayResources.DurationCompletionToCollection))
                filterList.Add(New KeyValuePair(Of String, String)("DurationCollectionToDelivery", DisplayResources.DurationCollectionToDelivery))
                filterList.Add(New KeyValuePair(Of String, String)("SuspendDuration", DisplayResources.SuspendDuration))

                ' NoOfItemsDispensed reuses the NoOfItems label with Dispensed appended. This
                ' keeps its text next to NoOfItems after the final sort by label.
                filterList.Add(New KeyValuePair(Of String, String)("NoOfItems", DisplayResources.NoOfItems))
                filterList.Add(New KeyValuePair(Of String, String)("NoOfItemsDispensed", DisplayResources.NoOfItems & " " & DisplayResources.Dispensed))
                ' The "Recorded" keys are one per kind of error, cancellation, suspension or note.
                ' They are paired with the matching "RecordedDate" keys below.
                filterList.Add(New KeyValuePair(Of String, String)("ErrorRecorded", DisplayResources.ErrorRecordedReports))
                filterList.Add(New KeyValuePair(Of String, String)("CancellationRecorded", DisplayResources.CancellationRecordedReports))
                filterList.Add(New KeyValuePair(Of String, String)("SuspensionRecorded", DisplayResources.SuspensionRecordedReports))
                filterList.Add(New KeyValuePair(Of String, String)("SystemNoteRecorded", DisplayResources.SystemNoteRecordedReports))
                filterList.Add(New KeyValuePair(Of String, String)("OtherNoteRecorded", DisplayResources.OtherNoteRecordedReports))
                filterList.Add(New KeyValuePair(Of String, String)("CollectionNoteRecorded", DisplayResources.CollectionNoteRecorded))
                filterList.Add(New KeyValuePair(Of String, String)("DeliveryNoteRecorded", DisplayResources.DeliveryNoteRecorded))

                filterList.Add(New KeyValuePair(Of String, String)("ErrorRecordedDate", DisplayResources.ErrorRecordedDate))
                filterList.Add(New KeyValuePair(Of String, String)("CancellationRecordedDate", DisplayResources.CancellationRecordedDate))
                filterList.Add(New KeyValuePair(Of String, String)("SuspensionRecordedDate", DisplayResources.SuspensionRecordedDate))
                filterList.Add(New KeyValuePair(Of String, String)("OtherNoteRecordedDate", DisplayResources.OtherNoteRecordedDate))
                filterList.Add(New KeyValuePair(Of String, String)("SystemNoteRecordedDate", DisplayResources.SystemNoteRecordedDate))
                filterList.Add(New KeyValuePair(Of String, String)("CollectionNoteRecordedDate", DisplayResources.CollectionNoteRecordedDate))
                filterList.Add(New KeyValuePair(Of String, String)("DeliveryNoteRecordedDate", DisplayResources.DeliveryNoteRecordedDate))

                ' Patient identifier labels are the configured settings used as-is. CDRegister
                ' instead combines both identifiers into one PatientId entry.
                filterList.Add(New KeyValuePair(Of String, String)("PatientLocalId", LocalIDLabel))
                filterList.Add(New KeyValuePair(Of String, String)("PatientNationalId", NationalIDLabel))
                filterList.Add(New KeyValuePair(Of String, String)("PatientName", DisplayResources.Patient & " " & DisplayResources.Name))
                filterList.Add(New KeyValuePair(Of String, String)("PatientDOB", DisplayResources.Patient & " " & DisplayResources.DOB))
                filterList.Add(New KeyValuePair(Of String, String)("PatientGender", DisplayResources.Patient & " " & DisplayResources.Gender))

                ' NoteText is offered as a sort key under a "notes text contains" label, in the
                ' same list as the ordinary columns.
                filterList.Add(New KeyValuePair(Of String, String)("DrugId", DisplayResources.Drugs))
                filterList.Add(New KeyValuePair(Of String, String)("NoteText", DisplayResources.NotesTextContains))
                filterList.Add(New KeyValuePair(Of String, String)("RepeatDate", DisplayResources.RepeatDate))
            End If
        Else
            ' The filter branch has only two sets. CDRegister gets its own, and every other report
            ' type, Activity included, gets the prescription filter set.
            If reportType = ReportType.CDRegister Then
                filterList.Add(New KeyValuePair(Of String, String)("TransactionDate", "Transaction Date"))
                filterList.Add(New KeyValuePair(Of String, String)("RequisitionNumber", "Requisition no."))
                filterList.Add(New KeyValuePair(Of String, String)("PatientId", LocalIDLabel & "/ " & NationalIDLabel))
                filterList.Add(New KeyValuePair(Of String, String)("PatientName", DisplayResources.Patient & " " & DisplayResources.Name))
                filterList.Add(New KeyValuePair(Of String, String)("PrescriptionID", DisplayResources.PrescriptionID))
                filterList.Add(New KeyValuePair(Of String, String)("TransactionType", DisplayResources.Type))
                ' Unlike the sort list, these two labels name only the role, without the key-giver
                ' or key-receiver wording.
                filterList.Add(New KeyValuePair(Of String, String)("InstigatorID", "Instigator"))
                filterList.Add(New KeyValuePair(Of String, String)("WitnessID", "Witness"))
                filterList.Add(New KeyValuePair(Of String, String)("Supplier", "Supplier"))
                ' WardID, DispensaryID and DrugID differ in letter case from WardId, DispensaryId
                ' and DrugId in the CDRegister sort list. Code that compares keys across the two
                ' lists sees different strings.
                filterList.Add(New KeyValuePair(Of String, String)("WardID", DisplayResources.Wards))
                filterList.Add(New KeyValuePair(Of String, String)("DispensaryID", DisplayResources.Dispensaries))
                filterList.Add(New KeyValuePair(Of String, String)("DrugID", DisplayResources.Drugs))
            Else
                filterList.Add(New KeyValuePair(Of String, String)("Status", DisplayResources.Status))
                filterList.Add(New KeyValuePair(Of String, String)("RAGStatus", DisplayResources.RAGStatus))
                filterList.Add(New KeyValuePair(Of String, String)("PrescriptionId", DisplayResources.PrescriptionID))
                filterList.Add(New KeyValuePair(Of String, String)("TicketNumber", DisplayResources.TicketNo))
                filterList.Add(New KeyValuePair(Of String, String)("BagId", DisplayResources.Bag))
                filterList.Add(New KeyValuePair(Of String, String)("PrinterId", DisplayResources.Printer))
                ' Only the current ward is offered. The originating ward and ward group keys
                ' appear only in the prescription sort list.
                filterList.Add(New KeyValuePair(Of String, String)("CurrentWardId", DisplayResources.CurrentWard))
                filterList.Add(New KeyValuePair(Of String, String)("PrescriptionTypeId", DisplayResources.PrescriptionType))
                filterList.Add(New KeyValuePair(Of String, String)("StartedBy", DisplayResources.StartedBy))
                filterList.Add(New KeyValuePair(Of String, String)("CompletedBy", DisplayResources.CompletedBy))
                filterList.Add(New KeyValuePair(Of String, String)("CollectedBy", DisplayResources.CollectedBy))
                filterList.Add(New KeyValuePair(Of String, String)("DeliveredBy", DisplayResources.DeliveredBy))
                filterList.Add(New KeyValuePair(Of String, String)("CancelledBy", DisplayResources.CancelledBy))
                filterList.Add(New KeyValuePair(Of String, String)("DispensaryId", DisplayResources.Dispensary))
                filterList.Add(New KeyValuePair(Of String, String)("ActivityId", DisplayResources.Activity))
                ' Date keys here use the bare resource text with no date suffix. The key Started
                ' therefore shows as the Started label alone, not "Started Date".
                filterList.Add(New KeyValuePair(Of String, String)("Requested", DisplayResources.RequestedDateTime))
                filterList.Add(New KeyValuePair(Of String, String)("Started", DisplayResources.Started))
                filterList.Add(New KeyValuePair(Of String, String)("Completed", DisplayResources.Completed))
                filterList.Add(New KeyValuePair(Of String, String)("Collected", DisplayResources.Collected))
                filterList.Add(New KeyValuePair(Of String, String)("Delivered", DisplayResources.Delivered))
                filterList.Add(New KeyValuePair(Of String, String)("Cancelled", DisplayResources.Cancelled))
                filterList.Add(New KeyValuePair(Of String, String)("Bagged", DisplayResources.Bagged))
                filterList.Add(New KeyValuePair(Of String, String)("TargetCompletionTime", DisplayResources.TargetCompletionTime))
                filterList.Add(New KeyValuePair(Of String, String)("TargetDeliveryTime", DisplayResources.TargetDeliveryTime))
                filterList.Add(New KeyValuePair(Of String, String)("PercentOfTarget", DisplayResources.PercentageOfTarget))
                filterList.Add(New KeyValuePair(Of String, String)("PercentOfDeliveryTarget", DisplayResources.PercentageOfDeliveryTarget))
                filterList.Add(New KeyValuePair(Of String, String)("PatientFamilyName", DisplayResources.Patient & " " & DisplayResources.FamilyName))
                ' RepeatDate is the last filter entry and is shared with the prescription sort
                ' list under the same label.
                filterList.Add(New KeyValuePair(Of String, String)("RepeatDate", DisplayResources.RepeatDate))
            End If
        End If

        ' The list is sorted by Value, the display text, with the default string comparer, which
        ' follows the current culture. For example, a "Bag" label comes before "Status" whatever
        ' order the entries were added in. Entries with identical labels keep their insertion
        ' order because OrderBy is stable. ToList returns a fresh list rather than the lazy query.
        Return filterList.OrderBy(Function(a) a.Value).ToList
    End Function

End Class
End Namespace
