Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Mvc.Html
Imports System.Web.WebPages
Imports System.Web.WebPages.Html
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.AspNet.SignalR
Imports Microsoft.Owin.Security
Imports Microsoft.Win32
Imports NHapi.Base.Model
Imports NHapi.Base.Parser
Imports PagedList
Imports PTS.Controllers
Imports PTS.HL7
Imports PTS.Models
Imports PTSModels
Imports PTSModels.Order

Namespace Controllers
Partial Public Class UsersController
    Inherits System.Web.Mvc.Controller

#Region "HomepageTab"
    ''' <summary>
    ''' Loads the tab with the given id and fills ViewBag with every option list the
    ''' HomepageTabEditor partial needs, most of them scoped to userId. reportType picks the report
    ''' names, the filter and sort lists, and which activity query runs. It also decides whether the
    ''' dispensary list gets a default entry. showModal and isSearchAndReports are only passed
    ''' through to the view.
    ''' </summary>
    Public Function ShowHomepageTabEditor(ByVal userId As String, ByVal tabId As Integer, Optional ByVal showModal As Boolean = False, Optional isSearchAndReports As Boolean = False, Optional reportType As ReportType = ReportType.Prescription) As PartialViewResult

        ' One context serves every lookup below and is disposed when the method returns.
        Using context As New ApplicationDbContext
            Dim model As PTSModels.HomepageTab = context.GetHomepageTab(tabId)

            Dim reportList = PTSShared.GetReportList(reportType)

            ' reports
            Dim reports As New List(Of KeyValuePair(Of String, String))
            ' The report list can be Nothing, in which case ViewBag.Reports is an empty list
            ' rather than Nothing.
            If Not IsNothing(reportList) Then
                For Each value In reportList
                    ' The report name is used as both key and value, so the view gets back the
                    ' same name it shows.
                    reports.Add(New KeyValuePair(Of String, String)(value.Name, value.Name))
                Next
            End If
            ' Reports, dispensaries, job roles, tab roles and tab users go to the view as plain
            ' pair lists, not select lists, so the view builds its own controls from them.
            ViewBag.Reports = reports

            ' sort directions
            Dim sortDirections As New List(Of KeyValuePair(Of String, String))
            sortDirections.Add(New KeyValuePair(Of String, String)("ASC", "Ascending"))
            sortDirections.Add(New KeyValuePair(Of String, String)("DESC", "Descending"))
            ' This fixed two-entry list gives the keys ASC and DESC as the values a posted form
            ' carries.
            ViewBag.SortDirections = New SelectList(sortDirections, "key", "value")

            ' prescription types
            Dim presTypes = context.getPrescriptionTypeListForUser(userId, 1, False).Select(Function(a) New KeyValuePair(Of Integer, String)(a.PrescriptionTypeID, a.Description)).ToList.OrderBy(Function(o) o.Value).ToList
            ' The list is materialised before sorting, so the ordering by description happens in
            ' memory rather than in the query.
            ViewBag.PresTypes = New MultiSelectList(presTypes, "key", "value")

            ' wards
            Dim wards = context.GetWardListForUser(userId, False).Select(Function(w) New KeyValuePair(Of String, String)(w.WardID, w.Description)).ToList.OrderBy(Function(o) o.Value).ToList()
            ' The {DEFAULT} entry is inserted after sorting so it stays first. Its text joins four
            ' resource strings with spaces, in the order default, ward, for, user.
            wards.Insert(0, New KeyValuePair(Of String, String)("{DEFAULT}", My.Resources.DisplayResources._Default & " " & My.Resources.DisplayResources.Ward & " " & My.Resources.DisplayResources._For & " " & My.Resources.DisplayResources.User))
            ViewBag.Wards = New MultiSelectList(wards, "key", "value")

            ' ward groups
            Dim wardGroups = context.GetWardGroupListForUser(userId, False, False).Select(Function(wg) New KeyValuePair(Of String, String)(wg.WardGroupID, wg.Description)).ToList.OrderBy(Function(o) o.Value).ToList
            ' Unlike wards, ward groups get no default entry.
            ViewBag.WardGroups = New MultiSelectList(wardGroups, "key", "value")


            ' printers
            Dim printers = context.GetPrintersForUser(userId, -1, -1).Select(Function(p) New KeyValuePair(Of Integer, String)(p.PrinterID, p.Description)).ToList.OrderBy(Function(o) o.Value).ToList
            ' Printer keys are integer ids, sorted by description.
            ViewBag.Printers = New MultiSelectList(printers, "key", "value")


            ' dispensaries
            Dim dispensaries As New List(Of KeyValuePair(Of String, String))
            Dispensaries = context.GetDispensaryListForUser(userId).Select(Function(d) New KeyValuePair(Of String, String)(d.DispensaryID.ToString, d.Description)).ToList.OrderBy(Function(o) o.Value).ToList
            ' Only prescription reports offer the default dispensary entry. For any other report
            ' type the list holds the user's dispensaries alone.
            If reportType = ReportType.Prescription Then
                dispensaries.Insert(0, New KeyValuePair(Of String, String)("{DEFAULT}", My.Resources.DisplayResources._Default & " " & My.Resources.DisplayResources.Dispensary & " " & My.Resources.DisplayResources._For & " " & My.Resources.DisplayResources.User))
            End If
            ViewBag.Dispensaries = dispensaries


            ' job roles
            Dim jobRoles = context.GetJobRoles(Nothing).Select(Function(j) New KeyValuePair(Of String, String)(j.JobRoleID.ToString, j.Description)).ToList.OrderBy(Function(o) o.Value).ToList
            ViewBag.JobRoles = jobRoles

            ' activities
            If reportType = ReportType.Activity Then
                ' Activity reports and all other report types call getActivitiesForUser with
                ' different flag sets, so the two lists can differ in content. Both are sorted by
                ' display text.
                Dim activities = context.getActivitiesForUser(userId, False, True, True).Select(Function(d) New KeyValuePair(Of String, String)(d.Key, d.Value)).OrderBy(Function(o) o.Value).ToList
                ViewBag.Activities = New MultiSelectList (activities, "key", "value")
            Else
                Dim activities = context.getActivitiesForUser(userId, True, True, False).Select(Function(d) New KeyValuePair(Of String, String)(d.Key, d.Value)).OrderBy(Function(o) o.Value).ToList
                ViewBag.Activities = New MultiSelectList(activities, "key", "value")

            End If

            ' users
            Dim users = context.GetUsersListForUser(userId, False).Select(Function(u) New KeyValuePair(Of String, String)(u.Id, u.Name)).OrderBy(Function(o) o.Value).ToList
            ' The {CURRENT} entry goes first after sorting, in the same way as the ward default.
            Users.Insert(0, New KeyValuePair(Of String, String)("{CURRENT}", My.Resources.DisplayResources.Current & " " & My.Resources.DisplayResources.User))
            ViewBag.Users = New MultiSelectList(users, "key", "value")

            ' Transaction Types
            Dim trans = [Enum].GetValues(GetType(WardStockTransaction.TypeOfTransaction)).Cast(Of Object)().[Select](Function(e) New KeyValuePair(Of String, Integer)(PTSShared.GetDisplayName(e), [Int](e))).OrderBy(Function(a) a.Key).ToList
            ' Each member of the transaction type enum becomes a pair of its display name and its
            ' numeric value, ordered by display name.
            ViewBag.TransactionTypes = New MultiSelectList(trans, "key", "value")

            ' tab roles
            Dim tabRoles = (From u As PTSUser In context.Users
                            Where u.IsTemplate = True
                            From r In u.UserViews
                            Where r.HomepageTabID = tabId
                            Select New With {u.Id, u.Name, r.IsDefault}).Distinct.AsEnumerable.[Select](Function(e) New KeyValuePair(Of String, String)(e.Id & ":" & CStr(e.IsDefault), e.Name)).OrderBy(Function(a) a.Value).ToList
            ' Tab roles are template users whose UserViews include this tab. The key joins the
            ' user id and IsDefault with a colon, so a template holding the tab as its default
            ' gives a key like "id:True". Distinct runs on id, name and flag together, so one
            ' template appears twice if it holds the tab with both flag values.
            ViewBag.TabRoles = tabRoles

            ' tab users
            Dim tabUsers = (From u As PTSUser In context.Users
                            From r In u.UserViews
                            Where u.IsTemplate = False
                            Where r.HomepageTabID = tabId
                            Select New With {u.Id, .Name = u.Name, r.IsDefault}).Distinct.ToList.[Select](Function(e) New KeyValuePair(Of String, String)(e.Id & ":" & CStr(e.IsDefault), e.Name)).OrderBy(Function(a) a.Value).ToList
            ' Tab users apply the same join and key format to non-template users.
            ViewBag.TabUsers = tabUsers



            ' error notes
            Dim errorNotes = New MultiSelectList((From n As Note In context.GetNotesForUser(userId, True)
                                                  Where n.NoteType = PTSModels.Note.NoteTypes.ErrorOnly Or n.NoteType = PTSModels.Note.NoteTypes.ErrorWithCancellation Or n.NoteType = PTSModels.Note.NoteTypes.ErrorWithSuspension
                                                  Order By n.AbbreviatedText), "NoteID", "AbbreviatedText")
            ' Error notes take all three error types. A note of type ErrorWithSuspension therefore
            ' also appears in the suspend list, and ErrorWithCancellation also appears in the
            ' cancel list.
            ViewBag.ErrorNotes = errorNotes

            ' suspend notes
            Dim suspendNotes = New MultiSelectList((From n As Note In context.GetNotesForUser(userId, True)
                                                    Where n.NoteType = PTSModels.Note.NoteTypes.ErrorWithSuspension Or n.NoteType = PTSModels.Note.NoteTypes.Suspension
                                                    Order By n.AbbreviatedText), "NoteID", "AbbreviatedText")
            ' Each note list calls GetNotesForUser again and filters by type, using NoteID as the
            ' value and AbbreviatedText as the text.
            ViewBag.SuspendNotes = suspendNotes

            ' cancel notes
            Dim cancelNotes = New MultiSelectList((From n As Note In context.GetNotesForUser(userId, True)
                                                   Where n.NoteType = PTSModels.Note.NoteTypes.ErrorWithCancellation Or n.NoteType = PTSModels.Note.NoteTypes.Cancellation
                                                   Order By n.AbbreviatedText), "NoteID", "AbbreviatedText")
            ViewBag.CancelNotes = cancelNotes

            ' system notes
            Dim systemNotes = New MultiSelectList((From n As Note In context.GetNotesForUser(userId, True)
                                                   Where n.NoteType = PTSModels.Note.NoteTypes.System
                                                   Order By n.AbbreviatedText), "NoteID", "AbbreviatedText")
            ' The system, other, collection and delivery lists each take exactly one note type.
            ViewBag.SystemNotes = systemNotes

            ' other notes
            Dim otherNotes = New MultiSelectList((From n As Note In context.GetNotesForUser(userId, True)
                                                  Where n.NoteType = PTSModels.Note.NoteTypes.Other
                                                  Order By n.AbbreviatedText), "NoteID", "AbbreviatedText")
            ViewBag.OtherNotes = otherNotes

            ' collection notes
            Dim collectionNotes = New MultiSelectList((From n As Note In context.GetNotesForUser(userId, True)
                                                       Where n.NoteType = PTSModels.Note.NoteTypes.Collection
                                                       Order By n.AbbreviatedText), "NoteID", "AbbreviatedText")
            ViewBag.CollectionNotes = collectionNotes

            ' delivery notes
            Dim deliveryNotes = New MultiSelectList((From n As Note In context.GetNotesForUser(userId, True)
                                                     Where n.NoteType = PTSModels.Note.NoteTypes.Delivery
                                                     Order By n.AbbreviatedText), "NoteID", "AbbreviatedText")
            ViewBag.DeliveryNotes = deliveryNotes

            ' modal
            ViewBag.showModal = showModal

            ' search and reports
            ViewBag.isSearchAndReports = isSearchAndReports

            ' Report Type
            ViewBag.reportType = reportType

            ' report filter
            ViewBag.Filters = New SelectList(GetFilterList(filterListType.Filter, ReportType), "key", "value")

            ' report sort
            ViewBag.Sorts = New SelectList(GetFilterList(filterListType.Sort, reportType), "key", "value")

            ' The requested tab id is passed to the view separately from the model.
            ViewBag.HomepageTabID = tabId

            ' can delete
            Dim isInUse = context.UserViews.Where(Function(u) u.HomepageTabID = model.HomepageTabID).Count = 0
            ' CanDelete is True only when no UserViews row refers to the tab, whether that row
            ' belongs to a template or a regular user.
            ViewBag.CanDelete = isInUse


            ' The editor partial renders with the loaded tab as its model.
            Return PartialView("HomepageTabEditor", model)
        End Using

    End Function

#End Region

End Class
End Namespace
