' Stand-in for Spire.Pdf: holds a PDF's bytes, saves them, and prints them through CUPS (lp).
Imports System.Drawing.Printing
Imports System.Globalization
Imports System.IO

Namespace Spire.Pdf
    Public Enum FileFormat
        PDF
    End Enum

    Public Class PdfDocument
        Implements IDisposable
        Private ReadOnly _bytes As Byte()

        Public Sub New(bytes As Byte())
            If bytes Is Nothing OrElse bytes.Length = 0 Then Throw New ArgumentException("No PDF data.", NameOf(bytes))
            _bytes = bytes
        End Sub

        Public ReadOnly Property PrintSettings As New Print.PdfPrintSettings()

        Public Sub SaveToStream(stream As Stream, format As FileFormat)
            stream.Write(_bytes, 0, _bytes.Length)
        End Sub

        ''' <summary>Sends the PDF to PrintSettings.PrinterName (or CUPS's default printer) with lp, and waits for lp.</summary>
        Public Sub Print()
            Dim s = PrintSettings, inv = CultureInfo.InvariantCulture
            Dim args As String = If(String.IsNullOrEmpty(s.PrinterName), "", "-d """ & s.PrinterName & """ ")
            If s.FitSize Then args &= "-o fit-to-page "
            If s.Landscape Then args &= "-o landscape "
            If s.PaperSize IsNot Nothing Then args &= String.Format(inv, "-o media=Custom.{0}x{1}in ", s.PaperSize.Width / 100, s.PaperSize.Height / 100)
            If s.Margins IsNot Nothing Then args &= String.Format(inv, "-o page-top={0} -o page-bottom={1} -o page-left={2} -o page-right={3} ", s.Margins(0), s.Margins(1), s.Margins(2), s.Margins(3))
            Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pdf")
            IO.File.WriteAllBytes(file, _bytes)
            Try
                Using p As Process = Process.Start(New ProcessStartInfo("lp", args & """" & file & """") With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
                    Dim err As String = p.StandardError.ReadToEnd() & p.StandardOutput.ReadToEnd()
                    p.WaitForExit()
                    If p.ExitCode <> 0 Then Throw New InvalidOperationException("lp failed: " & err.Trim())
                End Using
            Finally
                IO.File.Delete(file)
            End Try
        End Sub

        ''' <summary>The bytes are managed memory, so nothing is held.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Spire.Pdf.Print
    Public Enum PdfSinglePageScalingMode
        FitSize
    End Enum

    Public Class PdfPrintSettings
        Public Property PrinterName As String
        ''' <summary>Kept for the caller; lp shows no progress dialog.</summary>
        Public Property PrintController As PrintController
        Public Property Landscape As Boolean
        ''' <summary>Paper size in hundredths of an inch, sent to lp as a custom media size.</summary>
        Public Property PaperSize As PaperSize
        Friend FitSize As Boolean
        Friend Margins As Integer()

        Public Sub SelectSinglePageLayout(mode As PdfSinglePageScalingMode, autoPortraitOrLandscape As Boolean)
            FitSize = mode = PdfSinglePageScalingMode.FitSize
        End Sub

        ''' <summary>Margins in points.</summary>
        Public Sub SetPaperMargins(top As Integer, bottom As Integer, left As Integer, right As Integer)
            Margins = {top, bottom, left, right}
        End Sub
    End Class
End Namespace
