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

    ''' <summary>
    ''' Mono's System.Web starts the asynchronous EndRequest handlers without waiting for them and hands the
    ''' application to the next request at once; the OWIN host's handler then resets its state in the middle of
    ''' that request (no signed-in user, no SignalR). Here each such handler is run to its end before the next.
    ''' </summary>
    Public Overrides Sub Init()
        MyBase.Init()
        Dim key = GetType(HttpApplication).GetField("EndRequestEvent", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim handlers = If(key Is Nothing, Nothing, TryCast(Events(key.GetValue(Nothing)), EventHandler))
        If handlers Is Nothing Then Return
        For Each handler As EventHandler In handlers.GetInvocationList()
            RemoveHandler EndRequest, handler
            Dim invoker = handler.Target
            Dim beginHandler = TryCast(invoker?.GetType().GetField("begin")?.GetValue(invoker), BeginEventHandler)
            If beginHandler Is Nothing Then
                AddHandler EndRequest, handler
                Continue For
            End If
            Dim endHandler = CType(invoker.GetType().GetField("end").GetValue(invoker), EndEventHandler)
            Dim data = invoker.GetType().GetField("data").GetValue(invoker)
            AddHandler EndRequest, Sub(sender, e)
                                       Using finished As New Threading.ManualResetEventSlim()
                                           Dim result = beginHandler(sender, e, Sub(r) finished.Set(), data)
                                           If Not result.CompletedSynchronously Then finished.Wait()
                                           endHandler(result)
                                       End Using
                                   End Sub
        Next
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

            Web.HttpContext.Current.Response.Redirect("~/GenericError.html?Error=" + Web.HttpUtility.UrlEncode(myError.Message) + "&ErrorTitle=" + Web.HttpUtility.UrlEncode(My.Resources.DisplayResources.SystemError))

        Catch ex As Exception

        End Try


    End Sub

End Class
