' The report lists of the report centres, read from the report server (ReportService2010 at setting REPORTSLST).
Imports System.Net
Imports PTSModels

Namespace Controllers
Partial Public Module PTSShared

    ''' <summary>The reports of the report-server folder for reportType, sorted by name, Description never Nothing; empty when the server cannot be read.</summary>
    Public Function GetReportList(reportType As ReportType) As List(Of PTSReportServer.CatalogItem)
        Try
            Using db As New ApplicationDbContext
                Dim folder = ReportFolder(db, reportType)
                Dim rs As New PTSReportServer.ReportingService2010(db.GetAppSetting("REPORTSLST"))
                Dim usr = db.GetAppSetting("REPORTSUSR")
                rs.Credentials = If(String.IsNullOrEmpty(usr), CredentialCache.DefaultCredentials, New NetworkCredential(usr, db.GetAppSetting("REPORTSPWD"), db.GetAppSetting("REPORTSDOM")))
                Dim items = rs.ListChildren(folder, False)
                If items Is Nothing Then Return New List(Of PTSReportServer.CatalogItem)
                For Each i In items
                    If i.Description Is Nothing Then i.Description = ""
                Next
                Return items.Where(Function(i) i.TypeName = "Report").OrderBy(Function(i) i.Name, StringComparer.OrdinalIgnoreCase).ToList
            End Using
        Catch ex As Exception
            Return New List(Of PTSReportServer.CatalogItem)
        End Try
    End Function

    ''' <summary>(name, name) of the reports whose name or description contains q, ignoring case; reportType None searches the folders of all report types.</summary>
    Public Function SearchReportsForUser(userId As String, q As String, Optional reportType As ReportType = ReportType.None) As IEnumerable(Of KeyValuePair(Of String, String))
        Dim types = If(reportType = ReportType.None, {ReportType.Prescription, ReportType.Activity, ReportType.CDRegister}, {reportType})
        q = If(q, "").ToUpperInvariant
        Return types.SelectMany(Function(t) GetReportList(t)).Where(Function(r) r.Name.ToUpperInvariant.Contains(q) OrElse r.Description.ToUpperInvariant.Contains(q)) _
            .Select(Function(r) New KeyValuePair(Of String, String)(r.Name, r.Name)).Distinct.OrderBy(Function(p) p.Value, StringComparer.OrdinalIgnoreCase).ToList
    End Function

    ''' <summary>The folder path for reportType: REPORTSDIR, or for Activity / CDRegister the "?/folder/" part of ACTRPTSURL / CDRPTSURL when it holds one.</summary>
    Private Function ReportFolder(db As ApplicationDbContext, reportType As ReportType) As String
        Dim folder = If(db.GetAppSetting("REPORTSDIR"), "")
        Dim url = If(reportType = ReportType.Activity, db.GetAppSetting("ACTRPTSURL"), If(reportType = ReportType.CDRegister, db.GetAppSetting("CDRPTSURL"), Nothing))
        Dim q = If(url, "").IndexOf("?"c)
        If q >= 0 Then
            Dim f = Uri.UnescapeDataString(url.Substring(q + 1).Split("&"c)(0)).TrimEnd("/"c)
            If f.StartsWith("/") Then folder = f
        End If
        folder = folder.TrimEnd("/"c)
        Return If(folder.StartsWith("/"), folder, "/" & folder)
    End Function

End Module
End Namespace
