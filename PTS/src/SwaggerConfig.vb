Imports Swashbuckle.Application
Imports System.Web.Http
Imports System.IO
Imports System.Reflection

Public Class SwaggerConfig
    ''' <summary>
    ''' Configures the global Web API configuration, so it has to run at application start before
    ''' requests are served.
    ''' </summary>
    Public Shared Sub Register()
        Dim thisAssembly As Assembly = GetType(SwaggerConfig).Assembly

        ' Comments come from the assembly's XML documentation file, expected under bin.
        Dim binDirectory As String = System.AppDomain.CurrentDomain.BaseDirectory + "\bin"
        ' The file name is the executing assembly's simple name plus ".XML", so the build must
        ' emit documentation under that name.
        Dim assemblyNameString As String = Assembly.GetExecutingAssembly.GetName.Name + ".XML"
        Dim xmlPaths As String = Path.Combine(binDirectory, assemblyNameString)
        GlobalConfiguration.Configuration.EnableSwagger(Function(c)
                                                            c.SingleApiVersion("v" + Assembly.GetExecutingAssembly().GetName().Version.ToString().Replace(".", "_"), "PTS API").Description("Prescription Tracking System API documentation.").Contact(Sub(cont) cont.Url("https://vendor.example"))
                                                            ' When several actions share a route and method,
                                                            ' only the first is documented.
                                                            c.ResolveConflictingActions(Function(apiDescriptions) apiDescriptions.First())
                                                            ' Enum values appear in the generated schema by
                                                            ' member name rather than by number.
                                                            c.DescribeAllEnumsAsStrings()
                                                            c.IncludeXmlComments(xmlPaths)
                                                        End Function).
                                                        EnableSwaggerUi()
    End Sub
End Class
