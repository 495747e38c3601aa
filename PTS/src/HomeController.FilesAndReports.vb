Imports PTSModels
Imports Microsoft
Imports Microsoft.AspNet.Identity
Imports Elmah
Imports zxing
Imports zxing.common
Imports zxing.QrCode
Imports System.DirectoryServices.AccountManagement
Imports System.Web
Imports System.Web.Mvc
Imports Rotativa
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports PagedList
Imports System.Data.Entity
Imports Microsoft.Reporting.WebForms
Imports System.Net
Imports System.IO
Imports System.Web.Configuration
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Web.UI

Partial Public Class HomeController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Builds an HTML fragment of img tags, one for each name in the comma-separated ReportList of
    ''' the user's homepage tab, so the browser fetches every report image from GetSSRSPNG in its
    ''' own request. A null ReportList returns an alert block instead. An empty string is not null,
    ''' so it still splits into one empty name and yields one img tag.
    ''' </summary>
    Function LoadReports(ByVal UserViewID As Integer) As ActionResult
        Dim ReportProfile As UserView = Nothing
        Dim ReportList As String = ""
        Dim tmplist As String = ""

        Using db As New ApplicationDbContext
            ' ReportProfile is kept outside the Using block because its HomepageTabID is read
            ' again while the tags are built.
            ReportProfile = db.GetUserView(User.Identity.GetUserId, UserViewID)
            ReportList = ReportProfile.HomepageTab.ReportList

        End Using

        If Not IsNothing(ReportList) Then
            Dim reports() As String
            ' Split keeps any spaces around each name, so "Daily, Weekly" gives "Daily" and "
            ' Weekly", and each is placed into the query string unchanged.
            reports = ReportList.Split(",")

            For i = 0 To reports.Count - 1
                Dim report As String = reports(i)
                ' The tab id and report name travel in the query string. GetSSRSPNG takes the user
                ' id for its report query from the signed-in identity.
                tmplist += "<img src='home/GetSSRSPNG?homepagetabid=" & ReportProfile.HomepageTabID & "&reportname=" & report & "&userid=" & User.Identity.GetUserId & "'>"

            Next

        Else
            Return Content("<div class='alert alert-danger' role='alert'>PTS was not able to load reports. Please see the WIKI entry at <a href='https://docs.example/Wiki/index.php?title=Zero_Reports_Available'>https://docs.example/Wiki/index.php?title=Zero_Reports_Available</a> for troubleshooting information.</div>")
        End If

        ' Sent as text/html so the caller can insert the tags straight into the tab.
        Return Content(tmplist, "text/html")
    End Function

    ''' <summary>
    ''' Loads the delivery manifest DataSet for the tab behind the given user view and renders it
    ''' with the deliveryRunSheet view. The COMPANY app setting goes to the view as the organisation
    ''' name, and a DataSet holds its rows itself, so the view can render it after DB is disposed.
    ''' </summary>
    Function PrintDeliveryManifest(ByVal UserViewID As Integer) As ActionResult
        Using DB As New ApplicationDbContext
            Dim ReportProfile As UserView = DB.GetUserView(User.Identity.GetUserId(), UserViewID)
            Dim ds As DataSet = DB.GetDeliveryManifest(ReportProfile.HomepageTabID, User.Identity.GetUserId)
            ViewBag.organisation = DB.GetAppSetting("COMPANY")
            Return View("deliveryRunSheet", ds)
        End Using
    End Function

    ''' <summary>
    ''' Stores the first posted file as an attachment of the prescription, but only for users whose
    ''' ATTACHMENTS claim is ADMIN. It then returns the refreshed attachment list with delete
    ''' enabled. A request with no file gives 404, any exception is logged and gives 400, and any
    ''' other claim value gives 401.
    ''' </summary>
    <HttpPost>
    Function UploadFileToPrescription(ByVal PrescriptionID As Integer) As ActionResult
        Using db As New ApplicationDbContext
            Dim CurrentUser As PTSUser = db.GetUserDetails(User.Identity.GetUserId, False)
            If db.GetUserClaimValue(CurrentUser, "ATTACHMENTS") = "ADMIN" Then
                Try
                    If (Request.Files.Count > 0) Then
                        Dim attachment As New PrescriptionAttachment
                        attachment.PrescriptionID = PrescriptionID
                        attachment.PTSUserID = User.Identity.GetUserId
                        attachment.DateAdded = DateTime.Now
                        Dim data As Byte()
                        Using aBinaryReader As BinaryReader = New BinaryReader(Request.Files(0).InputStream)
                            ' ReadBytes asks for exactly ContentLength bytes and returns fewer
                            ' only if the stream ends first.
                            data = aBinaryReader.ReadBytes(Request.Files(0).ContentLength)
                        End Using
                        attachment.FileName = Request.Files(0).FileName
                        attachment.Data = data
                        attachment.MimeType = Request.Files(0).ContentType
                        db.PrescriptionAttachments.Add(attachment)
                        ' Saved before the list is re-queried so the new attachment appears in the
                        ' returned partial.
                        db.SaveChanges()
                        ViewBag.CanDeleteAttachments = True
                        Return PartialView("AttachmentsList", db.GetPrescriptionDetails(PrescriptionID, "", True).Attachments)
                    Else
                        Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
                    End If

                Catch ex As Exception
                    Try
                        ' The logging call is wrapped so that a failure inside Elmah cannot
                        ' replace the 400 response below.
                        ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch ext As Exception
                    End Try
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End Try

            Else
                Return New HttpStatusCodeResult(HttpStatusCode.Unauthorized)
            End If
        End Using

    End Function

    ''' <summary>
    ''' Serves the stored bytes under their saved MIME type when the user's ATTACHMENTS claim is any
    ''' value other than NONE, ADMIN included. A NONE claim returns Nothing, which MVC turns into an
    ''' empty response.
    ''' </summary>
    Function LoadFile(ByVal PrescriptionAttachmentID As Integer) As FileResult
        Using db As New ApplicationDbContext
            Dim attachment As PrescriptionAttachment = db.GetFile(PrescriptionAttachmentID)
            Dim CurrentUser As PTSUser = db.GetUserDetails(User.Identity.GetUserId, False)
            If db.GetUserClaimValue(CurrentUser, "ATTACHMENTS") <> "NONE" Then
                Return File(attachment.Data, attachment.MimeType)
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Deletes one attachment and returns the attachments still on its prescription. The claim is
    ''' checked first, so a non-admin gets 401 even for an unknown id, while an admin asking for an
    ''' unknown id gets 404.
    ''' </summary>
    <HttpPost>
    Function DeleteFile(ByVal PrescriptionAttachmentID As Integer) As ActionResult
        Using db As New ApplicationDbContext
            Dim CurrentUser As PTSUser = db.GetUserDetails(User.Identity.GetUserId, False)
            Dim attachment As PrescriptionAttachment = db.PrescriptionAttachments.Where(Function(a) a.PrescriptionAttachmentID = PrescriptionAttachmentID).FirstOrDefault
            If db.GetUserClaimValue(CurrentUser, "ATTACHMENTS") = "ADMIN" Then
                If Not IsNothing(attachment) Then
                    ' The prescription id is taken before the delete so the remaining list can
                    ' still be fetched after SaveChanges.
                    Dim PrescriptionID As Integer = attachment.PrescriptionID
                    db.Entry(attachment).State = EntityState.Deleted
                    db.SaveChanges()
                    ViewBag.CanDeleteAttachments = True
                    Return PartialView("AttachmentsList", db.GetPrescriptionDetails(PrescriptionID, "", True).Attachments)
                Else
                    Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
                End If
            Else
                Return New HttpStatusCodeResult(HttpStatusCode.Unauthorized)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Renders one SSRS report through URL access, using the REPORTSUSR, REPORTSPWD and REPORTSDOM
    ''' settings as credentials, and stacks its pages into a single PNG. Any failure is logged to
    ''' Elmah and returns Nothing, which gives an empty response, so the matching img from
    ''' LoadReports shows no picture.
    ''' </summary>
    Public Function GetSSRSPNG(homepagetabid As String, reportname As String, userid As String) As ActionResult
        Dim imgPNG As Bitmap = Nothing
        Dim finalBitmap As Bitmap = Nothing
        Try
            Dim RSDir As String
            Dim RSSSRS As String
            Dim rmax As String
            Dim usr As String = ""
            Dim pwd As String = ""
            Dim dom As String = ""
            Using db As New ApplicationDbContext
                RSDir = db.GetAppSetting("REPORTSDIR")
                ' Turns the web-service endpoint into the URL-access prefix: if REPORTSLST ends in
                ' /reportservice2010.asmx and REPORTSDIR is /PTS, the result ends in ?/PTS/
                ' instead, ready for the report path.
                RSSSRS = db.GetAppSetting("REPORTSLST").Replace("/reportservice2010.asmx", "?" + RSDir + "/")
                rmax = db.GetAppSetting("REPORTMAX")
                usr = db.GetAppSetting("REPORTSUSR")
                pwd = db.GetAppSetting("REPORTSPWD")
                dom = db.GetAppSetting("REPORTSDOM")
            End Using


            'SSRS Render URL Format: https://<Server>/ReportServer?<Path>/<Report><EncodedParameters>&rs:Command=Render

            Dim currentUserId As String = User.Identity.GetUserId
            ' Each path segment is escaped on its own and the slashes are kept, so "Runs/Daily
            ' Run" becomes "Runs/Daily%20Run". A null name becomes an empty path.
            Dim reportPath As String = String.Join("/", If(reportname, "").Split("/"c).Select(Function(s) Uri.EscapeDataString(s)))
            ' homepageTabID and userID are passed as report parameters and REPORTMAX as topn. The
            ' IMAGE renderer can return several pages as frames of one image, which the loops
            ' below read.
            Dim reportRequest As WebRequest = WebRequest.Create(RSSSRS & reportPath & "&rc:Toolbar=false&rc:Parameters=False&homepageTabID=" & Uri.EscapeDataString(If(homepagetabid, "")) & "&forceUpdate=true&userID=" & Uri.EscapeDataString(If(currentUserId, "")) & "&CountOnly=false&topn=" & rmax & "&rs:Command=Render&ReportCriteria=filter&ShowFooter=false&rs:Format=IMAGE")
            reportRequest.Credentials = New NetworkCredential(usr, pwd, dom)
            Using responseStream As IO.Stream = reportRequest.GetResponse().GetResponseStream()
                imgPNG = DirectCast(Image.FromStream(responseStream), Bitmap)

                ' Combine multi-pages to one image.
                Dim pageCount As Integer = imgPNG.GetFrameCount(Drawing.Imaging.FrameDimension.Page)

                ' First pass measures the canvas: heights are summed and the widest page wins.
                ' Pages of 800x1000 and 820x600 give an 820x1600 bitmap.
                Dim totalHeight As Integer = 0
                Dim maxWidth As Integer = 0
                For i As Integer = 0 To pageCount - 1
                    imgPNG.SelectActiveFrame(Drawing.Imaging.FrameDimension.Page, i)
                    totalHeight += imgPNG.Height
                    maxWidth = Math.Max(maxWidth, imgPNG.Width)
                Next

                ' A new Bitmap starts fully transparent, so pages narrower than maxWidth leave a
                ' transparent strip on their right.
                finalBitmap = New Bitmap(maxWidth, totalHeight)

                Dim verticalPosition As Integer = 0

                ' Second pass draws each frame directly under the previous one, with the offset
                ' growing by each page's height.
                For i As Integer = 0 To pageCount - 1
                    imgPNG.SelectActiveFrame(Drawing.Imaging.FrameDimension.Page, i)
                    EmbedBitmap(imgPNG, finalBitmap, verticalPosition)
                    verticalPosition += imgPNG.Height
                Next
            End Using

            ' Save final PNG image file.
            Using ms As New MemoryStream()
                finalBitmap.Save(ms, Drawing.Imaging.ImageFormat.Png)
                ' ToArray copies the bytes out, so the stream can close. The Finally block
                ' disposes both bitmaps once the result holding that array is built.
                Return File(ms.ToArray, "image/png")
            End Using
        Catch ex As Exception
            ErrorSignal.FromCurrentContext.Raise(ex)
            Return Nothing
        Finally
            If imgPNG IsNot Nothing Then imgPNG.Dispose()
            If finalBitmap IsNot Nothing Then finalBitmap.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Draws the active frame at (0, VerticalPosition) at its own pixel size. Source and
    ''' destination rectangles are the same size, so nothing is scaled. A fresh Graphics is created
    ''' for each page and disposed after drawing.
    ''' </summary>
    Private Sub EmbedBitmap(ByVal SourceBitmap As Bitmap, ByRef DestinationBitmap As Bitmap, ByVal VerticalPosition As Integer)
        Dim sourceRect As Rectangle = New Rectangle(New Point(0, 0), New Size(SourceBitmap.Width, SourceBitmap.Height))
        Dim destinationRect As Rectangle = New Rectangle(New Point(0, VerticalPosition), New Size(SourceBitmap.Width, SourceBitmap.Height))
        Using grphcs As Graphics = Graphics.FromImage(DestinationBitmap)
            grphcs.DrawImage(SourceBitmap, destinationRect, sourceRect, GraphicsUnit.Pixel)
        End Using
    End Sub


End Class
