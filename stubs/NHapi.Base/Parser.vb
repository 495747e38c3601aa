' Stand-in for NHapi.Base: encodes HL7 v2 messages to pipe-delimited text and parses them back; Terser reads and sets values by path.
Namespace NHapi.Base.Parser
    Public Class PipeParser
        ''' <summary>Segments end with CR; separators come from MSH-1 and MSH-2 (default |^~\&amp;).</summary>
        Public Function Encode(message As IMessage) As String
            Dim m As AbstractMessage = message
            Dim t As New Terser(m)
            Dim e = If(t.Get("MSH-1"), "|") & If(t.Get("MSH-2"), "^~\&")
            Dim segs As New List(Of AbstractSegment)
            Walk(m, segs)
            segs.AddRange(m.Extra)
            Dim sb As New Text.StringBuilder
            For Each s In segs
                Dim parts As New List(Of String) From {s.Name}
                For n = 1 To s.Fields.Count
                    If s.Name = "MSH" AndAlso n = 2 Then parts.Add(e.Substring(1))
                    If s.Name = "MSH" AndAlso n <= 2 Then Continue For
                    parts.Add(String.Join(e(2), s.Fields(n - 1).Select(Function(x) Enc(x, 0, e))))
                Next
                Dim line = String.Join(e(0), parts).TrimEnd(e(0))
                If line <> s.Name OrElse s.Name = "MSH" Then sb.Append(line & vbCr)
            Next
            Return sb.ToString
        End Function

        ''' <summary>Builds NHapi.Model.V{MSH-12}.Message.{MSH-9-3, or MSH-9-1_MSH-9-2}, or a GenericMessage when there is no such class.</summary>
        Public Function Parse(message As String) As IMessage
            Dim lines = message.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim(ChrW(11), ChrW(28))).Where(Function(l) l.Trim <> "").ToArray
            ' Input that does not start with MSH raises an ArgumentException here, where NHapi's
            ' parser raises its own HL7 exception type (an EncodingNotSupportedException).
            If lines.Length = 0 OrElse Not lines(0).StartsWith("MSH") Then Throw New ArgumentException("Not an HL7 message: it must start with MSH")
            Dim fs = lines(0)(3)
            Dim msh = lines(0).Split(fs)
            Dim e = fs & msh(1) & "^~\&".Substring(Math.Min(msh(1).Length, 4))
            Dim mt = If(msh.Length > 8, msh(8), "").Split(e(1))
            Dim name = If(mt.Length > 2 AndAlso mt(2) <> "", mt(2), mt(0) & "_" & If(mt.Length > 1, mt(1), ""))
            Dim ver = If(msh.Length > 11, msh(11), "").Split(e(1))(0).Replace(".", "")
            Dim type = System.Type.GetType("NHapi.Model.V" & ver & ".Message." & name & ", NHapi.Model.V" & ver, False)
            Dim m As AbstractMessage = If(type Is Nothing, New GenericMessage, Activator.CreateInstance(type))
            m.Items.Clear()
            Dim gs As New List(Of AbstractGroup) From {m}, ps As New List(Of Integer) From {-1}
            For Each line In lines
                Dim f = line.Split(fs)
                Dim seg As AbstractSegment = Nothing
                For lvl = gs.Count - 1 To 0 Step -1
                    seg = Place(gs, ps, lvl, f(0))
                    If seg IsNot Nothing Then Exit For
                Next
                ' A segment that fits nowhere in the structure goes to the message's Extra list,
                ' so Encode writes it after all structured segments; NHapi instead inserts such a
                ' nonstandard segment into the group where it occurred, keeping its place.
                If seg Is Nothing Then seg = New GenericSegment(f(0)) : m.Extra.Add(seg)
                Dim off = If(f(0) = "MSH", 1, 0)
                If off = 1 Then CType(seg.GetField(1, 0), AbstractPrimitive).Value = fs
                For i = 1 To f.Length - 1
                    If f(i) = "" Then Continue For
                    If off = 1 AndAlso i = 1 Then CType(seg.GetField(2, 0), AbstractPrimitive).Value = f(i) : Continue For
                    Dim reps = f(i).Split(e(2))
                    For r = 0 To reps.Length - 1
                        Dec(seg.GetField(i + off, r), reps(r), 0, e)
                    Next
                Next
            Next
            Return m
        End Function

        Private Sub Walk(g As AbstractGroup, segs As List(Of AbstractSegment))
            For Each d In g.Defs
                For Each s In g.GetAll(d.Item1)
                    If TypeOf s Is AbstractGroup Then Walk(s, segs) Else segs.Add(s)
                Next
            Next
        End Sub

        ''' <summary>Puts segment name at or after the current position of group level lvl, opening groups as needed.</summary>
        Private Function Place(gs As List(Of AbstractGroup), ps As List(Of Integer), lvl As Integer, name As String) As AbstractSegment
            Dim g = gs(lvl)
            For i = Math.Max(ps(lvl), 0) To g.Defs.Count - 1
                Dim d = g.Defs(i)
                If (i = ps(lvl) AndAlso Not d.Item3) OrElse Not AbstractGroup.Holds(d, name) Then Continue For
                gs.RemoveRange(lvl + 1, gs.Count - lvl - 1)
                ps.RemoveRange(lvl + 1, ps.Count - lvl - 1)
                ps(lvl) = i
                Dim s = g.GetStructure(d.Item1, g.GetAll(d.Item1).Length)
                If Not AbstractGroup.IsGroup(d) Then Return s
                gs.Add(s)
                ps.Add(-1)
                Return Place(gs, ps, lvl + 1, name)
            Next
            Return Nothing
        End Function

        ''' <summary>Depth 0 is a field (components split by ^), 1 a component (subcomponents by &amp;), 2 a subcomponent.</summary>
        Private Function Enc(t As IType, depth As Integer, e As String) As String
            If TypeOf t Is AbstractPrimitive Then Return Esc(CType(t, AbstractPrimitive).Value, e)
            Dim c = CType(t, AbstractComposite).Components
            If depth >= 2 Then Return If(c.Length = 0, "", Enc(c(0), depth, e))
            Dim sep = e(If(depth = 0, 1, 4))
            Return String.Join(sep, c.Select(Function(x) Enc(x, depth + 1, e))).TrimEnd(sep)
        End Function

        Private Sub Dec(t As IType, text As String, depth As Integer, e As String)
            If TypeOf t Is AbstractPrimitive Then
                ' For a primitive, only the text before the first component separator and the
                ' first subcomponent separator is kept, so "A^B" stores "A" and "B" is lost,
                ' whereas NHapi keeps the surplus as extra components of the type.
                If depth = 0 Then text = text.Split(e(1))(0)
                If depth <= 1 Then text = text.Split(e(4))(0)
                CType(t, AbstractPrimitive).Value = If(text = "", Nothing, Unesc(text, e))
                Return
            End If
            Dim parts = If(depth >= 2, {text}, text.Split(e(If(depth = 0, 1, 4))))
            For i = 0 To parts.Length - 1
                If parts(i) <> "" Then Dec(CType(t, AbstractComposite).Component(i), parts(i), depth + 1, e)
            Next
        End Sub

        Private Shared ReadOnly Codes As String = "FSRET"

        ''' <summary>Escapes |^~\&amp; as \F\ \S\ \R\ \E\ \T\ (with the message's own characters).</summary>
        Private Function Esc(v As String, e As String) As String
            If v Is Nothing Then Return ""
            Dim sb As New Text.StringBuilder
            For Each ch In v
                Dim k = e.IndexOf(ch)
                sb.Append(If(k < 0, ch.ToString, e(3) & Codes(k) & e(3)))
            Next
            Return sb.ToString
        End Function

        Private Function Unesc(v As String, e As String) As String
            Dim x = Regex.Escape(e(3))
            Return Regex.Replace(v, x & "([FSRET])" & x, Function(m) e(Codes.IndexOf(m.Groups(1).Value)))
        End Function
    End Class
End Namespace

Namespace NHapi.Base.Util
    ''' <summary>Reads and sets values by path: [GROUP(rep)/...]SEG(rep)-field(rep)-component-subcomponent, e.g. "PID-3(1)-5" or "/ORDER(1)/ORC-1".
    ''' Without groups the first segment of that name in the structure is used. Missing structures are created.</summary>
    Public Class Terser
        Private ReadOnly msg As AbstractMessage

        Public Sub New(message As IMessage)
            msg = message
        End Sub

        Public Function [Get](path As String) As String
            Return CType(Locate(path), AbstractPrimitive).Value
        End Function

        Public Sub [Set](path As String, value As String)
            CType(Locate(path), AbstractPrimitive).Value = value
        End Sub

        Private Function Locate(path As String) As IType
            Dim parts = path.TrimStart("/"c, "."c).Split("/"c)
            Dim g As AbstractGroup = msg, rep As Integer
            For i = 0 To parts.Length - 2
                g = g.GetStructure(Part(parts(i), rep), rep)
            Next
            Dim spec = parts.Last.Split("-"c)
            Dim name = Part(spec(0), rep)
            Dim seg As AbstractSegment = If(parts.Length > 1, g.GetStructure(name, rep), Find(g, name, rep))
            Dim n = CInt(Part(spec(1), rep))
            Dim t = seg.GetField(n, rep)
            For k = 2 To spec.Length - 1
                Dim c = CInt(spec(k)) - 1
                If TypeOf t Is AbstractComposite Then
                    t = CType(t, AbstractComposite).Component(c)
                ElseIf c > 0 Then
                    Throw New ArgumentException(path & ": " & name & "-" & n & " has no components")
                End If
            Next
            While TypeOf t Is AbstractComposite
                t = CType(t, AbstractComposite).Component(0)
            End While
            Return t
        End Function

        Private Shared Function Part(s As String, ByRef rep As Integer) As String
            Dim m = Regex.Match(s, "^(\w+)(?:\((\d+)\))?$")
            If Not m.Success Then Throw New ArgumentException("Bad path part " & s)
            rep = If(m.Groups(2).Success, CInt(m.Groups(2).Value), 0)
            Return m.Groups(1).Value
        End Function

        Private Function Find(g As AbstractGroup, name As String, rep As Integer) As AbstractSegment
            For Each d In g.Defs.Where(Function(x) AbstractGroup.Holds(x, name))
                Return If(AbstractGroup.IsGroup(d), Find(g.GetStructure(d.Item1), name, rep), g.GetStructure(name, rep))
            Next
            If g IsNot msg Then Throw New ArgumentException(name & " is not in this group")
            Dim found = msg.Extra.Where(Function(s) s.Name = name).ToList
            While found.Count <= rep
                found.Add(New GenericSegment(name))
                msg.Extra.Add(found.Last)
            End While
            Return found(rep)
        End Function
    End Class
End Namespace
