Imports System.Web.Optimization

''' <summary>
''' The front-end libraries come from the npm registry into node_modules (see package.json).
''' </summary>
Public Module BundleConfig
    ''' <summary>
    ''' Each bundle is keyed by the virtual path that views render. The Include paths are
    ''' app-relative, so the third-party scripts and styles are read from node_modules under the
    ''' site root, while pts.js and Site.css come from the project's own Scripts and Content
    ''' folders.
    ''' </summary>
    Public Sub RegisterBundles(ByVal bundles As BundleCollection)
        bundles.Add(New ScriptBundle("~/bundles/jquery").Include("~/node_modules/jquery/dist/jquery.js"))
        bundles.Add(New ScriptBundle("~/bundles/bootstrap").Include("~/node_modules/bootstrap/dist/js/bootstrap.js"))
        ' jquery.signalR.js is a jQuery plugin, so a page must render this bundle after the jquery
        ' bundle.
        bundles.Add(New ScriptBundle("~/bundles/signalr").Include("~/node_modules/signalr/jquery.signalR.js"))
        bundles.Add(New ScriptBundle("~/bundles/chart").Include("~/node_modules/chart.js/dist/Chart.js"))
        bundles.Add(New ScriptBundle("~/bundles/pts").Include("~/Scripts/pts.js"))
        ' Site.css is listed after the Bootstrap stylesheet, so in the combined output its rules
        ' follow Bootstrap's and win where both have equal specificity.
        bundles.Add(New StyleBundle("~/Content/css").Include("~/node_modules/bootstrap/dist/css/bootstrap.css", "~/Content/Site.css"))
        bundles.Add(New StyleBundle("~/Content/fontawesome").Include("~/node_modules/font-awesome/css/font-awesome.css"))
    End Sub
End Module
