' Stand-in for Microsoft.Reporting.WebForms: renders a server report through Reporting Services URL access.
Imports System.Drawing.Printing
Imports System.Globalization
Imports System.Net

Namespace Microsoft.Reporting.WebForms
    Public Enum ProcessingMode
        Local
        Remote
    End Enum

    Public Class ReportViewer
        ''' <summary>
        ''' Only stored: Render always asks the report server, unlike the library, where Local mode
        ''' renders through LocalReport.
        ''' </summary>
        Public Property ProcessingMode As ProcessingMode
        Public ReadOnly Property ServerReport As New ServerReport()

        ''' <summary>Page size and margins sent with each render of ServerReport.</summary>
        Public Sub SetPageSettings(pageSettings As PageSettings)
            ServerReport.PageSettings = pageSettings
        End Sub
    End Class

    Public Class ReportParameter
        Public Sub New(name As String, value As String)
            Me.Name = name
            Me.Value = value
        End Sub
        Public Property Name As String
        Public Property Value As String
    End Class

    ''' <summary>
    ''' No members here, unlike the library's Code, Message and Severity; Render always returns an
    ''' empty array of these.
    ''' </summary>
    Public Class Warning
    End Class

    Public Class ServerReport
        Private ReadOnly _parameters As New List(Of ReportParameter)
        Friend PageSettings As PageSettings
        Public Property ReportServerUrl As Uri
        Public Property ReportPath As String

        Public Sub SetParameters(parameters As IEnumerable(Of ReportParameter))
            For Each p In parameters
                ' Kept locally, replacing any of the same name, and sent with each render; the
                ' library's SetParameters validates them against the server.
                _parameters.RemoveAll(Function(x) x.Name = p.Name)
                _parameters.Add(p)
            Next
        End Sub

        ''' <summary>GET {ReportServerUrl}?{ReportPath}&amp;rs:Format=...&amp;rc:(device info)...&amp;(parameters), as the current Windows user.</summary>
        Public Function Render(format As String, deviceInfo As String, ByRef mimeType As String, ByRef encoding As String, ByRef fileNameExtension As String, ByRef streams As String(), ByRef warnings As Warning()) As Byte()
            Dim q As New Text.StringBuilder(ReportServerUrl.ToString().TrimEnd("/"c) & "?" & Uri.EscapeDataString(ReportPath).Replace("%2F", "/") & "&rs:Command=Render&rs:Format=" & Uri.EscapeDataString(format))
            Dim add = Sub(name As String, value As String) q.Append("&" & name & "=" & Uri.EscapeDataString(If(value, "")))
            If Not String.IsNullOrWhiteSpace(deviceInfo) Then
                For Each e In XElement.Parse(deviceInfo).Elements()
                    add("rc:" & e.Name.LocalName, e.Value)
                Next
            End If
            If PageSettings IsNot Nothing Then
                Dim inch = Function(hundredths As Integer) (hundredths / 100).ToString(CultureInfo.InvariantCulture) & "in"
                Try
                    Dim size = PageSettings.PaperSize, m = PageSettings.Margins, wide = PageSettings.Landscape
                    add("rc:PageWidth", inch(If(wide, size.Height, size.Width))) : add("rc:PageHeight", inch(If(wide, size.Width, size.Height)))
                    add("rc:MarginTop", inch(m.Top)) : add("rc:MarginBottom", inch(m.Bottom)) : add("rc:MarginLeft", inch(m.Left)) : add("rc:MarginRight", inch(m.Right))
                Catch ex As InvalidPrinterException
                    ' Mono reads page settings only when a printer is installed; the report's own page size is used then.
                End Try
            End If
            For Each p In _parameters
                add(p.Name, p.Value)
            Next
            Using client As New WebClient With {.UseDefaultCredentials = True}
                Dim bytes As Byte() = client.DownloadData(q.ToString())
                Dim type As New Mime.ContentType(If(client.ResponseHeaders(HttpResponseHeader.ContentType), "application/octet-stream"))
                mimeType = type.MediaType
                encoding = type.CharSet
                fileNameExtension = mimeType.Substring(mimeType.IndexOf("/"c) + 1).ToLowerInvariant()
                streams = {}
                warnings = {}
                Return bytes
            End Using
        End Function
    End Class
End Namespace
