Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Builds the per-user lists, barcode sheet items, dashboard figures and flat prescription
    ''' views that screens and the API work from. Most list methods first collect the ward or
    ''' dispensary IDs the user may see, through GetWardListForUser or GetDispensariesForUser, then
    ''' filter the context's sets by those IDs and call ToList, so each query runs once, at call
    ''' time. GetBarcodeList feeds these lists into one shape of key and label pairs, sorted by
    ''' label. GetSimplePrescriptionDetails flattens one prescription and reads it again through
    ''' this context if it was loaded elsewhere.
    ''' </summary>
    Public Function GetDispensaryListForUser(UserID As String) As List(Of Dispensary)
        Return GetDispensariesForUser(UserID).ToList
    End Function

    ''' <summary>
    ''' Bags that serve at least one of the user's wards.
    ''' </summary>
    Public Function GetBagListForUser(UserID As String) As IEnumerable(Of Bag)
        ' The IDs are loaded into a plain list first so that Contains becomes an SQL IN clause. A
        ' user with no wards gets an empty list and so no bags.
        Dim wardIds = GetWardListForUser(UserID, False).Select(Function(w) w.WardID).ToList
        Return Bags.Where(Function(b) b.Wards.Any(Function(w) wardIds.Contains(w.WardID))).OrderBy(Function(b) b.Description).ToList
    End Function

    ''' <summary>
    ''' Barcode content (key) and label (value) for each item of a barcode sheet list.
    ''' </summary>
    Public Function GetBarcodeList(UserID As String, listType As BarcodeListTypes) As List(Of KeyValuePair(Of String, String))
        Dim items As IEnumerable(Of KeyValuePair(Of String, String))
        ' Several list types share one source: UserDeliveryQRCode uses the user list,
        ' WardCollection and WardDelivery both use wards, and Misc and MiscLookup both use
        ' dispensaries. For users the key is the UserName and the label is the Name.
        Select Case listType
            Case BarcodeListTypes.Users, BarcodeListTypes.UserDeliveryQRCode
                items = GetUsersListForUser(UserID).Select(Function(u) New KeyValuePair(Of String, String)(u.UserName, u.Name))
            Case BarcodeListTypes.Activities
                items = getActivitiesForUser(UserID)
            Case BarcodeListTypes.NonPresActivities
                items = GetNonPrescriptionRelatedActivitiesForUser(UserID).Select(Function(a) New KeyValuePair(Of String, String)(a.ActivityID.ToString, a.Description))
            Case BarcodeListTypes.WardCollection, BarcodeListTypes.WardDelivery
                items = GetWardListForUser(UserID, False).Select(Function(w) New KeyValuePair(Of String, String)(w.WardID.ToString, w.Description))
            Case BarcodeListTypes.WardGroupCollection
                ' Unlike the other cases, this lists every ward group, not only the user's. ToList
                ' comes before Select because LINQ to Entities cannot translate a constructor call
                ' that takes arguments, such as the one for KeyValuePair.
                items = WardGroups.ToList.Select(Function(w) New KeyValuePair(Of String, String)(w.WardGroupID.ToString, w.Description))
            Case BarcodeListTypes.Bag
                items = GetBagListForUser(UserID).Select(Function(b) New KeyValuePair(Of String, String)(b.BagID.ToString, b.Description))
            Case BarcodeListTypes.Misc, BarcodeListTypes.MiscLookup
                items = GetDispensaryListForUser(UserID).Select(Function(d) New KeyValuePair(Of String, String)(d.DispensaryID.ToString, d.Description))
            Case Else
                ' Every list type not named in the outer Select ends up here and is served from
                ' Notes. Any type not matched in the inner Select gets the Other notes.
                Dim noteTypes As Note.NoteTypes()
                Select Case listType
                    Case BarcodeListTypes.Errors
                        ' An error list gathers three note types, including errors that also
                        ' suspend or cancel.
                        noteTypes = {Note.NoteTypes.ErrorOnly, Note.NoteTypes.ErrorWithSuspension, Note.NoteTypes.ErrorWithCancellation}
                    Case BarcodeListTypes.Suspensions
                        noteTypes = {Note.NoteTypes.Suspension}
                    Case BarcodeListTypes.Cancellations
                        noteTypes = {Note.NoteTypes.Cancellation}
                    Case BarcodeListTypes.CollectionNotes
                        noteTypes = {Note.NoteTypes.Collection}
                    Case BarcodeListTypes.DeliveryNotes
                        noteTypes = {Note.NoteTypes.Delivery}
                    Case Else
                        noteTypes = {Note.NoteTypes.Other}
                End Select
                ' The array's Contains becomes an IN filter in the database. Building the pairs
                ' still has to wait until after ToList.
                items = Notes.Where(Function(n) noteTypes.Contains(n.NoteType)).ToList.Select(Function(n) New KeyValuePair(Of String, String)(n.NoteID.ToString, n.Text))
        End Select
        ' Pairs are sorted by label. Enumerable.OrderBy is stable, so equal labels keep their
        ' source order.
        Return items.OrderBy(Function(i) i.Value).ToList
    End Function

    ''' <summary>
    ''' Average minutes from start to completion of the prescriptions completed today within the hour
    ''' band of the given chart label; 0 when there are none. Type 0 means every type.
    ''' </summary>
    Public Function GetAvgWaitInHourForPrescriptionType(PrescriptionTypeId As Integer, DispensaryId As Integer, hourLabel As String) As Integer
        ' The index of the label sets the hour. For example, index 2 gives 10:00 to 11:00 today. A
        ' label that is not found gives -1, which maps to 07:00 to 08:00.
        Dim band = New AvgWaitTodayChart().LabelsList.IndexOf(hourLabel)
        Dim fromTime = Date.Today.AddHours(8 + band)
        ' Band 10 (18:00 onward) runs to midnight, so late completions are counted in it rather
        ' than dropped.
        Dim toTime = If(band = 10, Date.Today.AddDays(1), fromTime.AddHours(1))
        ' A null Completed fails both comparisons, so only finished prescriptions count. Only the
        ' two times are selected, so whole rows are not loaded.
        Dim waits = (From p In Prescriptions
                     Where p.DispensaryId = DispensaryId And (PrescriptionTypeId = 0 Or p.PrescriptionTypeId = PrescriptionTypeId) And
                         p.Started.HasValue And p.Completed >= fromTime And p.Completed < toTime
                     Select p.Started, p.Completed).ToList
        ' This early return is needed because Average throws on an empty sequence.
        If waits.Count = 0 Then Return 0
        ' CInt rounds halves to the nearest even number. For example, waits of 10 and 15 minutes
        ' average 12.5, which gives 12.
        Return CInt(waits.Average(Function(w) (w.Completed.Value - w.Started.Value).TotalMinutes))
    End Function

    ''' <summary>
    ''' Number of prescriptions of the type (0 = every type) in the dispensary whose open event is the
    ''' activity, either waiting for it or in it.
    ''' </summary>
    Public Function GetPresActivityCountForPrescriptionType(PrescriptionTypeId As Integer, DispensaryId As Integer, ActivityId As Integer, waiting As Boolean) As Integer
        ' Distinct on PrescriptionID means a prescription with several open events for this
        ' activity counts once. The count runs in the database.
        Return (From e In Events
                Where e.ActivityID = ActivityId And e.IsWaiting = waiting And e.Ended Is Nothing And
                    e.Prescription.DispensaryId = DispensaryId And (PrescriptionTypeId = 0 Or e.Prescription.PrescriptionTypeId = PrescriptionTypeId)
                Select e.PrescriptionID).Distinct.Count
    End Function

    ''' <summary>
    ''' The flat view of a prescription that lists, the API and the hub send. Names of the staff who
    ''' acted on it are shown only to dispensary staff.
    ''' </summary>
    Public Function GetSimplePrescriptionDetails(prescription As Prescription, Optional groupingProperty As String = "", Optional dispensaryStaff As Boolean = True, Optional userId As String = "", Optional loadNotes As Boolean = False, Optional loadEvents As Boolean = False) As SimplePrescriptionAPI
        ' A missing prescription gives Nothing, not an empty view.
        If IsNothing(prescription) Then Return Nothing
        Dim p = prescription
        ' A prescription read by a context that is already closed is read again by this one.
        If prescription.PrescriptionID > 0 AndAlso Entry(prescription).State = Data.Entity.EntityState.Detached Then p = If(GetPrescriptionDetails(prescription.PrescriptionID), prescription)
        ' Only the first patient supplies the patient fields. The ?. operator leaves these Nothing
        ' when Patients or Events is Nothing.
        Dim patient = p.Patients?.FirstOrDefault
        ' The latest event may be a waiting one. lastDone skips waiting events, so it gives the
        ' latest activity that was actually recorded as done.
        Dim lastEvent = p.Events?.OrderBy(Function(e) e.Started).LastOrDefault
        Dim lastDone = p.Events?.Where(Function(e) Not e.IsWaiting).OrderBy(Function(e) e.Started).LastOrDefault
        ' Returns a blank name for callers who are not dispensary staff and for missing users.
        Dim staffName = Function(u As PTSUser) If(dispensaryStaff AndAlso u IsNot Nothing, u.Name, "")
        ' PatientId prefers LocalID and falls back to NationalID, which is the reverse of the
        ' summary rows built in AddSimplePrescriptionsFromList. A missing delivery target becomes
        ' the default Date. NoOfItems sums across all patients, and drug links whose Drug is
        ' missing are skipped.
        Dim result As New SimplePrescriptionAPI With {
            .PrescriptionId = p.PrescriptionID, .ParentPrescriptionID = p.ParentPrescriptionID,
            .TypeId = p.PrescriptionTypeId, .TypeDescription = p.PrescriptionType?.Description, .TypeColour = p.PrescriptionType?.Colour,
            .WardId = p.CurrentWardId, .WardDescription = p.CurrentWard?.Description,
            .DispensaryId = p.DispensaryId, .DispensaryDescription = p.Dispensary?.Description,
            .PatientDescription = If(patient Is Nothing, "", patient.FullName), .PatientAddress = If(patient?.Address, ""),
            .PatientId = If(patient Is Nothing, "", If(patient.LocalID, patient.NationalID)), .PatientIdDesc = If(patient?.LocalIDDescription, ""),
            .PercentageOfTarget = p.PercentageOfTarget, .PercentageOfDeliveryTarget = p.PercentageOfDeliveryTarget,
            .TargetCompletionTime = p.TargetCompletionTime, .TargetDeliveryTime = p.TargetDeliveryTime.GetValueOrDefault,
            .Status = p.Status, .RAGStatus = p.RAGStatus, .DeliveryRAGStatus = p.DeliveryRAGStatus, .GroupingProperty = groupingProperty,
            .PrinterId = p.PrinterId, .Requested = p.Requested, .Started = p.Started, .Completed = p.Completed, .Collected = p.Collected,
            .Delivered = p.Delivered, .Cancelled = p.Cancelled, .RepeatDate = p.RepeatDate, .Bagged = p.Bagged, .BagId = p.BagId,
            .BagDescription = If(p.Bag?.Description, ""), .TicketNumber = p.formattedTicketNumber,
            .RequiresCollection = p.PrescriptionType IsNot Nothing AndAlso p.PrescriptionType.RecordCollection,
            .RequiresDelivery = p.PrescriptionType IsNot Nothing AndAlso p.PrescriptionType.RecordDelivery,
            .LastActivity = If(lastEvent Is Nothing, "", If(lastEvent.IsWaiting, My.Resources.DisplayResources.WaitingFor & " ", "") & lastEvent.Activity?.Description & " recorded at " & lastEvent.Started.ToString("HH:mm")),
            .LastActivityColour = lastEvent?.Activity?.Colour, .LastActivityStart = lastEvent?.Started, .LastNonWaitingActivityStart = lastDone?.Started,
            .RequestedByDescription = staffName(p.RequestedByUser), .StartedByDescription = staffName(p.StartedByUser),
            .CompletedByDescription = staffName(p.CompletedByUser), .CollectedByDescription = staffName(p.CollectedByUser),
            .DeliveredByDescription = staffName(p.DeliveredByUser), .CancelledByDescription = staffName(p.CancelledByUser),
            .BaggedByDescription = staffName(p.BaggedByUser), .NoOfItems = If(p.Patients Is Nothing, 0, p.Patients.Sum(Function(a) a.NoOfItems)),
            .NoteIcons = GetPrescriptionIcons(p),
            .PrescriptionDrugs = If(p.Patients Is Nothing, New List(Of SimpleDrugAPI), p.Patients.Where(Function(a) a.Drugs IsNot Nothing).SelectMany(Function(a) a.Drugs).Where(Function(d) d.Drug IsNot Nothing).Select(Function(d) New SimpleDrugAPI With {.SimpleDrugAPIID = d.DrugID, .Description = d.Drug.Description, .ControlledDrug = d.Drug.ControlledDrug, .DoseUnits = d.Drug.DoseUnits, .Strength = d.Drug.Strength}).ToList)}
        ' Flagged is set only when notes are loaded; otherwise it keeps its default. A note with
        ' no linked Note is typed as System.
        If loadNotes AndAlso p.PrescriptionNotes IsNot Nothing Then
            result.Notes = p.PrescriptionNotes.OrderBy(Function(n) n.DateRecorded).Select(Function(n) New SimpleNoteAPI With {.SimpleNoteAPIID = n.PrescriptionNoteID, .Icon = n.Icon, .IconColour = n.IconColour, .Text = n.Text, .AbbreviatedText = n.Note?.AbbreviatedText, .DisplayOnLabel = n.DisplayOnLabel, .DisplayOnTicket = n.DisplayOnTicket, .FlagPatient = n.FlagPatient, .Signature = If(n.Signature, ""), .RecordedBy = staffName(n.recordedByUser), .NoteType = If(n.Note Is Nothing, Note.NoteTypes.System, n.Note.NoteType), .DateRecorded = n.DateRecorded}).ToList
            result.Flagged = p.PrescriptionNotes.Any(Function(n) n.FlagPatient <> Note.PatientFlagTypes.None)
        End If
        If loadEvents AndAlso p.Events IsNot Nothing Then
            ' Events are listed in start order with their recorder's name, which is blanked in the
            ' same way as the other names.
            result.Events = p.Events.OrderBy(Function(e) e.Started).Select(Function(e) New EventViewModel With {.Activity = e.Activity?.Description, .RecordedBy = staffName(e.PTSUser), .Started = e.Started, .Ended = e.Ended}).ToList
        End If
        Return result
    End Function

    Public Function GetWardMessagingRecipients(WardId As Integer) As List(Of PTSUser)
        ' Only users who opted in to dispensary notifications are returned. Distinct removes
        ' repeats when a user is linked to the ward more than once.
        Return UserWards.Where(Function(u) u.WardID = WardId And u.PTSUser.ReceiveDispensaryNotifications).Select(Function(u) u.PTSUser).Distinct.ToList
    End Function

    Public Function GetDispensaryMessagingRecipients(DispensaryId As Integer) As List(Of PTSUser)
        ' The dispensary version follows the same rule as the ward recipients above.
        Return UserDispensaries.Where(Function(u) u.DispensaryID = DispensaryId And u.PTSUser.ReceiveDispensaryNotifications).Select(Function(u) u.PTSUser).Distinct.ToList
    End Function

    ''' <summary>
    ''' Ward groups holding at least one of the user's wards.
    ''' </summary>
    Public Function GetWardGroupListForUser(UserID As String, Optional usedForCollectionOnly As Boolean = False, Optional wardsWithStockListOnly As Boolean = False) As IEnumerable(Of WardGroup)
        ' wardsWithStockListOnly narrows the user's wards before groups are matched.
        ' usedForCollectionOnly, when set, keeps only groups marked UsedForCollection.
        Dim wardIds = GetWardListForUser(UserID, wardsWithStockListOnly).Select(Function(w) w.WardID).ToList
        Return WardGroups.Where(Function(g) g.Wards.Any(Function(w) wardIds.Contains(w.WardID)) And (Not usedForCollectionOnly Or g.UsedForCollection)).OrderBy(Function(g) g.Description).ToList
    End Function

    ''' <summary>
    ''' The stock items of the given wards and dispensaries that the user works in; Nothing for a
    ''' list means none of that kind.
    ''' </summary>
    Public Function GetWardStockListForUser(user As PTSUser, wardIds As List(Of Integer), dispensaryIds As List(Of Integer), Optional includeDiscontinued As Boolean = False, Optional q As String = "") As List(Of WardStockItem)
        ' The requested IDs are intersected with what the user may see, so asking for another ward
        ' or dispensary gives nothing rather than an error.
        Dim allowedWards = GetWardListForUser(user.Id, False).Select(Function(w) w.WardID).ToList
        Dim allowedDispensaries = GetDispensaryListForUser(user.Id).Select(Function(d) d.DispensaryID).ToList
        Dim wards = If(wardIds, New List(Of Integer)).Where(Function(w) allowedWards.Contains(w)).ToList
        Dim disps = If(dispensaryIds, New List(Of Integer)).Where(Function(d) allowedDispensaries.Contains(d)).ToList
        ' A Nothing search becomes "", and Contains("") matches every drug description.
        q = If(q, "")
        ' An item matches if its ward or its dispensary is among the allowed requested IDs.
        ' Discontinued drugs are left out unless includeDiscontinued is set.
        Return WardStockItems.Include(Function(w) w.Drug).
            Where(Function(w) (wards.Contains(w.WardID.Value) Or disps.Contains(w.DispensaryID.Value)) And (includeDiscontinued Or Not w.Drug.Discontinued) And w.Drug.Description.Contains(q)).
            OrderBy(Function(w) w.Drug.Description).ToList
    End Function

    ''' <summary>
    ''' Users of the dispensary who can be its responsible pharmacist (a professional registration
    ''' number and not locked out); only the user themself without SETRESPONSIBLE 2 or more.
    ''' </summary>
    Public Function GetResponsiblePharmacistsForDispensary(UserID As String, DispensaryId As Integer) As List(Of PTSUser)
        ' Val reads a missing or non-numeric value as 0. For example, a claim value of "1" leaves
        ' setOthers False, so the list holds at most the caller.
        Dim setOthers = Val(GetUserClaimValue(GetUserDetails(UserID, False), "SETRESPONSIBLE")) >= 2
        ' A user counts as not locked out when lockout is disabled, when there is no end date, or
        ' when the end date has passed.
        Return UserDispensaries.Where(Function(u) u.DispensaryID = DispensaryId And Not String.IsNullOrEmpty(u.PTSUser.ProfRegNo) And (setOthers Or u.PTSUserId = UserID) And
                                          (Not u.PTSUser.LockoutEnabled OrElse Not u.PTSUser.LockoutEndDateUtc.HasValue OrElse u.PTSUser.LockoutEndDateUtc <= Date.UtcNow)).
            Select(Function(u) u.PTSUser).Distinct.OrderBy(Function(u) u.Name).ToList
    End Function

    ''' <summary>
    ''' Users not yet allocated to the dispensary.
    ''' </summary>
    Public Function getRemainingUsersForDispensary(DispensaryId As Integer) As IEnumerable(Of PTSUser)
        ' Template users are never offered. Users already linked to the dispensary are excluded.
        Return Users.Where(Function(u) Not u.IsTemplate And Not u.UserDispensaries.Any(Function(d) d.DispensaryID = DispensaryId)).OrderBy(Function(u) u.Name).ToList
    End Function

End Class
