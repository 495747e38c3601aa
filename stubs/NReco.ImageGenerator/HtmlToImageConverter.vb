' Stand-in for NReco.ImageGenerator: renders HTML to image bytes by running wkhtmltoimage (Debian package wkhtmltopdf).
Imports System.Globalization
Imports System.IO

Namespace NReco.ImageGenerator

    Public Class HtmlToImageConverter
        ''' <summary>Extra wkhtmltoimage command-line arguments.</summary>
        Public Property CustomArgs As String
        Public Property Zoom As Single = 1.0F

        ''' <summary>Renders the html to an image in the given format (Png, Jpg, Bmp, ...) and returns its bytes.</summary>
        Public Function GenerateImage(htmlContent As String, imageFormat As String) As Byte()
            Dim fmt = imageFormat.ToLowerInvariant()
            Dim baseName = Path.Combine(Path.GetTempPath(), "htmltoimage-" & Guid.NewGuid().ToString("N"))
            Dim htmlFile = baseName & ".html", imageFile = baseName & "." & fmt
            ' Debian's wkhtmltoimage (Qt unpatched) ignores --zoom, so Zoom is also applied as CSS zoom.
            Dim head = htmlContent.IndexOf("<head>", StringComparison.OrdinalIgnoreCase)
            File.WriteAllText(htmlFile, htmlContent.Insert(If(head < 0, 0, head + 6), "<style>html{zoom:" & Zoom.ToString(CultureInfo.InvariantCulture) & "}</style>"), Text.Encoding.UTF8)
            Try
                Dim args = String.Format("-q --format {0} --zoom {1} {2} ""{3}"" ""{4}""", fmt, Zoom.ToString(CultureInfo.InvariantCulture), CustomArgs, htmlFile, imageFile)
                Dim psi As New ProcessStartInfo("wkhtmltoimage", args) With {.UseShellExecute = False, .RedirectStandardError = True, .CreateNoWindow = True}
                Using p = Process.Start(psi)
                    Dim errText = p.StandardError.ReadToEnd()
                    p.WaitForExit()
                    If p.ExitCode <> 0 OrElse Not File.Exists(imageFile) Then Throw New Exception("wkhtmltoimage failed (exit code " & p.ExitCode & "): " & errText)
                End Using
                Return File.ReadAllBytes(imageFile)
            Finally
                File.Delete(htmlFile)
                File.Delete(imageFile)
            End Try
        End Function
    End Class

End Namespace
