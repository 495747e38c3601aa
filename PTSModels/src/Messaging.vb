Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports System.Net
Imports System.Net.Mail
Imports GovukNotify
Imports GovukNotify.Exceptions

Public Class Messaging

    ''' <summary>
    ''' Key is the name shown to users; value is the SMSTYPE setting that SendText compares against.
    ''' "evrirex" is handled by SendText but not offered here, so it can only be chosen by setting
    ''' SMSTYPE directly.
    ''' </summary>
    Public Shared Function GetProviderList() As List(Of KeyValuePair(Of String, String))
        Dim providers As New List(Of KeyValuePair(Of String, String))
        providers.Add(New KeyValuePair(Of String, String)("Clickatell", "clickatell"))
        providers.Add(New KeyValuePair(Of String, String)("Textlocal", "txtlocal"))
        providers.Add(New KeyValuePair(Of String, String)("EMail to SMS", "smstoemail"))
        providers.Add(New KeyValuePair(Of String, String)("Soprano", "soprano"))
        providers.Add(New KeyValuePair(Of String, String)("Envoy", "envoy"))
        providers.Add(New KeyValuePair(Of String, String)("GOV.UK Notify", "govuknotify"))

        Return providers

    End Function

    ''' <summary>
    ''' Returns a status for the send and, on failure, puts the reason in errortext; on success
    ''' errortext is left as passed in. Settings are read on every call.
    ''' </summary>
    Public Shared Function SendText(ByVal mobileNumber As String, ByVal message As String, ByRef errortext As String) As PrescriptionNote.NoteMessageStatus

        ' This function can send via the following providers, Clickatell, Textlocal, SendMsg, Soprano, EMailToSMS, Envoy

        Dim SMSStr As String
        Dim objWebRequest As WebRequest

        If Not IsNothing(mobileNumber) Then
            mobileNumber = mobileNumber.Replace(" ", "")
        Else
            errortext = "mobileNumber was Nothing"
            Return PrescriptionNote.NoteMessageStatus.SendFailedInvalidNumber
        End If

        ' Spaces are stripped first, so "07700 900123" passes; any other non-numeric input is
        ' rejected before settings are read.
        If Not IsNumeric(mobileNumber) Then
            errortext = "mobileNumber " & mobileNumber & " is not numeric."
            Return PrescriptionNote.NoteMessageStatus.SendFailedInvalidNumber
        End If

        Dim strSMSURL As String = ""
        Dim strSMSUser As String = ""
        Dim strSMSPass As String = ""
        Dim strSMSApiId As String = ""
        Dim strSMSType As String = ""
        Dim strReference As String = ""

        Try
            'see if message contains a barcode image url. If it does, convert it to real.
            If message.Contains("<div class='barcode'><img src=") Then
                Dim imageurl As String
                Dim barcodeDiv As String
                ' Mid is 1-based and IndexOf 0-based, so the +1 starts the text at "/Label/"
                ' itself. Everything from the first "&" on is dropped, and size parameters are
                ' appended as "%26" so they stay part of one query value. For example,
                ' ".../Label/ABC&x=1" gives "/Label/ABC%26height=200%26width=200". If "/Label/" is
                ' absent, Mid gets 0 and throws, which the outer Catch reports as a provider
                ' error.
                imageurl = "https://barcodes.example" & Mid(message, message.IndexOf("/Label/") + 1).Split("&")(0) & "%26height=200%26width=200"
                ' The lazy match takes the first barcode div only; Replace then swaps every
                ' identical copy of that div for the link.
                barcodeDiv = "<div class='barcode'>" & Regex.Match(message, "(?<=<div class='barcode'>).*?(?=<\/div>)").ToString & "</div>"
                message = message.Replace(barcodeDiv, imageurl)
            End If
            'how the we know what protocol to use?
            'SMSTYPE setting determines the message formatting
            ' Possible values for SMSTYPE are clickatell, txtlocal, smstoemail, soprano, envoy and govuknotify
            '        SMSURL-
            '        clickatell- https://api.clickatell.com/http/sendmsg
            '        txtlocal - https://api.txtlocal.com/send
            '        smstoemail - sms email address - use format <mobilenumber>smstoemailbit - obviously requires smstoemail.
            '        soprano - https://api.soprano-group.co.uk/sms/send.php
            '        envoy     https://messaging.senditgb.com. Note: the api login used part of an envoy login process.
            '        GOV.UK notify - we will be coded to use the govuknotify DLL. step forward Notify.Client.NotificationClient boys.....


            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Using AppDB As New ApplicationDbContext
                strSMSURL = AppDB.GetAppSetting("SMSURL")
                strSMSUser = AppDB.GetAppSetting("SMSUSER")
                strSMSPass = AppDB.GetAppSetting("SMSPASS")
                strSMSApiId = AppDB.GetAppSetting("SMSAPIID")
                strSMSType = AppDB.GetAppSetting("SMSTYPE")
                strReference = AppDB.GetAppSetting("COMPANY")
            End Using

            ' A setting that is absent comes back as Nothing. SMSAPIID and COMPANY are not
            ' required here.
            If IsNothing(strSMSURL) Or IsNothing(strSMSUser) Or IsNothing(strSMSPass) Or IsNothing(strSMSType) Then
                errortext = "SMSURL, SMSUSER, SMSPASS or SMSTYPE Application settings not found."
                Return PrescriptionNote.NoteMessageStatus.SendFailedAPISettingsError
            End If

            If strSMSType.ToLower = "clickatell" Then
                'set the service point out to the correct url.
                objWebRequest = WebRequest.Create(strSMSURL)
                objWebRequest.Method = "POST"
                objWebRequest.ContentType = "application/x-www-form-urlencoded"
                ' The body is form-encoded, so the text is URL-encoded to keep it from starting
                ' a new field.
                SMSStr = "user=" & strSMSUser & "&password=" & strSMSPass & "&api_id=" & strSMSApiId & "&concat=3" & "&to=" & mobileNumber & "&text=" & WebUtility.UrlEncode(message)
            ElseIf strSMSType.ToLower = "txtlocal" Then
                'set the service point out to the correct url.
                objWebRequest = WebRequest.Create(strSMSURL)
                objWebRequest.Method = "POST"
                objWebRequest.ContentType = "application/x-www-form-urlencoded"
                ' UrlEncode protects the text here, so no "&" replacement is needed. SMSUSER is
                ' used as the sender name.
                SMSStr = "apikey=" & strSMSApiId & "&numbers=" & mobileNumber & "&message=" & WebUtility.UrlEncode(message) & "&sender=" & strSMSUser
            ElseIf strSMSType.ToLower = "smstoemail" Then
                'set the service point out to the correct url.
                Return SendEMail(mobileNumber & strSMSURL, "", message)
            ElseIf strSMSType.ToLower = "evrirex" Then
                ' For this type SMSURL holds two addresses separated by "|": the token endpoint
                ' first, then the send endpoint. A token is fetched on every send.
                objWebRequest = WebRequest.Create(strSMSURL.Split("|")(0))
                objWebRequest.Method = "POST"
                objWebRequest.ContentType = "application/x-www-form-urlencoded"
                SMSStr = "grant_type=client_credentials&scope=dispatch:sms" & "&client_id=" & strSMSApiId & "&client_secret=" & strSMSPass
                'Write the POST Data
                Dim reqStream As Stream = objWebRequest.GetRequestStream()
                Dim streamWriter As StreamWriter = New StreamWriter(reqStream)
                streamWriter.Write(SMSStr)
                streamWriter.Flush()
                streamWriter.Close()
                reqStream.Close()

                'Execute the reques
                Dim response As WebResponse = objWebRequest.GetResponse()
                'Get the responses stream into a string
                Dim rspStream As Stream = response.GetResponseStream()
                'Get the return value from string like a query string
                Dim streamReader As New StreamReader(rspStream)
                Dim outStr As String
                outStr = streamReader.ReadToEnd()
                streamReader.Close()
                rspStream.Close()
                response.Close()

                'deserialise from JSON string.
                'Get access token from the returned value
                Dim resp = New JavaScriptSerializer().DeserializeObject(outStr)
                Dim AccessToken = resp("access_token")
                'Now build up the send request.
                'set the service point out to the correct url.
                objWebRequest = WebRequest.Create(strSMSURL.Split("|")(1))
                objWebRequest.Method = "POST"
                objWebRequest.ContentType = "application/json"
                objWebRequest.PreAuthenticate = True
                objWebRequest.Headers.Add("Authorization", "Bearer " & AccessToken)
                ' The JSON is built by string concatenation, so "&" is replaced as for the
                ' form-encoded providers.
                SMSStr = "{" & Chr(34) & "mobile_number" & Chr(34) & ": " & Chr(34) & mobileNumber & Chr(34) & "," & Chr(34) & "category" & Chr(34) & ": " & Chr(34) & "reminder" & Chr(34) & "," & Chr(34) & "message" & Chr(34) & ": " & New JavaScriptSerializer().Serialize(message.Replace("&", "and")) & "}"
            ElseIf strSMSType.ToLower = "envoy" Then
                'first get a token by posting login data
                objWebRequest = WebRequest.Create(strSMSURL & "/token")
                objWebRequest.Method = "POST"
                objWebRequest.ContentType = "application/x-www-form-urlencoded"
                SMSStr = "grant_type=password" & "&username=" & strSMSUser & "&password=" & strSMSPass
                'Write the POST Data
                Dim reqStream As Stream = objWebRequest.GetRequestStream()
                Dim streamWriter As StreamWriter = New StreamWriter(reqStream)
                streamWriter.Write(SMSStr)
                streamWriter.Flush()
                streamWriter.Close()
                reqStream.Close()

                'Execute the reques
                Dim response As WebResponse = objWebRequest.GetResponse()
                'Get the responses stream into a string
                Dim rspStream As Stream = response.GetResponseStream()
                'Get the return value from string like a query string
                Dim streamReader As New StreamReader(rspStream)
                Dim outStr As String
                outStr = streamReader.ReadToEnd()
                streamReader.Close()
                rspStream.Close()
                response.Close()

                'deserialise from JSON string.
                'Get access token from the returned value
                Dim resp = New JavaScriptSerializer().DeserializeObject(outStr)
                Dim AccessToken = resp("access_token")
                'Now build up the send request.
                'set the service point out to the correct url.
                objWebRequest = WebRequest.Create(strSMSURL & "/api/sms")
                objWebRequest.Method = "POST"
                objWebRequest.ContentType = "application/x-www-form-urlencoded"
                objWebRequest.PreAuthenticate = True
                objWebRequest.Headers.Add("Authorization", "Bearer " & AccessToken)
                ' sendDate is the local server time in "yyyy-MM-dd HH:mm:ss".
                SMSStr = "content=" & WebUtility.UrlEncode(message) & "&destination=" & mobileNumber & "&reference=" & strReference & "&sendDate=" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
            ElseIf strSMSType.ToLower = "govuknotify" Then
                'we are going to build a dict of required data, security token, then call the API.
                Dim sendMsgClient As New Notify.Client.NotificationClient(strSMSApiId)
                Dim msgData As New Dictionary(Of String, Object)()
                msgData.Add("ptsmessage", message)
                Try
                    sendMsgClient.SendSms(mobileNumber, strSMSURL, msgData, Nothing, Nothing)
                    Return PrescriptionNote.NoteMessageStatus.Sent
                Catch ex As Exception
                    errortext = "Gov.uk notify error: " & ex.Message
                    Return PrescriptionNote.NoteMessageStatus.SendFailedProviderError
                End Try
            Else
                'set the service point out to the correct url.
                objWebRequest = WebRequest.Create(strSMSURL)
                objWebRequest.Method = "POST"
                objWebRequest.ContentType = "text/plain;charset=utf-8"
                SMSStr = "username=" & strSMSUser & "&password=" & strSMSPass & "&destination=" & mobileNumber & "&text=" & message.Replace("&", "and")
            End If

            ' Every branch that gets here has set objWebRequest and SMSStr. smstoemail and
            ' govuknotify have already returned.
            If strSMSType.ToLower <> "govuknotify" Then

                'Write the POST Data
                Dim reqStream As Stream = objWebRequest.GetRequestStream()
                Dim streamWriter As StreamWriter = New StreamWriter(reqStream)
                streamWriter.Write(SMSStr)
                streamWriter.Flush()
                streamWriter.Close()
                reqStream.Close()

                'Execute the reques
                Dim outStr As String = ""
                Using response As WebResponse = objWebRequest.GetResponse()
                    'Get the responses stream into a string
                    Using rspStream As Stream = response.GetResponseStream()
                        'Get the return value from string like a query string
                        Using streamReader As New StreamReader(rspStream)
                            outStr = streamReader.ReadToEnd()
                        End Using
                    End Using
                End Using
                '  end of SMS sending

                If strSMSType.ToLower = "clickatell" Then
                    'this appears to send a id:12345678 string
                    If LCase(Left(outStr, 2)) = "id" Then
                        Return PrescriptionNote.NoteMessageStatus.Sent
                    Else
                        errortext = "clickatell return message did not start with id"
                        Return PrescriptionNote.NoteMessageStatus.SendFailedProviderError
                    End If
                ElseIf strSMSType.ToLower = "txtlocal" Then
                    'see what we have.
                    If outStr.Length > 0 Then
                        Dim resp = New JavaScriptSerializer().DeserializeObject(outStr)
                        If Not IsNothing(resp("status")) Then
                            If resp("status") = "success" Then
                                Return PrescriptionNote.NoteMessageStatus.Sent
                            Else
                                errortext = "txtlocal did not return status=success in return message xml"
                                Return PrescriptionNote.NoteMessageStatus.SendFailedProviderError
                            End If
                        Else
                            errortext = "txtlocal did not return status field in return message xml"

                            Return PrescriptionNote.NoteMessageStatus.SendFailedProviderError
                        End If
                    Else
                        errortext = "txtlocal returned an empty response"
                        Return PrescriptionNote.NoteMessageStatus.SendFailedProviderError
                    End If

                ElseIf strSMSType.ToLower = "envoy" Then
                    'see what we have.
                    Dim resp = New JavaScriptSerializer().DeserializeObject(outStr)
                    ' Any exception while reading this response is reported as
                    ' SendFailedOtherError, not as a provider error.
                    Try

                        If resp.ContainsKey("apiReferenceId") AndAlso Not IsNothing(resp("apiReferenceId")) Then
                            Return PrescriptionNote.NoteMessageStatus.Sent
                        Else
                            errortext = "envoy did not return apiReferenceId field in return message"

                            Return PrescriptionNote.NoteMessageStatus.SendFailedProviderError
                        End If
                    Catch ex As Exception
                        errortext = ex.Message
                        Return PrescriptionNote.NoteMessageStatus.SendFailedOtherError
                    End Try

                ElseIf LCase(strSMSType) = "evrirex" Then
                    ' we expect a JSON response
                    Dim resp = New JavaScriptSerializer().DeserializeObject(outStr)
                    If Not IsNothing(resp("uuid")) Then
                        Return PrescriptionNote.NoteMessageStatus.Sent
                    Else
                        errortext = "api did not return uuid field in return message"

                        Return PrescriptionNote.NoteMessageStatus.SendFailedProviderError
                    End If

                Else
                    ' for all other types see if there is a message-id: way into the returned text.
                    If LCase(outStr).Contains("message-id:") Then
                        Return PrescriptionNote.NoteMessageStatus.Sent
                    Else
                        errortext = "soprano return message did not contain message-id: " & "The message returned was: " & outStr

                        Return PrescriptionNote.NoteMessageStatus.SendFailedProviderError
                    End If
                End If
            End If
        Catch ex As Exception
            ' Failures in reading settings, network errors and unparseable responses all end here
            ' as SendFailedProviderError, with the exception text.
            errortext = ex.Message
            Return PrescriptionNote.NoteMessageStatus.SendFailedProviderError

        End Try

    End Function

    ''' <summary>
    ''' Sends through GOV.UK Notify or plain SMTP, depending on EMAILSERV. It returns Sent only when
    ''' the send call raised no exception, which means the message was accepted, not delivered.
    ''' </summary>
    Public Shared Function SendEMail(ByVal eMailAddress As String, ByVal subject As String, ByVal message As String) As PrescriptionNote.NoteMessageStatus

        Dim SMTPServ As String
        Dim SMTPUser As String
        Dim SMTPPass As String
        Dim SMTPPort As Integer
        Dim SMTPPortSetting As String
        Dim SMTPSSL As String
        Dim FromEMail As String

        Using db As New ApplicationDbContext
            SMTPServ = db.GetAppSetting("EMAILSERV")
            SMTPUser = db.GetAppSetting("EMAILUSER")
            SMTPPass = db.GetAppSetting("EMAILPASS")
            SMTPPortSetting = db.GetAppSetting("EMAILPORT")
            SMTPSSL = db.GetAppSetting("EMAILSSL")
            FromEMail = db.GetAppSetting("EMAILFROM")
        End Using
        'if any setting is missing then exit immediately
        If IsNothing(SMTPServ) Or IsNothing(SMTPUser) Or IsNothing(SMTPPass) Or Not Integer.TryParse(SMTPPortSetting, SMTPPort) Or IsNothing(SMTPSSL) Or IsNothing(FromEMail) Then
            Return PrescriptionNote.NoteMessageStatus.SendFailedAPISettingsError
        End If
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        'see if we are to use gov.uk notify to send it.
        If SMTPServ.ToLower = "gov.uk notify" Then
            'get rid of HTML on any links in the message. Leave the URL on its own.
            message = Regex.Replace(message, "<a .*?href=""([^""]*)"".*?<\/a>", Function(m) m.Groups(1).Value)
            message = Regex.Replace(message, "<a .*?href='([^']*)'.*?<\/a>", Function(m) m.Groups(1).Value)

            'we are going to build a dict of required data, security token, then call the API.
            Dim sendMsgClient As New Notify.Client.NotificationClient(FromEMail)
            Dim msgData As New Dictionary(Of String, Object)()
            ' The template must take both "subject" and "ptsmessage" fields.
            msgData.Add("subject", subject)
            msgData.Add("ptsmessage", message)
            Try
                sendMsgClient.SendEmail(eMailAddress, SMTPUser, msgData, Nothing, Nothing)
            Catch ex As Exception
                Try
                    ' Logging is wrapped so that a failure in it, such as having no current HTTP
                    ' context, does not stop the status being returned. The same pattern is used
                    ' below.
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Catch ex2 As Exception

                End Try
                Return PrescriptionNote.NoteMessageStatus.SendFailedProviderError
            End Try
        Else
            'ok, not using GOV.UK Notify so we need to use the standard SMTP way.
            Using objSMTPMsg As New Net.Mail.MailMessage
            Using objSMTP As New System.Net.Mail.SmtpClient(SMTPServ, SMTPPort)

            Try
                ' A bad EMAILFROM is a configuration problem, so it is reported as a settings
                ' error rather than an invalid address.
                objSMTPMsg.From = (New System.Net.Mail.MailAddress(FromEMail))
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Catch ex2 As Exception

                End Try
                Return PrescriptionNote.NoteMessageStatus.SendFailedAPISettingsError
            End Try
            Try
                Dim ToAddress As New System.Net.Mail.MailAddress(eMailAddress)
                objSMTPMsg.To.Add(ToAddress)
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Catch ex2 As Exception

                End Try

                ' An address that MailAddress cannot parse is reported as SendFailedInvalidEMail.
                Return PrescriptionNote.NoteMessageStatus.SendFailedInvalidEMail
            End Try

            objSMTPMsg.Subject = subject
            objSMTPMsg.Body = message
            ' HTML is on so that barcode and link markup in the message is rendered.
            objSMTPMsg.IsBodyHtml = True
            objSMTP.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network
            ' Only the exact string "True" enables SSL; "true" leaves it off.
            If SMTPSSL = "True" Then objSMTP.EnableSsl = True
            ' "DEFAULT" sends with the process's own credentials, "NONE" sends without any, and
            ' any other value is used as the user name with EMAILPASS.
            If SMTPUser = "DEFAULT" Then
                objSMTP.UseDefaultCredentials = True
            ElseIf SMTPUser = "NONE" Then
                'nothing needed here
                objSMTP.UseDefaultCredentials = False
            Else
                objSMTP.UseDefaultCredentials = False
                objSMTP.Credentials = New Net.NetworkCredential(SMTPUser, SMTPPass)
            End If
            Try
                objSMTP.Send(objSMTPMsg)
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Catch ex2 As Exception

                End Try
                Return PrescriptionNote.NoteMessageStatus.SendFailedProviderError
            End Try
            End Using
            End Using
        End If

        Return PrescriptionNote.NoteMessageStatus.Sent

    End Function

End Class
