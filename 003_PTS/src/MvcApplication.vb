Imports Microsoft.Owin
Imports MohammadYounes.Owin.Security.MixedAuth
Imports PTSModels
Imports System.Data.Entity
Imports System.Web.Http
Imports System.Web.Mvc
Imports System.Web.Optimization
Imports System.Web.Routing

Public Class MvcApplication
    Inherits System.Web.HttpApplication

    ''' <summary>
    ''' The constructor runs for every HttpApplication instance ASP.NET creates, unlike
    ''' Application_Start, so this registration is repeated per instance.
    ''' </summary>
    Sub New()
        RegisterMixedAuth()
    End Sub
    Protected Sub Application_Start()
        AreaRegistration.RegisterAllAreas()
        GlobalConfiguration.Configure(AddressOf WebApiConfig.Register)
        SwaggerConfig.Register()
        FilterConfig.RegisterGlobalFilters(GlobalFilters.Filters)
        RouteConfig.RegisterRoutes(RouteTable.Routes)
        BundleConfig.RegisterBundles(BundleTable.Bundles)

        ' Passing Nothing turns off database initialization, so Entity Framework never creates or
        ' changes the schema and the database must already match the model.
        Database.SetInitializer(Of ApplicationDbContext)(Nothing)


    End Sub

    Protected Sub Application_Error()


        ' Any failure while logging or redirecting is swallowed so the error handler cannot raise
        ' a second error of its own.
        Try
            Dim myError = Server.GetLastError()

            'See how you still get to handle the error for logging even though you turned off remote access?

            Dim signal As Elmah.ErrorSignal = Elmah.ErrorSignal.FromCurrentContext()
            signal.Raise(myError)

            Web.HttpContext.Current.Response.Redirect("~/GenericError.html?Error=" + myError.Message + "&ErrorTitle=" + My.Resources.DisplayResources.SystemError)

        Catch ex As Exception

        End Try


    End Sub

End Class
