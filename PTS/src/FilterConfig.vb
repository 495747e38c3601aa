Imports System.Web.Mvc

Public Module FilterConfig
    Public Sub RegisterGlobalFilters(ByVal filters As GlobalFilterCollection)
        filters.Add(New HandleErrorAttribute())
        ' Every action needs a signed-in user unless it is marked AllowAnonymous.
        filters.Add(New AuthorizeAttribute())
    End Sub
End Module
