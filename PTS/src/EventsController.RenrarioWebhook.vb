Imports zxing
Imports System.Web
Imports System.Web.Http
Imports PagedList
Imports PTSModels
Imports System.Web.Http.Description
Imports System.Net
Imports System.Security.Claims
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.Web.Configuration
Imports System.Net.Mail
Imports System.Web.Http.Cors
Imports System.Data.Entity.Core.Objects
Imports System.Web.Http.Results

Partial Public Class EventsController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Handles webhook calls. It gets an access token, fetches the bag or order by id, reads its
    ''' barcode to find the prescription, then posts the note that the prescription type ties to the
    ''' event name. It returns 400 when the token request or the fetch fails, 404 when no
    ''' prescription matches, and 200 otherwise.
    ''' </summary>
    <Description.ApiExplorerSettings(IgnoreApi:=True)>
    <HttpPost>
    Public Function RenrarioEvent(e As RenrarioEvent) As System.Web.Http.IHttpActionResult
        ' Filled by makeWebRequest on every path, and reset before the second request.
        Dim statusCode As Mvc.HttpStatusCodeResult = Nothing
        Dim responseString As String = ""
        Dim pres As Prescription = Nothing
        ' The notes controller is created directly so its PostNote can be called in process, not
        ' through HTTP.
        Dim nc As New PTS.Controllers.API.NotesController

        ' Resources other than bag and order get 200 with no further work.
        If e.resource <> "bag" And e.resource <> "order" Then
            Return Ok()
        End If

        Using db As New ApplicationDbContext
            ' The {MEDID} and {MEDSEC} tokens in this body are replaced with the MEDID and MEDSEC
            ' settings inside makeWebRequest before it is sent.
            If Not makeWebRequest("/auth/token", "POST", statusCode, responseString, New JavaScriptSerializer().Serialize(New With {.grant_type = "client_credentials", .client_id = "{MEDID}", .client_secret = "{MEDSEC}"})) Then
                Return BadRequest()
            End If

            ' The token response is parsed as a JSON dictionary, and only its access_token entry
            ' is used as the Bearer token below.
            Dim renraRioToken As Object = CType(New JavaScriptSerializer().DeserializeObject(responseString), Dictionary(Of String, Object))("access_token")

            statusCode = Nothing

            ' For example, resource "bag" with id 42 requests /api/bags/42. The id is escaped so
            ' it is safe to use as a path segment.
            makeWebRequest("/api/" & If(e.resource = "bag", "bags", "orders") & "/" & Uri.EscapeDataString(Convert.ToString(e.id)), "GET", statusCode, responseString, "", renraRioToken)

            ' When makeWebRequest fails it sets the status to 400 or 404, so a failed fetch also
            ' lands in the Else branch and is logged.
            If statusCode.StatusCode = 200 Then
                ' The barcode is the prescription ID with the PRS$ prefix removed. For example,
                ' PRS$1234 becomes 1234.
                Dim barcode As String = CType(New JavaScriptSerializer().DeserializeObject(responseString), Dictionary(Of String, Object))("barcode").ToString.Replace("PRS$", "")

                pres = db.GetPrescriptionDetails(CInt(barcode), "", False)
                If IsNothing(pres) Then
                    Return NotFound()
                End If
            Else
                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(New Exception("Renrario returned unexpected status code (" & statusCode.StatusCode.ToString & ") when bag/order queried."))
                Catch ex As Exception

                End Try
                Return BadRequest()
            End If

            ' Each event name matches one SendTrigger value. Only the first note of the
            ' prescription type with that trigger is posted, and it is recorded under the ADMIN
            ' barcode. Event names not listed here post nothing and still return 200.
            Select Case e.event
                Case "created"
                    Dim note = pres.PrescriptionType.PrescriptionTypeNotes.Where(Function(n) n.SendTrigger = PrescriptionTypeNote.SendTriggers.RenrarioCreated).FirstOrDefault
                    If Not IsNothing(note) Then
                        nc.PostNote(New PTSAPINote With {.dateRecorded = Date.Now, .NoteId = note.NoteID, .targetId = pres.PrescriptionID, .targetType = TargetTypes.Prescription, .userBarcode = "ADMIN"})
                    End If
                Case "loaded"
                    Dim note = pres.PrescriptionType.PrescriptionTypeNotes.Where(Function(n) n.SendTrigger = PrescriptionTypeNote.SendTriggers.RenrarioLoaded).FirstOrDefault
                    If Not IsNothing(note) Then
                        nc.PostNote(New PTSAPINote With {.dateRecorded = Date.Now, .NoteId = note.NoteID, .targetId = pres.PrescriptionID, .targetType = TargetTypes.Prescription, .userBarcode = "ADMIN"})
                    End If
                Case "collected"
                    Dim note = pres.PrescriptionType.PrescriptionTypeNotes.Where(Function(n) n.SendTrigger = PrescriptionTypeNote.SendTriggers.RenrarioCollected).FirstOrDefault
                    If Not IsNothing(note) Then
                        nc.PostNote(New PTSAPINote With {.dateRecorded = Date.Now, .NoteId = note.NoteID, .targetId = pres.PrescriptionID, .targetType = TargetTypes.Prescription, .userBarcode = "ADMIN"})
                    End If
                Case "updated"
                    Dim note = pres.PrescriptionType.PrescriptionTypeNotes.Where(Function(n) n.SendTrigger = PrescriptionTypeNote.SendTriggers.RenrarioUpdated).FirstOrDefault
                    If Not IsNothing(note) Then
                        nc.PostNote(New PTSAPINote With {.dateRecorded = Date.Now, .NoteId = note.NoteID, .targetId = pres.PrescriptionID, .targetType = TargetTypes.Prescription, .userBarcode = "ADMIN"})
                    End If
                Case "removed"
                    Dim note = pres.PrescriptionType.PrescriptionTypeNotes.Where(Function(n) n.SendTrigger = PrescriptionTypeNote.SendTriggers.RenrarioRemoved).FirstOrDefault
                    If Not IsNothing(note) Then
                        nc.PostNote(New PTSAPINote With {.dateRecorded = Date.Now, .NoteId = note.NoteID, .targetId = pres.PrescriptionID, .targetType = TargetTypes.Prescription, .userBarcode = "ADMIN"})
                    End If
                Case "cancelled"
                    Dim note = pres.PrescriptionType.PrescriptionTypeNotes.Where(Function(n) n.SendTrigger = PrescriptionTypeNote.SendTriggers.RenrarioCancelled).FirstOrDefault
                    If Not IsNothing(note) Then
                        nc.PostNote(New PTSAPINote With {.dateRecorded = Date.Now, .NoteId = note.NoteID, .targetId = pres.PrescriptionID, .targetType = TargetTypes.Prescription, .userBarcode = "ADMIN"})
                    End If
            End Select

            Return Ok()
        End Using
    End Function


    ''' <summary>
    ''' Registers this application's RenrarioEvent endpoint as the webhook target. It returns 200
    ''' only when the PUT gets a 200 status.
    ''' </summary>
    <Description.ApiExplorerSettings(IgnoreApi:=True)>
    <HttpGet>
    Public Function RegisterRenrarioWebhook() As System.Web.Http.IHttpActionResult
        Dim statusCode As Mvc.HttpStatusCodeResult = Nothing
        Dim responseString As String = ""

        Using db As New ApplicationDbContext
            makeWebRequest("/auth/token", "POST", statusCode, responseString, New JavaScriptSerializer().Serialize(New With {.grant_type = "client_credentials", .client_id = "{MEDID}", .client_secret = "{MEDSEC}"}))

            Dim renraRioToken As Object = CType(New JavaScriptSerializer().DeserializeObject(responseString), Dictionary(Of String, Object))("access_token")

            statusCode = Nothing

            ' The callback URL is the URL app setting followed by the route of RenrarioEvent.
            makeWebRequest("/api/webhook", "PUT", statusCode, responseString, "{""url"":""" & db.GetAppSetting("URL") & "/api/events/renrarioevent""}", renraRioToken)

            ' A failed token request leaves no usable token, and the PUT then fails and is logged
            ' here.
            If statusCode.StatusCode = 200 Then
                Return Ok()
            Else
                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(New Exception("Renrario returned unexpected status code (" & statusCode.StatusCode.ToString & ") when registering webhook."))
                Catch ex As Exception

                End Try
                Return BadRequest()
            End If
        End Using
    End Function


    ''' <summary>
    ''' Sends one HTTP request to the MEDURL setting plus the given path, and passes back the body
    ''' and status through ByRef. It returns True only when a response was read. Missing settings
    ''' give 400 and False, and any exception gives 404 and False.
    ''' </summary>
    Private Function makeWebRequest(URL As String, type As String, ByRef statusCodeResult As Mvc.HttpStatusCodeResult, ByRef responseString As String, Optional ByVal body As String = "", Optional ByVal token As String = "", Optional contentType As String = "application/json") As Boolean
        Try
            ' ServicePointManager is process wide, so this sets TLS 1.2 for every later request in
            ' the process.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim medURL, medID, medSec As String
            Using db As New PTSModels.ApplicationDbContext
                medURL = db.GetAppSetting("MEDURL")
                medID = db.GetAppSetting("MEDID")
                medSec = db.GetAppSetting("MEDSEC")
            End Using

            ' All three settings are needed. If any is Nothing, nothing is sent.
            If IsNothing(medID) Or IsNothing(medSec) Or IsNothing(medURL) Then
                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(New Exception("No Renrario id and/or secret found"))
                Catch ex As Exception

                End Try
                statusCodeResult = New Mvc.HttpStatusCodeResult(HttpStatusCode.BadRequest)
                Return False
            End If

            Dim req As System.Net.WebRequest = System.Net.WebRequest.Create(medURL & URL)
            req.Method = type
            req.ContentType = contentType
            ' An empty token sends no Authorization header, which is how the token request itself
            ' goes out.
            If token <> "" Then
                req.PreAuthenticate = True
                req.Headers.Add("Authorization", "Bearer " & token)
            End If

            ' Only POST and PUT write a body. For GET the body argument is ignored.
            If type = "POST" Or type = "PUT" Then
                Dim stm As Stream = req.GetRequestStream()
                Dim stmw As New StreamWriter(stm)
                ' The credential tokens in the body are replaced with the real settings only here,
                ' just before the body is written.
                stmw.Write(body.Replace("{MEDID}", medID).Replace("{MEDSEC}", medSec))
                stmw.Flush()
                stmw.Close()
                stm.Close()
            End If

            ' With HttpWebRequest, a 4xx or 5xx status throws a WebException here, so those
            ' statuses end in the Catch branch as 404.
            Using resp As WebResponse = req.GetResponse()
                Using respStream As Stream = resp.GetResponseStream()
                    Using reader As New StreamReader(respStream)
                        responseString = reader.ReadToEnd()
                    End Using
                End Using

                ' The status comes from the response object itself, so a 2xx other than 200 is
                ' passed back as it is.
                statusCodeResult = New Mvc.HttpStatusCodeResult(CType(resp, System.Net.HttpWebResponse).StatusCode)
            End Using
            Return True
        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            Catch

            End Try
            ' 404 is used for every caught failure, whatever the real cause.
            statusCodeResult = New Mvc.HttpStatusCodeResult(HttpStatusCode.NotFound)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Holds one HttpContext reference in a settable property.
    ''' </summary>
    Private Class WorkerState
        Public Property HttpContextReference As System.Web.HttpContext
    End Class


End Class
