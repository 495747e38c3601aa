' Splits an HTML document into separate labels, or failing that into A4 pages, and prints each
' piece as its own page on the named printer. Print renders each fragment to a bitmap with NReco's
' HTML-to-image converter, stores it in the shared LabelImage, then calls Label.Print, which
' raises Label_PrintPage to draw that bitmap. Because the PrintDocument and bitmap are shared
' fields, PrintLock serialises whole print jobs so one caller's image cannot replace another's
' mid-print.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Drawing.Printing
Imports NReco.ImageGenerator

Public NotInheritable Class HTMLPrinter
    Private Shared WithEvents Label As New PrintDocument
    Private Shared LabelImage As Bitmap
    Private Shared LabelFile As String
    Private Shared ReadOnly PrintLock As New Object

    ''' <summary>
    ''' Returns True when every fragment was sent; on failure returns False and puts the exception
    ''' message in printingerror.
    ''' </summary>
    Public Shared Function Print(ByVal html As String, ByVal myprinter As Printer, ByRef printingerror As String) As Boolean
        If IsNothing(myprinter) Then
            printingerror = "Printer not specified"
            Return False
        Else
            SyncLock PrintLock
            Label.PrinterSettings.PrinterName = myprinter.Path
            Dim converter As New HtmlToImageConverter With {.CustomArgs = "--load-error-handling ignore", .Zoom = 3.25F}
            Dim header As String = ""
            Dim pageHtml As String = ""
            ' Everything before the first label div becomes the shared header, for example "H<div
            ' class='label'>A<div class='label'>B" gives "H", "A", "B" and prints "H<div
            ' class='label'>A</body></html>" and then the same for B.
            Dim labels As String() = Split(html, "<div class='label'>")
            Try
                For i As Integer = 0 To labels.Length - 1
                    If i = 0 Then
                        header = labels(0)
                        ' The A4 path runs only when there are no label divs and the header holds
                        ' an A4 div, so its lower zoom never affects label rendering.
                        If labels.Length = 1 AndAlso header.Contains("<div class='a4'>") Then
                            Dim pages As String() = Split(html, "<div class='a4'>")
                            For p As Integer = 0 To pages.Length - 1
                                If p = 0 Then
                                    header = pages(0)
                                Else
                                    Dim fileName As String = "a4" & Guid.NewGuid().ToString() & ".png"
                                    pageHtml = header & "<div class='a4'>" & pages(p) & "</body></html>"
                                    converter.Zoom = 1.75F
                                    Dim imageBytes As Byte() = converter.GenerateImage(pageHtml, "Bmp")
                                    Dim imageStream As New MemoryStream(imageBytes)
                                    If LabelImage IsNot Nothing Then LabelImage.Dispose()
                                    ' Image.FromStream with validation enabled; the stream is
                                    ' disposed only after Print because the bitmap is drawn during
                                    ' that call.
                                    LabelImage = DirectCast(Image.FromStream(imageStream, True, True), Bitmap)
                                    ' At 300 dpi the unsized DrawImage in Label_PrintPage prints
                                    ' at physical size, so a 900 pixel wide render comes out 3
                                    ' inches wide.
                                    LabelImage.SetResolution(300, 300)
                                    LabelFile = fileName
                                    Label.Print()
                                    imageStream.Dispose()
                                End If
                            Next
                        End If
                    Else
                        Dim fileName As String = "label" & Guid.NewGuid().ToString() & ".png"
                        pageHtml = header & "<div class='label'>" & labels(i) & "</body></html>"
                        Dim imageBytes As Byte() = converter.GenerateImage(pageHtml, "Bmp")
                        Dim imageStream As New MemoryStream(imageBytes)
                        If LabelImage IsNot Nothing Then LabelImage.Dispose()
                        LabelImage = DirectCast(Image.FromStream(imageStream, True, True), Bitmap)
                        LabelImage.SetResolution(300, 300)
                        LabelFile = fileName
                        ' Print blocks until the PrintPage handler has drawn LabelImage, so the
                        ' next iteration can dispose and replace it.
                        Label.Print()
                        imageStream.Dispose()
                    End If
                Next
                Return True
            Catch ex As Exception
                printingerror = ex.Message
                Return False
            End Try
            End SyncLock
        End If
    End Function

    Private Shared Sub Label_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs) Handles Label.PrintPage
        Try
            e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
            e.PageSettings.PrinterResolution = New PrinterResolution With {.X = 300, .Y = 300}
            e.Graphics.DrawImage(LabelImage, 0, 0)
        Catch ex As Exception
            ' Cancelling and rethrowing lets the exception surface from Label.Print into the Catch
            ' in Print.
            e.Cancel = True
            Throw
        End Try
        ' Each Print call produces exactly one page.
        e.HasMorePages = False
    End Sub

End Class
