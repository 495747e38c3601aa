' Stand-in for SQL Server Reporting Services: ReportService2010 SOAP ListChildren and URL access rendering (HTML, PDF, PNG, IMAGE) of the reports in Reports/<folder>/<name>.txt and the linked reports <name>.link.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Module ReportServer
    ReadOnly Ns As XNamespace = "http://schemas.microsoft.com/sqlserver/reporting/2010/03/01/ReportServer"
    ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Dim Root As String

    ''' <summary>Arguments: port (default 8085), reports folder (default Reports beside the program).</summary>
    Sub Main(args() As String)
        Dim port = If(args.Length > 0, args(0), "8085")
        Root = Path.GetFullPath(If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Reports")))
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("ReportServer stand-in at http://127.0.0.1:" & port & "/ReportServer, reports in " & Root)
        Do
            ThreadPool.QueueUserWorkItem(AddressOf Handle, listener.GetContext())
        Loop
    End Sub

    Sub Handle(o As Object)
        Dim c = DirectCast(o, HttpListenerContext), status = 200, type = "text/html; charset=utf-8", note = ""
        Dim body As Byte()
        Try
            If c.Request.HttpMethod = "POST" AndAlso c.Request.Url.AbsolutePath.EndsWith(".asmx", StringComparison.OrdinalIgnoreCase) Then
                type = "text/xml; charset=utf-8"
                Using r As New StreamReader(c.Request.InputStream)
                    body = Encoding.UTF8.GetBytes(SoapCall(r.ReadToEnd, status, note))
                End Using
            Else
                body = Render(c.Request.RawUrl, status, type, note)
            End If
        Catch ex As Exception
            status = 500 : note = ex.Message : type = "text/html; charset=utf-8"
            body = Encoding.UTF8.GetBytes(Page("Error", {WebUtility.HtmlEncode(ex.Message)}))
        End Try
        Console.WriteLine("{0:HH:mm:ss} {1} {2} -> {3} {4}", DateTime.Now, c.Request.HttpMethod, c.Request.RawUrl, status, note)
        Try
            c.Response.StatusCode = status
            c.Response.ContentType = type
            c.Response.ContentLength64 = body.Length
            c.Response.OutputStream.Write(body, 0, body.Length)
            c.Response.Close()
        Catch
        End Try
    End Sub

    ''' <summary>Answers a ReportService2010 SOAP request (ListChildren) with an envelope, or a SOAP fault.</summary>
    Function SoapCall(request As String, ByRef status As Integer, ByRef note As String) As String
        Dim result As XElement
        Try
            Dim req = XDocument.Parse(request).Root.Element(Soap + "Body").Elements.First
            note = req.Name.LocalName
            If req.Name <> Ns + "ListChildren" Then Throw New NotSupportedException(note & " is not served by this stand-in (ListChildren only).")
            Dim items = Children(If(req.Element(Ns + "ItemPath")?.Value, "/"), If(req.Element(Ns + "Recursive")?.Value, "false").ToLower = "true")
            note &= " " & items.Count & " items"
            ' Each CatalogItem carries only ID, Name, Path, TypeName and Description. SSRS also
            ' fills members such as CreationDate, ModifiedDate, Size and Hidden.
            result = New XElement(Ns + "ListChildrenResponse", New XElement(Ns + "CatalogItems", items.Select(Function(i) New XElement(Ns + "CatalogItem",
                New XElement(Ns + "ID", ItemId(i.Key)), New XElement(Ns + "Name", i.Key.Substring(i.Key.LastIndexOf("/"c) + 1)), New XElement(Ns + "Path", i.Key),
                New XElement(Ns + "TypeName", If(i.Value Is Nothing, "Folder", "Report")), If(String.IsNullOrEmpty(i.Value), Nothing, New XElement(Ns + "Description", i.Value))))))
        Catch ex As Exception
            status = 500 : note &= " fault: " & ex.Message
            result = New XElement(Soap + "Fault", New XElement("faultcode", "soap:Server"), New XElement("faultstring", ex.Message), New XElement("detail", New XElement(Ns + "ErrorCode", If(ex.Message.Contains("(rs"), ex.Message.Split("("c).Last.TrimEnd(")"c, "."c), "rsInternalError"))))
        End Try
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" & New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap.NamespaceName), New XElement(Soap + "Body", result)).ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>The items under a folder path: path -> description (Nothing for a folder).</summary>
    Function Children(folder As String, recursive As Boolean) As List(Of KeyValuePair(Of String, String))
        Dim dir = Local(folder)
        If Not Directory.Exists(dir) Then Throw New FileNotFoundException("The item '" & folder & "' cannot be found. (rsItemNotFound)")
        Dim p = "/" & folder.Trim("/"c)
        If p <> "/" Then p &= "/"
        Dim list As New List(Of KeyValuePair(Of String, String))
        For Each d In Directory.GetDirectories(dir).OrderBy(Function(x) x)
            list.Add(New KeyValuePair(Of String, String)(p & Path.GetFileName(d), Nothing))
            If recursive Then list.AddRange(Children(p & Path.GetFileName(d), True))
        Next
        ' Only .txt definitions are listed, so a linked report (.link) never appears here. SSRS
        ' lists a linked report with TypeName LinkedReport.
        For Each f In Directory.GetFiles(dir, "*.txt").OrderBy(Function(x) x)
            list.Add(New KeyValuePair(Of String, String)(p & Path.GetFileNameWithoutExtension(f), File.ReadAllLines(f).FirstOrDefault))
        Next
        Return list
    End Function

    ''' <summary>The file-system path of a catalogue path; ".." never leaves the reports folder.</summary>
    Function Local(itemPath As String) As String
        Return Path.Combine(Root, itemPath.Trim("/"c).Replace("..", "_"))
    End Function

    Function ItemId(itemPath As String) As String
        Using md5 = System.Security.Cryptography.MD5.Create()
            ' The ID is an MD5 hash of the lower-cased path, so it stays the same after a restart
            ' and is shared by paths that differ only in case. SSRS keeps item IDs in its catalog
            ' database instead.
            Return New Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(itemPath.ToLowerInvariant))).ToString
        End Using
    End Function

    ''' <summary>URL access: ?/folder/report&amp;rs:Format=...&amp;param=value...; lists a folder, or renders the report with the parameters passed.</summary>
    Function Render(rawUrl As String, ByRef status As Integer, ByRef type As String, ByRef note As String) As Byte()
        Dim q = rawUrl.IndexOf("?"c)
        ' A "?" after the report path (as in REPORTSURL & "{REPORT}?rc:Toolbar=false...") starts the parameters too.
        Dim tokens = If(q < 0, "", rawUrl.Substring(q + 1)).Replace("?", "&").Split("&"c)
        Dim item = "/" & WebUtility.UrlDecode(If(tokens(0).Contains("="), "", tokens(0))).Trim("/"c)
        Dim pars As New List(Of KeyValuePair(Of String, String)), switches As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each t In tokens.Skip(1).Where(Function(x) x.Contains("="))
            Dim n = WebUtility.UrlDecode(t.Substring(0, t.IndexOf("="c))), v = WebUtility.UrlDecode(t.Substring(t.IndexOf("="c) + 1))
            ' Every name=value pair becomes a parameter, and any rc: switch other than
            ' rc:OutputFormat is ignored. SSRS refuses a parameter the report does not define
            ' (rsUnknownReportParameter) and applies device-info switches such as rc:Toolbar.
            If n.Contains(":") Then switches(n) = v Else pars.Add(New KeyValuePair(Of String, String)(n, v))
        Next
        Dim file = Local(item) & ".txt"
        ' A linked report (<name>.link: the path of the report it renders) is rendered from that report's definition.
        If IO.File.Exists(Local(item) & ".link") Then file = Local(IO.File.ReadAllText(Local(item) & ".link").Trim) & ".txt"
        If Not IO.File.Exists(file) Then
            If Directory.Exists(Local(item)) Then
                note = "folder " & item
                Return Encoding.UTF8.GetBytes(Page(item, Children(item, False).Select(Function(i) WebUtility.HtmlEncode(i.Key & If(i.Value Is Nothing, "/", " - " & i.Value))).ToArray))
            End If
            status = 404 : note = "not found " & item
            Return Encoding.UTF8.GetBytes(Page("Error", {WebUtility.HtmlEncode("The item '" & item & "' cannot be found. (rsItemNotFound)")}))
        End If
        ' The output is the item path, the first line of the definition file and the parameters
        ' passed. SSRS would instead render a layout from the report definition.
        Dim lines As New List(Of String) From {item, IO.File.ReadAllLines(file).FirstOrDefault}
        lines.AddRange(pars.Select(Function(p) p.Key & " = " & p.Value))
        Dim format = If(switches.ContainsKey("rs:Format"), switches("rs:Format").ToUpperInvariant, "HTML4.0")
        If format = "IMAGE" Then format = If(switches.ContainsKey("rc:OutputFormat"), switches("rc:OutputFormat").ToUpperInvariant, "TIFF")
        note = item & " as " & format & " with " & pars.Count & " parameters"
        Select Case format
            Case "PDF"
                type = "application/pdf" : Return Pdf(lines)
            Case "PNG", "TIFF", "JPEG", "GIF", "BMP"
                type = "image/" & format.ToLower
                Return Picture(lines, If(format = "PNG", ImageFormat.Png, If(format = "TIFF", ImageFormat.Tiff, If(format = "JPEG", ImageFormat.Jpeg, If(format = "GIF", ImageFormat.Gif, ImageFormat.Bmp)))))
            Case "HTML4.0", "HTML5", "HTML3.2"
                Return Encoding.UTF8.GetBytes(Page(lines(0), lines.Skip(1).Select(Function(l) WebUtility.HtmlEncode(l)).ToArray))
        End Select
        ' Rendering extensions that SSRS serves, such as CSV, XML, WORDOPENXML and EXCELOPENXML,
        ' give 400 here.
        status = 400 : note = "no rendering extension " & format
        Return Encoding.UTF8.GetBytes(Page("Error", {WebUtility.HtmlEncode("The rendering extension '" & format & "' is not served by this stand-in. (rsRenderingExtensionNotFound)")}))
    End Function

    Function Page(title As String, lines As String()) As String
        Return "<!DOCTYPE html><html><head><title>" & WebUtility.HtmlEncode(title) & "</title></head><body><h1>" & WebUtility.HtmlEncode(title) & "</h1><p>" & String.Join("</p><p>", lines) & "</p></body></html>"
    End Function

    ''' <summary>The lines drawn on a white bitmap, first line bold.</summary>
    Function Picture(lines As List(Of String), format As ImageFormat) As Byte()
        Using f As New Font(FontFamily.GenericSansSerif, 10), bold As New Font(FontFamily.GenericSansSerif, 12, FontStyle.Bold), ms As New MemoryStream
            Dim width As Integer
            Using probe As New Bitmap(1, 1), g = Graphics.FromImage(probe)
                width = 20 + CInt(lines.Max(Function(l) g.MeasureString(If(l, ""), bold).Width))
            End Using
            Using b As New Bitmap(Math.Max(width, 200), 20 + 20 * lines.Count), g = Graphics.FromImage(b)
                g.Clear(Color.White)
                For i = 0 To lines.Count - 1
                    g.DrawString(If(lines(i), ""), If(i = 0, bold, f), Brushes.Black, 10, 10 + 20 * i)
                Next
                b.Save(ms, format)
            End Using
            Return ms.ToArray
        End Using
    End Function

    ''' <summary>A one-page PDF 1.4 (Helvetica) holding the lines.</summary>
    Function Pdf(lines As List(Of String)) As Byte()
        lines = lines.Select(Function(l) New String(If(l, "").Select(Function(ch) If(AscW(ch) >= 32 AndAlso AscW(ch) < 256, ch, "?"c)).ToArray)).ToList
        Dim h = 40 + 14 * lines.Count, w = Math.Max(300, 40 + 6 * lines.Max(Function(l) l.Length))
        Dim text = "BT /F1 10 Tf 14 TL 20 " & (h - 20) & " Td" & String.Concat(lines.Select(Function(l) " (" & l.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '")) & " ET"
        Dim objs = {"<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & w & " " & h & "] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
            "<< /Length " & text.Length & " >>" & vbLf & "stream" & vbLf & text & vbLf & "endstream"}
        Dim sb As New StringBuilder("%PDF-1.4" & vbLf), offsets As New List(Of Integer)
        For i = 0 To objs.Length - 1
            offsets.Add(sb.Length)
            sb.Append(i + 1 & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref = sb.Length
        sb.Append("xref" & vbLf & "0 " & objs.Length + 1 & vbLf & "0000000000 65535 f " & vbLf)
        For Each o In offsets
            sb.Append(o.ToString("D10") & " 00000 n " & vbLf)
        Next
        sb.Append("trailer" & vbLf & "<< /Size " & objs.Length + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Return Encoding.GetEncoding("iso-8859-1").GetBytes(sb.ToString)
    End Function
End Module
