Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Web.Http.Results
Imports Microsoft.AspNet.Identity
Imports Newtonsoft.Json

''' <summary>
''' Mails, text messages, HL7 and Renrario through the stand-ins of stubs/, which the fixture starts on
''' free ports with the settings pointed at them (and put back afterwards).
''' </summary>
<Collection("Database")>
Public Class MessagingTests
    Implements IClassFixture(Of MessagingTests.StandIns)

    Public Class StandIns
        Implements IDisposable
        Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "pts-messaging-" & Guid.NewGuid.ToString("N"))
        Public ReadOnly Ports As New Dictionary(Of String, Integer)
        ReadOnly started As New List(Of Process)
        ReadOnly saved As New Dictionary(Of String, String)

        Public Sub New()
            For Each name In {"MailServer", "SmsGateway", "Renrario"}
                Ports(name) = FreePort()
                Dim exe = Path.Combine(DatabaseFixture.Root, "stubs", name, "bin", "Debug", "net48", name & ".exe")
                started.Add(Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {Ports(name)} ""{Folder}""") With {.UseShellExecute = False, .RedirectStandardOutput = True}))
                ' Starting a process does not mean it is listening. The loop retries a TCP connect
                ' until one succeeds, failing the fixture after 30 s.
                WaitFor(Function()
                            Try
                                Using New TcpClient("127.0.0.1", Ports(name))
                                End Using
                                Return True
                            Catch ex As SocketException
                                Return False
                            End Try
                        End Function)
            Next
            ' Snapshots every setting before any is changed. Dispose restores values changed here
            ' or by the tests, but only for rows that still exist.
            Using db As New ApplicationDbContext
                For Each s In db.AppSettings.ToList
                    saved(s.AppSettingID) = s.Value
                Next
            End Using
            ' EMAILPORT is an Integer. SetSettings turns each value into a string before writing
            ' it.
            SetSettings("EMAILSERV", "127.0.0.1", "EMAILPORT", Ports("MailServer"), "SMSTYPE", "txtlocal", "SMSURL", $"http://127.0.0.1:{Ports("SmsGateway")}/txtlocal", "MEDURL", $"http://127.0.0.1:{Ports("Renrario")}")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each p In started
                p.Kill()
                p.WaitForExit()
            Next
            Directory.Delete(Folder, True)
            For Each s In saved
                ' Each key and value is written back through the same UPDATE. A row deleted during
                ' a test is therefore not recreated here.
                SetSettings(s.Key, s.Value)
            Next
        End Sub
    End Class

    ReadOnly fx As StandIns

    Public Sub New(standIns As StandIns)
        ' xUnit passes the shared fixture, giving each test the ports and folder.
        fx = standIns
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = DirectCast(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim until = Date.Now.AddSeconds(30)
        ' Checks every 200 ms for up to 30 s. The final Assert checks the condition once more, so
        ' a timeout fails the test rather than passing silently.
        Do Until condition() OrElse Date.Now > until
            Threading.Thread.Sleep(200)
        Loop
        Assert.True(condition())
    End Sub

    ''' <summary>Name, value, name, value...</summary>
    Private Shared Sub SetSettings(ParamArray pairs() As Object)
        Using db As New ApplicationDbContext
            ' Steps two at a time: pairs(i) is the setting id and pairs(i + 1) its value. An odd
            ' count ends in an index error, and an unknown id updates no row.
            For i = 0 To pairs.Length - 1 Step 2
                ' The {0} and {1} placeholders become SQL parameters in ExecuteSqlCommand, so
                ' values are not pasted into the text.
                db.Database.ExecuteSqlCommand("UPDATE AppSettings SET Value = {0} WHERE AppSettingID = {1}", pairs(i + 1).ToString, pairs(i))
            Next
        End Using
    End Sub

    Private Shared Sub Sql(command As String)
        Using db As New ApplicationDbContext
            db.Database.ExecuteSqlCommand(command)
        End Using
    End Sub

    Private Shared Function NewPrescription(mobile As String, email As String) As Integer
        Using db As New ApplicationDbContext
            ' The nine-digit random NationalID keeps patients from different calls apart.
            ' Random.Next excludes its upper bound, giving 100000000 to 999999998.
            Dim p As New Prescription With {.Requested = Date.Now, .RequestedBy = DatabaseFixture.AdminId, .TargetCompletionTime = Date.Now.AddHours(2), .DispensaryId = 1, .OriginalDispensaryId = 1,
                .PrinterId = 1, .PrescriptionTypeId = 1, .OriginalPrescriptionTypeId = 1, .OriginatingWardId = 1, .CurrentWardId = 1,
                .Patients = New List(Of Patient) From {New Patient With {.NationalID = New Random().Next(100000000, 999999999).ToString, .LocalID = "H1", .Forename = "Ann", .FamilyName = "Example",
                    .Gender = Patient.Genders.Female, .Mobile = mobile, .EMail = email, .DOB = #5/4/1960#, .NoOfItems = 1}}}
            ' Validation is turned off so the prescription saves without the fields these tests
            ' leave unset.
            db.Configuration.ValidateOnSaveEnabled = False
            db.Prescriptions.Add(p)
            db.SaveChanges()
            ' SaveChanges fills in the id the database gave the new row.
            Return p.PrescriptionID
        End Using
    End Function

    Private Shared Function PostNote(prescriptionId As Integer, noteId As Integer, text As String) As PTSAPIResponse
        ' Signs the note as the user with barcode admin. noteFreeText is added after the note
        ' text: "Please call us, |" becomes "Please call us, Administrator about your tablets".
        Return New Controllers.API.NotesController().PostNote(New PTSAPINote With {.userBarcode = "admin", .NoteId = noteId, .targetId = prescriptionId, .targetType = TargetTypes.Prescription, .Text = text, .noteFreeText = "about your tablets"})
    End Function

    Private Shared Function Notes(prescriptionId As Integer) As List(Of PrescriptionNote)
        Using db As New ApplicationDbContext
            ' Ordered by id so Single and the note-id sequences below compare in the order the
            ' notes were added.
            Return db.PrescriptionNotes.Where(Function(n) n.PrescriptionID = prescriptionId).OrderBy(Function(n) n.PrescriptionNoteID).ToList
        End Using
    End Function

    ''' <summary>Waits for a mail kept by the mail server stand-in that has all the parts.</summary>
    Private Sub AssertMail(ParamArray parts() As String)
        ' Rereads every kept mail on each poll and passes once any single mail contains all the
        ' parts.
        WaitFor(Function() Directory.GetFiles(fx.Folder, "*.eml").Any(Function(f) parts.All(Function(p) File.ReadAllText(f).Contains(p))))
    End Sub

    ''' <summary>The messages the SMS gateway stand-in kept, newest last.</summary>
    Private Function Texts() As List(Of Dictionary(Of String, Object))
        Dim log = Path.Combine(fx.Folder, "messages.log")
        ' Each line of the log is one JSON object. A missing log means nothing was sent yet and
        ' gives an empty list, not an error.
        Return If(File.Exists(log), File.ReadAllLines(log).Select(Function(l) JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(l)).ToList, New List(Of Dictionary(Of String, Object)))
    End Function

    <Fact>
    Public Sub ANoteToThePatientTextsAndMailsItAndRecordsBothSent()
        Dim id = NewPrescription("07700 900123", "ann@patient.example")
        Assert.False(PostNote(id, 29, "Please call us, |").WasError)
        ' "|" becomes the name of the user who signed the note.
        Assert.Contains(Texts(), Function(t) t("to") = "07700900123" AndAlso t("text") = "Please call us, Administrator about your tablets")
        ' The number went in as "07700 900123" and reached the gateway without its space.
        AssertMail("To: ann@patient.example", "Subject: Message from Demo Hospital Pharmacy", "Please call us, Administrator about your tablets")
        Dim n = Notes(id).Single
        ' Both channels are recorded on the one note the post created.
        Assert.Equal(PrescriptionNote.NoteMessageStatus.Sent, n.PatientTextMessageStatus)
        Assert.Equal(PrescriptionNote.NoteMessageStatus.Sent, n.PatientEMailMessageStatus)
    End Sub

    <Fact>
    Public Sub AFailedSendIsRecordedOnTheNote()
        ' "n/a" is not a phone number, and Nothing gives no mail address, so neither send is
        ' tried.
        Dim id = NewPrescription("n/a", Nothing)
        PostNote(id, 29, "Please call us")
        Dim n = Notes(id).Single
        Assert.Equal(PrescriptionNote.NoteMessageStatus.SendFailedInvalidNumber, n.PatientTextMessageStatus)
        Assert.Equal(PrescriptionNote.NoteMessageStatus.SendFailedNoAddress, n.PatientEMailMessageStatus)
        id = NewPrescription("07700900123", "not an address")
        ' A blank SMSAPIID makes the gateway send fail. The Finally puts "PTS" back even if
        ' PostNote throws.
        SetSettings("SMSAPIID", "")
        Try
            PostNote(id, 29, "Please call us")
        Finally
            SetSettings("SMSAPIID", "PTS")
        End Try
        n = Notes(id).Single
        Assert.Equal(PrescriptionNote.NoteMessageStatus.SendFailedProviderError, n.PatientTextMessageStatus)
        Assert.Equal(PrescriptionNote.NoteMessageStatus.SendFailedInvalidEMail, n.PatientEMailMessageStatus)
    End Sub

    <Fact>
    Public Sub EachSmsTypeSendsThroughItsGateway()
        Dim gateway = $"http://127.0.0.1:{fx.Ports("SmsGateway")}/"
        Dim errortext = ""
        Try
            For Each t In {({"clickatell", "clickatell", "Tea & biscuits"}), ({"txtlocal", "txtlocal", "Tea & biscuits"}), ({"soprano", "soprano", "Tea and biscuits"}),
                           ({"envoy", "envoy", "Tea & biscuits"}), ({"evrirex", "evrirex/token|" & gateway & "evrirex/send", "Tea and biscuits"})}
                SetSettings("SMSTYPE", t(0), "SMSURL", gateway & t(1))
                ' SendText returns the status and sets errortext through its ByRef argument.
                Assert.Equal(PrescriptionNote.NoteMessageStatus.Sent, Messaging.SendText("07700 900123", "Tea & biscuits", errortext))
                Dim sent = Texts().Last
                ' The newest log line must name this provider, the number without its space, and
                ' the expected text.
                Assert.Equal({t(0), "07700900123", t(2)}, {CStr(sent("provider")), CStr(sent("to")), CStr(sent("text"))})
            Next
            SetSettings("SMSTYPE", "smstoemail", "SMSURL", "@sms.example")
            Assert.Equal(PrescriptionNote.NoteMessageStatus.Sent, Messaging.SendText("07700 900123", "Tea & biscuits", errortext))
            AssertMail("To: 07700900123@sms.example", "Tea & biscuits")

            ' A number with no digits fails before any provider is called.
            Assert.Equal(PrescriptionNote.NoteMessageStatus.SendFailedInvalidNumber, Messaging.SendText("call me", "Hello", errortext))
            SetSettings("SMSTYPE", "clickatell", "SMSURL", gateway & "clickatell", "SMSUSER", "")
            Assert.Equal(PrescriptionNote.NoteMessageStatus.SendFailedProviderError, Messaging.SendText("07700900123", "Hello", errortext))
            Assert.Equal("clickatell return message did not start with id", errortext)
            ' With no SMSTYPE row at all, sending fails on the settings check.
            Sql("DELETE FROM AppSettings WHERE AppSettingID = 'SMSTYPE'")
            Assert.Equal(PrescriptionNote.NoteMessageStatus.SendFailedAPISettingsError, Messaging.SendText("07700900123", "Hello", errortext))
        Finally
            ' INSERT IGNORE brings back the deleted row, which SetSettings and the fixture's
            ' Dispose only update. The next line restores the values the fixture set.
            Sql("INSERT IGNORE INTO AppSettings (AppSettingID, Name, Value) VALUES ('SMSTYPE', 'Text message provider', 'txtlocal')")
            SetSettings("SMSTYPE", "txtlocal", "SMSURL", gateway & "txtlocal", "SMSUSER", "pts")
        End Try
    End Sub

    <Fact>
    Public Sub ForgottenPasswordMailsTheResetLink()
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
        Dim account = DatabaseFixture.Prepare(New AccountController())
        Dim routes As New Web.Routing.RouteCollection
        ' The real route table lets the UrlHelper build the ResetPassword link put in the mail.
        RouteConfig.RegisterRoutes(routes)
        account.Url = New Web.Mvc.UrlHelper(account.ControllerContext.RequestContext, routes)
        ' ForgotPassword is asynchronous. Reading Result waits for it, and so for the mail to be
        ' handed to the server.
        Assert.IsType(Of System.Web.Mvc.RedirectToRouteResult)(account.ForgotPassword(New ForgotViewModel With {.UserName = "admin"}).Result)
        AssertMail("To: admin@pharmacy.example", "Subject: Reset password", "<a href=""http://127.0.0.1/Account/ResetPassword?userId=" & DatabaseFixture.AdminId & "&code=")
    End Sub

    <Fact>
    Public Sub ConfirmingARegistrationMailsTheDecisionWithItsPlaceholdersFilled()
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
        Dim manager = DatabaseFixture.Prepare(New AccountController()).UserManager
        Dim user As New PTSUser With {.UserName = "registrant", .Name = "Rita Registrant", .Email = "rita@ward.example", .JobRoleID = 3, .PasswordDate = Date.Now, .LockoutEndDateUtc = Date.UtcNow.AddYears(1)}
        ' Joining the identity errors gives "" only when Create succeeded. Otherwise the assertion
        ' shows why it failed.
        Assert.Equal("", String.Join(",", manager.Create(user, "Start#2026").Errors))
        Dim result As System.Web.Mvc.JsonResult = DatabaseFixture.Prepare(New Controllers.UsersController()).RegisterUsers({New RegistrationConfirmationViewModel With {.RegistrationConfirmationViewModelId = user.Id, .RegistrationType = RegistrationConfirmationViewModel.RegistrationTypes.ConfirmUser}})
        Assert.Equal("", result.Data.error)
        AssertMail("To: rita@ward.example", "registration confirmed", "Dear Rita Registrant, your registration is confirmed. Sign in at <a href='http://127.0.0.1:8080/'>http://127.0.0.1:8080/</a>.")
    End Sub

    ''' <summary>An MLLP receiver for one message: keeps it and answers with an ACK.</summary>
    Private Shared Function Hl7Receiver(received As Concurrent.ConcurrentBag(Of String)) As Integer
        ' The listener starts before the port is returned, so a connection made before the task
        ' runs waits in the backlog.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Task.Run(Sub()
                     ' Serves one connection and stops the listener afterwards, so each call
                     ' handles exactly one message.
                     Using c = l.AcceptTcpClient(), s = c.GetStream()
                         Dim got As New Text.StringBuilder
                         Dim b = s.ReadByte()
                         ' MLLP frames a message between byte 11 and byte 28. The loop drops the
                         ' start byte and stops at the end byte or end of stream, reading each
                         ' byte as one character.
                         Do Until b < 0 OrElse b = 28
                             If b <> 11 Then got.Append(ChrW(b))
                             b = s.ReadByte()
                         Loop
                         received.Add(got.ToString)
                         ' Answers with an acknowledgement framed the same way, with 28 and a
                         ' carriage return closing it, so the sender sees its message accepted.
                         Dim ack = Text.Encoding.ASCII.GetBytes(ChrW(11) & "MSH|^~\&|PEER||PTS||20260101000000||ACK^O19|1|P|2.7" & vbCr & "MSA|AA|1" & vbCr & ChrW(28) & vbCr)
                         s.Write(ack, 0, ack.Length)
                     End Using
                     l.Stop()
                 End Sub)
        Return DirectCast(l.LocalEndpoint, IPEndPoint).Port
    End Function

    <Fact>
    Public Sub AStatusChangeSendsTheOrderMessageToEachHl7Receiver()
        Dim received As New Concurrent.ConcurrentBag(Of String)
        ' Two receivers, each written as host;port;application and separated by ":". Each
        ' Hl7Receiver call opens its own port.
        SetSettings("HL7RCVRS", $"127.0.0.1;{Hl7Receiver(received)};WARDSYS:127.0.0.1;{Hl7Receiver(received)};EPMA")
        ' Status-change messages are sent only for types with this flag. The Finally clears it
        ' again.
        Sql("UPDATE PrescriptionTypes SET SendHL7StatusChangeMessages = 1 WHERE PrescriptionTypeID = 1")
        Try
            Dim id = NewPrescription("07700900123", Nothing)
            Assert.False(New EventsController().ChangePrescriptionStatus(id, Prescription.PrescriptionStatus.Complete, DatabaseFixture.AdminId, Date.Now, Nothing).WasError)
            ' The two receivers may get their messages in either order, so the test waits on the
            ' count.
            WaitFor(Function() received.Count = 2)
            For Each app In {"WARDSYS", "EPMA"}
                ' Each message names its receiver's application between bars, so Single proves
                ' each receiver got exactly one.
                Dim message = received.Single(Function(m) m.Contains("|" & app & "|"))
                Assert.Contains("|OMG^O19", message)
                Assert.Contains("PID|||H1^^^^LOCAL", message)
                Assert.Contains("ORC|SC|" & id & "|||WaitingForCollection", message)
            Next
        Finally
            Sql("UPDATE PrescriptionTypes SET SendHL7StatusChangeMessages = 0 WHERE PrescriptionTypeID = 1")
        End Try
    End Sub

    ''' <summary>
    ''' Asks the Renrario stand-in to post a locker event (again while the order is not there yet) and
    ''' gives back the event it posted to the webhook.
    ''' </summary>
    Private Function Locker(hook As HttpListener, name As String, reference As Integer, resource As String) As RenrarioEvent
        Dim url = $"http://127.0.0.1:{fx.Ports("Renrario")}/admin/events?event={name}&reference={reference}&resource={resource}"
        Dim admin = Task.Run(Sub()
                                 For i = 1 To 150
                                     Try
                                         Call New WebClient().UploadString(url, "")
                                         Exit For
                                     Catch ex As WebException
                                         Threading.Thread.Sleep(200)
                                     End Try
                                 Next
                             End Sub)
        ' Gives the webhook 40 s, longer than the admin retries can take.
        Dim posted = hook.GetContextAsync()
        Assert.True(posted.Wait(40000))
        Dim body = New StreamReader(posted.Result.Request.InputStream).ReadToEnd()
        Assert.Equal("/api/events/renrarioevent", posted.Result.Request.Url.AbsolutePath)
        posted.Result.Response.Close()
        admin.Wait()
        Return JsonConvert.DeserializeObject(Of RenrarioEvent)(body)
    End Function

    <Fact>
    Public Sub RenrarioGetsTheOrderAndItsLockerEventsNoteThePrescription()
        ' Stands in for the PTS events endpoint. Pointing the URL setting here makes the
        ' registration below give Renrario this listener's address.
        Dim port = FreePort()
        Dim hook As New HttpListener
        hook.Prefixes.Add($"http://127.0.0.1:{port}/")
        hook.Start()
        SetSettings("URL", $"http://127.0.0.1:{port}")
        ' Turns on Renrario for type 1 and links note 29 to trigger 7 and note 30 to trigger 8,
        ' the loaded and collected notes. The Finally deletes both links.
        Sql("UPDATE PrescriptionTypes SET RenrarioIntegration = 1 WHERE PrescriptionTypeID = 1; INSERT INTO PrescriptionTypeNotes (PrescriptionTypeID, NoteID, SendTrigger) VALUES (1, 29, 7), (1, 30, 8)")
        Try
            Dim events As New EventsController()
            Assert.IsType(Of OkResult)(events.RegisterRenrarioWebhook())
            Dim id = NewPrescription("07700900123", Nothing)
            ' Completing the prescription hands the order to Renrario, so locker events can refer
            ' to it.
            events.ChangePrescriptionStatus(id, Prescription.PrescriptionStatus.Complete, DatabaseFixture.AdminId, Date.Now, Nothing)
            ' Loaded into the locker: the RenrarioLoaded note, which texts the patient.
            Assert.IsType(Of OkResult)(events.RenrarioEvent(Locker(hook, "loaded", id, "order")))
            ' The loaded event adds only note 29.
            Assert.Equal({29}, Notes(id).Select(Function(n) n.NoteID).ToArray)
            Assert.Equal(PrescriptionNote.NoteMessageStatus.Sent, Notes(id).Single.PatientTextMessageStatus)
            ' Collected, reported for the order's bag: the RenrarioCollected note.
            Assert.IsType(Of OkResult)(events.RenrarioEvent(Locker(hook, "collected", id, "bag")))
            ' A collected event reported for the bag adds note 30 after note 29.
            Assert.Equal({29, 30}, Notes(id).Select(Function(n) n.NoteID).ToArray)
            ' Another resource is ignored; an order the service does not know is refused.
            Assert.IsType(Of OkResult)(events.RenrarioEvent(New RenrarioEvent With {.resource = "locker", .id = "1", .[event] = "loaded"}))
            Assert.IsType(Of BadRequestResult)(events.RenrarioEvent(New RenrarioEvent With {.resource = "order", .id = "nosuch", .[event] = "loaded"}))
            ' Still two notes: neither the ignored resource nor the refused unknown order added
            ' one.
            Assert.Equal(2, Notes(id).Count)
        Finally
            hook.Stop()
            ' Restores the site URL the other tests expect, which also appears in the registration
            ' mail.
            SetSettings("URL", "http://127.0.0.1:8080/")
            Sql("UPDATE PrescriptionTypes SET RenrarioIntegration = 0 WHERE PrescriptionTypeID = 1; DELETE FROM PrescriptionTypeNotes WHERE SendTrigger IN (7, 8)")
        End Try
    End Sub

End Class
