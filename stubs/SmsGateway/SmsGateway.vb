' Stand-in for the text message gateways of SMSTYPE (Clickatell, Textlocal, Soprano, Envoy, Evrirex): each at http://127.0.0.1:<port>/<provider>, every message kept in messages.log.
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Web.Script.Serialization

''' <summary>
''' No message leaves this machine: each accepted message is only appended to messages.log and
''' echoed to the console, and every ID returned is a fresh GUID rather than a provider's reference.
''' </summary>
Module SmsGateway
    ReadOnly Json As New JavaScriptSerializer
    ReadOnly Tokens As New Concurrent.ConcurrentDictionary(Of String, String)
    Dim Log As String

    ''' <summary>Arguments: port (default 8087), folder for messages.log (default beside the program).</summary>
    Sub Main(args() As String)
        Dim port = If(args.Length > 0, args(0), "8087")
        Dim folder = Path.GetFullPath(If(args.Length > 1, args(1), AppDomain.CurrentDomain.BaseDirectory))
        Directory.CreateDirectory(folder)
        Log = Path.Combine(folder, "messages.log")
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("SmsGateway stand-in at http://127.0.0.1:" & port & "/<provider>, messages in " & Log)
        Do
            Threading.ThreadPool.QueueUserWorkItem(AddressOf Handle, listener.GetContext())
        Loop
    End Sub

    Sub Handle(o As Object)
        Dim c = DirectCast(o, HttpListenerContext), status = 200, reply As String
        Try
            Dim body = New StreamReader(c.Request.InputStream, Text.Encoding.UTF8).ReadToEnd()
            Dim form = HttpUtility.ParseQueryString(If(c.Request.ContentType?.StartsWith("application/json"), "", body))
            Dim auth = c.Request.Headers("Authorization")
            Dim bearer = If(auth IsNot Nothing AndAlso auth.StartsWith("Bearer ") AndAlso Tokens.ContainsKey(auth.Substring(7)), Tokens(auth.Substring(7)), Nothing)
            Dim id = Guid.NewGuid.ToString("N")
            Select Case c.Request.Url.AbsolutePath.ToLower.TrimEnd("/"c)
                Case "/clickatell"
                    If Blank(form("user"), form("password"), form("api_id")) Then
                        reply = "ERR: 001, Authentication failed"
                    ElseIf Not Valid(form("to")) Then
                        reply = "ERR: 105, Invalid Destination Address"
                    Else
                        reply = "ID: " & Keep("clickatell", form("to"), form("text"), id)
                    End If
                Case "/txtlocal"
                    If Blank(form("apikey")) Then
                        reply = Json.Serialize(New With {.errors = {New With {.code = 3, .message = "Invalid login details"}}, .status = "failure"})
                    ElseIf Not Valid(form("numbers")) Then
                        reply = Json.Serialize(New With {.errors = {New With {.code = 4, .message = "No recipients specified"}}, .status = "failure"})
                    Else
                        Keep("txtlocal", form("numbers"), form("message"), id)
                        reply = Json.Serialize(New With {.batch_id = id, .num_messages = 1, .messages = {New With {.id = id, .recipient = form("numbers")}}, .sender = form("sender"), .status = "success"})
                    End If
                Case "/soprano"
                    If Blank(form("username"), form("password")) Then
                        reply = "ERROR: authentication failed"
                    ElseIf Not Valid(form("destination")) Then
                        reply = "ERROR: invalid destination"
                    Else
                        reply = "Message-ID: " & Keep("soprano", form("destination"), form("text"), id)
                    End If
                Case "/envoy/token", "/evrirex/token"
                    Dim user = If(form("grant_type") = "password", form("username"), form("client_id"))
                    If Blank(user, If(form("grant_type") = "password", form("password"), form("client_secret"))) Then
                        status = 400
                        reply = Json.Serialize(New With {.error = "invalid_grant"})
                    Else
                        ' Tokens never expire in this stub, although the reply states expires_in
                        ' 3600, and they live only in memory, so they are lost when the program
                        ' restarts.
                        Tokens(id) = user
                        reply = Json.Serialize(New With {.access_token = id, .token_type = "bearer", .expires_in = 3600})
                    End If
                Case "/envoy/api/sms", "/evrirex/send"
                    If bearer Is Nothing Then
                        status = 401
                        reply = Json.Serialize(New With {.message = "Authorization has been denied for this request."})
                    ElseIf c.Request.Url.AbsolutePath.ToLower.StartsWith("/envoy") Then
                        If Not Valid(form("destination")) Then status = 400
                        reply = If(status = 400, Json.Serialize(New With {.message = "Invalid destination"}),
                                   Json.Serialize(New With {.apiReferenceId = Keep("envoy", form("destination"), form("content"), id), .reference = form("reference")}))
                    Else
                        Dim m = DirectCast(Json.DeserializeObject(body), Dictionary(Of String, Object))
                        If Not Valid(m("mobile_number")) Then status = 400
                        reply = If(status = 400, Json.Serialize(New With {.message = "Invalid mobile_number"}),
                                   Json.Serialize(New With {.uuid = Keep("evrirex", m("mobile_number"), m("message"), Guid.NewGuid.ToString)}))
                    End If
                Case Else
                    status = 404
                    reply = "Not found"
            End Select
        Catch ex As Exception
            status = 500
            reply = ex.Message
        End Try
        Dim bytes = Text.Encoding.UTF8.GetBytes(reply)
        c.Response.StatusCode = status
        c.Response.ContentType = If(reply.StartsWith("{"), "application/json", "text/plain")
        c.Response.OutputStream.Write(bytes, 0, bytes.Length)
        c.Response.Close()
    End Sub

    ''' <summary>
    ''' Any non-empty credentials pass here, unlike the real gateways, which check them against an
    ''' account.
    ''' </summary>
    Function Blank(ParamArray values() As String) As Boolean
        Return values.Any(Function(v) String.IsNullOrEmpty(v))
    End Function

    Function Valid(number As String) As Boolean
        Return Not String.IsNullOrEmpty(number) AndAlso number.All(Function(ch) Char.IsDigit(ch) OrElse ch = "+"c)
    End Function

    ''' <summary>Writes the message as one JSON line of messages.log and gives back its id.</summary>
    Function Keep(provider As String, recipient As String, text As String, id As String) As String
        Dim line = Json.Serialize(New With {.time = Date.Now.ToString("s"), .provider = provider, .to = recipient, .text = text, .id = id})
        SyncLock Log
            File.AppendAllText(Log, line & vbLf)
        End SyncLock
        Console.WriteLine(line)
        Return id
    End Function
End Module
