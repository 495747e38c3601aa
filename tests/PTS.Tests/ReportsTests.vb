Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Web.Mvc
Imports PTS.Controllers

''' <summary>
''' The report centres, report tabs and the tab editor's report list through the ReportServer stand-in, which
''' the fixture starts on a free port with the report settings pointed at it; the report view (tab 3) gets a
''' filter group and a sort. All is put back afterwards.
''' </summary>
<Collection("Database")>
Public Class ReportsTests
    Implements IClassFixture(Of ReportsTests.StandIn)

    Public Class StandIn
        Implements IDisposable
        Public ReadOnly Url As String
        ReadOnly server As Process
        ''' <summary>
        ''' The original values of the report settings, written back by Dispose.
        ''' </summary>
        ReadOnly saved As New Dictionary(Of String, String)

        Public Sub New()
            Dim l As New TcpListener(IPAddress.Loopback, 0)
            l.Start()
            Dim port = DirectCast(l.LocalEndpoint, IPEndPoint).Port
            l.Stop()
            Url = $"http://127.0.0.1:{port}/ReportServer"
            Dim exe = Path.Combine(DatabaseFixture.Root, "stubs", "ReportServer", "bin", "Debug", "net48", "ReportServer.exe")
            ' Standard output is redirected so the constructor can wait for the server's first
            ' line.
            server = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {port}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            server.StandardOutput.ReadLine() ' written once it listens
            Using db As New ApplicationDbContext
                ' Every setting that starts with REPORTS or ends with RPTSURL is saved before the
                ' update below changes them.
                For Each s In db.AppSettings.Where(Function(a) a.AppSettingID.StartsWith("REPORTS") Or a.AppSettingID.EndsWith("RPTSURL")).ToList
                    saved(s.AppSettingID) = s.Value
                Next
            End Using
            ' One statement sets four settings: the list service, then the PTS, PTSActivity and
            ' PTSCD folders. The ELSE branch covers CDRPTSURL, the only other ID matched by IN.
            Sql("UPDATE AppSettings SET Value = CASE AppSettingID WHEN 'REPORTSLST' THEN {0} WHEN 'REPORTSURL' THEN {1} WHEN 'ACTRPTSURL' THEN {2} ELSE {3} END WHERE AppSettingID IN ('REPORTSLST','REPORTSURL','ACTRPTSURL','CDRPTSURL')",
                Url & "/reportservice2010.asmx", Url & "?/PTS/", Url & "?/PTSActivity/", Url & "?/PTSCD/")
            ' Tab 3 gets two filters in group 1: a patient name of over 300 characters containing
            ' an ampersand, for the cut-and-escape test, and prescription type 1. Values is quoted
            ' with backticks because it is a MySQL keyword.
            Sql("INSERT INTO HomepageTabFilters (HomepageTabID, TableToFilter, FieldToFilter, `Values`, FilterGroup, Exclude) VALUES (3,'Patients','PatientName',{0},1,0),(3,'Prescriptions','PrescriptionType','1',1,0)", "Smith & Jones " & New String("x"c, 300))
            ' A single descending sort on Requested, which SaveAsTab is expected to copy.
            Sql("INSERT INTO HomepageTabSorts (HomepageTabID, TableToSort, FieldToSort, SortIndex, SortDirection, IsGrouping) VALUES (3,'Prescriptions','Requested',1,'DESC',0)")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The server is stopped and waited for before the settings that pointed at it are
            ' restored.
            server.Kill()
            server.WaitForExit()
            For Each s In saved
                Sql("UPDATE AppSettings SET Value = {0} WHERE AppSettingID = {1}", s.Value, s.Key)
            Next
            For Each t In {"HomepageTabFilters", "HomepageTabSorts", "UserViews"}
                ' AND binds before OR. For filters and sorts, tab 3's rows and the rows of tabs
                ' the tests made are deleted. For UserViews the first clause is false, so tab 3's
                ' views survive and only views of the test tabs go.
                Sql($"DELETE FROM {t} WHERE HomepageTabID = 3 AND '{t}' <> 'UserViews' OR HomepageTabID IN (SELECT HomepageTabID FROM HomepageTabs WHERE Description LIKE 'ReportsTests%')")
            Next
            ' The test tabs are deleted last, after the rows that refer to them.
            Sql("DELETE FROM HomepageTabs WHERE Description LIKE 'ReportsTests%'")
        End Sub
    End Class

    ReadOnly fx As StandIn

    Public Sub New(standIn As StandIn)
        fx = standIn
    End Sub

    ''' <summary>
    ''' EF turns the {0}-style placeholders into command parameters.
    ''' </summary>
    Private Shared Sub Sql(command As String, ParamArray values() As Object)
        Using db As New ApplicationDbContext
            db.Database.ExecuteSqlCommand(command, values)
        End Using
    End Sub

    ''' <summary>The names of the reports the stand-in holds in a folder.</summary>
    Private Shared Function Held(folder As String) As String()
        ' Sorted case-insensitively; the assertions expect the controllers to list reports in this
        ' same order.
        Return Directory.GetFiles(Path.Combine(DatabaseFixture.Root, "stubs", "ReportServer", "Reports", folder), "*.txt").Select(Function(f) Path.GetFileNameWithoutExtension(f)).OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase).ToArray
    End Function

    Private Shared Function Names(list As PartialViewResult) As String()
        Return DirectCast(list.Model, List(Of PTSReportServer.CatalogItem)).Select(Function(r) r.Name).ToArray
    End Function

    Private Shared Function Found(search As JsonResult) As String()
        Return DirectCast(search.Data, IEnumerable(Of KeyValuePair(Of String, String))).Select(Function(p) p.Key).ToArray
    End Function

    Private Shared Function ReportView(userId As String) As Integer
        Using db As New ApplicationDbContext
            ' The user must have exactly one view of tab 3, or Single throws.
            Return db.UserViews.Single(Function(v) v.PTSUserID = userId And v.HomepageTabID = 3).UserViewID
        End Using
    End Function

    <Fact>
    Public Sub TheReportCentreListsSearchesAndOpensPrescriptionReportsAndOffersNoCDReportsWithoutALicence()
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
        Dim c = DatabaseFixture.Prepare(New SearchAndReportsController())
        Dim index = DirectCast(c.Index(), ViewResult)
        ' The administrator's report centre offers exactly one view: the view of tab 3.
        Assert.Equal({ReportView(DatabaseFixture.AdminId)}, DirectCast(index.Model, List(Of UserView)).Select(Function(v) v.UserViewID))
        Assert.False(index.ViewBag.CDLicence)
        Assert.Equal(Held("PTS"), Names(c.LoadReportList("")))
        ' By description ("... by ward ...") or by name, ignoring case.
        Assert.Equal({"Outstanding Prescriptions", "PrescriptionsByWard"}, Names(c.LoadReportList("ward")))
        ' The search offers this folder's reports only (ActivitiesByWard and CDBalances match too).
        Assert.Equal({"Outstanding Prescriptions", "PrescriptionsByWard"}, Found(c.ReportSearch("ward")))
        Dim src = c.GetReportSrc(ReportView(DatabaseFixture.AdminId))
        ' The report name is left as a {REPORT} placeholder for the page to fill in.
        Assert.StartsWith(fx.Url & "?/PTS/{REPORT}&", src)
        Dim page = New WebClient().DownloadString(src.Replace("{REPORT}", Uri.EscapeDataString("TurnaroundTimes")))
        Assert.Contains("/PTS/TurnaroundTimes", page)
        Assert.Contains("homepageTabID = 3", page)
        Assert.Contains("topn = 500", page)
        Assert.Equal("~/Views/Shared/ChooseSaveAsTabOptions.vbhtml", DirectCast(c.GetSaveAsTabChooser(), PartialViewResult).ViewName)
    End Sub

    <Fact>
    Public Sub TheFilterTextIsCutOnlyForPrescriptionReportsAndItsAmpersandsEscaped()
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
        Dim id = ReportView(DatabaseFixture.AdminId), text As String
        Using db As New ApplicationDbContext
            text = db.GetUserViewFilterDescription(id, DatabaseFixture.AdminId, True)
        End Using
        ' The filter description built from tab 3's filters is longer than 250 characters and
        ' contains an ampersand.
        Assert.True(text.Length > 250 AndAlso text.Contains("&"))
        ' Worked example: the prescription centre sends the first 250 characters plus "...", with
        ' each & written as %26 so the text cannot split the query string. The activity and CD
        ' centres send the whole text, escaped the same way.
        Assert.Contains("&ReportCriteria=" & (Left(text, 250) & "...").Replace("&", "%26") & "&ShowFooter", DatabaseFixture.Prepare(New SearchAndReportsController()).GetReportSrc(id))
        Assert.Contains("&ReportCriteria=" & text.Replace("&", "%26") & "&rc:Zoom", DatabaseFixture.Prepare(New ActivityReportsController()).GetReportSrc(id))
        Assert.Contains("&ReportCriteria=" & text.Replace("&", "%26") & "&rc:Zoom", DatabaseFixture.Prepare(New CDReportsController()).GetReportSrc(id))
    End Sub

    <Fact>
    Public Sub SaveAsTabMakesAReportTabWithTheReportViewsFiltersAndSortsAndAViewAfterTheUsersOthers()
        DatabaseFixture.SignIn("TEMPLATE2")
        ' SaveAsTab returns the new tab's ID as its data.
        Dim id = CInt(DatabaseFixture.Prepare(New SearchAndReportsController()).SaveAsTab("ReportsTests tab", 90, "TurnaroundTimes,ItemsDispensed").Data)
        Using db As New ApplicationDbContext
            Dim t = db.GetHomepageTab(id), source = db.GetHomepageTab(3)
            Assert.Equal({HomepageTab.TabStyles.TempReport.ToString, "TurnaroundTimes,ItemsDispensed", "90"}, {t.TabStyle.ToString, t.ReportList, t.RefreshSeconds.ToString})
            ' Filters are compared as sorted strings of table, field, values and group, so their
            ' copying order does not matter. Sorts are compared in order.
            Assert.Equal(source.HomepageTabFilters.Select(Function(f) f.TableToFilter & f.FieldToFilter & f.Values & f.FilterGroup).OrderBy(Function(s) s), t.HomepageTabFilters.Select(Function(f) f.TableToFilter & f.FieldToFilter & f.Values & f.FilterGroup).OrderBy(Function(s) s))
            Assert.Equal(source.HomepageTabSorts.Select(Function(s) s.TableToSort & s.FieldToSort & s.SortIndex & s.SortDirection), t.HomepageTabSorts.Select(Function(s) s.TableToSort & s.FieldToSort & s.SortIndex & s.SortDirection))
            Dim views = db.UserViews.Where(Function(v) v.PTSUserID = "TEMPLATE2").OrderBy(Function(v) v.TabIndex).ToList
            ' The new view is last by TabIndex, and its TabIndex equals the number of views the
            ' user then has.
            Assert.Equal({id, views.Count}, {views.Last.HomepageTabID, views.Last.TabIndex})
        End Using
        ' Ward staff have no report view: nothing is saved.
        DatabaseFixture.SignIn("TEMPLATE3")
        ' A result of -1 means nothing was saved.
        Assert.Equal(-1, DatabaseFixture.Prepare(New SearchAndReportsController()).SaveAsTab("ReportsTests none", 90, "TurnaroundTimes").Data)
        Using db As New ApplicationDbContext
            Assert.False(db.HomepageTabs.Any(Function(t) t.Description = "ReportsTests none"))
        End Using
    End Sub

    <Theory, InlineData(GetType(ActivityReportsController), "PTSActivity", HomepageTab.TabStyles.TempActivityReport), InlineData(GetType(CDReportsController), "PTSCD", HomepageTab.TabStyles.TempCDReport)>
    Public Sub ActivityAndCDReportsListSearchAndOpenTheirFolderAndSaveATabThatShowsThemAsImages(type As Type, folder As String, style As HomepageTab.TabStyles)
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
        ' Declared as Object so that the same calls reach either controller by late binding.
        Dim c As Object = DatabaseFixture.Prepare(DirectCast(Activator.CreateInstance(type), Controller)), id = ReportView(DatabaseFixture.AdminId)
        Assert.Equal(Held(folder), Names(c.LoadReportList("")))
        ' Every report of every folder holds an "a": only this folder's are offered.
        Assert.Equal(Held(folder), Found(c.ReportSearch("a")))
        Dim src As String = c.GetReportSrc(id)
        Assert.StartsWith(fx.Url & "?/" & folder & "/{REPORT}&", src)
        Assert.Contains("/" & folder & "/" & Held(folder)(0), New WebClient().DownloadString(src.Replace("{REPORT}", Held(folder)(0))))
        Dim viewer As PartialViewResult = c.ReportViewer(id, "A,B")
        Assert.StartsWith(fx.Url & "?/" & folder & "/{REPORT}?rc:Toolbar=false&rs:Embed=true&", CStr(viewer.ViewBag.reportsrc))
        ' Spaces in the viewer URL are escaped before the download.
        Assert.Contains("/" & folder & "/" & Held(folder)(0), New WebClient().DownloadString(CStr(viewer.ViewBag.reportsrc).Replace("{REPORT}", Held(folder)(0)).Replace(" ", "%20")))
        Assert.Equal("A,B", viewer.ViewBag.reportList)
        Assert.Equal("~/Views/Shared/ChooseSaveAsTabOptions.vbhtml", c.GetSaveAsTabChooser().ViewName)
        Dim tabId = CInt(c.SaveAsTab("ReportsTests " & folder, 90, Held(folder)(0)).Data), viewId As Integer
        Using db As New ApplicationDbContext
            Dim t = db.GetHomepageTab(tabId), source = db.GetHomepageTab(3)
            ' The saved tab has the controller's style, the chosen report, and as many filters and
            ' sorts as tab 3.
            Assert.Equal({style.ToString, Held(folder)(0), source.HomepageTabFilters.Count.ToString, source.HomepageTabSorts.Count.ToString}, {t.TabStyle.ToString, t.ReportList, t.HomepageTabFilters.Count.ToString, t.HomepageTabSorts.Count.ToString})
            viewId = db.UserViews.Single(Function(v) v.HomepageTabID = tabId).UserViewID
        End Using
        Dim home = DatabaseFixture.Prepare(New HomeController())
        ' Each report of the tab becomes an img tag that calls GetSSRSPNG with the tab ID and the
        ' report name.
        Assert.StartsWith("<img src='home/GetSSRSPNG?homepagetabid=" & tabId & "&reportname=" & Held(folder)(0) & "&", DirectCast(home.LoadReports(viewId), ContentResult).Content)
        Assert.Equal("image/png", DirectCast(home.GetSSRSPNG(tabId.ToString, Held(folder)(0), DatabaseFixture.AdminId), FileContentResult).ContentType)
    End Sub

    <Fact>
    Public Sub AReportTabShowsItsReportsAsImagesTheReportServerRenders()
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
        Dim viewId As Integer
        Using db As New ApplicationDbContext
            ' Validation is turned off so the tab can be saved with only the fields set here.
            db.Configuration.ValidateOnSaveEnabled = False
            Dim t = db.HomepageTabs.Add(New HomepageTab With {.Description = "ReportsTests home", .TabStyle = HomepageTab.TabStyles.TempReport, .ReportList = "TurnaroundTimes,ItemsDispensed"})
            db.SaveChanges()
            Dim v = db.UserViews.Add(New UserView With {.HomepageTabID = t.HomepageTabID, .PTSUserID = DatabaseFixture.AdminId, .TabIndex = 9})
            db.SaveChanges()
            viewId = v.UserViewID
        End Using
        Dim home = DatabaseFixture.Prepare(New HomeController())
        Dim imgs = DirectCast(home.LoadReports(viewId), ContentResult).Content
        ' The images follow the order of the tab's report list, with the signed-in user's ID on
        ' the first.
        Assert.Matches("^<img src='home/GetSSRSPNG\?homepagetabid=\d+&reportname=TurnaroundTimes&userid=" & DatabaseFixture.AdminId & "'><img src='home/GetSSRSPNG\?homepagetabid=\d+&reportname=ItemsDispensed&", imgs)
        Dim png = DirectCast(home.GetSSRSPNG("3", "TurnaroundTimes", DatabaseFixture.AdminId), FileContentResult)
        Assert.Equal("image/png", png.ContentType)
        ' The first four bytes are compared with a fixed signature, so a body in any other format
        ' fails even with the right content type.
        Assert.Equal({&H89, &H50, &H4E, &H47}, png.FileContents.Take(4).Select(Function(b) CInt(b)))
    End Sub

    <Fact>
    Public Sub TheTabEditorListsTheReportsOfTheReportType()
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
        ' ReportType values serve as 1-based indices through t - 1: Prescription picks PTS,
        ' Activity picks PTSActivity and CDRegister picks PTSCD.
        For Each t In {ReportType.Prescription, ReportType.Activity, ReportType.CDRegister}
            Dim r = DatabaseFixture.Prepare(New UsersController()).ShowHomepageTabEditor(DatabaseFixture.AdminId, 3, True, True, t)
            Assert.Equal(Held({"PTS", "PTSActivity", "PTSCD"}(t - 1)), DirectCast(r.ViewBag.Reports, List(Of KeyValuePair(Of String, String))).Select(Function(p) p.Key))
        Next
    End Sub

End Class
