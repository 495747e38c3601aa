' Builds the editor form for one filter on a homepage tab and returns it as a partial view. The
' current user's lookup lists (prescription types, wards, ward groups, printers, dispensaries, job
' roles, activities, users, notes and transaction types) are loaded into ViewBag, mostly as
' MultiSelectLists for the template's pickers. The tab's style decides whether the form is flagged
' as a search-and-reports tab. A new HomepageTabFilter model is created, its starting Values
' chosen from the field name and its target table from the report type. The lists and the model
' are passed together to the shared HomepageTabFilter editor template.
Imports PTS.Controllers
Imports PTS.Filters
Imports System
Imports System.Data.Entity
Imports System.Data.Entity.Validation
Imports System.Linq
Imports System.Security.Claims
Imports System.Web
Imports System.Web.Http
Imports System.Web.Mvc
Imports System.Web.UI
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin.Security
Imports PTS.Helpers.Printer
Imports PTS.Models
Imports PTSModels
Imports PagedList

Namespace Controllers
    Partial Public Class UsersController
        Inherits System.Web.Mvc.Controller

        ' GET: Users/AddHomepageTabFilter
        Function AddHomepageTabFilter(tabId As Integer, filterGroup As Integer, FieldToFilter As String, Optional reportType As ReportType = ReportType.None) As ActionResult
            ' Every database query runs on this one context, which is disposed at End Using, so
            ' each query is forced with ToList before the view ever enumerates it.
            Using db = New ApplicationDbContext

                'Prescription type filter
                Dim prescriptionTypes = db.getPrescriptionTypeListForUser(User.Identity.GetUserId, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, False) _
                    .Select(Function(a) New KeyValuePair(Of Integer, String)(a.PrescriptionTypeID, a.Description)).OrderBy(Function(o) o.Value).ToList()
                ' In MultiSelectList the first name given is the option value and the second is
                ' the display text, so here the ID becomes the value and the description the text.
                ViewBag.PresTypes = New MultiSelectList(prescriptionTypes, "key", "value")

                'Ward filter
                Dim wardList = db.GetWardListForUser(User.Identity.GetUserId, False) _
                    .Select(Function(w) New KeyValuePair(Of String, String)(w.WardID, w.Description)).OrderBy(Function(o) o.Value).ToList()
                ' The token is inserted after sorting so it stays at the top of the list; its key
                ' is the literal text {DEFAULT} rather than a ward ID.
                wardList.Insert(0, New KeyValuePair(Of String, String)("{DEFAULT}", $"{PTSModels.My.Resources.DisplayResources._Default} {PTSModels.My.Resources.DisplayResources.Ward} {PTSModels.My.Resources.DisplayResources._For} {PTSModels.My.Resources.DisplayResources.User}"))
                ViewBag.Wards = New MultiSelectList(wardList, "key", "value")

                'Ward group filter
                Dim wardGroupList = db.GetWardGroupListForUser(User.Identity.GetUserId, False, False) _
                    .Select(Function(wg) New KeyValuePair(Of String, String)(wg.WardGroupID, wg.Description)).OrderBy(Function(o) o.Value).ToList()
                ViewBag.WardGroups = New MultiSelectList(wardGroupList, "key", "value")

                'Printer filter
                Dim printerList = db.GetPrintersForUser(User.Identity.GetUserId, -1, -1).Select(Function(p) New KeyValuePair(Of Integer, String)(p.PrinterID, p.Description)).OrderBy(Function(o) o.Value).ToList()
                ViewBag.Printers = New MultiSelectList(printerList, "key", "value")

                'Dispensary filter
                Dim dispensaryList As List(Of KeyValuePair(Of String, String)) = db.GetDispensaryListForUser(User.Identity.GetUserId).Select(Function(d) New KeyValuePair(Of String, String)(d.DispensaryID.ToString, d.Description)).OrderBy(Function(o) o.Value).ToList()
                If reportType = ReportType.Prescription Then
                    ' The default-dispensary token is offered only for prescription reports; for
                    ' any other report type the list holds only real dispensaries.
                    dispensaryList.Insert(0, New KeyValuePair(Of String, String)("{DEFAULT}", $"{PTSModels.My.Resources.DisplayResources._Default} {PTSModels.My.Resources.DisplayResources.Dispensary} {PTSModels.My.Resources.DisplayResources._For} {PTSModels.My.Resources.DisplayResources.User}"))
                End If
                ' Dispensaries and job roles go to the view as plain lists of pairs, not as
                ' MultiSelectLists, so the template must build its own controls from them.
                ViewBag.Dispensaries = dispensaryList

                'Department filter
                Dim departmentList = db.GetJobRoles(Nothing) _
                            .Select(Function(j) New KeyValuePair(Of String, String)(j.JobRoleID.ToString(), j.Description)).OrderBy(Function(o) o.Value).ToList()
                ViewBag.JobRoles = departmentList

                ' Activity reports and every other report type call GetActivitiesForUser with
                ' different flag values, so the two cases can yield different activity lists.
                If reportType = ReportType.Activity Then
                    Dim activityList = db.GetActivitiesForUser(User.Identity.GetUserId, False, True, True).OrderBy(Function(o) o.Value).ToList()
                    ViewBag.Activities = New MultiSelectList(activityList, "key", "value")
                Else
                    Dim activityList = db.GetActivitiesForUser(User.Identity.GetUserId, True, True, False).OrderBy(Function(o) o.Value).ToList()
                    ViewBag.Activities = New MultiSelectList(activityList, "key", "value")
                End If

                'User filter
                Dim userList = db.GetUsersListForUser(User.Identity.GetUserId, False).Select(Function(u) New KeyValuePair(Of String, String)(u.Id, u.Name)).OrderBy(Function(o) o.Value).ToList()
                ' Like the ward default, {CURRENT} is placed first after sorting and stands for
                ' the signed-in user rather than a stored user ID.
                userList.Insert(0, New KeyValuePair(Of String, String)("{CURRENT}", $"{PTSModels.My.Resources.DisplayResources.Current} {PTSModels.My.Resources.DisplayResources.User}"))
                ViewBag.Users = New MultiSelectList(userList, "key", "value")

                'Note filters
                Dim noteList = db.GetNotesForUser(User.Identity.GetUserId, True).OrderBy(Function(o) o.AbbreviatedText).ToList()
                ' The note groups overlap: Suspension notes appear in both ErrorNotes and
                ' SuspendNotes, and Cancellation notes in both ErrorNotes and CancelNotes. These
                ' filters run over the already-loaded noteList, so no query reaches the disposed
                ' context.
                ViewBag.ErrorNotes = New MultiSelectList(noteList.
                                                    Where(Function(e) e.NoteType = Note.NoteTypes.ErrorOnly Or e.NoteType = Note.NoteTypes.Cancellation Or e.NoteType = Note.NoteTypes.Suspension), "NoteID", "AbbreviatedText")
                ViewBag.SuspendNotes = New MultiSelectList(noteList.
                                                      Where(Function(s) s.NoteType = Note.NoteTypes.Suspension Or s.NoteType = Note.NoteTypes.ErrorWithSuspension), "NoteID", "AbbreviatedText")
                ViewBag.CancelNotes = New MultiSelectList(noteList.
                                                     Where(Function(c) c.NoteType = Note.NoteTypes.Cancellation Or c.NoteType = Note.NoteTypes.ErrorWithCancellation), "NoteID", "AbbreviatedText")
                ViewBag.SystemNotes = New MultiSelectList(noteList.
                                                     Where(Function(s) s.NoteType = Note.NoteTypes.System), "NoteID", "AbbreviatedText")
                ViewBag.OtherNotes = New MultiSelectList(noteList.
                                                    Where(Function(n) n.NoteType = Note.NoteTypes.Other), "NoteID", "AbbreviatedText")
                ViewBag.CollectionNotes = New MultiSelectList(noteList.
                                                         Where(Function(n) n.NoteType = Note.NoteTypes.Collection), "NoteID", "AbbreviatedText")
                ViewBag.DeliveryNotes = New MultiSelectList(noteList.
                                                       Where(Function(n) n.NoteType = Note.NoteTypes.Delivery), "NoteID", "AbbreviatedText")
                Dim defaultValues As String = ""
                ' If no tab has this ID, FirstOrDefault returns the default value of TabStyle, and
                ' the comparison below uses that value.
                Dim tabStyle = db.HomepageTabs.Where(Function(f) f.HomepageTabID = tabId).Select(Function(f) f.TabStyle).FirstOrDefault
                ' Only the three temporary report styles set the search-and-reports flag; every
                ' other style sets it to False.
                If tabStyle = PTSModels.HomepageTab.TabStyles.TempReport Or tabStyle = PTSModels.HomepageTab.TabStyles.TempCDReport Or tabStyle = PTSModels.HomepageTab.TabStyles.TempActivityReport Then
                    ViewBag.isSearchAndReports = True
                Else
                    ViewBag.isSearchAndReports = False
                End If

                'Set default values if necessary
                Select Case FieldToFilter
                    ' Field names are matched as exact, case-sensitive strings under VB's default
                    ' binary comparison, so a field passed as "requested" gets no default. The two
                    ' comma-separated TODAY tokens are the lower and upper day offsets.
                    Case "Requested", "Started", "Completed", "Collected", "Delivered", "Cancelled", "Bagged", "TargetCompletionTime", "TargetDeliveryTime", "ErrorRecordedDate", "CancellationRecordedDate", "SuspensionRecordedDate", "OtherNoteRecordedDate", "SystemNoteRecordedDate", "CollectionNoteRecordedDate", "DeliveryNoteRecordedDate", "TransactionDate", "RepeatDate"
                        'to default show only things that happened in the last 30 days
                        defaultValues = "{TODAY:-30},{TODAY:0}"
                    ' The value is an operator followed by an operand; these names must match the
                    ' strings that arrive exactly, including the spelling DurationReqestedToStart.
                    Case "DurationReqestedToStart", "DurationStartToCompletion", "DurationCompletionToCollection", "DurationCollectionToDelivery", "SuspendDuration"
                        'to default show only things that took less than an hour
                        defaultValues = "<,60"
                    ' The two times are the start and end of the default window.
                    Case "RequestedTime", "StartedTime", "CompletedTime", "CollectedTime", "DeliveredTime"
                        'to Defaults to only show during working hours
                        defaultValues = "09:00,17:00"
                    Case "NoOfItems", "NoOfItemsDispensed"
                        'for no. items and no. dispensed defaults to more than one item
                        defaultValues = ">,1"
                    ' These recorded-flag fields start with the value "1".
                    Case "ErrorRecorded", "CancellationRecorded", "SuspensionRecorded", "SystemNoteRecorded", "OtherNoteRecorded", "CollectionNoteRecorded", "DeliveryNoteRecorded"
                        defaultValues = "1"
                    ' Any other field starts with no preset value.
                    Case Else
                        defaultValues = ""
                End Select

                ' The target table is chosen in this order: an Activity report gives Events and a
                ' Prescription report gives Prescriptions. Otherwise WardId, DispensaryId or
                ' DrugId give WardStockItems, and any other field gives WardStockTransactions. For
                ' example, with no report type, "DrugId" gives WardStockItems and
                ' "TransactionDate" gives WardStockTransactions.
                Dim viewModel As HomepageTabFilter = New HomepageTabFilter With {
                    .HomepageTabID = tabId,
                    .FilterGroup = filterGroup,
                    .Values = defaultValues,
                    .FieldToFilter = FieldToFilter,
                    .TableToFilter = If(reportType = ReportType.Activity, "Events", If(reportType = ReportType.Prescription, "Prescriptions", If(Not FieldToFilter = "WardId" And Not FieldToFilter = "DispensaryId" And Not FieldToFilter = "DrugId", "WardStockTransactions", "WardStockItems")))
                }

                ' Each TypeOfTransaction member is paired with its display name and its integer
                ' value, and the list is sorted alphabetically by display name.
                Dim transactionTypes = [Enum].GetValues(GetType(WardStockTransaction.TypeOfTransaction)).Cast(Of Object) _
                    .Select(Function(e) New KeyValuePair(Of String, Integer)(PTSShared.GetDisplayName(e), Int(e))).OrderBy(Function(a) a.Key).ToList
                ViewBag.TransactionTypes = New MultiSelectList(transactionTypes, "key", "value")
                ' Filter options follow the requested report type, but sort options are always
                ' requested for the Prescription report type, whatever reportType is.
                ViewBag.Filters = New SelectList(GetFilterList(filterListType.Filter, reportType), "key", "value")
                ViewBag.Sorts = New SelectList(GetFilterList(filterListType.Sort, ReportType.Prescription), "key", "value")

                ' The full template path is given because the partial is stored under the shared
                ' EditorTemplates folder rather than the Users views. The model carries the preset
                ' values, and ViewBag carries the option lists.
                Return PartialView("~/Views/Shared/EditorTemplates/HomepageTabFilter.vbhtml", viewModel)
            End Using
        End Function

    End Class
End Namespace
