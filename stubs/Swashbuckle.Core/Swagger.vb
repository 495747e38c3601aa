' Stand-in for Swashbuckle: serves a Swagger 2.0 document of the Web API routes and a page listing them.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Web.Http
Imports System.Web.Http.Controllers
Imports System.Web.Http.Description
Imports Newtonsoft.Json.Linq

Namespace Swashbuckle.Application
    Public Module HttpConfigurationExtensions
        ''' <summary>Serves the document at swagger/docs/{apiVersion}.</summary>
        <Extension>
        Public Function EnableSwagger(config As HttpConfiguration, configure As Action(Of SwaggerDocsConfig)) As SwaggerEnabledConfiguration
            Dim docs As New SwaggerDocsConfig()
            configure(docs)
            config.Routes.MapHttpRoute("swagger_docs", "swagger/docs/{apiVersion}", Nothing, Nothing,
                New SwaggerHandler(Function(r)
                                       If Not String.Equals(CStr(r.GetRouteData().Values("apiVersion")), docs.Version, StringComparison.OrdinalIgnoreCase) Then Return r.CreateResponse(HttpStatusCode.NotFound)
                                       Return New HttpResponseMessage With {.Content = New StringContent(docs.GetSwagger(config, r).ToString(), Text.Encoding.UTF8, "application/json")}
                                   End Function))
            Return New SwaggerEnabledConfiguration(config, docs)
        End Function
    End Module

    Friend Class SwaggerHandler
        Inherits HttpMessageHandler
        Private ReadOnly _respond As Func(Of HttpRequestMessage, HttpResponseMessage)
        Public Sub New(respond As Func(Of HttpRequestMessage, HttpResponseMessage))
            _respond = respond
        End Sub
        Protected Overrides Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
            Return Task.FromResult(_respond(request))
        End Function
    End Class

    Public Class SwaggerEnabledConfiguration
        Private ReadOnly _config As HttpConfiguration, _docs As SwaggerDocsConfig
        Friend Sub New(config As HttpConfiguration, docs As SwaggerDocsConfig)
            _config = config : _docs = docs
        End Sub

        ''' <summary>Serves a page at swagger and swagger/ui/index listing the documented operations.</summary>
        Public Sub EnableSwaggerUi()
            Dim page As New SwaggerHandler(Function(r)
                                               Dim doc = _docs.GetSwagger(_config, r), enc = Function(s As Object) WebUtility.HtmlEncode(CStr(s))
                                               Dim url As String = _config.VirtualPathRoot.TrimEnd("/"c) & "/swagger/docs/" & _docs.Version
                                               ' The page is a plain HTML table of methods, paths
                                               ' and summaries with a link to the JSON document,
                                               ' while Swashbuckle serves the interactive
                                               ' swagger-ui assets.
                                               Dim html As New Text.StringBuilder("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>" & enc(doc("info")("title")) & "</title></head><body><h1>" & enc(doc("info")("title")) & "</h1><p>" & enc(doc("info")("description")) & "</p><p><a href=""" & enc(url) & """>" & enc(url) & "</a></p><table>")
                                               For Each p As JProperty In doc("paths")
                                                   For Each op As JProperty In p.Value
                                                       html.Append("<tr><td>" & op.Name.ToUpperInvariant() & "</td><td>" & enc(p.Name) & "</td><td>" & enc(op.Value("summary")) & "</td></tr>")
                                                   Next
                                               Next
                                               Return New HttpResponseMessage With {.Content = New StringContent(html.Append("</table></body></html>").ToString(), Text.Encoding.UTF8, "text/html")}
                                           End Function)
            ' The shortcut route serves the same page directly, where Swashbuckle's redirects to
            ' swagger/ui/index.
            _config.Routes.MapHttpRoute("swagger_ui_shortcut", "swagger", Nothing, Nothing, page)
            _config.Routes.MapHttpRoute("swagger_ui", "swagger/ui/index", Nothing, Nothing, page)
        End Sub
    End Class

    Public Class SwaggerDocsConfig
        Friend Version As String
        Private ReadOnly _info As New JObject()
        ''' <summary>
        ''' When several actions share a path and method, the first one is documented by default,
        ''' while Swashbuckle throws in that case unless a resolver is set.
        ''' </summary>
        Private _resolve As Func(Of IEnumerable(Of ApiDescription), ApiDescription) = Function(g) g.First()
        Private _enumsAsStrings As Boolean
        Private ReadOnly _xml As New List(Of XDocument)

        Public Function SingleApiVersion(version As String, title As String) As InfoBuilder
            Me.Version = version
            _info("version") = version
            _info("title") = title
            Return New InfoBuilder(_info)
        End Function

        ''' <summary>Picks the one action documented when several share a path and method.</summary>
        Public Sub ResolveConflictingActions(resolve As Func(Of IEnumerable(Of ApiDescription), ApiDescription))
            _resolve = resolve
        End Sub

        Public Sub DescribeAllEnumsAsStrings()
            _enumsAsStrings = True
        End Sub

        ''' <summary>Takes operation summaries from a compiler XML documentation file, when it exists.</summary>
        Public Sub IncludeXmlComments(xmlPath As String)
            If IO.File.Exists(xmlPath) Then _xml.Add(XDocument.Load(xmlPath))
        End Sub

        Friend Function GetSwagger(config As HttpConfiguration, request As HttpRequestMessage) As JObject
            Dim paths As New JObject()
            For Each g In config.Services.GetApiExplorer().ApiDescriptions.GroupBy(Function(x) "/" & x.RelativePath.Split("?"c)(0) & " " & x.HttpMethod.Method.ToLowerInvariant())
                Dim d As ApiDescription = _resolve(g), path As String = g.Key.Substring(0, g.Key.LastIndexOf(" "c))
                Dim ps As New JArray()
                For Each p In d.ParameterDescriptions
                    Dim inPath As Boolean = path.IndexOf("{" & p.Name & "}", StringComparison.OrdinalIgnoreCase) >= 0
                    Dim jp As New JObject From {{"name", p.Name}, {"in", If(inPath, "path", If(p.Source = ApiParameterSource.FromBody, "body", "query"))}, {"required", inPath OrElse p.ParameterDescriptor Is Nothing OrElse Not p.ParameterDescriptor.IsOptional}}
                    Dim schema = Describe(p.ParameterDescriptor?.ParameterType)
                    If p.Source = ApiParameterSource.FromBody AndAlso Not inPath Then jp("schema") = schema Else jp.Merge(schema)
                    ps.Add(jp)
                Next
                ' Each operation gets only a 200 OK response without a schema, whereas Swashbuckle
                ' describes the action's return type.
                Dim op As New JObject From {{"tags", New JArray(d.ActionDescriptor.ControllerDescriptor.ControllerName)}, {"operationId", d.ActionDescriptor.ControllerDescriptor.ControllerName & "_" & d.ActionDescriptor.ActionName}, {"parameters", ps}, {"responses", New JObject From {{"200", New JObject From {{"description", "OK"}}}}}}
                Dim text As String = Summary(TryCast(d.ActionDescriptor, ReflectedHttpActionDescriptor)?.MethodInfo)
                If text IsNot Nothing Then op("summary") = text
                If paths(path) Is Nothing Then paths(path) = New JObject()
                paths(path)(d.HttpMethod.Method.ToLowerInvariant()) = op
            Next
            Return New JObject From {{"swagger", "2.0"}, {"info", _info}, {"host", request.RequestUri.Authority}, {"basePath", config.VirtualPathRoot}, {"schemes", New JArray(request.RequestUri.Scheme)}, {"paths", paths}}
        End Function

        Private Function Describe(t As Type) As JObject
            If t Is Nothing Then Return New JObject From {{"type", "string"}}
            t = If(Nullable.GetUnderlyingType(t), t)
            If t.IsEnum Then Return If(_enumsAsStrings, New JObject From {{"type", "string"}, {"enum", New JArray([Enum].GetNames(t))}}, New JObject From {{"type", "integer"}, {"enum", New JArray([Enum].GetValues(t).Cast(Of Object).Select(Function(v) Convert.ToInt64(v)))}})
            Select Case Type.GetTypeCode(t)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : Return New JObject From {{"type", "integer"}}
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : Return New JObject From {{"type", "number"}}
                Case TypeCode.Boolean : Return New JObject From {{"type", "boolean"}}
                Case TypeCode.DateTime : Return New JObject From {{"type", "string"}, {"format", "date-time"}}
                Case TypeCode.Object
                    Dim item = If(t.IsArray, t.GetElementType(), t.GetInterfaces().FirstOrDefault(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition() Is GetType(IEnumerable(Of )))?.GetGenericArguments()(0))
                    ' Any other class becomes a bare object with no properties, where Swashbuckle
                    ' emits a reference to a schema in definitions.
                    Return If(item Is Nothing, New JObject From {{"type", "object"}}, New JObject From {{"type", "array"}, {"items", Describe(item)}})
            End Select
            Return New JObject From {{"type", "string"}}
        End Function

        Private Function Summary(m As MethodInfo) As String
            If m Is Nothing Then Return Nothing
            Dim key As String = "M:" & m.DeclaringType.FullName & "." & m.Name
            ' Matching by name prefix gives overloads the first entry found, whereas Swashbuckle
            ' matches the full parameter list; only the summary is used, with runs of whitespace
            ' collapsed to single spaces.
            Dim member = _xml.SelectMany(Function(x) x.Descendants("member")).FirstOrDefault(Function(e) CStr(e.Attribute("name")) = key OrElse CStr(e.Attribute("name")).StartsWith(key & "("))
            Return If(member?.Element("summary") Is Nothing, Nothing, String.Join(" ", member.Element("summary").Value.Split(New Char() {" "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)))
        End Function
    End Class

    ''' <summary>
    ''' Only Description and Contact are offered, while Swashbuckle's builder also sets terms of
    ''' service and license.
    ''' </summary>
    Public Class InfoBuilder
        Private ReadOnly _info As JObject
        Friend Sub New(info As JObject)
            _info = info
        End Sub
        Public Function Description(text As String) As InfoBuilder
            _info("description") = text
            Return Me
        End Function
        Public Function Contact(configure As Action(Of ContactBuilder)) As InfoBuilder
            Dim c As New JObject()
            configure(New ContactBuilder(c))
            _info("contact") = c
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' Only Url is offered, unlike Swashbuckle's builder, which also sets name and email.
    ''' </summary>
    Public Class ContactBuilder
        Private ReadOnly _contact As JObject
        Friend Sub New(contact As JObject)
            _contact = contact
        End Sub
        Public Function Url(value As String) As ContactBuilder
            _contact("url") = value
            Return Me
        End Function
    End Class
End Namespace
