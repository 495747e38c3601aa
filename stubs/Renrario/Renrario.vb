' Stand-in for the Renrario locker service: client-credentials tokens, webhook registration, patients, orders and bags, and /admin/events to post a locker event to the registered webhook.
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Web.Script.Serialization

Module Renrario
    ReadOnly Json As New JavaScriptSerializer
    ReadOnly Tokens As New HashSet(Of String)
    ReadOnly Patients As New List(Of Dictionary(Of String, Object))
    ReadOnly Orders As New List(Of Dictionary(Of String, Object))
    ReadOnly Bags As New List(Of Dictionary(Of String, Object))
    Dim Webhook As String

    ''' <summary>Argument: port (default 8088).</summary>
    Sub Main(args() As String)
        Dim port = If(args.Length > 0, args(0), "8088")
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Renrario stand-in at http://127.0.0.1:" & port & "/; POST /admin/events?event=loaded&reference=<prescription id>[&resource=bag] posts a locker event to the webhook")
        Do
            Threading.ThreadPool.QueueUserWorkItem(AddressOf Handle, listener.GetContext())
        Loop
    End Sub

    Sub Handle(o As Object)
        Dim c = DirectCast(o, HttpListenerContext), status = 200, reply As Object
        Try
            Dim body = New StreamReader(c.Request.InputStream, Text.Encoding.UTF8).ReadToEnd()
            Dim data = If(body.StartsWith("{"), DirectCast(Json.DeserializeObject(body), Dictionary(Of String, Object)), New Dictionary(Of String, Object))
            Dim q = c.Request.QueryString
            Dim parts = c.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
            Dim route = c.Request.HttpMethod & " /" & String.Join("/", parts.Take(2))
            Dim auth = c.Request.Headers("Authorization")
            SyncLock Tokens
                If parts(0) = "api" AndAlso Not (auth IsNot Nothing AndAlso auth.StartsWith("Bearer ") AndAlso Tokens.Contains(auth.Substring(7))) Then route = "401"
                Select Case route
                    Case "401"
                        status = 401
                        reply = New With {.error = "invalid_token"}
                    Case "POST /auth/token"
                        If Field(data, "grant_type") = "client_credentials" AndAlso Field(data, "client_id") <> "" AndAlso Field(data, "client_secret") <> "" Then
                            Dim token = Guid.NewGuid.ToString("N")
                            Tokens.Add(token)
                            reply = New With {.access_token = token, .token_type = "Bearer", .expires_in = 3600}
                        Else
                            status = 401
                            reply = New With {.error = "invalid_client"}
                        End If
                    Case "PUT /api/webhook"
                        Webhook = data("url")
                        reply = New With {.url = Webhook}
                    Case "GET /api/patients"
                        reply = Patients.FirstOrDefault(Function(p) p("reference") = q("reference"))
                        If reply Is Nothing Then status = 404
                    Case "POST /api/patients"
                        reply = New Dictionary(Of String, Object) From {{"id", NewId()}, {"reference", data("reference")}, {"name", data("name")},
                            {"mobileNumber", data("mobileNumber")}, {"dateOfBirth", If(data("dateOfBirth") = "", Nothing, data("dateOfBirth"))}}
                        Patients.Add(reply)
                    Case "POST /api/orders"
                        If Patients.Any(Function(p) p("id") = data("patientId")) Then
                            reply = New Dictionary(Of String, Object) From {{"id", NewId()}, {"barcode", data("barcode")}, {"patientId", data("patientId")}, {"reference", data("reference")}, {"status", "created"}}
                            Orders.Add(reply)
                        Else
                            status = 400
                            reply = New With {.error = "unknown patientId"}
                        End If
                    Case "GET /api/orders", "GET /api/bags"
                        reply = If(parts(1) = "orders", Orders, Bags).FirstOrDefault(Function(x) parts.Length > 2 AndAlso x("id") = HttpUtility.UrlDecode(parts(2)))
                        If reply Is Nothing Then status = 404
                    Case "POST /admin/events"
                        reply = LockerEvent(q("event"), If(q("resource"), "order"), Orders.LastOrDefault(Function(x) x("reference") = q("reference") OrElse x("id") = q("id")), status)
                    Case Else
                        status = 404
                        reply = New With {.error = "not found"}
                End Select
            End SyncLock
            ' The site asks for a token while it handles the event, so the event is posted outside the lock.
            If route = "POST /admin/events" AndAlso status = 200 Then reply = PostEvent(reply, status)
            Console.WriteLine("{0} {1} -> {2}", c.Request.HttpMethod, c.Request.Url.PathAndQuery, status)
        Catch ex As Exception
            status = 500
            reply = New With {.error = ex.Message}
        End Try
        Try
            Dim bytes = Text.Encoding.UTF8.GetBytes(Json.Serialize(reply))
            c.Response.StatusCode = status
            c.Response.ContentType = "application/json"
            c.Response.OutputStream.Write(bytes, 0, bytes.Length)
            c.Response.Close()
        Catch ex As Exception
            Console.WriteLine("reply not sent: " & ex.Message)
        End Try
    End Sub

    Function Field(d As Dictionary(Of String, Object), key As String) As String
        Return If(d.ContainsKey(key), CStr(d(key)), "")
    End Function

    Function NewId() As String
        Return Guid.NewGuid.ToString("N").Substring(0, 12)
    End Function

    ''' <summary>Sets the order's status and gives the event for the order, or for its bag (made on first use).</summary>
    Function LockerEvent(name As String, resource As String, order As Dictionary(Of String, Object), ByRef status As Integer) As Object
        If order Is Nothing OrElse Webhook Is Nothing OrElse name = "" Then
            status = 400
            Return New With {.error = If(order Is Nothing, "no such order", If(Webhook Is Nothing, "no webhook registered", "no event"))}
        End If
        order("status") = name
        Dim id = order("id")
        If resource = "bag" Then
            Dim bag = Bags.FirstOrDefault(Function(b) b("orderId") = order("id"))
            If bag Is Nothing Then
                bag = New Dictionary(Of String, Object) From {{"id", NewId()}, {"orderId", order("id")}, {"barcode", order("barcode")}}
                Bags.Add(bag)
            End If
            id = bag("id")
        End If
        Return New Dictionary(Of String, Object) From {{"resource", resource}, {"id", id}, {"event", name}, {"timestamp", Date.UtcNow.ToString("o")}}
    End Function

    ''' <summary>Posts the event to the webhook and adds the site's reply status to it.</summary>
    Function PostEvent(e As Dictionary(Of String, Object), ByRef status As Integer) As Object
        Dim req = WebRequest.Create(Webhook)
        req.Method = "POST"
        req.ContentType = "application/json"
        Using w As New StreamWriter(req.GetRequestStream())
            w.Write(Json.Serialize(e))
        End Using
        e("webhook") = Webhook
        Try
            Using resp = DirectCast(req.GetResponse(), HttpWebResponse)
                e("status") = CInt(resp.StatusCode)
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            status = 502
            e("status") = CInt(DirectCast(ex.Response, HttpWebResponse).StatusCode)
        End Try
        Return e
    End Function
End Module
