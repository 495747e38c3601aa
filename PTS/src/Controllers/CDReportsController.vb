' Serves the controlled-drug register reports: JSON search and a filtered list of reports,
' report-server URLs built for a user's view, a viewer partial, and saving the selection as a
' homepage tab. Report URLs start from the CDRPTSURL setting and keep a literal {REPORT} token,
' which this code never replaces. Save-as-tab is handed to SearchAndReportsController, which gets
' this request's context and the TempCDReport tab style.
Imports PTSModels
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity

Namespace Controllers
Public Class CDReportsController
    Inherits System.Web.Mvc.Controller
    ''' <summary>
    ''' A q of Nothing also equals "" in Visual Basic, so both an empty and a missing query return
    ''' Nothing instead of a JSON array.
    ''' </summary>
    Function ReportSearch(q As String) As JsonResult
        If Not q = "" Then
            Dim reports = PTSShared.SearchReportsForUser(User.Identity.GetUserId, q, ReportType.CDRegister)
            Return Json(reports, JsonRequestBehavior.AllowGet)
        End If
        Return Nothing
    End Function
    Function LoadReportList(q As String) As PartialViewResult
        Dim reportlist = PTSShared.GetReportList(ReportType.CDRegister)
        If Not q = "" Then
            ' Loops backwards so that removing an item does not shift items still to be checked. A
            ' report stays if its description or its name contains q, ignoring case; for example,
            ' q "cd" keeps a report named "CD Stock".
            For index = reportlist.Count - 1 To 0 Step -1
                If (Not reportlist(index).Description.ToUpper.Contains(q.ToUpper)) And (Not reportlist(index).Name.ToUpper.Contains(q.ToUpper)) Then
                    reportlist.Remove(reportlist(index))
                End If
            Next
        End If
        Return PartialView("~/Views/SearchAndReports/ReportsList.vbhtml", reportlist)

    End Function


    <HttpGet()>
    Function GetReportSrc(userViewId As Integer) As String
        Dim ReportSrc As String = ""
        Dim ReportCriteria As String = ""
        Dim v As UserView
        Using db As New ApplicationDbContext
            v = db.GetUserView(User.Identity.GetUserId, userViewId)
            ReportSrc = db.GetAppSetting("CDRPTSURL")
            Dim reportmax = db.GetAppSetting("REPORTMAX")
            'get filters
            ReportCriteria = db.GetUserViewFilterDescription(userViewId, User.Identity.GetUserId, True)
            ' Only "&" in the criteria text is escaped as %26, so that it cannot split the query
            ' string. ClearSession asks the report server for fresh data.
            ReportSrc = ReportSrc & "{REPORT}&rc:Parameters=False&homepageTabID=" & v.HomepageTabID.ToString & "&userID=" & User.Identity.GetUserId & "&rs:Command=Render&ReportCriteria=" & ReportCriteria.Replace("&", "%26") & "&rc:Zoom=100&rs:ClearSession=true"
            Return ReportSrc
        End Using
    End Function

    Function ReportViewer(userViewId As Integer, reportList As String) As PartialViewResult
        Using db As New ApplicationDbContext
            Dim reportsrc = db.GetAppSetting("CDRPTSURL")
            Dim reportmax = db.GetAppSetting("REPORTMAX")
            Dim v = db.GetUserView(User.Identity.GetUserId, userViewId)
            ' When REPORTSVER is "2016", the URL adds rs:Embed=true and leaves out
            ' rs:Command=Render; any other value keeps Render. Both forms pass REPORTMAX as topn.
            If db.GetAppSetting("REPORTSVER") = "2016" Then
                reportsrc = reportsrc & "{REPORT}?rc:Toolbar=false&rs:Embed=true&rc:Parameters=False&homepageTabID=" & v.HomepageTabID.ToString & "&userID=" & User.Identity.GetUserId & "&CountOnly=False&topn=" & reportmax & "&rc:Zoom=Page Width&rv:DockToolBar=Bottom"
            Else
                reportsrc = reportsrc & "{REPORT}?rc:Toolbar=false&rc:Parameters=False&homepageTabID=" & v.HomepageTabID.ToString & "&userID=" & User.Identity.GetUserId & "&CountOnly=False&topn=" & reportmax & "&rs:Command=Render&rc:Zoom=Page Width&rv:DockToolBar=Bottom"
            End If
            ' The view receives the URL template and the caller's reportList string unchanged.
            ViewBag.reportsrc = reportsrc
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
    ''' Sharing ControllerContext lets the delegated controller read the same user and request.
    ''' </summary>
    <HttpPost>
    Public Function SaveAsTab(Description As String,
                              RefreshSeconds As Integer,
                              ReportList As String) As JsonResult
        ' Saved as SearchAndReports saves prescription reports, with this kind of report's tab style.
        Return New SearchAndReportsController With {.ControllerContext = ControllerContext}.SaveAsTab(Description, RefreshSeconds, ReportList, HomepageTab.TabStyles.TempCDReport)
    End Function

End Class
End Namespace
