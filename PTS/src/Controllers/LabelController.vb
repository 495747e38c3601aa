' Builds, renders and prints labels for prescriptions, wards, users, dispensaries and other
' records, and serves barcode images and report-server PDFs for them. PrintLabels expands a comma
' list of ids into Label objects whose type and count depend on each prescription's type settings,
' then prints each one. CD order labels are printed as a report-server PDF through Spire.Pdf.
' Every other label has its Index view rendered to a PNG with Rotativa, which is then drawn on a
' PrintDocument. Index loads the record each label type displays and hands it to the view. The
' PrintDocument, the image path and the scaling flag are instance fields shared by Print and its
' event handlers, so each image must be written and its path set before printing, and EndPrint
' deletes the image afterwards.
Imports System.Runtime.CompilerServices
Imports System.Web.Http
Imports System.Web.Mvc
Imports System.Linq
Imports PTSModels
Imports PTS.Controllers.PTSShared
Imports System.Data.Entity

Imports System.Net.Http
Imports System.Web
Imports System.Web.Http.Controllers
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports System.ComponentModel.DataAnnotations

Imports System.Web.Http.Description

Imports Rotativa
Imports ZXing
Imports System.Security.Cryptography

Imports Newtonsoft.Json
Imports System.Web.UI
Imports PagedList
Imports System.Drawing.Drawing2D
Imports Microsoft.Reporting.WebForms

Imports System.ServiceProcess

Imports Spire.Pdf
Imports Spire.Pdf.Print
Imports Spire.Pdf.Exporting

Namespace Controllers
    Public Class LabelController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' Raises PrintPage and EndPrint, which are handled below; Print sets its PrinterName
        ''' before every job, so one instance serves all labels in a request.
        ''' </summary>
        Private WithEvents labelToPrint As New PrintDocument()
        ''' <summary>
        ''' Full path of the PNG being printed; Print sets it, Label_PrintPage draws that file and
        ''' Label_EndPrint deletes it.
        ''' </summary>
        Private imageFile As String = ""
        ''' <summary>
        ''' Chosen per label in PrintLabels before Print runs; True makes Label_PrintPage draw the
        ''' image at 203 dpi and False at 130 dpi.
        ''' </summary>
        Private scaleImage As Boolean = True

        'An ActionResult to display a Label
        ' GET: Label
        Function Index(ByVal label As Label) As ActionResult
            Using ctx As New PTSModels.ApplicationDbContext
                ' These three settings go into ViewBag for every label type, whatever data it
                ' carries.
                ViewBag.LocalId = ctx.GetAppSetting("LOCALID")
                ViewBag.NationalId = ctx.GetAppSetting("NATIONALID")
                ViewBag.Company = ctx.GetAppSetting("COMPANY")
                ' The printer record is looked up from PrinterID on each call, so Index never
                ' depends on a Printer object passed in.
                label.Printer = ctx.GetPrinter(label.PrinterID)
                ' Each case loads the record its label type displays into AdditionalData; a type
                ' without a case here leaves AdditionalData untouched.
                Select Case label.LabelType

                    ' CInt requires DataId to hold a single integer; a comma-separated list of ids
                    ' throws here, and the same applies to the Note case.
                    Case Label.LabelTypes.Activity
                        'Add Activity information as additional data..
                        label.AdditionalData = ctx.GetActivity(CInt(label.DataId))
                    Case Label.LabelTypes.Address
                        'Add Prescription information as additional data
                        label.AdditionalData = ctx.GetPrescriptionDetails(label.DataId)
                    Case Label.LabelTypes.Bag
                        'Add Bag information as additional data
                        label.AdditionalData = ctx.GetBag(label.DataId)
                    Case Label.LabelTypes.A4Requisition, Label.LabelTypes.CDOrder
                        'Add Prescription information as additional data
                        label.AdditionalData = ctx.GetPrescriptionDetails(label.DataId)
                    Case Label.LabelTypes.ChangeDispensary
                        'Add Dispensary information as additional data
                        label.AdditionalData = ctx.GetDispensary(label.DataId)
                    Case Label.LabelTypes.WardCollection
                        'Add Ward information as additional data
                        label.AdditionalData = ctx.GetWard(label.DataId)
                    Case Label.LabelTypes.CreatePrescription
                        'Add PrescriptionType and WardId information as additional data
                        label.AdditionalData = ctx.GetPrescriptionType(label.DataId)
                        ' Besides the type, the ward named by AdditionalDataId goes into ViewBag;
                        ' PrintLabels sets that to one ward id per label.
                        ViewBag.Ward = ctx.GetWard(label.AdditionalDataId)
                    Case Label.LabelTypes.PrescriptionType
                        'Add Prescription information as additional data
                        label.AdditionalData = ctx.GetPrescriptionType(label.DataId)
                    Case Label.LabelTypes.PTSUser
                        'Add User information as additional data
                        Dim u As PTSUser = ctx.GetUserDetails(label.DataId)
                        label.AdditionalData = u
                        ' The three claim values are read from the user u loaded just above, so
                        ' the lookup must come first.
                        ViewBag.DispensaryStaff = ctx.GetUserClaimValue(u, "DISPENSARYSTAFF")
                        ViewBag.Collect = ctx.GetUserClaimValue(u, "COLLECT")
                        ViewBag.Deliver = ctx.GetUserClaimValue(u, "DELIVER")
                    Case Label.LabelTypes.Drug
                        'Add Medication information as additional data
                        label.AdditionalData = ctx.GetDrug(label.DataId)
                    Case Label.LabelTypes.Note
                        'Add Note information as additional data
                        label.AdditionalData = ctx.GetNote(CInt(label.DataId))
                    Case Label.LabelTypes.NoteList
                        label.AdditionalData = ctx.GetPrescriptionDetails(label.DataId)
                    Case Label.LabelTypes.Text
                        label.AdditionalData = ctx.GetPrescriptionType(label.DataId)
                    Case Label.LabelTypes.PrescriptionLabel, Label.LabelTypes.StoresLabel
                        label.AdditionalData = ctx.GetPrescriptionDetails(label.DataId)
                    Case Label.LabelTypes.PrescriptionTicket
                        label.AdditionalData = ctx.GetPrescriptionDetails(label.DataId)
                    Case Label.LabelTypes.DeliveryUserQR
                        label.AdditionalData = ctx.GetUserDetails(label.DataId)

                    Case Label.LabelTypes.CloseDispensary
                        label.AdditionalData = ctx.GetDispensary(label.DataId)
                    Case Label.LabelTypes.SummaryLabel
                        label.AdditionalData = ctx.GetPrescriptionDetails(label.DataId)
                    Case Label.LabelTypes.WardDelivery
                        label.AdditionalData = ctx.GetWard(label.DataId)
                    Case Label.LabelTypes.ChangeWard
                        label.AdditionalData = ctx.GetWard(label.DataId)
                    Case Label.LabelTypes.WardGroupCollection
                        label.AdditionalData = ctx.GetWardGroup(label.DataId)
                    Case Label.LabelTypes.OpenBookingInScreen
                        label.AdditionalData = ctx.GetDispensary(label.DataId)
                End Select
                ' The label, now carrying its looked-up data and printer, is the view's model;
                ' PrintLabels renders this same action to an image.
                Return View(label)
            End Using
        End Function

        'Print the label locally
        Function LocalPrint(ByVal LabelType As Label.LabelTypes, LabelIds As String, PrinterId As Integer, UseQRCode As Boolean, Optional AdditionalDataIds As Integer = 0) As ActionResult
            ' LabelIds is stored unchanged in DataId, so a comma list reaches Index as one string,
            ' while the single integer AdditionalDataIds becomes AdditionalDataId.
            Dim lbl As New Label With {.AdditionalDataId = AdditionalDataIds, .DataId = LabelIds, .LabelType = LabelType, .PrinterID = PrinterId, .UseQRCode = UseQRCode}
            ' Redirecting passes the label's values as route values, so Index receives them in the
            ' next request and looks its data up again.
            Return RedirectToAction("Index", lbl)
        End Function

        'Build and print the labels on the chosen printer
        Function PrintLabels(ByVal LabelType As Label.LabelTypes, LabelIds As String, AdditionalDataIds As String, PrinterId As Integer, UseQRCode As Boolean) As JsonResult
            ' Every label built below shares this one printer record, and its path decides how
            ' requisition forms are split.
            Using ctx As New ApplicationDbContext
                Dim labelPrinter As Printer = ctx.GetPrinter(PrinterId)
                ' Rendering to PNG uses the ControllerContext of this separately created
                ' controller rather than this request's own.
                Dim lc As LabelController = EventsController.CreateController(Of LabelController)(Nothing)
                ' All labels are collected first and printed afterwards; an error while building
                ' them, such as CInt on a non-numeric id, occurs before the Try below and escapes
                ' the action instead of returning the JSON error.
                Dim labels As New List(Of Label)

                ' Each comma-separated id is handled on its own and may add several labels; the
                ' list order here is the order they print in.
                For Each id As String In LabelIds.Split(","c)
                    Select Case LabelType
                        ' For these four requested types, the prescription's own LabelStyle, not
                        ' LabelType, decides which labels are produced.
                        Case Label.LabelTypes.PrescriptionLabel, Label.LabelTypes.A4Requisition, Label.LabelTypes.StoresLabel, Label.LabelTypes.CDOrder
                            Dim pres As Prescription = ctx.GetPrescriptionDetails(CInt(id), "", False)
                            If pres.PrescriptionType.LabelStyle = PrescriptionType.LabelStyles.ReqForm Then
                                ' A printer with path LOCAL gets one requisition with
                                ' AdditionalDataId 2; any other printer gets two labels that
                                ' differ only in AdditionalDataId, 0 and 1.
                                If labelPrinter.Path = "LOCAL" Then
                                    labels.Add(New Label With {.LabelType = Label.LabelTypes.A4Requisition, .DataId = id, .UseQRCode = UseQRCode, .PrinterID = PrinterId, .Printer = labelPrinter, .AdditionalDataId = 2, .AdditionalData = pres})
                                Else
                                    labels.Add(New Label With {.LabelType = Label.LabelTypes.A4Requisition, .DataId = id, .UseQRCode = UseQRCode, .PrinterID = PrinterId, .Printer = labelPrinter, .AdditionalDataId = 0, .AdditionalData = pres})
                                    labels.Add(New Label With {.LabelType = Label.LabelTypes.A4Requisition, .DataId = id, .UseQRCode = UseQRCode, .PrinterID = PrinterId, .Printer = labelPrinter, .AdditionalDataId = 1, .AdditionalData = pres})
                                End If
                            ElseIf pres.PrescriptionType.LabelStyle = PrescriptionType.LabelStyles.CDForm Then
                                ' CD forms carry the prescription id in AdditionalDataId and are
                                ' later printed from a report-server PDF rather than the Index
                                ' view.
                                labels.Add(New Label With {.LabelType = Label.LabelTypes.CDOrder, .DataId = id, .UseQRCode = UseQRCode, .PrinterID = PrinterId, .Printer = labelPrinter, .AdditionalDataId = CInt(id), .AdditionalData = pres})
                            ElseIf pres.PrescriptionType.LabelStyle = PrescriptionType.LabelStyles.Stores Then
                                ' PrintLabels copies are made, and with a comma list each copy
                                ' repeats every listed id. Example: PrintLabels 2 and
                                ' AdditionalDataIds "5,7" add four labels with AdditionalDataId 5,
                                ' 7, 5, 7.
                                If pres.PrescriptionType.PrintLabels > 0 Then
                                    For i As Integer = 1 To pres.PrescriptionType.PrintLabels
                                        If AdditionalDataIds IsNot Nothing AndAlso AdditionalDataIds.Contains(",") Then
                                            For Each additionalId As String In AdditionalDataIds.Split(","c)
                                                labels.Add(New Label With {.LabelType = Label.LabelTypes.StoresLabel, .DataId = id, .UseQRCode = UseQRCode, .PrinterID = PrinterId, .Printer = labelPrinter, .AdditionalDataId = CInt(additionalId), .AdditionalData = pres})
                                            Next
                                        Else
                                            ' Without a comma the value must be one integer; VB
                                            ' compares Nothing as equal to "", so a missing or
                                            ' empty value gives 1.
                                            labels.Add(New Label With {.LabelType = Label.LabelTypes.StoresLabel, .DataId = id, .UseQRCode = UseQRCode, .PrinterID = PrinterId, .Printer = labelPrinter, .AdditionalDataId = CInt(If(AdditionalDataIds = "", 1, AdditionalDataIds)), .AdditionalData = pres})
                                        End If
                                    Next
                                End If
                            Else
                                ' A zero or negative PrintLabels adds no prescription labels;
                                ' PrintTickets below behaves the same way.
                                If pres.PrescriptionType.PrintLabels > 0 Then
                                    For i As Integer = 1 To pres.PrescriptionType.PrintLabels
                                        ' AdditionalDataId is a count here, not an id: 1 when
                                        ' empty or missing, the number of entries when there is a
                                        ' comma, otherwise the single value. Example: "4,8,9"
                                        ' gives 3 and "6" gives 6.
                                        labels.Add(New Label With {.LabelType = Label.LabelTypes.PrescriptionLabel, .DataId = id, .UseQRCode = UseQRCode, .PrinterID = PrinterId, .Printer = labelPrinter, .AdditionalDataId = CInt(If(AdditionalDataIds = "", 1, If(AdditionalDataIds.Contains(","), AdditionalDataIds.Split(","c).Count(), AdditionalDataIds))), .AdditionalData = pres})
                                    Next
                                End If

                                If pres.PrescriptionType.PrintTickets > 0 Then
                                    For i As Integer = 1 To pres.PrescriptionType.PrintTickets
                                        ' Tickets carry the prescription id in AdditionalDataId,
                                        ' as CD and address labels do.
                                        labels.Add(New Label With {.LabelType = Label.LabelTypes.PrescriptionTicket, .DataId = id, .UseQRCode = UseQRCode, .PrinterID = PrinterId, .Printer = labelPrinter, .AdditionalDataId = CInt(id), .AdditionalData = pres})
                                    Next
                                End If

                                ' A NoteList label is added when more than one note is
                                ' shown on the label, or when any note text contains "[IDQR]". A
                                ' single displayed note without that marker adds no extra label.
                                If pres.PrescriptionNotes.Where(Function(pn) pn.Note.DisplayOnLabel).Count() > 1 OrElse pres.PrescriptionNotes.Where(Function(pn) pn.Note.Text.Contains("[IDQR]")).Count() > 0 Then
                                    ' AdditionalDataId is the PrescriptionNoteID of the first note
                                    ' displayed on the label, or the default value when none is
                                    ' displayed; AdditionalData holds the list of displayed notes.
                                    labels.Add(New Label With {.LabelType = Label.LabelTypes.NoteList, .DataId = id, .UseQRCode = UseQRCode, .PrinterID = PrinterId, .Printer = labelPrinter,
                                               .AdditionalDataId = pres.PrescriptionNotes.Where(Function(pn) pn.Note.DisplayOnLabel).Select(Function(pn) pn.PrescriptionNoteID).FirstOrDefault(),
                                               .AdditionalData = pres.PrescriptionNotes.Where(Function(pn) pn.Note.DisplayOnLabel).ToList()})
                                End If

                                ' An Address label is only added when the type asks for the
                                ' address and the prescription has at least one patient. Nothing
                                ' is added if Patients is Nothing.
                                If pres.PrescriptionType.ShowAddress AndAlso Not IsNothing(pres.Patients) AndAlso pres.Patients.Count > 0 Then
                                    labels.Add(New Label With {.LabelType = Label.LabelTypes.Address, .DataId = id, .UseQRCode = UseQRCode, .PrinterID = PrinterId, .Printer = labelPrinter, .AdditionalDataId = CInt(id), .AdditionalData = pres})
                                End If
                            End If
                        Case Label.LabelTypes.Bag
                            ' CInt needs AdditionalDataIds to be one integer, and every bag id in
                            ' LabelIds gets that same value.
                            labels.Add(New Label With {.LabelType = Label.LabelTypes.Bag, .DataId = id, .AdditionalDataId = CInt(AdditionalDataIds), .UseQRCode = UseQRCode, .PrinterID = PrinterId, .Printer = labelPrinter})
                        Case Label.LabelTypes.CreatePrescription
                            ' One label per ward for each id. Example: LabelIds "3" and
                            ' AdditionalDataIds "10,11" give two labels, for wards 10 and 11, each
                            ' with its ward loaded.
                            For Each additionalId As String In AdditionalDataIds.Split(","c)
                                Dim wardId As Integer = CInt(additionalId)
                                labels.Add(New Label With {.LabelType = Label.LabelTypes.CreatePrescription, .DataId = id, .AdditionalDataId = wardId, .AdditionalData = ctx.GetWard(wardId, False), .UseQRCode = UseQRCode, .PrinterID = PrinterId, .Printer = labelPrinter})
                            Next
                        Case Label.LabelTypes.DeliveryUserQR
                            ' User labels pass the id string to the user lookup and set
                            ' AdditionalDataId to 0.
                            labels.Add(New Label With {.LabelType = Label.LabelTypes.DeliveryUserQR, .DataId = id, .AdditionalDataId = 0, .AdditionalData = ctx.GetUserDetails(id, False), .UseQRCode = UseQRCode, .PrinterID = PrinterId, .Printer = labelPrinter})
                        Case Label.LabelTypes.PTSUser
                            labels.Add(New Label With {.LabelType = Label.LabelTypes.PTSUser, .DataId = id, .AdditionalDataId = 0, .AdditionalData = ctx.GetUserDetails(id, False), .UseQRCode = UseQRCode, .PrinterID = PrinterId, .Printer = labelPrinter})
                        Case Else
                            ' Other types carry only their type and id; what they show comes from
                            ' the lookup in Index.
                            labels.Add(New Label With {.LabelType = LabelType, .DataId = id, .UseQRCode = UseQRCode, .PrinterID = PrinterId, .Printer = labelPrinter})
                    End Select
                Next

                ' Labels print in order. The first failure stops the loop, labels already sent
                ' stay printed, and the caller gets success False with the message.
                Try
                    For Each cl As Label In labels
                        If cl.LabelType = Label.LabelTypes.CDOrder Then
                            ' CD form labels (printed on demand) do not go through the HTML view. The PDF
                            ' comes from the report server and is sent straight to the printer
                            ' named by the printer path.
                            Using doc As New Spire.Pdf.PdfDocument(GetLabelBytes(CInt(cl.DataId), cl.LabelType))
                                ' The printer path is used as the printer name, and
                                ' StandardPrintController prints without showing a status dialog.
                                doc.PrintSettings.PrinterName = labelPrinter.Path
                                doc.PrintSettings.PrintController = New StandardPrintController()
                                doc.Print()
                            End Using
                        Else
                            ' Rotativa renders the Index action for this label into an image, so
                            ' the lookups in Index decide its content.
                            Dim labelImage As New ActionAsImage("Index", cl)
                            ' MapPath gives the application root on disk; the image is written to
                            ' Content/Labels under it, the same folder Print reads from.
                            Dim root As String = System.Web.Hosting.HostingEnvironment.MapPath("~/")
                            Dim pageWidth As Double
                            Dim pageHeight As Double
                            Dim zoom As Double
                            ' Requisitions keep the renderer's own page size, while other labels
                            ' get a fixed page scaled by zoom.
                            If cl.LabelType = Label.LabelTypes.CDOrder Or cl.LabelType = Label.LabelTypes.A4Requisition Then
                                zoom = 2.114583333333333
                                ' Requisition and CD form labels keep the renderer's default page size. They
                                ' are drawn at 130 dpi instead of 203, so they print larger.
                                scaleImage = False
                                ' Load errors in the rendered page, such as a missing resource,
                                ' are ignored so the render still completes.
                                labelImage.CustomSwitches = "--load-error-handling ignore"
                            Else
                                zoom = 2.114583333333333
                                ' The page size in pixels is the base size times zoom, rounded up:
                                ' 287.2440944916 × 2.114583333333333 ≈ 607.40 gives 608, and
                                ' 143.6220472458 × the same zoom ≈ 303.70 gives 304.
                                pageWidth = 287.2440944916 * zoom
                                pageHeight = 143.6220472458 * zoom
                                scaleImage = True
                                labelImage.PageWidth = CInt(Math.Ceiling(pageWidth))
                                labelImage.PageHeight = CInt(Math.Ceiling(pageHeight))
                                ' Smart width is disabled so the renderer keeps the given page
                                ' width even when content is wider, and the same zoom is passed so
                                ' content scales with the page.
                                labelImage.CustomSwitches = "--disable-smart-width --zoom " & zoom.ToString() & " --load-error-handling ignore"
                            End If
                            labelImage.FileName = cl.LabelID.ToString() & ".png"
                            labelImage.Format = Rotativa.Options.ImageFormat.png
                            ' BuildFile renders the image before the bytes are written to
                            ' LabelID.png, which Print then sends and Label_EndPrint deletes.
                            System.IO.File.WriteAllBytes(root & "Content/Labels/" & cl.LabelID.ToString() & ".png", labelImage.BuildFile(lc.ControllerContext))
                            Print(cl.LabelID.ToString() & ".png", labelPrinter.Path)
                        End If
                    Next
                    ' AllowGet lets JSON answer a GET request, which MVC otherwise refuses.
                    Return Json(New With {.success = True}, JsonRequestBehavior.AllowGet)
                Catch ex As Exception
                    Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Renders a partial view to text: with no view name the current route's action is used,
        ''' the model is wrapped in fresh ViewData, and the StringWriter's contents are returned.
        ''' </summary>
        Private Function RenderViewToString(ByVal context As ControllerContext, ByVal viewName As String, ByVal model As Object) As String
            If String.IsNullOrEmpty(viewName) Then
                viewName = context.RouteData.GetRequiredString("action")
            End If
            Dim dataDictionary As ViewDataDictionary = New ViewDataDictionary(model)

            Using sw As New StringWriter()
                ' If no partial view is found, engineResult.View is Nothing and the Render call
                ' below throws.
                Dim engineResult As ViewEngineResult = ViewEngines.Engines.FindPartialView(context, viewName)
                Dim renderContext As ViewContext = New ViewContext(context, engineResult.View, dataDictionary, New TempDataDictionary(), sw)
                engineResult.View.Render(renderContext, sw)

                Return sw.GetStringBuilder().ToString()
            End Using
        End Function

        ''' <summary>
        ''' Returns a QR code for code as a BMP of the given size with no margin; on any error the
        ''' exception is logged through Elmah and Nothing is returned, which MVC serves as an empty
        ''' result.
        ''' </summary>
        Function GetQRCode(code As String, height As Integer, width As Integer) As ActionResult
            Dim bmpMyBitmap As Bitmap = Nothing
            Dim qrWriter = New BarcodeWriter With {.Format = BarcodeFormat.QR_CODE, .Options = New ZXing.Common.EncodingOptions With {.Height = height, .Width = width, .PureBarcode = True, .Margin = 0}}
            Try
                ' Saving to memory copies the pixels into the response bytes before the Finally
                ' block disposes the bitmap.
                bmpMyBitmap = qrWriter.Write(code)
                Using ms As New MemoryStream
                    bmpMyBitmap.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp)
                    Return File(ms.ToArray(), "image/bmp")
                End Using
            Catch ex As Exception
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Return Nothing
            Finally
                If bmpMyBitmap IsNot Nothing Then bmpMyBitmap.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Returns a Code 128 barcode for code, centred on a white canvas of width by height
        ''' pixels, as a BMP.
        ''' </summary>
        Function Get1DCode(code As String, height As Integer, width As Integer) As ActionResult

            Dim _barcode As Bitmap = Nothing
            ' A width or height of zero or less fails here, before the Try, so that error is not
            ' caught below.
            Dim _label As New Bitmap(width, height)

            'create border and new barcode
            Using g As Graphics = Graphics.FromImage(_label)
                Dim rect As New Rectangle(0, 0, width, height)
                g.FillRectangle(Brushes.White, rect)
            End Using

            ' Only border_barcode is returned; _label serves as the white background copied onto
            ' it.
            Dim border_barcode As Bitmap = New Bitmap(_label.Width, _label.Height)

            Dim gr As Graphics = Graphics.FromImage(border_barcode) '' for border

            ' Nearest-neighbour scaling keeps bar edges sharp instead of blending neighbouring
            ' pixels.
            gr.InterpolationMode = InterpolationMode.NearestNeighbor
            gr.PixelOffsetMode = PixelOffsetMode.HighQuality


            ' Only Height is fixed, so the barcode takes its natural width from the content and
            ' can be narrower or wider than the canvas.
            Dim MybarcodeWriter = New BarcodeWriter With {.Format = BarcodeFormat.CODE_128, .Options = New ZXing.Common.EncodingOptions With {.Height = height, .PureBarcode = True, .Margin = 0}}

            Try
                _barcode = MybarcodeWriter.Write(code)

                gr.DrawImage(_label, 0, 0)
                'get center bar code
                Dim xMyBarcodeCenter As Single = (_label.Width - _barcode.Width) / 2
                gr.DrawImage(_barcode, xMyBarcodeCenter, 0)

                Using ms As New MemoryStream
                    border_barcode.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp)
                    Return File(ms.ToArray(), "image/bmp")
                End Using
            Catch ex As Exception
                ' Logging has its own Try, so if raising the signal fails the method still returns
                ' Nothing.
                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Catch
                End Try
                Return Nothing
            Finally
                ' The graphics object and all bitmaps are disposed whatever the outcome, after the
                ' bytes have been copied out.
                gr.Dispose()
                border_barcode.Dispose()
                _label.Dispose()
                If _barcode IsNot Nothing Then _barcode.Dispose()
            End Try
        End Function

        'Send a rendered label image to the printer
        Private Function Print(ByVal filename As String, ByVal printerpath As String) As Boolean
            Try
                Dim rootPath As String = System.Web.Hosting.HostingEnvironment.MapPath("~/")
                ' The printer name is set on the shared document on every call.
                labelToPrint.PrinterSettings.PrinterName = printerpath
                ' imageFile must be set before Print, because Print runs the whole job at once:
                ' PrintPage draws this file and EndPrint deletes it before Print returns.
                imageFile = rootPath & "Content/Labels/" & filename
                labelToPrint.Print()
                Return True
            Catch ex As Exception
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                ' After logging, the exception is rethrown, so PrintLabels stops and reports it;
                ' the method otherwise returns True.
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Draws the saved label image as a single page at offset 5,5, sized from its pixel count
        ''' and the chosen dpi.
        ''' </summary>
        Private Sub Label_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs) Handles labelToPrint.PrintPage
            Try
                Using img As Bitmap = CType(Image.FromFile(imageFile), Bitmap)
                    Dim screenDpi As Double = 96
                    Dim printerDpi As Double = 203
                    If Not scaleImage Then
                        printerDpi = 130
                    End If
                    ' SetResolution only changes the stored dpi; the drawn size comes from the
                    ' calculation below.
                    img.SetResolution(CSng(printerDpi), CSng(printerDpi))
                    ' Pixels are scaled by 96 over the dpi. Example: a 608×304 image at 203 dpi is
                    ' drawn 288×144 (from 287.53 and 143.76); at 130 dpi the same width becomes
                    ' about 449.
                    Dim imageWidth As Double = img.Width * (screenDpi / printerDpi)
                    Dim imageHeight As Double = img.Height * (screenDpi / printerDpi)
                    Dim location As New Point(5, 5)
                    Dim rect As New Rectangle(location, New Size(CInt(imageWidth), CInt(imageHeight)))
                    e.Graphics.DrawImage(img, rect)
                End Using
            Catch ex As Exception
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                ' The job is cancelled when the image cannot be loaded or drawn, after the error
                ' is logged.
                e.Cancel = True
            End Try
            ' Each job prints exactly one page.
            e.HasMorePages = False
        End Sub

        ''' <summary>
        ''' Runs when a job ends and deletes its image, so Content/Labels holds only files being
        ''' printed; a failed delete is logged, not thrown.
        ''' </summary>
        Private Sub Label_EndPrint() Handles labelToPrint.EndPrint
            Try
                System.IO.File.Delete(imageFile)
            Catch ex As Exception
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Renders the report named after labelType on the report server as PDF bytes, passing the
        ''' record id and the site's base URL as its two parameters.
        ''' </summary>
        Private Function GetLabelBytes(ByVal Id As Integer, ByVal labelType As Label.LabelTypes) As Byte()
            Dim ReportViewer1 As New Microsoft.Reporting.WebForms.ReportViewer
            Dim parameters(1) As Microsoft.Reporting.WebForms.ReportParameter

            Dim reportFormat As String = "PDF"
            Dim deviceInfo As String = ""
            Dim mimeType As String = "application/pdf"
            Dim reportEncoding As String = ""
            Dim fileName As String = System.Guid.NewGuid().ToString & labelType.ToString & ".pdf"
            Dim extension As String = "pdf"
            Dim streams As String() = Nothing
            Dim warnings As Microsoft.Reporting.WebForms.Warning() = Nothing

            Using ctx As New ApplicationDbContext
                ReportViewer1.ProcessingMode = Microsoft.Reporting.WebForms.ProcessingMode.Remote
                ' The server URL is the REPORTSLST setting with the web-service endpoint path
                ' removed, which leaves the server base.
                ReportViewer1.ServerReport.ReportServerUrl = New Uri(ctx.GetAppSetting("REPORTSLST").Replace("/reportservice2010.asmx", ""))
                ' The report path is LABELSDIR followed by the enum name, for example CDOrder for
                ' LabelTypes.CDOrder, so each label type needs a report with exactly that name.
                ReportViewer1.ServerReport.ReportPath = ctx.GetAppSetting("LABELSDIR") & labelType.ToString

                parameters(0) = New Microsoft.Reporting.WebForms.ReportParameter("ID", Id)
                Try
                    ' The base URL is built from the current request's scheme, host and port plus
                    ' the application root.
                    parameters(1) = New Microsoft.Reporting.WebForms.ReportParameter("PTSURL", Request.Url.GetLeftPart(UriPartial.Authority) & Url.Content("~"))
                Catch
                    ' When the request cannot supply the URL, the URL setting is used instead,
                    ' with a trailing slash appended if missing, so both forms end in one.
                    parameters(1) = New Microsoft.Reporting.WebForms.ReportParameter("PTSURL", If(ctx.GetAppSetting("URL").EndsWith("/"), ctx.GetAppSetting("URL"), ctx.GetAppSetting("URL") & "/"))
                End Try

                ReportViewer1.ServerReport.SetParameters(parameters)
                Try
                    ' A rendering failure is passed on to the caller with its error detail.
                    Return ReportViewer1.ServerReport.Render(reportFormat, deviceInfo, mimeType, reportEncoding, extension, streams, warnings)
                Catch
                    Throw
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Returns a label as a PDF file for the browser, with its content taken from
        ''' GetLabelBytes.
        ''' </summary>
        <System.Web.Mvc.HttpGet>
        Function GetLabelSrc(ByVal Id As Integer, ByVal labelType As Label.LabelTypes) As ActionResult

            Dim ReportViewer1 As New Microsoft.Reporting.WebForms.ReportViewer
            Dim parameters(1) As Microsoft.Reporting.WebForms.ReportParameter

            Dim fileName As String = System.Guid.NewGuid().ToString & labelType.ToString & ".pdf"

            Using ctx As New ApplicationDbContext
                ReportViewer1.ProcessingMode = Microsoft.Reporting.WebForms.ProcessingMode.Remote

                Dim ps = New System.Drawing.Printing.PageSettings()
                ps.Margins = New Margins(0, 0, 0, 0)
                ps.Landscape = False
                ' Width 307 and height 149 match the PaperSize set on the PDF's print settings
                ' below.
                ps.PaperSize = New System.Drawing.Printing.PaperSize() With {.Height = 149, .Width = 307}

                ReportViewer1.SetPageSettings(ps)
                ReportViewer1.ServerReport.ReportServerUrl = New Uri(ctx.GetAppSetting("REPORTSLST").Replace("/reportservice2010.asmx", ""))
                ReportViewer1.ServerReport.ReportPath = ctx.GetAppSetting("LABELSDIR") & labelType.ToString

                parameters(0) = New Microsoft.Reporting.WebForms.ReportParameter("ID", Id)
                parameters(1) = New Microsoft.Reporting.WebForms.ReportParameter("PTSURL", Request.Url.GetLeftPart(UriPartial.Authority) & Url.Content("~"))

                ReportViewer1.ServerReport.SetParameters(parameters)
                Try
                    ' The PDF is fetched through GetLabelBytes; its print settings are set to a
                    ' zero-margin 307 by 149 page, and the document is then saved to memory and
                    ' returned as application/pdf.
                    Using doc As Spire.Pdf.PdfDocument = New Spire.Pdf.PdfDocument(GetLabelBytes(Id, labelType))

                        Dim ps0 As Spire.Pdf.Print.PdfPrintSettings = doc.PrintSettings
                        ps0.PrintController = New StandardPrintController()
                        ' FitSize scales each page to the paper size.
                        ps0.SelectSinglePageLayout(Spire.Pdf.Print.PdfSinglePageScalingMode.FitSize, False)
                        ps0.Landscape = False
                        ps0.PaperSize = New PaperSize("PTSLabel", 307, 149)
                        ps0.SetPaperMargins(0, 0, 0, 0)

                        Dim pdfStream As MemoryStream = New MemoryStream()

                        ' Saving writes the whole document to the stream, and ToArray copies all
                        ' of its bytes whatever the stream position.
                        doc.SaveToStream(pdfStream, Spire.Pdf.FileFormat.PDF)

                        Dim result = New FileContentResult(pdfStream.ToArray(), "application/pdf")

                        Return result
                    End Using
                Catch ex As Exception
                    ' Any failure while loading or saving the PDF is logged and returns a server error.
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Return New System.Web.Mvc.HttpStatusCodeResult(System.Net.HttpStatusCode.InternalServerError)
                End Try
            End Using

        End Function

    End Class
End Namespace
