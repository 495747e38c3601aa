' Stand-in for NHapi.Base: the HL7 v2 object model (primitive and composite types, segments, groups, messages).
Namespace NHapi.Base.Model
    Public Interface IType
    End Interface

    Public Interface IStructure
    End Interface

    Public Interface IMessage
        Inherits IStructure
    End Interface

    ''' <summary>A single value; Nothing when empty.</summary>
    Public MustInherit Class AbstractPrimitive
        Implements IType
        Public Property Value As String
    End Class

    Public Class GenericPrimitive
        Inherits AbstractPrimitive
    End Class

    ''' <summary>A time stamp in HL7 form, YYYY[MM[DD[HH[MM[SS]]]]] with optional fraction and zone.</summary>
    Public Class DateTimePrimitive
        Inherits AbstractPrimitive
        Public Function GetAsDate() As Date
            Dim d = Regex.Match(Value, "^\d{4,14}").Value
            Return Date.ParseExact(d & "00000101000000".Substring(d.Length), "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>A type made of components; typed components come from the constructor, any further ones are generic.</summary>
    Public MustInherit Class AbstractComposite
        Implements IType
        Private ReadOnly comps As New List(Of IType)
        Friend Leaf As Boolean

        Protected Sub New(ParamArray types As Type())
            For Each t In types
                comps.Add(If(t Is Nothing, New GenericComposite With {.Leaf = True}, Activator.CreateInstance(t)))
            Next
        End Sub

        Public ReadOnly Property Components As IType()
            Get
                Return comps.ToArray
            End Get
        End Property

        Friend Function Component(i As Integer) As IType
            While comps.Count <= i
                comps.Add(If(Leaf, New GenericPrimitive, New GenericComposite With {.Leaf = True}))
            End While
            Return comps(i)
        End Function
    End Class

    Public Class GenericComposite
        Inherits AbstractComposite
        Public Sub New()
        End Sub
    End Class

    ''' <summary>A segment: fields 1..n, each a list of repetitions. Undeclared fields are generic composites.</summary>
    Public MustInherit Class AbstractSegment
        Implements IStructure
        Private ReadOnly types As Type()
        Friend ReadOnly Fields As New List(Of List(Of IType))
        Public ReadOnly Property Name As String

        Protected Sub New(name As String, ParamArray types As Type())
            Me.Name = name
            Me.types = types
        End Sub

        ''' <summary>The repetitions present in field n.</summary>
        Public Function GetField(n As Integer) As IType()
            Return If(n <= Fields.Count, Fields(n - 1).ToArray, {})
        End Function

        ''' <summary>Repetition rep of field n, created (with any before it) when missing.</summary>
        Public Function GetField(n As Integer, rep As Integer) As IType
            While Fields.Count < n
                Fields.Add(New List(Of IType))
            End While
            Dim t = If(n <= types.Length, types(n - 1), Nothing)
            While Fields(n - 1).Count <= rep
                Fields(n - 1).Add(If(t IsNot Nothing, Activator.CreateInstance(t), If(Name = "MSH" AndAlso n <= 2, New GenericPrimitive, New GenericComposite)))
            End While
            Return Fields(n - 1)(rep)
        End Function
    End Class

    Public Class GenericSegment
        Inherits AbstractSegment
        Public Sub New(name As String)
            MyBase.New(name)
        End Sub
    End Class

    ''' <summary>An ordered list of segments and groups, each optionally repeating. Structures are created when first asked for.</summary>
    Public MustInherit Class AbstractGroup
        Implements IStructure
        Friend ReadOnly Defs As New List(Of Tuple(Of String, Type, Boolean))
        Friend ReadOnly Items As New Dictionary(Of String, List(Of IStructure))

        ''' <summary>Declares generic segments, space separated; a trailing * marks a repeating one.</summary>
        Protected Sub Add(names As String)
            For Each n In names.Split(" "c)
                Add(n.TrimEnd("*"c), Nothing, n.EndsWith("*"))
            Next
        End Sub

        Protected Sub Add(name As String, type As Type, repeating As Boolean)
            Defs.Add(Tuple.Create(name, type, repeating))
        End Sub

        Public Function GetStructure(name As String, Optional rep As Integer = 0) As IStructure
            Dim d = Defs.First(Function(x) x.Item1 = name)
            If rep > 0 AndAlso Not d.Item3 Then Throw New ArgumentException(name & " does not repeat")
            If Not Items.ContainsKey(name) Then Items(name) = New List(Of IStructure)
            While Items(name).Count <= rep
                Items(name).Add(If(d.Item2 Is Nothing, New GenericSegment(name), Activator.CreateInstance(d.Item2)))
            End While
            Return Items(name)(rep)
        End Function

        ''' <summary>All repetitions present of a segment or group.</summary>
        Public Function GetAll(name As String) As IStructure()
            Return If(Items.ContainsKey(name), Items(name).ToArray, {})
        End Function

        Friend Shared Function IsGroup(d As Tuple(Of String, Type, Boolean)) As Boolean
            Return d.Item2 IsNot Nothing AndAlso GetType(AbstractGroup).IsAssignableFrom(d.Item2)
        End Function

        ''' <summary>True when the entry is segment seg, or a group that holds it.</summary>
        Friend Shared Function Holds(d As Tuple(Of String, Type, Boolean), seg As String) As Boolean
            If Not IsGroup(d) Then Return d.Item1 = seg
            Return CType(Activator.CreateInstance(d.Item2), AbstractGroup).Defs.Any(Function(x) Holds(x, seg))
        End Function
    End Class

    ''' <summary>A message. Its MSH comes first; a message class in NHapi.Model.Vxy.Message fills MSH-1, 2, 9 and 12.</summary>
    Public MustInherit Class AbstractMessage
        Inherits AbstractGroup
        Implements IMessage
        ''' <summary>Segments that have no place in the structure, in order.</summary>
        Friend ReadOnly Extra As New List(Of AbstractSegment)

        Protected Sub New()
            Add("MSH")
            Dim v = Regex.Match(Me.GetType.FullName, "\.V(\d)(\d+)\.Message\.(\w+)_(\w+)$")
            If Not v.Success Then Return
            Dim t As New Terser(Me)
            t.Set("MSH-1", "|")
            t.Set("MSH-2", "^~\&")
            t.Set("MSH-9-1", v.Groups(3).Value)
            t.Set("MSH-9-2", v.Groups(4).Value)
            t.Set("MSH-9-3", v.Groups(3).Value & "_" & v.Groups(4).Value)
            t.Set("MSH-12", v.Groups(1).Value & "." & v.Groups(2).Value)
        End Sub

        Public ReadOnly Property MSH As AbstractSegment
            Get
                Return GetStructure("MSH")
            End Get
        End Property
    End Class

    ''' <summary>A message of a type without a class: MSH, then every other segment in order.</summary>
    Public Class GenericMessage
        Inherits AbstractMessage
    End Class
End Namespace
