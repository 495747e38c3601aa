' Stand-in for an HL7 v2 MLLP peer: the hospital's patient query service (QBP^Q21 answered by RSP^K21 v2.4 with the
' patient's PID from patients.txt), and a receiver that logs any other message and answers it with an ACK.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module HL7Peer
    Dim Patients As String()()
    Dim LogFile As String

    ''' <summary>Arguments: port (default 2575), log file of received messages (default hl7peer.log), patients file (default patients.txt beside the program).</summary>
    Sub Main(args() As String)
        Dim port = CInt(If(args.Length > 0, args(0), "2575"))
        LogFile = Path.GetFullPath(If(args.Length > 1, args(1), "hl7peer.log"))
        Patients = File.ReadAllLines(If(args.Length > 2, args(2), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "patients.txt"))).
            Where(Function(l) l.Trim <> "" AndAlso Not l.StartsWith("#")).Select(Function(l) l.Split(ControlChars.Tab)).ToArray
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("HL7 peer stand-in on 127.0.0.1:" & port & ", messages logged to " & LogFile)
        Do
            Dim client = listener.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(AddressOf Serve, client)
        Loop
    End Sub

    ''' <summary>Reads MLLP frames (0x0B message 0x1C 0x0D) until the client closes, answering each.</summary>
    Sub Serve(o As Object)
        Using client = DirectCast(o, TcpClient), s = client.GetStream
            Dim frame As New List(Of Byte)
            Do
                Dim b = s.ReadByte
                If b < 0 Then Exit Do
                If b = 11 Then frame.Clear() : Continue Do
                If b = 13 AndAlso frame.Count > 0 AndAlso frame.Last = 28 Then
                    Dim reply = Encoding.ASCII.GetBytes(ChrW(11) & Answer(Encoding.ASCII.GetString(frame.ToArray, 0, frame.Count - 1)) & ChrW(28) & vbCr)
                    s.Write(reply, 0, reply.Length)
                    frame.Clear()
                Else
                    frame.Add(CByte(b))
                End If
            Loop
        End Using
    End Sub

    Function Answer(text As String) As String
        Dim parser As New PipeParser
        Dim msg = parser.Parse(text)
        Dim t As New Terser(msg)
        SyncLock LogFile
            File.AppendAllText(LogFile, Date.Now.ToString("s") & vbLf & text.Replace(vbCr, vbLf) & vbLf)
        End SyncLock
        Dim reply As IMessage, r As Terser
        If TypeOf msg Is NHapi.Model.V24.Message.QBP_Q21 Then
            reply = New NHapi.Model.V24.Message.RSP_K21
            r = New Terser(reply)
            Dim id = t.Get("QPD-3-1"), type = t.Get("QPD-3-5")
            ' The identifier type code names the column: a national code (NHS...) the national id, any other the local id.
            Dim p = Patients.FirstOrDefault(Function(x) If(If(type, "").ToUpper.StartsWith("NHS"), x(1), x(0)).Equals(id, StringComparison.OrdinalIgnoreCase))
            r.Set("QAK-1", t.Get("QPD-2"))
            r.Set("QAK-2", If(p Is Nothing, "NF", "OK"))
            r.Set("QPD-1-1", t.Get("QPD-1-1"))
            r.Set("QPD-2", t.Get("QPD-2"))
            r.Set("QPD-3-1", id)
            r.Set("QPD-3-5", type)
            If p IsNot Nothing Then
                r.Set("/QUERY_RESPONSE/PID-3(0)-1", p(0))
                r.Set("/QUERY_RESPONSE/PID-3(0)-5", "MRN")
                r.Set("/QUERY_RESPONSE/PID-3(1)-1", p(1))
                r.Set("/QUERY_RESPONSE/PID-3(1)-5", "NHS")
                r.Set("/QUERY_RESPONSE/PID-5-1-1", p(4))
                r.Set("/QUERY_RESPONSE/PID-5-2", p(3))
                r.Set("/QUERY_RESPONSE/PID-5-5", p(2))
                r.Set("/QUERY_RESPONSE/PID-7-1", p(5))
                r.Set("/QUERY_RESPONSE/PID-8", p(6))
                r.Set("/QUERY_RESPONSE/PID-11-1-1", p(7))
                r.Set("/QUERY_RESPONSE/PID-11-3", p(8))
                r.Set("/QUERY_RESPONSE/PID-11-5", p(9))
                r.Set("/QUERY_RESPONSE/PID-13-1", p(10))
            End If
        Else
            reply = New GenericMessage
            r = New Terser(reply)
            r.Set("MSH-1", "|")
            r.Set("MSH-2", "^~\&")
            r.Set("MSH-9-1", "ACK")
            r.Set("MSH-9-2", t.Get("MSH-9-2"))
            r.Set("MSH-12", t.Get("MSH-12"))
        End If
        r.Set("MSH-3-1", "PAS")
        r.Set("MSH-5-1", t.Get("MSH-3-1"))
        r.Set("MSH-7", Date.Now.ToString("yyyyMMddHHmmss"))
        r.Set("MSH-10", Guid.NewGuid.ToString("N").Substring(0, 20))
        r.Set("MSH-11-1", "P")
        r.Set("MSA-1", "AA")
        r.Set("MSA-2", t.Get("MSH-10"))
        Return parser.Encode(reply)
    End Function
End Module
