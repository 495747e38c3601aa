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
        ' The site folder's Content/Labels, where the label images are drawn for printing.
        Directory.CreateDirectory(Path.Combine(bin, "Content", "Labels"))
        Dim builder As New MySqlConnectionStringBuilder(Text.RegularExpressions.Regex.Match(config, "connectionString=""([^""]*)""").Groups(1).Value) With {.Database = ""}
        Data.Entity.Database.SetInitializer(Of ApplicationDbContext)(Nothing)
        ViewEngines.Engines.Insert(0, New SiteViews())
        RouteConfig.RegisterRoutes(RouteTable.Routes)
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
    ''' The HTML of a partial view result as the site renders it (SiteViews).
    ''' </summary>
    Public Shared Function Render(controller As Controller, result As PartialViewResult) As String
        Dim view = New SiteViews().FindPartialView(controller.ControllerContext, result.ViewName, False).View
        Using writer As New StringWriter()
            view.Render(New ViewContext(controller.ControllerContext, view, result.ViewData, result.TempData, writer), writer)
            Return writer.ToString()
        End Using
    End Function
End Class

''' <summary>
''' The site's views outside the web host: the .vbhtml of the controller's views folder compiled as the site's views are
''' (Razor, the Views/Web.config namespaces, Mono's VB compiler through stubs/vbnc). The fixture registers it first, so
''' what renders a view itself (the label images) draws it; Rendered holds each page written.
''' </summary>
Public Class SiteViews
    Implements IViewEngine, IView
    Public Shared ReadOnly Rendered As New List(Of String)
    Private Shared ReadOnly Compiled As New Dictionary(Of String, Type)
    Private ReadOnly file As String

    Public Sub New(Optional file As String = Nothing)
        Me.file = file
    End Sub

    Public Function FindPartialView(context As ControllerContext, viewName As String, useCache As Boolean) As ViewEngineResult Implements IViewEngine.FindPartialView
        Dim f = If(viewName.StartsWith("~/"), Path.Combine(DatabaseFixture.Root, "PTS", "src", viewName.Substring(2)), Path.Combine(DatabaseFixture.Root, "PTS", "src", "Views", context.RouteData.Values("controller"), viewName & ".vbhtml"))
        Return If(IO.File.Exists(f), New ViewEngineResult(New SiteViews(f), Me), New ViewEngineResult({f}))
    End Function

    Public Function FindView(context As ControllerContext, viewName As String, masterName As String, useCache As Boolean) As ViewEngineResult Implements IViewEngine.FindView
        Return FindPartialView(context, viewName, useCache)
    End Function

    Public Sub ReleaseView(context As ControllerContext, view As IView) Implements IViewEngine.ReleaseView
    End Sub

    Public Sub Render(context As ViewContext, writer As TextWriter) Implements IView.Render
        Dim host As New Mvc.Razor.MvcWebPageRazorHost("~/Views/" & Path.GetFileName(file), file) With {.DefaultNamespace = "ASP", .DefaultClassName = "View", .DefaultBaseClass = "System.Web.Mvc.WebViewPage"}
        SyncLock Compiled
            If Not Compiled.ContainsKey(file) Then
                For Each n In {"System.Web.Mvc", "System.Web.Mvc.Html", "PTS", "PTSModels", "System.Linq", "System.Collections.Generic"}
                    host.NamespaceImports.Add(n)
                Next
                Dim code As Razor.GeneratorResults
                Using reader As New StreamReader(file)
                    code = New Razor.RazorTemplateEngine(host).GenerateCode(reader)
                End Using
                If Not Environment.GetEnvironmentVariable("PATH").StartsWith(Path.Combine(DatabaseFixture.Root, "stubs", "vbnc")) Then Environment.SetEnvironmentVariable("PATH", Path.Combine(DatabaseFixture.Root, "stubs", "vbnc") & ":" & Environment.GetEnvironmentVariable("PATH"))
                Dim refs = AppDomain.CurrentDomain.GetAssemblies().Where(Function(a) Not a.IsDynamic AndAlso a.Location <> "").Select(Function(a) a.Location).Distinct.ToArray
                Dim result = New Microsoft.VisualBasic.VBCodeProvider().CompileAssemblyFromDom(New CodeDom.Compiler.CompilerParameters(refs) With {.CompilerOptions = "/optioninfer+ /optionstrict-"}, code.GeneratedCode)
                If result.Errors.HasErrors Then Throw New InvalidOperationException(String.Join(Environment.NewLine, result.Errors.Cast(Of CodeDom.Compiler.CompilerError)))
                Compiled(file) = result.CompiledAssembly.GetType("ASP.View")
            End If
        End SyncLock
        Dim page = DirectCast(Activator.CreateInstance(Compiled(file)), WebViewPage)
        Using html As New StringWriter()
            page.VirtualPath = host.VirtualPath
            page.ViewContext = New ViewContext(context, New RazorView(context, host.VirtualPath, Nothing, False, Nothing), context.ViewData, context.TempData, html)
            page.ViewData = context.ViewData
            page.InitHelpers()
            page.PushContext(New WebPages.WebPageContext(context.HttpContext, Nothing, Nothing), html)
            page.Execute()
            page.PopContext()
            SyncLock Rendered
                Rendered.Add(html.ToString())
            End SyncLock
            writer.Write(html.ToString())
        End Using
    End Sub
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
