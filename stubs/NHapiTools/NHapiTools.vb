' Stand-in for NHapiTools: an MLLP client over TCP, and the PID record helper this app uses.
Namespace NHapiTools.Base.Net
    ''' <summary>Connects on creation; each message is framed as 0x0B message 0x1C 0x0D and the framed reply is parsed.</summary>
    Public Class SimpleMLLPClient
        Private ReadOnly client As System.Net.Sockets.TcpClient
        Private ReadOnly enc As Text.Encoding

        Public Sub New(address As String, port As Integer, encoding As Text.Encoding)
            client = New System.Net.Sockets.TcpClient(address, port) With {.ReceiveTimeout = 30000}
            enc = encoding
        End Sub

        Public Function SendHL7Message(message As IMessage) As IMessage
            Dim parser As New PipeParser
            Dim s = client.GetStream
            Dim out = enc.GetBytes(ChrW(11) & parser.Encode(message) & ChrW(28) & vbCr)
            s.Write(out, 0, out.Length)
            Dim reply As New List(Of Byte)
            Do
                Dim b = s.ReadByte
                If b < 0 Then Throw New IO.IOException("Connection closed before the end of the MLLP reply")
                reply.Add(b)
            Loop Until reply.Count >= 2 AndAlso reply(reply.Count - 2) = 28 AndAlso reply.Last = 13
            Dim text = enc.GetString(reply.ToArray)
            Dim start = text.IndexOf(ChrW(11)) + 1
            Return parser.Parse(text.Substring(start, text.Length - 2 - start))
        End Function

        Public Sub Disconnect()
            client.Close()
        End Sub
    End Class
End Namespace

Namespace NHapiTools.Model.V24.Segment
    Public Module PIDExtensions
        ''' <summary>The repetitions of PID-13 (home phone).</summary>
        <Runtime.CompilerServices.Extension>
        Public Function GetPhoneNumberHomeRecords(pid As NHapi.Model.V24.Segment.PID) As IEnumerable(Of NHapi.Model.V24.Datatype.XTN)
            Return pid.GetField(13).Cast(Of NHapi.Model.V24.Datatype.XTN)
        End Function
    End Module
End Namespace
