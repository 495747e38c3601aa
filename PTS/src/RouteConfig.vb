Imports System.Web.Mvc
Imports System.Web.Routing

Public Module RouteConfig
    Public Sub RegisterRoutes(ByVal routes As RouteCollection)
        ' Requests for .axd handlers bypass MVC routing, so no controller ever claims them.
        System.Web.Mvc.RouteCollectionExtensions.IgnoreRoute(routes, "{resource}.axd/{*pathInfo}")

        ' MapRoute takes the following parameters, in the specified order:
        ' (1) Route name
        ' (2) URL with parameters
        ' (3) Default values
        routes.MapRoute(
            name:="Default", url:="{controller}/{action}", defaults:=New With {.controller = "Home", .action = "Index"}
        )

    End Sub
End Module
