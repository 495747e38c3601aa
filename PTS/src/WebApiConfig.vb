' Sets up Web API at startup: a custom message handler goes in first, CORS is opened to any
' origin, header and method, attribute routes are mapped before the api/{controller}/{action}
' route, and JSON becomes the response format.
Imports System.Web.Http
Imports System.Web.Http.Cors
Imports System.Net.Http.Formatting
Imports Newtonsoft.Json

Public Module WebApiConfig
    Public Sub Register(ByVal config As HttpConfiguration)
        config.MessageHandlers.Add(New BufferNonStreamedContentHandler())

        ' Web API configuration and services
        Dim cors = New EnableCorsAttribute("*", "*", "*")
        config.EnableCors(cors)
        ' Web API routes
        config.MapHttpAttributeRoutes()

        ' The action is picked by its name in the URL, and there is no {id} segment.
        config.Routes.MapHttpRoute(
            name:="ActionApi",
            routeTemplate:="api/{controller}/{action}"
                        )
        ' These formatter changes go to GlobalConfiguration.Configuration, not to the config
        ' passed in.
        GlobalConfiguration.Configuration.Formatters.Add(New JsonMediaTypeFormatter())
        ' Json.NET skips properties that would loop back to an object already being serialized,
        ' rather than throwing.
        GlobalConfiguration.Configuration.Formatters.JsonFormatter.SerializerSettings.ReferenceLoopHandling = ReferenceLoopHandling.Ignore
        GlobalConfiguration.Configuration.Formatters.Remove(GlobalConfiguration.Configuration.Formatters.XmlFormatter)
    End Sub
End Module
