' Backs the prescription report centre: the index of the user's report views, report search and
' listing, the render URL for a view, and saving the current report view as a new homepage tab.
' SaveAsTab also serves ActivityReportsController, which passes its own tab style. It clones the
' filters and sorts of the user's Report-style view into a new HomepageTab. It then adds a
' UserView that places the new tab after the user's existing views.
Imports System.Web.Mvc
Imports System.Web.UI.WebControls
Imports Microsoft.AspNet.Identity
Imports PTSModels

Namespace Controllers
Public Class SearchAndReportsController
    Inherits Controller

    ' GET: SearchAndReports/Index: the report centre on the user's report views (Activities style); the
    ' CD register reports are offered only with a valid CD register licence.
    Function Index() As ActionResult
        Using db As New ApplicationDbContext
            ' CBool accepts text such as "True" or a number; any other text in CDLICKEY throws
            ' here.
            ViewBag.CDLicence = CBool(db.GetAppSetting("CDLICKEY"))
            Return View(db.GetUserViews(User.Identity.GetUserId, {HomepageTab.TabStyles.Report}))
        End Using
    End Function

    ' GET: SearchAndReports
    Function ReportSearch(q As String) As JsonResult
        ' An empty or Nothing query returns Nothing instead of JSON.
        If q <> "" Then
            Dim reports As IEnumerable(Of KeyValuePair(Of String, String)) = SearchReportsForUser(User.Identity.GetUserId(), q, ReportType.Prescription)
            Return Json(reports, JsonRequestBehavior.AllowGet)
        Else
            Return Nothing
        End If
    End Function
    Function LoadReportList(q As String) As PartialViewResult
        Dim reports As List(Of PTS.PTSReportServer.CatalogItem) = GetReportList(ReportType.Prescription)
        If q <> "" Then
            For i As Integer = reports.Count - 1 To 0 Step -1
                ' If a report's Description is null, ToUpper throws and the exception is
                ' swallowed, so that report stays in the list whatever its name.
                Try
                    If Not reports(i).Description.ToUpper().Contains(q.ToUpper()) And Not reports(i).Name.ToUpper().Contains(q.ToUpper()) Then
                        reports.Remove(reports(i))
                    End If
                Catch ex As Exception

                End Try
            Next
        End If
        Return PartialView("ReportsList", reports)
    End Function
    <HttpGet>
    Function GetReportSrc(userViewId As Integer) As String
        'GET PARAMETERS
        Dim reportSrc As String = ""
        Dim ReportMaxValue As String
        Dim filters As String = ""
        Using db = New ApplicationDbContext()
            Dim UserView = db.GetUserView(User.Identity.GetUserId, userViewId)
            reportSrc = db.GetAppSetting("REPORTSURL")
            ReportMaxValue = db.GetAppSetting("REPORTMAX")
            filters = db.GetUserViewFilterDescription(userViewId, User.Identity.GetUserId, True)
            ' Long filter text is cut to 250 characters plus "..." before escaping, so 300
            ' characters become 253; escaping each "&" to "%26" can still lengthen it.
            If Len(filters) > 250 Then
                filters = Left(filters, 250) & "..."
            End If

            filters = filters.Replace("&", "%26")
            ' Adds forceUpdate, CountOnly, topn from REPORTMAX and ShowFooter, which the activity
            ' version of this URL lacks.
            reportSrc &= "{REPORT}&rc:Parameters=False&homepageTabID=" & UserView.HomepageTabID.ToString() & "&forceUpdate=true&userID=" & User.Identity.GetUserId & "&CountOnly=false&topn=" & ReportMaxValue & "&rs:Command=Render&ReportCriteria=" & filters & "&ShowFooter=true&rc:Zoom=100"

        End Using
        Return reportSrc
    End Function
    Function GetSaveAsTabChooser()
        Using db As New ApplicationDbContext
            Return PartialView("~/Views/Shared/ChooseSaveAsTabOptions.vbhtml")
        End Using
    End Function
    <HttpPost>
    Function SaveAsTab(Description As String, RefreshSeconds As Integer, ReportList As String, Optional TabStyle As HomepageTab.TabStyles = HomepageTab.TabStyles.TempReport) As JsonResult
        Try
            Using db As New ApplicationDbContext()
                ' Takes the first Report-style view; if there is none, UserView is Nothing and the
                ' copy loop throws, which the Catch turns into -1.
                Dim UserView = db.GetUserViews(User.Identity.GetUserId, {HomepageTab.TabStyles.Report}, -1).FirstOrDefault()
                ' Create a new HomepageTab Record for the Default activity table
                Dim t = New HomepageTab With {.Description = Description, _
                                              .HomepageTabFilters = New List(Of HomepageTabFilter), _
                                              .HomepageTabSorts = New List(Of HomepageTabSort), _
                                              .RefreshSeconds = RefreshSeconds, _
                                              .ReportList = ReportList, _
                                              .TabStyle = TabStyle, _
                                              .DisplayItemStatsOnGroupHeader = True, _
                                              .DisplayPrescriptionStatsOnGroupHeader = True, _
                                              .ShowProgressBar = HomepageTab.ProgressBarTypes.ActivityProgress, _
                                              .ShowRelatedBatches = False}
                ' Copy the Filters From UserView.HomepageTab to the newly created HomepageTab
                For Each f As HomepageTabFilter In UserView.HomepageTab.HomepageTabFilters
                    ' Builds new filter objects tied to t instead of reusing the originals, so the
                    ' source tab keeps its own filters.
                    t.HomepageTabFilters.Add(New HomepageTabFilter() With {.FieldToFilter = f.FieldToFilter, _
                                                                           .FilterGroup = f.FilterGroup, _
                                                                           .HomepageTab = t, .TableToFilter = f.TableToFilter, _
                                                                           .Values = f.Values})
                Next

                ' Copy the sorts from the UserView.HomepageTab to the newly created HomepageTab
                For Each s As HomepageTabSort In UserView.HomepageTab.HomepageTabSorts
                    t.HomepageTabSorts.Add(New HomepageTabSort() With {.FieldToSort = s.FieldToSort, .HomepageTab = t, _
                                                                       .IsGrouping = s.IsGrouping, .SortDirection = s.SortDirection, _
                                                                       .SortIndex = s.SortIndex, .TableToSort = s.TableToSort})
                Next

                db.HomepageTabs.Add(t)
                ' The first save stores the tab so that t.HomepageTabID holds its key before the
                ' UserView refers to it.
                db.SaveChanges()

                ' Create matching UserView (the user id is read first: LINQ to Entities cannot translate GetUserId)
                Dim userId = User.Identity.GetUserId
                ' TabIndex is one past the user's stored views: with 3 views the new one gets 4.
                ' The view being added is not counted, because it is not saved yet.
                db.UserViews.Add(New UserView With {.HomepageTabID = t.HomepageTabID, .IsDefault = False, .PTSUserID = userId, .TabIndex = db.UserViews.Where(Function(u) u.PTSUserID = userId).Count() + 1})
                db.SaveChanges()
                ' The caller receives the new tab's ID.
                Return Json(t.HomepageTabID, JsonRequestBehavior.AllowGet)
            End Using
        Catch ex As Exception
            Try
                ' Logging has its own Try, so a failure in Elmah still lets the method return -1.
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)

            Catch ex1 As Exception

            End Try
            ' -1 tells the client that the save failed.
            Return Json(-1, JsonRequestBehavior.AllowGet)
        End Try

    End Function
End Class
End Namespace
