Imports System.Drawing
Imports System.IO
Imports System.Web.Mvc
Imports PTS.Controllers

''' <summary>
''' Labels: the label page, barcode images, the label PDF and printing to the CUPS queue of stubs/Printer
''' (CD form labels from the report server stand-in, HTML through HTMLPrinter).
''' </summary>
<Collection("Database")>
Public Class LabelTests
    ''' <summary>
    ''' Folder where the stub printer writes one file per job sent to the PTS_LABELS queue: under
    ''' PTS_PRINTER_DIR when that variable is set, otherwise under /var/spool/pts-printers. Jobs and
    ''' JobsSince read it to see what a print produced.
    ''' </summary>
    Private Shared ReadOnly Queue As String = Path.Combine(If(Environment.GetEnvironmentVariable("PTS_PRINTER_DIR"), "/var/spool/pts-printers"), "PTS_LABELS")

    ''' <summary>
    ''' Signs in as the admin before building each controller, so every action these tests call runs
    ''' as that user. Several tests take a fresh controller for each call rather than reusing one.
    ''' </summary>
    Private Shared Function Labels() As LabelController
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
        Return DatabaseFixture.Prepare(New LabelController())
    End Function

    ''' <summary>A prescription for Ann Smith on ward 1, of a copy of type 1 with the given label style.</summary>
    Friend Shared Function NewPrescription(style As PrescriptionType.LabelStyles, Optional printerId As Integer = 2) As Integer
        ' Adding the untracked copy of type 1 inserts it as another row instead of changing type
        ' 1. SaveChanges then fills t.PrescriptionTypeID with the new row's id, which the
        ' prescription insert below uses for both its current and original type.
        Using db As New ApplicationDbContext
            Dim t = db.PrescriptionTypes.AsNoTracking().First(Function(p) p.PrescriptionTypeID = 1)
            t.LabelStyle = style
            t.PrintLabels = 1
            db.PrescriptionTypes.Add(t)
            db.SaveChanges()
            db.Database.ExecuteSqlCommand("INSERT INTO Prescriptions (Created, Requested, TargetCompletionTime, FixedCompletionTime, Status, OriginalDispensaryId, DispensaryId, PrinterId, PrescriptionTypeId, OriginalPrescriptionTypeId, OriginatingWardId, CurrentWardId) VALUES (NOW(), NOW(), NOW(), 0, 0, 1, 1, @p0, @p1, @p1, 1, 1)", printerId, t.PrescriptionTypeID)
            ' Takes the newest id as the one just inserted. This holds only while nothing else
            ' inserts a prescription in between; the shared "Database" collection keeps xUnit from
            ' running these tests side by side.
            Dim id = db.Database.SqlQuery(Of Integer)("SELECT MAX(PrescriptionID) FROM Prescriptions").First()
            db.Database.ExecuteSqlCommand("INSERT INTO Patients (PrescriptionId, Title, Gender, NoOfItems, NoOfItemsDispensed, Forename, FamilyName, LocalID) VALUES (@p0, 0, 0, 1, 0, 'Ann', 'Smith', 'H123456')", id)
            Return id
        End Using
    End Function

    ''' <summary>The job files in the queue's folder.</summary>
    Friend Shared Function Jobs() As String()
        ' Lists every file present, including jobs left by earlier tests. Callers therefore
        ' compare against a snapshot taken before printing.
        Return Directory.GetFiles(Queue)
    End Function

    ''' <summary>The job files the queue's folder gets beside those given, waiting up to 30 s for that many.</summary>
    Friend Shared Function JobsSince(before As String(), count As Integer) As String()
        ' Polls 60 times at 500 ms, about 30 s in all, and stops early once count new files are
        ' there. On timeout it returns whatever it found, fewer than count, so the caller's length
        ' assertion is what fails.
        Dim found As String() = {}
        For i = 1 To 60
            found = Jobs().Except(before).ToArray()
            If found.Length >= count Then Exit For
            Threading.Thread.Sleep(500)
        Next
        Return found
    End Function

    ''' <summary>
    ''' Assert.IsType fails the test when the action gave no image. ZXing's Decode returns Nothing
    ''' when it finds no barcode in the bitmap, so a bad image surfaces as a null reference in the
    ''' caller.
    ''' </summary>
    Private Shared Function Decode(result As ActionResult) As ZXing.Result
        Using bmp As New Bitmap(New MemoryStream(Assert.IsType(Of FileContentResult)(result).FileContents))
            Return New ZXing.BarcodeReader().Decode(bmp)
        End Using
    End Function

    <Fact>
    Public Sub TheLabelPageCarriesItsTypesDataAndPrinter()
        Dim controller = Labels()
        ' For a PTSUser label, DataId carries the user id, and the page model gets that user as
        ' AdditionalData and printer 2 as Printer.
        Dim view = Assert.IsType(Of ViewResult)(controller.Index(New Label With {.LabelType = Label.LabelTypes.PTSUser, .DataId = DatabaseFixture.AdminId, .PrinterID = 2, .UseQRCode = True}))
        Dim lbl = Assert.IsType(Of Label)(view.Model)
        Assert.Equal("admin", Assert.IsAssignableFrom(Of PTSUser)(lbl.AdditionalData).UserName)
        Assert.Equal("PTS_LABELS", lbl.Printer.Path)
        Assert.Equal("Demo Hospital Pharmacy", controller.ViewBag.Company)
        Dim pres = NewPrescription(PrescriptionType.LabelStyles.Normal)
        ' For a prescription label, DataId is the prescription id as a string, and AdditionalData
        ' becomes the prescription with its patients loaded.
        lbl = DirectCast(Labels().Index(New Label With {.LabelType = Label.LabelTypes.PrescriptionLabel, .DataId = CStr(pres), .PrinterID = 2}), ViewResult).Model
        Assert.Equal("Smith", Assert.IsAssignableFrom(Of Prescription)(lbl.AdditionalData).Patients.Single().FamilyName)
        ' LocalPrint does not print. It redirects to Index, passing DataId through and the last
        ' argument (7 here) as AdditionalDataId.
        Dim local = Assert.IsType(Of RedirectToRouteResult)(Labels().LocalPrint(Label.LabelTypes.Bag, "3", 1, True, 7))
        Assert.Equal("Index", local.RouteValues("action"))
        Assert.Equal("3", local.RouteValues("DataId"))
        Assert.Equal(7, local.RouteValues("AdditionalDataId"))
    End Sub

    <Fact>
    Public Sub BarcodeImagesHaveTheAskedSizeAndDecodeToTheirText()
        ' The QR code is asked for at 120 by 120, so the argument order cannot be seen from the
        ' size check.
        Dim qr = Labels().GetQRCode("PTS:42", 120, 120)
        Assert.Equal("image/bmp", DirectCast(qr, FileContentResult).ContentType)
        Using bmp As New Bitmap(New MemoryStream(DirectCast(qr, FileContentResult).FileContents))
            Assert.Equal(New Size(120, 120), bmp.Size)
        End Using
        Assert.Equal("PTS:42", Decode(qr).Text)
        Assert.Equal(ZXing.BarcodeFormat.QR_CODE, Decode(qr).BarcodeFormat)
        ' The 1D code comes back 300 wide and 60 high, so Get1DCode takes the height before the
        ' width.
        Dim oneD = Labels().Get1DCode("H123456", 60, 300)
        Using bmp As New Bitmap(New MemoryStream(DirectCast(oneD, FileContentResult).FileContents))
            Assert.Equal(New Size(300, 60), bmp.Size)
        End Using
        Assert.Equal("H123456", Decode(oneD).Text)
        Assert.Equal(ZXing.BarcodeFormat.CODE_128, Decode(oneD).BarcodeFormat)
        ' What the writers refuse gives no image rather than an error.
        Assert.Null(Labels().GetQRCode("", 120, 120))
        ' Code 128 cannot carry the accented letters, and an empty string cannot be encoded as QR,
        ' so both calls return Nothing.
        Assert.Null(Labels().Get1DCode("Ünïcode", 60, 300))
    End Sub

    <Fact>
    Public Sub CDFormLabelsArePrintedFromTheReportServerToThePrinterQueue()
        Dim pres = NewPrescription(PrescriptionType.LabelStyles.CDForm)
        Dim before = Jobs()
        ' CDForm style sends this label to the report server rather than the HTML path. The
        ' resulting PDF is queued on printer 2, whose path is PTS_LABELS.
        Dim result = Labels().PrintLabels(Label.LabelTypes.PrescriptionLabel, CStr(pres), "", 2, False)
        Assert.True(result.Data.success)
        Dim job = JobsSince(before, 1)
        Assert.Single(job)
        ' The job file holds the PDF exactly as the report server returned it.
        Assert.StartsWith("%PDF", File.ReadAllText(job(0)))
    End Sub

    <Fact>
    Public Sub PrintingToAQueueThatIsNotThereReportsTheError()
        Using db As New ApplicationDbContext
            ' A printer row whose path names no CUPS queue, so the print command itself fails.
            db.Printers.Add(New Printer With {.Description = "Gone", .Path = "NO_SUCH_QUEUE"})
            db.SaveChanges()
            Dim printerId = db.Printers.First(Function(p) p.Path = "NO_SUCH_QUEUE").PrinterID
            Dim result = Labels().PrintLabels(Label.LabelTypes.PrescriptionLabel, CStr(NewPrescription(PrescriptionType.LabelStyles.CDForm, printerId)), "", printerId, False)
            Assert.False(result.Data.success)
            ' The failure comes back in the JSON result, not as an exception. Its text mentions
            ' lp, the CUPS command used to submit the job.
            Assert.Contains("lp", CStr(result.Data.error))
        End Using
    End Sub

    <Fact>
    Public Sub TheLabelPdfComesFromTheReportServer()
        ' The PTSURL parameter is made from the request's application path, which a request made
        ' outside a web host lacks.
        Dim controller = Labels()
        ' Swaps in a context whose request reports "/" as the application path. The rest of the
        ' current HttpContext is kept.
        controller.ControllerContext = New ControllerContext(New AppContext(), controller.ControllerContext.RouteData, controller)
        ' The UrlHelper must be rebuilt from the new request context, or URL building would still
        ' use the old request.
        controller.Url = New UrlHelper(controller.ControllerContext.RequestContext)
        Dim pdf = Assert.IsType(Of FileContentResult)(controller.GetLabelSrc(5, Label.LabelTypes.PrescriptionLabel))
        Assert.Equal("application/pdf", pdf.ContentType)
        ' Checks only the first four bytes, which every PDF file starts with.
        Assert.Equal("%PDF", System.Text.Encoding.ASCII.GetString(pdf.FileContents, 0, 4))
    End Sub

    ''' <summary>The address label shows the patient's address and the note list the text of each note shown on labels.</summary>
    <Fact>
    Public Sub TheAddressAndNoteListLabelsShowTheAddressAndTheNotes()
        Dim pres = NewPrescription(PrescriptionType.LabelStyles.Normal)
        Using db As New ApplicationDbContext
            ' Gives the patient the address the address label must show.
            db.Database.ExecuteSqlCommand("UPDATE Patients SET Address = '12 High Street, Testtown TT1 1AA' WHERE PrescriptionId = @p0", pres)
            ' Copies notes 28 and 29 from the note list onto this prescription with DisplayOnLabel
            ' set, so the note-list label has text to print.
            db.Database.ExecuteSqlCommand("INSERT INTO PrescriptionNotes (PrescriptionID, NoteID, DateRecorded, Text, DisplayOnLabel, DisplayOnTicket, FlagPatient, PatientTextMessageStatus, PatientEMailMessageStatus, WardTextMessageStatus, WardEMailMessageStatus, DispensaryTextMessageStatus, DispensaryEMailMessageStatus) SELECT @p0, NoteID, NOW(), Text, 1, 0, 0, 0, 0, 0, 0, 0, 0 FROM Notes WHERE NoteID IN (28, 29)", pres)
        End Using
        Dim before = Jobs()
        ' Clears the pages kept from earlier renders, so the Single checks below see only this
        ' print's pages.
        SiteViews.Rendered.Clear()
        Assert.True(Labels().PrintLabels(Label.LabelTypes.PrescriptionLabel, CStr(pres), "", 2, False).Data.success)
        ' One print of a Normal-style prescription with an address and label notes queues three
        ' jobs.
        Assert.Equal(3, JobsSince(before, 3).Length)
        ' Exactly one rendered page holds both the surname and the address, and another holds both
        ' note texts.
        Assert.Single(SiteViews.Rendered, Function(page) page.Contains("Smith") AndAlso page.Contains("12 High Street, Testtown TT1 1AA"))
        Assert.Single(SiteViews.Rendered, Function(page) page.Contains("Suspended awaiting information") AndAlso page.Contains("Patient to be contacted"))
    End Sub

    <Fact>
    Public Sub HtmlPrinterPrintsEachLabelAsAJob()
        Dim err As String = ""
        ' With no printer the call returns False and reports the reason through its ByRef err
        ' argument.
        Assert.False(HTMLPrinter.Print("<html></html>", Nothing, err))
        Assert.Equal("Printer not specified", err)
        Dim before = Jobs()
        ' Two elements of class label make two jobs. The HTML is left unclosed and still prints.
        Dim html = "<html><head><style>.label{width:287px;height:144px}</style></head><body><div class='label'>Ward A</div><div class='label'>Ward B</div>"
        ' err is passed as the assertion message, so a failure shows what HTMLPrinter reported.
        Assert.True(HTMLPrinter.Print(html, New Printer With {.Path = "PTS_LABELS"}, err), err)
        Assert.Equal(2, JobsSince(before, 2).Length)
    End Sub

    ''' <summary>
    ''' Wraps the live HttpContext and replaces only Request. Building it needs HttpContext.Current
    ''' to be set.
    ''' </summary>
    Private Class AppContext
        Inherits Web.HttpContextWrapper
        Public Sub New()
            MyBase.New(Web.HttpContext.Current)
        End Sub
        Public Overrides ReadOnly Property Request As Web.HttpRequestBase
            Get
                ' Returns a new AppRequest on each read. This is cheap because AppRequest only
                ' wraps the current request.
                Return New AppRequest()
            End Get
        End Property
    End Class

    Private Class AppRequest
        Inherits Web.HttpRequestWrapper
        Public Sub New()
            MyBase.New(Web.HttpContext.Current.Request)
        End Sub
        Public Overrides ReadOnly Property ApplicationPath As String
            Get
                ' A root application path gives the PTSURL parameter a value in GetLabelSrc.
                Return "/"
            End Get
        End Property
    End Class
End Class
