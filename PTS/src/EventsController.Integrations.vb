' Holds the prescription integration helpers of the events API controller: recomputing target
' completion and delivery times with suspension time added, building MVC controllers and rendering
' views to strings outside the normal request pipeline, pushing a prescription's first patient and
' an order to a remote REST service, and sending HL7 order messages to configured receivers over
' MLLP. RenderViewToString needs a ControllerContext such as the one CreateController attaches to
' the controller it returns. The integration and time methods catch their own errors and log them
' through Elmah instead of throwing, so callers get no failure signal. Each database-backed method
' opens and disposes its own ApplicationDbContext.
Imports System.Data.Entity
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports PTSModels
Imports System.Web.Http.Results
Imports HL7Models
Imports MohammadYounes.Owin.Security.MixedAuth
Imports NHapi.Base
Imports NHapi.Base.Model
Imports NHapi.Base.Parser
Imports NHapi.Model
Imports NHapi.Model.V27
Imports System.Security.Principal
Imports System.Web.Mvc
Imports System.IO
Imports Newtonsoft.Json
Imports NHapi
Imports NHapiTools.Base.Net
Imports System.Web.Script.Serialization

Partial Public Class EventsController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Changes the passed prescription's target times in place. Nothing happens unless the
    ''' prescription has started and its completion time is not fixed. Each note recorded after the
    ''' start adds suspended minutes, capped by that note's SuspendDuration; the optional
    ''' suspendDuration is added on top. Errors are logged and leave the prescription as far as it
    ''' got.
    ''' </summary>
    Friend Sub calcPrescriptionTargetCompletionTime(ByRef prescription As PTSModels.Prescription, statusDate As Date, Optional suspendDuration As Integer = 0)
        Try
            If Not IsNothing(prescription.Started) AndAlso Not prescription.FixedCompletionTime Then
                Dim suspendValue As Integer = 0
                Dim prescriptionNotes As List(Of PrescriptionNote) = New List(Of PrescriptionNote)
                If Not IsNothing(prescription.PrescriptionNotes) Then
                    Dim prescriptionStarted = prescription.Started
                    ' Notes recorded at or before the start time are ignored, so pre-start
                    ' suspensions never push the target out.
                    prescriptionNotes = (From d In prescription.PrescriptionNotes Where d.DateRecorded > prescriptionStarted Select d).ToList
                End If
                Dim staticDatetime As DateTime
                Dim interval As Integer = 0

                ' Each note's suspension window closes at the first later event, else at the first
                ' later suspension-type note, else at statusDate. Notes whose SuspendDuration is
                ' zero add nothing, because the interval is capped at that duration.
                For Each Prn As PrescriptionNote In prescriptionNotes
                    ' This takes the first match in the Events collection's order, not a sorted
                    ' minimum. When no event qualifies, FirstEvent holds DateTime's default value,
                    ' which is not later than the note, so the check below falls to the else
                    ' branch.
                    Dim FirstEvent As DateTime = (From P In prescription.Events Where P.Started > Prn.DateRecorded Select P.Started).FirstOrDefault
                    interval = 0
                    Try
                        If FirstEvent > Prn.DateRecorded Then
                            interval = DateDiff(DateInterval.Minute, Prn.DateRecorded, FirstEvent)
                            ' Example: note at 10:00 with SuspendDuration 30 and first later event
                            ' at 10:20 adds 20 minutes; a first later event at 11:00 gives 60,
                            ' capped to 30.
                            If interval > Prn.Note.SuspendDuration Then
                                interval = Prn.Note.SuspendDuration
                            End If
                            suspendValue += interval
                        Else
                            Dim tempdrugNote As List(Of PrescriptionNote)
                            tempdrugNote = prescription.PrescriptionNotes
                            ' Only Suspension and ErrorWithSuspension notes can close the window
                            ' here; other note types recorded later do not.
                            staticDatetime = (From P In tempdrugNote Where P.Note.NoteType = Note.NoteTypes.Suspension Or P.Note.NoteType = Note.NoteTypes.ErrorWithSuspension Where P.DateRecorded > Prn.DateRecorded Select P.DateRecorded).FirstOrDefault
                            If staticDatetime > Prn.DateRecorded Then
                                interval = DateDiff(DateInterval.Minute, Prn.DateRecorded, staticDatetime)
                                If interval > Prn.Note.SuspendDuration Then
                                    interval = Prn.Note.SuspendDuration
                                End If
                                suspendValue += interval
                            Else
                                ' With no later event or suspension note, the window runs to
                                ' statusDate. Example: note at 09:00, SuspendDuration 45,
                                ' statusDate 09:30 adds 30 minutes.
                                staticDatetime = statusDate
                                interval = DateDiff(DateInterval.Minute, Prn.DateRecorded, staticDatetime)
                                If interval > Prn.Note.SuspendDuration Then
                                    interval = Prn.Note.SuspendDuration
                                End If
                                suspendValue += interval
                            End If
                        End If
                    Catch ex As Exception
                        ' A failure on one note is logged and the loop moves to the next note, so
                        ' the total may leave that note out. Elmah logging is wrapped because it
                        ' can fail when no HTTP context exists.
                        Try
                            Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                        Catch ex2 As Exception
                        End Try
                    End Try
                Next
                ' The outer check already requires Started, so this flag in effect picks the start
                ' time or the request time as the base for both targets.
                If prescription.PrescriptionType.RecalculateTargetCompletionTimeOnStart Then
                    If prescription.Started.HasValue Then
                        prescription.TargetCompletionTime = PTSModels.PTSHelpers.CalcTargetDateTime(prescription.Started.GetValueOrDefault, prescription.PrescriptionType, prescription.Dispensary, "TargetCompletionTime")
                        prescription.TargetDeliveryTime = PTSModels.PTSHelpers.CalcTargetDateTime(prescription.Started.GetValueOrDefault, prescription.PrescriptionType, prescription.Dispensary, "TargetDeliveryTime")
                    Else
                        prescription.TargetCompletionTime = PTSModels.PTSHelpers.CalcTargetDateTime(prescription.Requested, prescription.PrescriptionType, prescription.Dispensary, "TargetCompletionTime")
                        prescription.TargetDeliveryTime = PTSModels.PTSHelpers.CalcTargetDateTime(prescription.Requested, prescription.PrescriptionType, prescription.Dispensary, "TargetDeliveryTime")
                    End If
                Else
                    ' Targets are rebuilt from the base time every call before suspensions are
                    ' added, so calling again does not add the same minutes twice.
                    prescription.TargetCompletionTime = PTSModels.PTSHelpers.CalcTargetDateTime(prescription.Requested, prescription.PrescriptionType, prescription.Dispensary, "TargetCompletionTime")
                    prescription.TargetDeliveryTime = PTSModels.PTSHelpers.CalcTargetDateTime(prescription.Requested, prescription.PrescriptionType, prescription.Dispensary, "TargetDeliveryTime")
                End If

                ' Example: a base target of 17:00 with suspendValue 50 and suspendDuration 15
                ' becomes 18:05.
                prescription.TargetCompletionTime = DateAdd(DateInterval.Minute, suspendValue, prescription.TargetCompletionTime)
                prescription.TargetCompletionTime = DateAdd(DateInterval.Minute, suspendDuration, prescription.TargetCompletionTime)
                ' TargetDeliveryTime is nullable and .Value throws when it is unset; the empty
                ' catch then leaves the delivery time alone while the completion time keeps its
                ' adjustment.
                Try
                    prescription.TargetDeliveryTime = DateAdd(DateInterval.Minute, suspendValue, prescription.TargetDeliveryTime.Value)
                    prescription.TargetDeliveryTime = DateAdd(DateInterval.Minute, suspendDuration, prescription.TargetDeliveryTime.Value)

                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            Catch ex2 As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Builds an MVC controller of type T tied to the current request's HttpContext, so it is meant
    ''' to run while a request is in progress. A supplied routeData is changed in place when it
    ''' lacks a controller value.
    ''' </summary>
    Friend Shared Function CreateController(Of T As {System.Web.Mvc.Controller, New})(
Optional ByVal routeData As System.Web.Routing.RouteData = Nothing) As T

        ' Create an instance of the controller class 
        Dim newController As T = Activator.CreateInstance(Of T)()

        ' Create the fake HTTP context. 
        Dim httpContext As System.Web.HttpContextWrapper =
          New System.Web.HttpContextWrapper(System.Web.HttpContext.Current)

        ' Create a controller context with the fake HTTP 
        ' context and an empty route collection. 
        If (routeData Is Nothing) Then
            routeData = New System.Web.Routing.RouteData()
        End If
        ' The view engine finds views through the controller route value, taken from the type
        ' name as it stands, since view folders are found case-sensitively here. Example:
        ' ReportsController gives "Reports".
        If Not routeData.Values.ContainsKey("controller") AndAlso Not routeData.Values.ContainsKey("Controller") Then
            ' Replace removes every occurrence of "Controller" in the type name, not just the
            ' suffix.
            routeData.Values.Add("controller", newController.GetType().
              Name.
              Replace("Controller", ""))
        End If
        ' The context is what lets views, URL helpers and RenderViewToString work on a controller
        ' that the MVC pipeline never created.
        newController.ControllerContext = New System.Web.Mvc.ControllerContext(httpContext, routeData, newController)

        ' Return the controller. 
        Return newController

    End Function

    ''' <summary>
    ''' Renders a view with the given model to a string using the registered view engines.
    ''' FindPartialView is used, so no layout page is applied.
    ''' </summary>
    Private Function RenderViewToString(context As System.Web.Mvc.ControllerContext, viewName As String, model As Object) As String

        If String.IsNullOrEmpty(viewName) Then
            ' GetRequiredString throws when the route data has no action value, so callers using
            ' CreateController's default route data must pass a view name.
            viewName = context.RouteData.GetRequiredString("action")
        End If

        Dim ViewData = New ViewDataDictionary(model)

        Using sw As StringWriter = New StringWriter()
            ' A view that cannot be found leaves engineResult.View as Nothing, and the Render call
            ' below then throws.
            Dim engineResult As ViewEngineResult = ViewEngines.Engines.FindPartialView(context, viewName)
            Dim renderContext As System.Web.Mvc.ViewContext = New System.Web.Mvc.ViewContext(context, engineResult.View, ViewData, New TempDataDictionary(), sw)
            engineResult.View.Render(renderContext, sw)

            ' The writer is the buffer the view renders into; its text is returned before the
            ' Using block disposes it.
            Return sw.GetStringBuilder().ToString()
        End Using


    End Function

    ''' <summary>
    ''' Sends a prescription to the remote patient service in order: get a token, look up the first
    ''' patient by reference, create the patient on 404, compare details when found, post an order,
    ''' then record a discrepancy note if details differ. Any non-200 lookup or create result is
    ''' logged and stops the method before an order is posted.
    ''' </summary>
    Friend Sub ProcessRenrario(P As Prescription)
        Try
            Dim statusCode As System.Web.Mvc.HttpStatusCodeResult = Nothing
            Dim responseText As String = ""
            ' Stays True unless an existing remote patient differs in name, date of birth or
            ' mobile; newly created patients are never compared.
            Dim mpMatch As Boolean = True
            ' makeWebRequest fills statusCode and responseText for the caller to read after each
            ' call.
            makeWebRequest("/auth/token", "POST", statusCode, responseText, New JavaScriptSerializer().Serialize(New With {
                .grant_type = "client_credentials", .client_id = "{MEDID}", .client_secret = "{MEDSEC}"
            }), "", "application/json")
            ' The response is expected to be a JSON object with an access_token field; a missing
            ' field or a failed request throws and goes to the outer catch.
            Dim AccessToken As Object = CType(New JavaScriptSerializer().DeserializeObject(responseText), Dictionary(Of String, Object))("access_token")
            ' Cleared before each call so the following check reads this call's result.
            statusCode = Nothing
            ' Example: with ShowNationalID set and a national ID present, that ID is the
            ' reference; otherwise the local ID is used.
            Dim patRef As String = If(P.PrescriptionType.ShowNationalID AndAlso Not IsNothing(P.Patients.Item(0).NationalID), P.Patients.Item(0).NationalID, P.Patients.Item(0).LocalID)
            makeWebRequest("/api/patients?reference=" & patRef, "GET", statusCode, responseText, "", AccessToken, "application/json")
            Dim patientRoot As Object
            Dim newPatient As RenrarioPatient
            If statusCode.StatusCode = 404 Then
                'create patient in MP.
                statusCode = Nothing
                ' The date of birth is sent as yyyy-MM-dd only when the prescription type shows it
                ' and it is set; otherwise an empty string is sent.
                makeWebRequest("/api/patients", "POST", statusCode, responseText,
                               New JavaScriptSerializer().Serialize(New With {
                .reference = patRef, .name = P.Patients.Item(0).FullNameNoDOB, .mobileNumber = P.Patients.Item(0).Mobile,
                                   .dateOfBirth = If(P.PrescriptionType.ShowDOB AndAlso P.Patients.Item(0).DOB.HasValue, P.Patients.Item(0).DOB.Value.ToString("yyyy-MM-dd"), "")
            }), AccessToken, "application/json")
                If statusCode.StatusCode = 200 Then
                    patientRoot = New JavaScriptSerializer().DeserializeObject(responseText)
                    newPatient = New RenrarioPatient With {
                        .dateOfBirth = CDate(CType(patientRoot, Dictionary(Of String, Object))("dateOfBirth")).ToShortDateString,
                        .id = CType(patientRoot, Dictionary(Of String, Object))("id").ToString,
                        .mobileNumber = CType(patientRoot, Dictionary(Of String, Object))("mobileNumber").ToString,
                        .name = CType(patientRoot, Dictionary(Of String, Object))("name").ToString,
                        .reference = CType(patientRoot, Dictionary(Of String, Object))("reference").ToString
                }
                Else
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(New Exception("Renrario returned unexpected status code (" & statusCode.StatusCode.ToString & ") when creating a new patient."))
                    Catch ex As Exception
                    End Try
                    Exit Sub
                End If
            Else
                If statusCode.StatusCode = 200 Then
                    patientRoot = New JavaScriptSerializer().DeserializeObject(responseText)
                    newPatient = New RenrarioPatient With {
                        .dateOfBirth = CDate(CType(patientRoot, Dictionary(Of String, Object))("dateOfBirth")).ToShortDateString,
                        .id = CType(patientRoot, Dictionary(Of String, Object))("id").ToString,
                        .mobileNumber = CType(patientRoot, Dictionary(Of String, Object))("mobileNumber").ToString,
                        .name = CType(patientRoot, Dictionary(Of String, Object))("name").ToString,
                        .reference = CType(patientRoot, Dictionary(Of String, Object))("reference").ToString
                }
                    If newPatient.name <> P.Patients.Item(0).FullNameNoDOB Then
                        mpMatch = False
                    End If
                    ' Date of birth is compared only when the prescription type shows it, matching
                    ' what was sent on create.
                    If P.PrescriptionType.ShowDOB AndAlso newPatient.dateOfBirth <> P.Patients.Item(0).DOB Then
                        mpMatch = False
                    End If
                    If newPatient.mobileNumber <> P.Patients.Item(0).Mobile Then
                        mpMatch = False
                    End If
                Else
                    'log an error in elmah and exit.
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(New Exception("Renrario returned unexpected status code (" & statusCode.StatusCode.ToString & ") when patient queried."))
                    Catch ex As Exception
                    End Try
                    Exit Sub
                End If
            End If
            ' statusCode is not cleared here and the order response is not checked, so a failed
            ' order post goes unlogged. The barcode is the prescription ID prefixed with "PRS$".
            makeWebRequest("/api/orders", "POST", statusCode, responseText, New JavaScriptSerializer().Serialize(New With {
                                                                                                                .barcode = "PRS$" & P.PrescriptionID.ToString, .patientId = newPatient.id, .reference = P.PrescriptionID.ToString
            }), AccessToken, "application/json")
            ' The note text fills the system note's {0} placeholder with the remote patient's
            ' details so staff can see how they differ.
            If Not mpMatch Then
                'add a note
                Using db As New ApplicationDbContext
                    Try
                        Dim disPatientNote As Note = db.GetSystemNote(ApplicationDbContext.SystemNotes.SYSRENRARIODISCREPANCY)
                        Dim noteController As New Controllers.API.NotesController
                        Dim APIResponse As PTSAPIResponse = noteController.PostNote(New PTSAPINote With {
                                                                                    .dateRecorded = DateTime.Now,
                                                                                    .NoteId = disPatientNote.NoteID,
                                                                                    .targetId = P.PrescriptionID,
                                                                                    .targetType = TargetTypes.Prescription,
                                                                                    .Text = disPatientNote.AbbreviatedText.Replace("{0}", ("Name: " & newPatient.name & ", DOB: " & newPatient.dateOfBirth.ToShortDateString & ", Mobile: " & newPatient.mobileNumber)),
                                                                                    .userBarcode = "ADMIN"
                                                                                })
                        ' PostNote reports failure through its response, not an exception, so
                        ' WasError is checked separately.
                        If APIResponse.WasError Then
                            Elmah.ErrorSignal.FromCurrentContext().Raise(New Exception("Error creating Renrario patient discrepancy note (" & APIResponse.ResponseText & ")"))
                        End If
                    Catch ex As Exception
                        Elmah.ErrorSignal.FromCurrentContext().Raise(New Exception("Error logging Renrario patient discrepancy (" & ex.Message & ")"))
                    End Try
                End Using
            End If
        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
            Catch ex2 As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Sends one HL7 message per patient of the prescription to every receiver listed in the
    ''' HL7RCVRS setting, each over a fresh MLLP connection with ASCII encoding. Replies are only
    ''' logged, not checked.
    ''' </summary>
    Friend Sub ProcessHL7Message(P As PTSModels.Prescription, Optional e As PTSModels.Event = Nothing)
        Try
            Using db As New ApplicationDbContext
                Dim receivers As String = db.GetAppSetting("HL7RCVRS")
                ' Receivers are separated by ':' and each receiver's fields by ';' as host, port
                ' and a third value passed to CreateMessage. Example: "hostA;2575;X:hostB;2575;Y"
                ' gives two receivers.
                Dim sendArray As String() = receivers.Split(":")
                Dim connection As SimpleMLLPClient
                Dim parser As PipeParser = New PipeParser()
                ' Verbose logging is on only when the setting is exactly "True"; sent and received
                ' messages are then written to the Elmah log as errors.
                Dim verboseMessages As Object = IIf(db.GetAppSetting("VERBOSELOG") = "True", True, False)

                For Each endPoint As String In sendArray

                    Try
                        If Not IsNothing(P.Patients) Then
                            ' A failure for one patient ends that receiver's loop, so later
                            ' patients are not sent to it; the next receiver is still tried.
                            For i = 0 To P.Patients.Count - 1
                                ' Each patient gets its own connection, opened here and always
                                ' closed by the Finally below.
                                connection = New SimpleMLLPClient(endPoint.Split(";")(0), CInt(endPoint.Split(";")(1)), System.Text.Encoding.ASCII)

                                Try
                                    ' The patient index tells CreateMessage which patient of the
                                    ' prescription to encode; e, when given, is passed through.
                                    Dim outMessage As IMessage = HL7Models.CreateMessage("O19", P, endPoint.Split(";")(2), i, e)
                                    If verboseMessages Then Dim error1 As New Elmah.Error(New Web.HttpException("sending: " & parser.Encode(outMessage))) : Elmah.ErrorLog.GetDefault(Nothing).Log(error1)
                                    Dim inMessage As IMessage = connection.SendHL7Message(outMessage)
                                    If verboseMessages Then Dim error1 As New Elmah.Error(New Web.HttpException("received: " & parser.Encode(inMessage))) : Elmah.ErrorLog.GetDefault(Nothing).Log(error1)
                                Finally
                                    connection.Disconnect()
                                End Try

                            Next
                        End If

                    Catch ax As Exception
                        ' Errors are logged per receiver so one unreachable receiver does not stop
                        ' delivery to the rest.
                        Dim error1 As New Elmah.Error(ax)
                        Elmah.ErrorLog.GetDefault(Nothing).Log(error1)
                    End Try
                Next
            End Using
        Catch ex As Exception
            ' Catches failures before the loop, such as reading the settings; logging failures are
            ' swallowed so this method never throws.
            Try
                Dim error1 As New Elmah.Error(ex)
                Elmah.ErrorLog.GetDefault(Nothing).Log(error1)
            Catch ax As Exception
            End Try
        End Try
    End Sub

End Class
