Imports System.Configuration
Imports System.IO
Imports System.Security.Claims
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Routing
Imports Microsoft.Owin
Imports MySql.Data.MySqlClient
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.Owin

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Loads db/schema.sql and db/seed.sql into a fresh test database (pts_test, or PTS_TEST_DB) once per run.
''' </summary>
Public Class DatabaseFixture
    Public Shared ReadOnly Property Root As String
    Public Const AdminId As String = "a0000000-0000-0000-0000-000000000001"

    Shared Sub New()
        Dim d = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(d.FullName, "db", "schema.sql"))
            d = d.Parent
        End While
        Root = d.FullName
        ' The tests run outside a web host; HttpContext.Current makes Mono read configuration as a web
        ' application's, so the test configuration is also written as that application's web.config.
        ' Where there is no HttpContext (other threads) the program's own configuration is read, so it
        ' names the same database.
        Dim name = If(Environment.GetEnvironmentVariable("PTS_TEST_DB"), "pts_test")
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        Dim configFile = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
        Dim config = Text.RegularExpressions.Regex.Replace(File.ReadAllText(configFile), "database=[^;]*;", $"database={name};")
        File.WriteAllText(Path.Combine(bin, "web.config"), config)
        File.WriteAllText(configFile, config)
        ConfigurationManager.RefreshSection("connectionStrings")
        AppDomain.CurrentDomain.SetData(".appPath", bin)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Dim builder As New MySqlConnectionStringBuilder(Text.RegularExpressions.Regex.Match(config, "connectionString=""([^""]*)""").Groups(1).Value) With {.Database = ""}
        Data.Entity.Database.SetInitializer(Of ApplicationDbContext)(Nothing)
        Using c As New MySqlConnection(builder.ConnectionString)
            c.Open()
            Call New MySqlCommand($"DROP DATABASE IF EXISTS `{name}`; CREATE DATABASE `{name}` CHARACTER SET utf8mb4; USE `{name}`;", c).ExecuteNonQuery()
            For Each script In {"schema.sql", "seed.sql"}
                Call New MySqlScript(c, File.ReadAllText(Path.Combine(Root, "db", script))).Execute()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Runs an action with HttpContext.Current signed in as the user, with the user's stored claims.
    ''' </summary>
    Public Shared Function SignIn(userId As String) As ClaimsPrincipal
        Dim identity As New ClaimsIdentity("ApplicationCookie")
        Using db As New ApplicationDbContext
            Dim user = db.Users.Include("Claims").FirstOrDefault(Function(u) u.Id = userId)
            identity.AddClaim(New Claim(ClaimTypes.NameIdentifier, userId))
            identity.AddClaim(New Claim(ClaimTypes.Name, user.UserName))
            For Each c In user.Claims
                identity.AddClaim(New Claim(CStr(c.ClaimType), If(c.ClaimValue, "")))
            Next
        End Using
        Dim principal As New ClaimsPrincipal(identity)
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://127.0.0.1/", ""), New HttpResponse(New StringWriter())) With {.User = principal}
        Return principal
    End Function

    ''' <summary>
    ''' Gives the MVC controller the current request, with an OWIN environment holding the managers.
    ''' </summary>
    Public Shared Function Prepare(Of T As ControllerBase)(controller As T) As T
        If HttpContext.Current Is Nothing Then HttpContext.Current = New HttpContext(New HttpRequest("", "http://127.0.0.1/", ""), New HttpResponse(New StringWriter()))
        Dim owin As New OwinContext()
        Dim options As New IdentityFactoryOptions(Of ApplicationUserManager) With {.DataProtectionProvider = New PlainProtection}
        owin.Set(New ApplicationDbContext())
        owin.Set(ApplicationUserManager.Create(options, owin))
        owin.Set(ApplicationSignInManager.Create(Nothing, owin))
        HttpContext.Current.Items("owin.Environment") = owin.Environment
        Dim routeData As New RouteData()
        routeData.Values("controller") = GetType(T).Name.Replace("Controller", "")
        controller.ControllerContext = New ControllerContext(New HttpContextWrapper(HttpContext.Current), routeData, controller)
        If TypeOf controller Is Controller Then
            DirectCast(DirectCast(controller, Object), Controller).Url = New UrlHelper(controller.ControllerContext.RequestContext, RouteTable.Routes)
        End If
        Return controller
    End Function

    ''' <summary>
    ''' The HTML of a partial view result as the site renders it: the .vbhtml of the controller's views folder compiled
    ''' as the site's views are (Razor, the Views/Web.config namespaces, Mono's VB compiler through stubs/vbnc).
    ''' </summary>
    Public Shared Function Render(controller As Controller, result As PartialViewResult) As String
        Dim file = Path.Combine(Root, "003_PTS", "src", "Views", controller.RouteData.Values("controller"), result.ViewName & ".vbhtml")
        Dim host As New Mvc.Razor.MvcWebPageRazorHost("~/Views/" & result.ViewName & ".vbhtml", file) With {.DefaultNamespace = "ASP", .DefaultClassName = "View", .DefaultBaseClass = "System.Web.Mvc.WebViewPage"}
        For Each n In {"System.Web.Mvc", "System.Web.Mvc.Html", "PTS", "PTSModels", "System.Linq", "System.Collections.Generic"}
            host.NamespaceImports.Add(n)
        Next
        Dim code As Razor.GeneratorResults
        Using reader As New StreamReader(file)
            code = New Razor.RazorTemplateEngine(host).GenerateCode(reader)
        End Using
        If Not Environment.GetEnvironmentVariable("PATH").StartsWith(Path.Combine(Root, "stubs", "vbnc")) Then Environment.SetEnvironmentVariable("PATH", Path.Combine(Root, "stubs", "vbnc") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Dim refs = AppDomain.CurrentDomain.GetAssemblies().Where(Function(a) Not a.IsDynamic AndAlso a.Location <> "").Select(Function(a) a.Location).Distinct.ToArray
        Dim compiled = New Microsoft.VisualBasic.VBCodeProvider().CompileAssemblyFromDom(New CodeDom.Compiler.CompilerParameters(refs) With {.CompilerOptions = "/optioninfer+ /optionstrict-"}, code.GeneratedCode)
        If compiled.Errors.HasErrors Then Throw New InvalidOperationException(String.Join(Environment.NewLine, compiled.Errors.Cast(Of CodeDom.Compiler.CompilerError)))
        Dim page = DirectCast(Activator.CreateInstance(compiled.CompiledAssembly.GetType("ASP.View")), WebViewPage)
        Using writer As New StringWriter()
            page.VirtualPath = host.VirtualPath
            page.ViewContext = New ViewContext(controller.ControllerContext, New RazorView(controller.ControllerContext, host.VirtualPath, Nothing, False, Nothing), result.ViewData, result.TempData, writer)
            page.ViewData = result.ViewData
            page.InitHelpers()
            page.PushContext(New WebPages.WebPageContext(controller.HttpContext, Nothing, Nothing), writer)
            page.Execute()
            page.PopContext()
            Return writer.ToString()
        End Using
    End Function
End Class

''' <summary>
''' Tokens protected by nothing: Mono has no DPAPI, and the site host's protection is not there in tests.
''' </summary>
Public Class PlainProtection
    Implements Microsoft.Owin.Security.DataProtection.IDataProtectionProvider, Microsoft.Owin.Security.DataProtection.IDataProtector
    Public Function Create(ParamArray purposes() As String) As Microsoft.Owin.Security.DataProtection.IDataProtector Implements Microsoft.Owin.Security.DataProtection.IDataProtectionProvider.Create
        Return Me
    End Function
    Public Function Protect(data() As Byte) As Byte() Implements Microsoft.Owin.Security.DataProtection.IDataProtector.Protect
        Return data
    End Function
    Public Function Unprotect(data() As Byte) As Byte() Implements Microsoft.Owin.Security.DataProtection.IDataProtector.Unprotect
        Return data
    End Function
End Class

<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of DatabaseFixture)
End Class
