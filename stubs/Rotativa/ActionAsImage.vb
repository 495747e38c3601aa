' Stand-in for Rotativa: runs an MVC action, renders its view to HTML and turns it into an image with wkhtmltoimage.
Imports System.IO
Imports System.Web.Mvc
Imports System.Web.Routing

Namespace Rotativa.Options
    Public Enum ImageFormat
        png
    End Enum
End Namespace

Namespace Rotativa
    ''' <summary>
    ''' Unlike Rotativa, whose ActionAsImage is an ActionResult that has wkhtmltoimage fetch the
    ''' action's URL, this stub has no base class and renders the view in process before passing the
    ''' HTML to wkhtmltoimage.
    ''' </summary>
    Public Class ActionAsImage
        Private ReadOnly _action As String
        Private ReadOnly _model As Object

        ''' <summary>
        ''' The second argument is passed to the action method as its one parameter, while
        ''' Rotativa's takes route values for the action's URL.
        ''' </summary>
        Public Sub New(action As String, model As Object)
            _action = action
            _model = model
        End Sub

        ''' <summary>Extra wkhtmltoimage switches, passed as written.</summary>
        Public Property CustomSwitches As String
        Public Property PageWidth As Integer
        Public Property PageHeight As Integer
        Public Property FileName As String
        Public Property Format As Options.ImageFormat = Options.ImageFormat.png

        ''' <summary>The image bytes of the action's page.</summary>
        Public Function BuildFile(context As ControllerContext) As Byte()
            Dim req = context.HttpContext.Request
            Dim root As String = req.Url.GetLeftPart(UriPartial.Authority) & System.Web.HttpRuntime.AppDomainAppVirtualPath.TrimEnd("/"c) & "/"
            Dim html As String = RenderHtml(context)
            ' Relative links (images, styles) resolve against the site, as when the page is browsed.
            Dim head As Integer = html.IndexOf("<head>", StringComparison.OrdinalIgnoreCase)
            ' Debian's wkhtmltoimage (Qt unpatched) ignores --zoom, so a --zoom switch is applied as CSS zoom.
            Dim zoom = Text.RegularExpressions.Regex.Match(If(CustomSwitches, ""), "--zoom\s+([0-9.]+)")
            html = html.Insert(If(head < 0, 0, head + 6), "<base href=""" & root & """>" & If(zoom.Success, "<style>html{zoom:" & zoom.Groups(1).Value & "}</style>", ""))
            Dim tmp As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
            Dim src As String = tmp & ".html", dst As String = tmp & "." & Format.ToString()
            Try
                File.WriteAllText(src, html)
                Dim args As String = "-q --format " & Format.ToString()
                If PageWidth > 0 Then args &= " --width " & PageWidth
                If PageHeight > 0 Then args &= " --height " & PageHeight
                ' The session cookie is left out: with it, the page's image requests would wait for this
                ' request's session lock.
                For Each name As String In req.Cookies.AllKeys.Where(Function(n) n <> "ASP.NET_SessionId")
                    args &= " --cookie """ & name & """ """ & req.Cookies(name).Value & """"
                Next
                args &= " " & CustomSwitches & " """ & src & """ """ & dst & """"
                ' wkhtmltoimage is looked up on the PATH, whereas Rotativa runs it from its
                ' configured folder.
                Dim psi As New ProcessStartInfo("wkhtmltoimage", args) With {.UseShellExecute = False, .RedirectStandardError = True}
                Using p As Process = Process.Start(psi)
                    Dim err As String = p.StandardError.ReadToEnd()
                    p.WaitForExit()
                    If Not File.Exists(dst) OrElse New FileInfo(dst).Length = 0 Then Throw New InvalidOperationException("wkhtmltoimage failed (" & p.ExitCode & "): " & err)
                End Using
                Return File.ReadAllBytes(dst)
            Finally
                File.Delete(src)
                File.Delete(dst)
            End Try
        End Function

        ''' <summary>Calls the action on a fresh controller of the same type and renders the view it returns.</summary>
        Private Function RenderHtml(context As ControllerContext) As String
            Dim controller = CType(Activator.CreateInstance(context.Controller.GetType()), Controller)
            Dim rd As New RouteData(context.RouteData.Route, context.RouteData.RouteHandler)
            For Each kv In context.RouteData.Values
                rd.Values(kv.Key) = kv.Value
            Next
            rd.Values("action") = _action
            Dim ctx As New ControllerContext(context.HttpContext, rd, controller)
            controller.ControllerContext = ctx
            Dim argCount As Integer = If(_model Is Nothing, 0, 1)
            Dim method = controller.GetType().GetMethods().FirstOrDefault(Function(m) String.Equals(m.Name, _action, StringComparison.OrdinalIgnoreCase) AndAlso m.GetParameters().Length = argCount AndAlso (argCount = 0 OrElse m.GetParameters()(0).ParameterType.IsInstanceOfType(_model)))
            Dim result As ViewResultBase = If(method Is Nothing, Nothing, TryCast(method.Invoke(controller, If(argCount = 0, {}, {_model})), ViewResultBase))
            If result Is Nothing Then result = New ViewResult With {.ViewData = New ViewDataDictionary(_model)}
            Dim viewName As String = If(String.IsNullOrEmpty(result.ViewName), _action, result.ViewName)
            Dim found As ViewEngineResult = If(TypeOf result Is PartialViewResult, ViewEngines.Engines.FindPartialView(ctx, viewName), ViewEngines.Engines.FindView(ctx, viewName, TryCast(result, ViewResult)?.MasterName))
            If found.View Is Nothing Then Throw New InvalidOperationException("View '" & viewName & "' not found in: " & String.Join(", ", found.SearchedLocations))
            Using sw As New StringWriter()
                found.View.Render(New ViewContext(ctx, found.View, result.ViewData, result.TempData, sw), sw)
                found.ViewEngine.ReleaseView(ctx, found.View)
                Return sw.ToString()
            End Using
        End Function
    End Class
End Namespace
