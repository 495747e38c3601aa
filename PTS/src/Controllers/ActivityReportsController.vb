' Serves the activity-report side of the report pages: a JSON search over report names, a filtered
' list of report catalog items, and report URL templates built from app settings and the user's
' view. Each URL keeps a literal "{REPORT}" placeholder where the report path goes. Saving as a
' tab is handed to SearchAndReportsController with the activity tab style.
Imports System.Web.Mvc
Imports System.Web.UI.WebControls
Imports Microsoft.AspNet.Identity
Imports PTSModels

Namespace Controllers
Public Class ActivityReportsController
    Inherits System.Web.Mvc.Controller
    ' GET: ActivityReports
    Function ReportSearch(q As String) As JsonResult
        ' An empty query gives Nothing rather than an empty JSON array. In VB a Nothing string
        ' equals "", so a missing q also ends here.
        If q <> "" Then
            Dim reports As IEnumerable(Of KeyValuePair(Of String, String)) = SearchReportsForUser(User.Identity.GetUserId(), q, ReportType.Activity)
            Return Json(reports, JsonRequestBehavior.AllowGet)
        Else
            Return Nothing
        End If
    End Function
    Function LoadReportList(q As String) As PartialViewResult
        Dim reports As List(Of PTS.PTSReportServer.CatalogItem) = GetReportList(ReportType.Activity)
        If q <> "" Then
            ' Walks the list backwards so that removing an item does not shift the indices still
            ' to be visited.
            For i As Integer = reports.Count - 1 To 0 Step -1
                ' A report is kept if its description or its name contains q, ignoring case, and a
                ' null description counts as empty; with q "stock", a report named "Stock Levels"
                ' stays.
                If Not If(reports(i).Description, "").ToUpper().Contains(q.ToUpper()) And Not reports(i).Name.ToUpper().Contains(q.ToUpper()) Then
                    reports.Remove(reports(i))
                End If
            Next

        End If
        Return PartialView("~/Views/SearchAndReports/ReportsList.vbhtml", reports)
    End Function
    <HttpGet>
    Function GetReportSrc(UserViewId As Integer) As String
        Dim reportSrc As String = ""
        Dim filters As String = ""
        Dim ReportMaxValue As String
        Using db = New ApplicationDbContext
            Dim UserView = db.GetUserView(User.Identity.GetUserId, UserViewId)
            reportSrc = db.GetAppSetting("ACTRPTSURL")
            ReportMaxValue = db.GetAppSetting("REPORTMAX")
            filters = db.GetUserViewFilterDescription(UserViewId, User.Identity.GetUserId, True)
            ' Only "&" is escaped, so filter text cannot end the ReportCriteria value early and
            ' start a new parameter.
            filters = filters.Replace("&", "%26")
            ' Unlike the prescription version, the filter text is not cut to a maximum length, and
            ' no topn or footer parameters are added.
            reportSrc &= "{REPORT}&rc:Parameters=False&homepageTabID=" & UserView.HomepageTabID.ToString() & "&userID=" & User.Identity.GetUserId & "&rs:Command=Render&ReportCriteria=" & filters & "&rc:Zoom=100&rs:ClearSession=true"
            Return reportSrc
        End Using
    End Function
    Function ReportViewer(userViewId As Integer, reportList As String) As PartialViewResult
        Using db = New ApplicationDbContext()
            Dim UserView = db.GetUserView(User.Identity.GetUserId, userViewId)
            Dim reportSrc = db.GetAppSetting("ACTRPTSURL")
            Dim ReportMaxValue As String
            ReportMaxValue = db.GetAppSetting("REPORTMAX")
            ' A REPORTSVER setting of "2016" selects the URL form with rs:Embed=true; any other
            ' value gets rs:Command=Render instead.
            If db.GetAppSetting("REPORTSVER") = "2016" Then

                reportSrc &= "{REPORT}?rc:Toolbar=false&rs:Embed=true&rc:Parameters=False&homepageTabID=" & UserView.HomepageTabID.ToString() & "&userID=" & User.Identity.GetUserId & "&CountOnly=False&topn=" & ReportMaxValue & "&rc:Zoom=Page Width&rv:DockToolBar=Bottom"
            Else
                reportSrc &= "{REPORT}?rc:Toolbar=false&rc:Parameters=False&homepageTabID=" & UserView.HomepageTabID.ToString() & "&userID=" & User.Identity.GetUserId & "&CountOnly=False&topn=" & ReportMaxValue & "&rs:Command=Render&rc:Zoom=Page Width&rv:DockToolBar=Bottom"
            End If
            ' The partial view reads the URL template and the caller's report list from ViewBag.
            ViewBag.reportsrc = reportSrc
            ViewBag.reportList = reportList
            Return PartialView()
        End Using
    End Function
    Function GetSaveAsTabChooser()
        Using db As New ApplicationDbContext
            Return PartialView("~/Views/Shared/ChooseSaveAsTabOptions.vbhtml")
        End Using
    End Function
    ''' <summary>
    ''' The other controller gets this ControllerContext so that its User is the current signed-in
    ''' user.
    ''' </summary>
    <HttpPost>
    Function SaveAsTab(Description As String, RefreshSeconds As Integer, ReportList As String) As JsonResult
        ' Saved as SearchAndReports saves prescription reports, with this kind of report's tab style.
        Return New SearchAndReportsController With {.ControllerContext = ControllerContext}.SaveAsTab(Description, RefreshSeconds, ReportList, HomepageTab.TabStyles.TempActivityReport)
    End Function


End Class
End Namespace
