Imports System.Data.Entity
Imports System.Linq
Imports System.Web
Imports System.Web.Mvc
Imports System.Net
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports PagedList
Imports PTSModels
Imports Elmah
Imports System.Security.Claims
Imports Microsoft.Owin
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports System.Collections
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs
Imports System.Linq.Expressions
Imports PTS.Controllers.UsersController


Namespace Controllers
Partial Public Class UsersController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Builds an unsaved sort row for the tab and returns the sort editor template, and nothing is
    ''' written here. SortIndex counts only saved sorts. A tab with two saved sorts gives 3, and a
    ''' second row added before saving also gets 3.
    ''' </summary>
    Function AddHomepageTabSort(tabId As Integer, FieldToSort As String) As ActionResult
        Using db As New ApplicationDbContext

            ' The field choices always come from the prescription column list, whatever the tab's
            ' style.
            ViewBag.Sorts = New SelectList(GetFilterList(filterListType.Sort, ReportType.Prescription), "key", "value")

            Dim SortDirectionsList As New List(Of KeyValuePair(Of String, String))

            ' "ASC" and "DESC" are the stored values, and the labels are fixed English text.
            SortDirectionsList.Add(New KeyValuePair(Of String, String)("ASC", "Ascending"))
            SortDirectionsList.Add(New KeyValuePair(Of String, String)("DESC", "Descending"))

            ViewBag.SortDirections = New SelectList(SortDirectionsList, "key", "value")


            Dim NewHomePageSort As New HomepageTabSort
            NewHomePageSort.FieldToSort = FieldToSort
            NewHomePageSort.HomepageTabID = tabId
            NewHomePageSort.TableToSort = "Prescriptions"
            NewHomePageSort.SortDirection = "DESC"
            NewHomePageSort.SortIndex = db.HomepageTabSorts.Where(Function(t) t.HomepageTabID = tabId).Count + 1


            ' If no tab has this id, FirstOrDefault yields the enum's zero value, so the flag is
            ' True only if that value is TempReport or TempActivityReport.
            Dim CurrentTabStyle As HomepageTab.TabStyles = db.HomepageTabs.Where(Function(f) f.HomepageTabID = tabId).Select(Function(f) f.TabStyle).FirstOrDefault

            If CurrentTabStyle = HomepageTab.TabStyles.TempReport Or CurrentTabStyle = HomepageTab.TabStyles.TempActivityReport Then
                ViewBag.isSearchAndReports = True
            Else
                ViewBag.isSearchAndReports = False
            End If

            Return PartialView("~/Views/Shared/EditorTemplates/HomepageTabSort.vbhtml", NewHomePageSort)

        End Using
    End Function

    ''' <summary>
    ''' Only fills ViewBag for the filter group template, which receives no model.
    ''' </summary>
    Function AddHomepageTabFilterGroup(filtergroupid As String, isSearchAndReports As Boolean, homepageTabId As Integer) As PartialViewResult
        Using db As New ApplicationDbContext

            ViewBag.Filters = New SelectList(GetFilterList(filterListType.Filter, ReportType.Prescription), "key", "value")
            ViewBag.FilterGroupId = filtergroupid
            ViewBag.isSearchAndReports = isSearchAndReports
            ViewBag.homepageTabId = homepageTabId
            Return PartialView("~/Views/Shared/EditorTemplates/HomepageTabFilterGroup.vbhtml")
        End Using
    End Function

    ''' <summary>
    ''' Brings the saved filters and sorts in line with the posted ones. Saved ids missing from the
    ''' post are deleted, posted rows with id 0 are inserted, and the rest are updated. The tab and
    ''' all child changes are then committed in a single SaveChanges.
    ''' </summary>
    <HttpPost()>
    Public Function EditHomepageTab(homepagetab As HomepageTab) As ActionResult
        Using db As New ApplicationDbContext
            If Me.ModelState.IsValid Then
                Dim HomepageTabs As IEnumerable(Of HomepageTab)

                Try
                    ' A Nothing filter collection leaves saved filters untouched. A Nothing sort
                    ' collection instead deletes every saved sort for the tab.
                    If Not IsNothing(homepagetab.HomepageTabFilters) Then

                        Dim origFilters As List(Of Integer) = (From a In db.HomepageTabFilters Where a.HomepageTabID = homepagetab.HomepageTabID Select a.HomepageTabFilterID).ToList()

                        Dim newHomepageTabFilters As List(Of Integer) = (From a In homepagetab.HomepageTabFilters Select a.HomepageTabFilterID).ToList()

                        ' For example, saved ids {4,5,6} and posted ids {5,0} mark 4 and 6 for
                        ' deletion, then 0 is added and 5 is modified.
                        Dim FitersForDelete As List(Of Integer) = origFilters.Except(newHomepageTabFilters).ToList()

                        For Each FilterId In FitersForDelete
                            ' Find loads each row into this context so its state can be set to
                            ' Deleted.
                            Dim teamToDelete = db.HomepageTabFilters.Find(FilterId)
                            db.Entry(teamToDelete).State = EntityState.Deleted
                        Next

                        For Each filterToEdit In homepagetab.HomepageTabFilters
                            If filterToEdit.HomepageTabFilterID = 0 Then
                                db.Entry(filterToEdit).State = EntityState.Added
                            Else
                                db.Entry(filterToEdit).State = EntityState.Modified
                            End If
                        Next

                    End If

                    If Not IsNothing(homepagetab.HomepageTabSorts) Then

                        Dim origSorts As List(Of Integer) = (From a In db.HomepageTabSorts Where a.HomepageTabID = homepagetab.HomepageTabID Select a.HomepageTabSortID).ToList()

                        Dim newHomepageTabSorts As List(Of Integer) = (From a In homepagetab.HomepageTabSorts Select a.HomepageTabSortID).ToList()

                        Dim SortsForDelete As List(Of Integer) = origSorts.Except(newHomepageTabSorts).ToList()

                        For Each sortId In SortsForDelete
                            Dim teamToDelete = db.HomepageTabSorts.Find(sortId)
                            db.Entry(teamToDelete).State = EntityState.Deleted
                        Next

                        For Each sortToEdit In homepagetab.HomepageTabSorts
                            If sortToEdit.HomepageTabSortID = 0 Then
                                db.Entry(sortToEdit).State = EntityState.Added
                            Else
                                db.Entry(sortToEdit).State = EntityState.Modified
                            End If
                        Next

                    Else
                        ' Errors while removing the old sorts are swallowed, and the tab is still
                        ' saved.
                        Try
                            Dim origSorts As List(Of Integer) = (From a In db.HomepageTabSorts Where a.HomepageTabID = homepagetab.HomepageTabID Select a.HomepageTabSortID).ToList()

                            For Each sortId In origSorts
                                Dim sortToDelete = db.HomepageTabSorts.Find(sortId)
                                db.Entry(sortToDelete).State = EntityState.Deleted
                            Next
                        Catch ex As Exception

                        End Try

                    End If


                    ' A Modified entity's values are read when SaveChanges runs, so the
                    ' RefreshSeconds and ReportList changes made below are still stored.
                    db.Entry(homepagetab).State = EntityState.Modified

                    ' MobileApp, TempReport, OnScreenScanner and Report get 60000. Standard,
                    ' TempCDReport and TempActivityReport get 60. Any other style keeps the posted
                    ' value.
                    If homepagetab.TabStyle = HomepageTab.TabStyles.MobileApp Or homepagetab.TabStyle = HomepageTab.TabStyles.TempReport Or
                            homepagetab.TabStyle = HomepageTab.TabStyles.OnScreenScanner Or homepagetab.TabStyle = HomepageTab.TabStyles.Report Then
                        homepagetab.RefreshSeconds = 60000
                    ElseIf homepagetab.TabStyle = HomepageTab.TabStyles.Standard Or homepagetab.TabStyle = HomepageTab.TabStyles.TempCDReport Or homepagetab.TabStyle = HomepageTab.TabStyles.TempActivityReport Then
                        homepagetab.RefreshSeconds = 60
                    End If

                    ' ReportList is kept only for Report tabs and is emptied for every other
                    ' style.
                    If homepagetab.TabStyle <> HomepageTab.TabStyles.Report Then
                        homepagetab.ReportList = ""
                    End If


                    ' Deletes, inserts and updates are committed together. Any exception is logged
                    ' through Elmah and answered with 500.
                    db.SaveChanges()
                Catch ex As Exception
                    Try
                        ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch exInner As Exception

                    End Try
                    Return New HttpStatusCodeResult(System.Net.HttpStatusCode.InternalServerError)
                End Try

                ' The reply lists every tab in the database, ordered by id, not only the one just
                ' edited.
                HomepageTabs = (From a In db.HomepageTabs Order By a.HomepageTabID).ToList

                Return PartialView("HomepageTabList", HomepageTabs)

            Else

                ' An invalid model returns 400 and saves nothing.
                Return New HttpStatusCodeResult(System.Net.HttpStatusCode.BadRequest)

            End If

        End Using

    End Function

End Class
End Namespace
